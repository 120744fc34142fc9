Imports MIDETRA.DTM.PrivateFunctions

Namespace DataServer

    ''' <summary>
    ''' Progress of a complete-device read or write that a private function started: each change
    ''' of the total progress is handed to the function's progress delegate.
    ''' </summary>
    Public Class CPrivateFunctionsProgress
        Inherits CCommunicationProgress

        Private m_ProgressDelegate As ProgressDelegate = Nothing

        Public Sub New(ByVal astrInvokeId As String, ByVal aProgressDelegate As ProgressDelegate)
            MyBase.New(astrInvokeId)
            m_ProgressDelegate = aProgressDelegate
        End Sub

        Private Sub Notify()
            If m_ProgressDelegate IsNot Nothing Then m_ProgressDelegate.Invoke(IWorkProgress_Progress)
        End Sub

        Protected Overrides Property IWorkProgress_Progress() As Integer
            Get
                Return MyBase.IWorkProgress_Progress
            End Get
            Set(ByVal anProgress As Integer)
                MyBase.IWorkProgress_Progress = anProgress
                Notify()
            End Set
        End Property

        Protected Overrides Sub IWorkProgress_Finished(ByVal abSucceded As Boolean)
            MyBase.IWorkProgress_Finished(abSucceded)
            Notify()
        End Sub

    End Class

End Namespace
