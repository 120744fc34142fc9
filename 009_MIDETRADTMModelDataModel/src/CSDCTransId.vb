''' <summary>
''' Transaction id that pairs the base process id with a server key. IsValid requires both a valid
''' base id and a non-empty key. Create hands out ids from a shared counter that grows by one on
''' each call. CreateFromServerKey puts a key on top of the invalid base id. Clone copies both parts
''' through the protected copy constructor.
''' </summary>
Public Class CSDCTransId
	Inherits LANTAVIA.Libraries.ProcessModel.CProcessTransId

	Public Sub New(ByVal aCode As Integer)
		MyBase.New(aCode)
	End Sub

	''' <summary>
	''' Only the other id's MirrorId is taken, so the server key starts empty here.
	''' </summary>
	Public Sub New(ByVal aTransId As LANTAVIA.Libraries.ProcessModel.IProcessTransId)
		MyBase.New(aTransId.MirrorId)
	End Sub

    Protected Sub New(ByVal aTransId As CSDCTransId)
        MyBase.New(aTransId)
        m_strServerKey = aTransId.m_strServerKey
    End Sub

	Public Shared Function Create() As CSDCTransId
        ' The counter advances even when the new id proves invalid. In that case, an id built on
        ' the invalid mirror id is returned.
        m_MaxMirrorId = m_MaxMirrorId + 1
        Dim aTransId As New CSDCTransId(m_MaxMirrorId)
        If (aTransId.IsBaseValid) Then
            Return aTransId
        End If

        Return New CSDCTransId(LANTAVIA.Libraries.ProcessModel.CProcessTransId.cInvalid.MirrorId)
	End Function

    Public Shared Function CreateFromServerKey(ByVal astrServerkey As String) As CSDCTransId
        Dim aTransId As New CSDCTransId(LANTAVIA.Libraries.ProcessModel.CProcessTransId.cInvalid.MirrorId)
        aTransId.ServerKey = astrServerkey
        Return aTransId
    End Function

    Private m_strServerKey As String = String.Empty
    Public Overrides Property ServerKey() As String
        Get
            Return m_strServerKey
        End Get
        Set(ByVal Value As String)
            m_strServerKey = Value
        End Set
	End Property

	Private ReadOnly Property IsBaseValid() As Boolean
		Get
			Return MyBase.IsValid
		End Get
	End Property

	Public Overrides ReadOnly Property IsValid() As Boolean
		Get
			' A key alone is not enough, so ids from CreateFromServerKey report invalid here.
			If (Not MyBase.IsValid) OrElse m_strServerKey = String.Empty Then Return False
			Return True
		End Get
	End Property

    Public Overrides Function Clone() As LANTAVIA.Libraries.ProcessModel.IProcessTransId
        Return New CSDCTransId(Me)
    End Function

    Public Overrides Function ToString() As String
        ' For example, a key of "K1" adds ".K1" after the base text.
        Return MyBase.ToString & "." & m_strServerKey
    End Function

End Class
