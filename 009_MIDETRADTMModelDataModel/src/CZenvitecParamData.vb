' Supplies the text, unit, start value and range of one parameter from a row of a dependency
' table. SetDependTable must be called before Select, which locates the row; the properties then
' read columns of that row and fall back to placeholders when no row was found.
Imports LANTAVIA.Libraries.ProcessModel

Public Class CZenvitecParamData
   Inherits CProcessTagData

   Private m_DependTable As CZenvitecDependTable = Nothing
   Private m_strTagName As String = String.Empty
   Private m_nRow As Integer = -1

   Public Sub New()
   End Sub

   Public Sub SetDependTable(ByVal aDependTable As CZenvitecDependTable)
      m_DependTable = aDependTable
   End Sub

   Public Overrides Function [Select](ByVal astrParamName As String, ByVal astrBlockRef As String) As Boolean
      ' The search starts one row past the previous match, so repeated calls move forward: after a
      ' hit at row 5 the next name is searched from row 6. A miss resets the position to -1, so
      ' the following call starts again at row 0.
      m_nRow = m_DependTable.FindValue("ID", astrParamName, m_nRow + 1)
      m_strTagName = astrParamName
      Return (m_nRow <> -1)
   End Function

   Public Overrides ReadOnly Property Text() As String
      Get
         If m_nRow = -1 Then Return "?Text?"
         Return m_DependTable.GetItem(m_nRow, "Comment")
      End Get
   End Property

   Public Overrides ReadOnly Property Unit() As String
      Get
         If m_nRow = -1 Then Return "?Unit?"
         Return m_DependTable.GetItem(m_nRow, "Unit")
      End Get
   End Property

   Public Overrides ReadOnly Property StartValue() As String
      Get
         If m_nRow = -1 Then Return String.Empty
         Return m_DependTable.GetItem(m_nRow, "Default")
      End Get
   End Property

   Public Overrides ReadOnly Property Range() As String
      Get
         If m_nRow = -1 Then Return String.Empty
         Dim lstrStrRange As String = m_DependTable.GetItem(m_nRow, "Range")
         Dim lstrClass As String = m_DependTable.GetItem(m_nRow, "Class")
         ' Empty and #NDEF# ranges are returned as stored; any other range is reshaped together
         ' with the parameter's class.
         If (Not lstrStrRange = String.Empty) AndAlso (Not lstrStrRange = "#NDEF#") Then
            'prepare range for parsing
            Return CZenvitecParameterTable.PrepareRangeToParse(lstrStrRange, lstrClass)
         End If
         Return lstrStrRange
      End Get
   End Property

End Class
