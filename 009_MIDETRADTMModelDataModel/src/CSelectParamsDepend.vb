' Holds a "#WHERE property=value" selection. When read as a private-function argument, it expands
' that selection into one value depend per matching parameter of the owning block. Parse must
' succeed before Dependences returns anything, and the selection is run again on each read.
#Region "Imports"
Imports System
Imports LANTAVIA.Libraries.ProcessModel
#End Region

Public Class CSelectParamsDepend
  Inherits CProcessDepend
  Implements IPrivateFunctionArg

  Public Const WHERECLAUSE As String = "#WHERE"

  Private mCondition As IProcessObjectSelectCondition = Nothing
  Private mBlock As CBlock = Nothing   ' [04.11.05]

  ''' <summary>
  ''' Builds the text Parse accepts: ("Kind", "Input") gives "#WHERE Kind=Input".
  ''' </summary>
  Public Shared Function FormatWhereClause(ByVal strProperty As String, ByVal strCondition As String) As String
    Return String.Format("{0} {1}={2}", WHERECLAUSE, strProperty, strCondition)
  End Function

  Public Sub New(ByVal aBlock As CBlock)
    MyBase.New
    mBlock = aBlock
  End Sub

  Protected Sub New(ByVal aDepend As CSelectParamsDepend, ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider)
    MyBase.New
    ' The block goes through the clone provider, while the condition is assigned directly.
    mBlock = DirectCast(LANTAVIA.Libraries.Core.CCloneProvider.SelfCloneOf(aProvider, aDepend.mBlock), CBlock)
    mCondition = aDepend.mCondition
  End Sub

  Public Function Parse(ByVal astrWhere As String) As Boolean
    If Not astrWhere.StartsWith(WHERECLAUSE) Then Return False
    Dim strProperty As String
    Dim serr As String

    ' Every "#WHERE" occurrence is removed, and the rest must split into exactly two parts.
    ' "a=b=c" or a missing "=" fails and leaves any earlier condition in place.
    astrWhere = astrWhere.Replace(WHERECLAUSE, String.Empty)
    Dim values As String() = astrWhere.Split(New Char() {"="c})
    If values.Length <> 2 Then Return False

    serr = values(1).Trim
    strProperty = values(0).Trim
    mCondition = New CParameterSelectCondition(strProperty, serr)
    Return True
  End Function

  Public Overrides ReadOnly Property Name() As String
    Get
      Return String.Format("{0}", WHERECLAUSE)
    End Get
  End Property

  Public Overrides Function SelfClone(ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider) As LANTAVIA.Libraries.Core.ICloneSource
    Return New CSelectParamsDepend(Me, aProvider)
  End Function

  Public ReadOnly Property FuncArgument() As IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
    Get
      ' No single function argument exists here, so AttachArgs returns Nothing for an argument
      ' list containing this depend.
      Return Nothing
    End Get
  End Property

  Public ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
    Get
      If mCondition Is Nothing Then Return Nothing
      Dim ParamArr As CProcessTagList = mBlock.SelectParameters(mCondition)
      Dim DependTable As New CZenvitecDependTable
      ' One row per selected parameter in a single column, each wrapped in a new
      ' CParamValueDepend.
      DependTable.Create(ParamArr.Count, 1)
      For i As Integer = 0 To DependTable.RowCount - 1
        Dim aParam As CParameter = DirectCast(ParamArr(i), CParameter)   ' [07.03]
        DependTable.SetDepend(i, 0, New CParamValueDepend(aParam))
      Next
      Return DependTable
    End Get
  End Property

  Public ReadOnly Property Parameters() As CParameter() Implements IPrivateFunctionArg.Parameters
    Get
      Return Nothing
    End Get
  End Property
End Class
