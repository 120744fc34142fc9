Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel

''' <summary>
''' Base of the depends that stand for an item of the tree (group, group item) or a text, and
''' that can be passed to a private function as its argument. It is independent: it resolves to
''' itself.
''' </summary>
Public Class CDependFuncArg
    Inherits CProcessDepend
    Implements IPrivateFunctionArg

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Independent of the data it is cloned with, so clones share it (a text keeps its text and
    ''' follows the language of the main mirror); the item depends clone their item.
    ''' </summary>
    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return Me
    End Function

    ''' <summary>
    ''' The argument passed to a private function; Nothing when the depend builds none.
    ''' </summary>
    Public Overridable ReadOnly Property FuncArgument() As MIDETRA.DTM.PrivateFunctions.IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' False when the item behind the depend is missing, so no argument can be built.
    ''' </summary>
    Public Overridable ReadOnly Property IsValidArgument() As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Parameters() As CParameter() Implements IPrivateFunctionArg.Parameters
        Get
            Return Nothing
        End Get
    End Property
End Class
