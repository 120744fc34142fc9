' Reports progress for communication work that may have a validation pass before the normal pass.
' When the first phase after idle is validation, the 0-100 progress of each pass is squeezed into
' one half of the total, so validation covers 0-50 and the normal pass 50-100. Finishing a
' successful validation only moves to cpValidateFinished, while any other finish ends the work and
' records a final state. CProgressManager registers managed progress objects by invoke id between
' StartTransaction and TransactionFinished.
Option Explicit On 
Option Strict On

Imports System
Imports MIDETRA.DTM.Model.DataModel

Namespace DataServer

Public Class CCommunicationProgress
    Inherits CWorkProgress

    ''' <summary>
    ''' Idle and Aborting share cpRefused's value, so a State of cpRefused cannot tell them apart.
    ''' </summary>
    Public Enum eState As Integer
        cpRefused
        cpRunning
        cpFailed
        cpSucceeded
        Idle = cpRefused
        Aborting = cpRefused
    End Enum

    Public Enum ePhase As Integer
        cpIdle = -1
        cpValidate = 0
        cpNormal = 1
        cpValidateFinished = 2
        cpFinished = 3
        Validate = cpValidate
        Down = cpNormal
    End Enum

    ''' <summary>
    ''' Number of passes, set on the first phase change after idle: 2 when it starts with
    ''' validation, otherwise 1.
    ''' </summary>
    Private m_Phases As Integer = 0
    Private m_Cyclic As Boolean = False
    Private m_State As eState = eState.cpRefused

    Private Sub New()
    End Sub

    Public Sub New(ByVal astrKey As String)
        MyBase.New(astrKey)
    End Sub

    ''' <summary>
    ''' Example with two phases: normal pass at 40% gives (40 + 100) \ 2 = 70, validation at 40%
    ''' gives 20. A raw value of -1 (not started) gives 0, and the finished phase always gives 100.
    ''' </summary>
    Private Function TotalProgress(ByVal anPercent As Integer) As Integer
        If IWorkProgress_Phase = ePhase.cpFinished Then
            Return 100
        End If

        If anPercent = -1 Then
            Return 0
        End If

        If m_Phases <= 1 Then
            Return anPercent
        End If

        If IWorkProgress_Phase = ePhase.cpNormal Then
            anPercent += 100
        End If

        Return anPercent \ m_Phases
    End Function

    Protected Overrides Property IWorkProgress_Progress() As Integer
        Get
            Return TotalProgress(MyBase.IWorkProgress_Progress)
        End Get
        Set(ByVal anProgress As Integer)
            MyBase.IWorkProgress_Progress = anProgress
        End Set
    End Property

    Protected Overrides Property IWorkProgress_Phase() As Integer
        Get
            Return MyBase.IWorkProgress_Phase
        End Get
        Set(ByVal anPhase As Integer)
            ' The pass count is fixed only when leaving idle, so later phase changes do not alter
            ' it.
            If MyBase.IWorkProgress_Phase = ePhase.cpIdle Then
                If anPhase = ePhase.cpValidate Then
                    m_Phases = 2

                Else
                    m_Phases = 1
                End If
            End If

            MyBase.IWorkProgress_Phase = anPhase
        End Set
    End Property

    Protected Overrides Sub IWorkProgress_Finished(ByVal abSucceded As Boolean)
        Dim nProgress As Integer

        nProgress = MyBase.IWorkProgress_Progress

        ' A successful validation sets the raw progress to 100, which reads as 100 \ 2 = 50 of the
        ' total because the phase is no longer cpNormal.
        If abSucceded AndAlso IWorkProgress_Phase = ePhase.cpValidate Then
            MyBase.IWorkProgress_Phase = ePhase.cpValidateFinished
            IWorkProgress_Progress = 100

        Else
            MyBase.IWorkProgress_Phase = ePhase.cpFinished
            MyBase.IWorkProgress_Finished(abSucceded)
        End If

        ' A progress still negative when finished means the work never started, recorded as
        ' cpRefused.
        If nProgress < 0 Then
            m_State = eState.cpRefused

        ElseIf abSucceded Then
            m_State = eState.cpSucceeded

        Else
            m_State = eState.cpFailed
        End If
    End Sub

    Public Shared Function CreateUnManaged() As CCommunicationProgress
        Return New CCommunicationProgress
    End Function

    Public Shared Function [TryCast](ByVal aProgress As IWorkProgress) As CCommunicationProgress
        If TypeOf aProgress Is CCommunicationProgress Then
            Return DirectCast(aProgress, CCommunicationProgress)

        Else
            Return Nothing
        End If
    End Function

    Public ReadOnly Property State() As eState
        Get
            ' While a pass runs with raw progress in 0-100 the state reads cpRunning; otherwise
            ' the state recorded by the last finish is returned.
            If (Me.Phase = ePhase.cpValidate OrElse Me.Phase = ePhase.cpNormal) AndAlso (MyBase.IWorkProgress_Progress >= 0 AndAlso MyBase.IWorkProgress_Progress <= 100) Then
                Return eState.cpRunning

            Else
                Return m_State
            End If
        End Get
    End Property

    Public ReadOnly Property Phase() As ePhase
        Get
            Return CType(MyBase.IWorkProgress_Phase, ePhase)
        End Get
    End Property

    Public ReadOnly Property InvokeId() As String
        Get
            Return MyBase.IWorkProgress_Key
        End Get
    End Property

    Public Property IsCyclic() As Boolean
        Get
            Return m_Cyclic
        End Get
        Set(ByVal abCyclic As Boolean)
            m_Cyclic = abCyclic
        End Set
    End Property

    ''' <summary>
    ''' Unmanaged objects have an empty key; CProgressManager does not register them.
    ''' </summary>
    Public ReadOnly Property IsUnManaged() As Boolean
        Get
            Return (MyBase.IWorkProgress_Key = String.Empty)
        End Get
    End Property

End Class

''' <summary>
''' Holds the phase of each managed progress by invoke id while its transaction runs.
''' </summary>
Public Class CProgressManager
    Private m_Progresses As New Hashtable

    Public Function StartTransaction(ByVal aProgress As CCommunicationProgress) As Boolean
        Dim strKey As String
        Dim Phase As CCommunicationProgress.ePhase

        If aProgress Is Nothing OrElse aProgress.IsUnManaged Then
            Return False
        End If

        strKey = aProgress.InvokeId

        ' A key already present is rejected, so one invoke id can have only one open transaction.
        If m_Progresses.ContainsKey(strKey) Then
            Return False
        End If

        Phase = aProgress.Phase
        m_Progresses.Add(strKey, Phase)

        Return True
    End Function

    Public Function TransactionFinished(ByVal aProgress As CCommunicationProgress) As Boolean
        Dim strKey As String

        If aProgress Is Nothing OrElse aProgress.IsUnManaged Then
            Return False
        End If

        strKey = aProgress.InvokeId

        If Not m_Progresses.ContainsKey(strKey) Then
            Return False
        End If

        m_Progresses.Remove(strKey)

        Return True
    End Function

End Class

End Namespace
