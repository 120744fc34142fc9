' Turns a named structure table into a list of depends, one per structure row, for use as a
' private-function argument. Parse fills the list by running each row's Item ID text through the
' parser, and Dependences returns that list. Name shows the structure name after a [STRUCT]
' prefix, which stays bare until a Parse succeeds.
#Region "Imports"
Imports System
Imports LANTAVIA.Libraries.ProcessModel
#End Region

Public Class CStructDepend
  Inherits CProcessDepend
  Implements IPrivateFunctionArg

  Private Const ITEMID As String = "Item ID"

  Private mDependList As CProcessDependTable = Nothing
  Private mstrName As String = String.Empty

  Public Overrides ReadOnly Property Name() As String
    Get
      Return String.Format("[STRUCT]{0}", mstrName)
    End Get
  End Property

  Public Sub New()
  End Sub

  Protected Sub New(ByVal aDepend As CStructDepend, ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider)
    mstrName = aDepend.mstrName
    ' The name is copied as text, and the depend table goes through the clone provider.
    mDependList = CCloneDependTableProvider.SelfCloneOf(aProvider, aDepend.mDependList)
  End Sub

  Public Function Parse(ByVal aParser As CZenvitecDependParser, ByVal aParam As CParameter, ByVal astrStructure As String, ByVal astrProperty As String) As Boolean
    Dim StructTable As New CZenvitecTable     ' [27.06.08] 
    If Not StructTable.Open(aParser.Database, astrStructure) Then
      Dim strError As String = String.Format("structure {0} not defined", astrStructure)   ' [13.08.10]
      aParser.Context.TraceError(aParam, astrProperty, strError)
      Return False
    End If
    Dim DependTable As New CZenvitecDependTable
    DependTable.Create(StructTable.RowCount, 1)
    Dim iCount As Integer = 0
    For i As Integer = 0 To DependTable.RowCount - 1
      Dim strValue As String = StructTable.GetItemString(i, ITEMID)
      Dim aDepend As CProcessDepend = aParser.ParseProperty(astrProperty, strValue)
      ' An independent depend is acceptable only if it is itself a private-function argument.
      ' Others are traced and replaced by the invalid exemplar, so each table row still holds an
      ' entry.
      If aDepend.IsIndepend AndAlso Not TypeOf aDepend Is IPrivateFunctionArg Then
        Dim strError As String = String.Format("structure {0} has an invalid argument {1}", astrStructure, strValue)   ' [13.08.10]
        aParser.Context.TraceError(aParam, astrProperty, strError)
        aDepend = CInvalidDepend.Exemplar
      End If
      DependTable.SetDepend(i, 0, aDepend)
      If aDepend IsNot CInvalidDepend.Exemplar Then iCount += 1
    Next
    ' All rows must be valid. With 3 rows and one invalid, iCount is 2 and Parse fails, keeping
    ' the previous name and list.
    If iCount <> DependTable.RowCount Then Return False
    mstrName = astrStructure
    mDependList = DependTable
    Return True   ' [20.05.08]
  End Function

  Public Overrides Function SelfClone(ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider) As LANTAVIA.Libraries.Core.ICloneSource
    Return New CStructDepend(Me, aProvider)
  End Function

#Region "IPrivateFunctArg"
  Public ReadOnly Property FuncArgument() As IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
    Get
      Return Nothing
    End Get
  End Property
#End Region

#Region "IPrivateFunctionExtern"
  Public ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
    Get
      ' Nothing until a Parse has succeeded.
      Return mDependList
    End Get
  End Property

  Public ReadOnly Property Parameters() As CParameter() Implements IPrivateFunctionArg.Parameters
    Get
      Return Nothing
    End Get
  End Property

#End Region
End Class
