' Global functions run a function dependence with the global client and keep the last result. The
' two diagnosis classes only choose the expected return type: online diagnosis keeps the Boolean
' default, while device diagnosis asks for a String. Execute resolves the dependence, wraps it in
' a CDependAction and stores whatever it returns for LastResult.
Option Strict On
Option Explicit On 

Imports MIDETRA.DTM.PrivateFunctions
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.EventLog

Public Class COnlineDiagnosis : Inherits CGlobalFunction
    Public Sub New(ByVal aDiagnosis As COnlineDiagnosis, ByVal aProvider As ICloneProvider)
        MyBase.New(aDiagnosis, aProvider)
    End Sub

    Public Sub New(ByVal aDepend As CProcessDepend)
        MyBase.New(aDepend)
    End Sub
End Class

Public Class CDeviceDiagnosis : Inherits CGlobalFunction
    Public Sub New(ByVal aDiagnosis As CDeviceDiagnosis, ByVal aProvider As ICloneProvider)
        MyBase.New(aDiagnosis, aProvider)
    End Sub

    Public Sub New(ByVal aDepend As CProcessDepend)
        MyBase.New(aDepend, TypeCode.String)
    End Sub
End Class

Public MustInherit Class CGlobalFunction
    Implements IGlobalFunction
    Private m_Depend As CProcessDepend = Nothing
    Private m_ReturnType As TypeCode = TypeCode.Empty
    Private m_LastResult As CProcessValue = New CProcessValue(TypeCode.Empty)

    ''' <summary>
    ''' Private, so every instance needs a dependence or a source to copy.
    ''' </summary>
    Private Sub New()
    End Sub


    Protected Sub New(ByVal aGlobalFunction As CGlobalFunction, ByVal aProvider As ICloneProvider)
        ' Copy constructor: the dependence is cloned through the provider, and the return type and
        ' last result are taken over.
        m_Depend = CCloneDependProvider.SelfCloneOf(aProvider, aGlobalFunction.m_Depend)
        m_ReturnType = aGlobalFunction.m_ReturnType
        m_LastResult = aGlobalFunction.m_LastResult
    End Sub

    Protected Sub New(ByVal aDepend As CProcessDepend)
        m_Depend = aDepend
        m_ReturnType = TypeCode.Boolean
    End Sub

    Protected Sub New(ByVal aDepend As CProcessDepend, ByVal aReturnType As TypeCode)
        m_Depend = aDepend
        m_ReturnType = aReturnType
    End Sub


    Protected Overridable Function Execute() As Boolean Implements IGlobalFunction.Execute
        Dim resolvedDepend As CProcessDepend = m_Depend.Resolve(Nothing)
        If resolvedDepend Is CInvalidDepend.Exemplar Then
            Return False
        End If

        Dim depFunc As CFunctionDepend = CFunctionDepend.TryCast(resolvedDepend)
        ' If the dependence is not a function, depFunc is Nothing; the action is then neither
        ' empty nor executable, and Execute returns False.
        Dim action As CDependAction
        action = New CDependAction(depFunc, CPrivateFunction.GLOBALCLIENT, CCallContext.eAction.aaUnkown)
        If Not action.IsExecutable(New TypeCode() {m_ReturnType}) Then
            Return False
        End If

        Dim bCalled As Boolean = False
        m_LastResult = action.ExecuteType(m_ReturnType, bCalled)
        ' A type mismatch gives Nothing, which is replaced so that LastResult can always read
        ' m_LastResult.
        If m_LastResult Is Nothing Then
            m_LastResult = CProcessValue.Empty
        End If
        Return bCalled
    End Function


    Public ReadOnly Property LastResult() As CProcessValue
        Get
            Dim objVal As Object = Nothing
            If m_LastResult.GetValue(objVal) Then
                ' A new value is built on each read and tagged with the configured return type;
                ' the result is Nothing when the stored value can't be read.
                Return (New CProcessValue(objVal, m_ReturnType))
            Else
                Return Nothing
            End If
        End Get
    End Property

End Class
