' Runs a validation function with the global client for a given action and reports a Boolean. The
' dependence is resolved anew on every call, and the interface's Execute always uses aaReadDevice.
Option Strict On
Option Explicit On 

Imports MIDETRA.DTM.PrivateFunctions
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel


Public Class CGlobalValidate
    Implements IGlobalFunction

    Private m_Depend As CProcessDepend = Nothing
    Public Sub New(ByVal aGlobalValidate As CGlobalValidate, ByVal aProvider As ICloneProvider)
        m_Depend = CCloneDependProvider.SelfCloneOf(aProvider, aGlobalValidate.m_Depend)
    End Sub

    Public Sub New(ByVal aDepend As CProcessDepend)
        m_Depend = aDepend
    End Sub


    Public Function Execute(ByVal aAction As CCallContext.eAction) As Boolean
        ' An unknown action is refused before anything is resolved.
        If aAction = CCallContext.eAction.aaUnkown Then
            Return False
        End If
        Dim resolvedDepend As CProcessDepend = m_Depend.Resolve(Nothing)
        Dim res As Boolean = False
        ' An invalid dependence, a non-function, or a function that can't return a Boolean all
        ' leave res False.
        If Not resolvedDepend Is CInvalidDepend.Exemplar Then
            Dim depFunc As CFunctionDepend = CFunctionDepend.TryCast(resolvedDepend)
            Dim action As CDependAction = New CDependAction(depFunc, CPrivateFunction.GLOBALCLIENT, aAction)
            If action.IsExecutable(New TypeCode() {TypeCode.Boolean}) Then
                action.ExecuteBool(res)
            End If
        End If
        Return res
    End Function
    Private Function Execute() As Boolean Implements IGlobalFunction.Execute
        Return Execute(CCallContext.eAction.aaReadDevice)
    End Function

End Class
