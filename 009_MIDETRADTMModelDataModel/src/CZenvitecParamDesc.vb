' Describes one process tag from row 0 of a parameter table, so that table must already hold only
' this parameter's row. Name, address, mode, data type, precision and start value are all read
' from that row. When an open semantic table contains the tag's ID, the constructor also attaches
' a semantic description built from that single semantic row.
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.Core


Public Class CZenvitecParamDesc
   Inherits CProcessTagDesc

   Private m_ParamTable As CZenvitecParameterTable = Nothing
   Private m_SemanticDesc As CZenvitecParamSemanticDesc = Nothing

   Protected Sub New()
      'Do not call this New
   End Sub

   Public Sub New(ByVal aParamTable As CZenvitecParameterTable, ByVal aSemanticTable As CZenvitecSemanticTable)
      m_ParamTable = aParamTable
      ' m_ParamTable must be set first because TagName reads it to find the semantic row; a
      ' missing, closed or non-matching semantic table leaves SemanticDesc as Nothing.
      If Not aSemanticTable Is Nothing Then
         If Not aSemanticTable.IsOpen Then
            Exit Sub
         End If
         Dim lnSemanticIndex As Integer = aSemanticTable.FindItem(Me.TagName)
         If lnSemanticIndex = -1 Then
            Exit Sub
         End If
         Me.m_SemanticDesc = New CZenvitecParamSemanticDesc(aSemanticTable.Select(New Integer() {lnSemanticIndex}))
      End If
   End Sub

#Region "Member properties provider"
   Public ReadOnly Property SemanticDesc() As CZenvitecParamSemanticDesc
      Get
         Return m_SemanticDesc
      End Get
   End Property

   Public Overrides ReadOnly Property TagName() As String
      Get
         Return m_ParamTable.GetID(0)
      End Get
   End Property

   Public Overrides ReadOnly Property TagModeStr() As String
      Get
         Return m_ParamTable.GetState(0)
      End Get
   End Property
   Public Overrides ReadOnly Property TagDataTypeStr() As String
      Get
         Dim lstrClass As String = m_ParamTable.GetClass(0)
         ' Classes starting with STRING, and the class ACTION, map to String; classes starting
         ' with BITLIST map to Int64; every other class maps to Double.
         If lstrClass.StartsWith("STRING") OrElse lstrClass = "ACTION" Then
            Return TypeCode.String.ToString
         Else
            If lstrClass.StartsWith("BITLIST") Then
               Return TypeCode.Int64.ToString()
            End If
         End If
         Return TypeCode.Double.ToString()
      End Get
   End Property
   Public Overrides ReadOnly Property Precision() As Double
      Get
         Dim lnPrecision As Integer = CZenvitecParameterTable.ParseStringPrecision(m_ParamTable.GetClass(0))
         ' A parser result of -1 is reported as precision 0.
         If lnPrecision = -1 Then
            Return 0
         Else
            Return lnPrecision
         End If
      End Get
   End Property
   Public Overrides ReadOnly Property TagAddress() As String
      Get
         Return m_ParamTable.GetID(0)
      End Get
   End Property
   Public Overrides ReadOnly Property StartValue() As String
      Get
         Dim lstrDefault As String = m_ParamTable.GetDefault(0)
         ' Defaults that refer to a parameter or a function give no start value, so only other
         ' defaults are returned as they are stored.
         If CZenvitecDependParser.IsParamRef(lstrDefault) OrElse CZenvitecDependParser.IsFuncRef(lstrDefault) Then
            Return String.Empty
         End If
         Return lstrDefault
      End Get
   End Property

   Public Overrides ReadOnly Property Scope() As CProcessTag.eScope
      Get
         Return 1
      End Get
   End Property
#End Region

End Class
