''' <summary>
''' Keeps only an exception's message text plus a severity class, which is general by default or
''' panic when given; the exception object itself is not kept. CRemoteObject.PanicUnMarshal stores
''' one of these, and its presence marks the object as panic-unmarshaled.
''' </summary>
Public Class CRemoteError
    Private m_strMessage As String = String.Empty
    Public Enum eClass
        ecGeneral = 0
        ecPanic
    End Enum
    Private m_nClass As eClass = eClass.ecGeneral

    Protected Sub New()
    End Sub

    Public Sub New(ByVal aEx As System.Exception)
        m_strMessage = aEx.Message
    End Sub
    Public Sub New(ByVal aEx As System.Exception, ByVal anClass As eClass)
        m_strMessage = aEx.Message
        m_nClass = anClass
    End Sub

    Public ReadOnly Property Message() As String
        Get
            Return m_strMessage
        End Get
    End Property
    Public ReadOnly Property [Class]() As eClass
        Get
            Return m_nClass
        End Get
    End Property
End Class
