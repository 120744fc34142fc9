''' <summary>
''' A byte sequence carried in communication packets.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTByteStream

    Private m_Bytes() As Byte = New Byte() {}

    Public Property Bytes() As Byte()
        Get
            Return m_Bytes
        End Get
        Set(ByVal value As Byte())
            m_Bytes = value
        End Set
    End Property

End Class
