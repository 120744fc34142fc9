''' <summary>
''' Keeps the progress, phase and key of one piece of work for IWorkProgress, with IDLE (-1) meaning
''' no progress. SetMessage stores the progress without any range check and ignores the message
''' text. The Progress setter accepts only 0 to 100. Finished puts progress back to IDLE whatever
''' the outcome and leaves the phase unchanged.
''' </summary>
Public Class CWorkProgress
	Implements IWorkProgress

    Public Const IDLE As Integer = -1
	Public Sub New()
	End Sub

	Public Sub New(ByVal astrKey As String)
		m_strKey = astrKey
	End Sub

	Private m_Progress As Integer = IDLE

	Protected Overridable Sub IWorkProgress_SetMessage(ByVal anProgress As Integer, ByVal astrErrorMsg As String) Implements IWorkProgress.SetMessage
		m_Progress = anProgress
	End Sub

	Protected Overridable Property IWorkProgress_Progress() As Integer Implements IWorkProgress.Progress
		Get
			Return m_Progress
		End Get
		Set(ByVal Value As Integer)
			' Out-of-range writes are dropped silently: setting 150 keeps the previous value, so
			' IDLE can only come back through SetMessage or Finished.
			If Value >= 0 AndAlso Value <= 100 Then
				m_Progress = Value
			End If
		End Set
	End Property

	Private m_Phase As Integer = IDLE

	Protected Overridable Property IWorkProgress_Phase() As Integer Implements IWorkProgress.Phase
		Get
			Return m_Phase
		End Get
		Set(ByVal Value As Integer)
			m_Phase = Value
		End Set
	End Property

	Private m_strKey As String = String.Empty

	''' <summary>
	''' The key is set only by the constructor that takes one; otherwise it stays empty.
	''' </summary>
	Protected ReadOnly Property IWorkProgress_Key() As String Implements IWorkProgress.Key
		Get
			Return m_strKey
		End Get
	End Property

    Protected Overridable Sub IWorkProgress_Finished(ByVal abSucceded As Boolean) Implements IWorkProgress.Finished
        m_Progress = IDLE
    End Sub

End Class
