Imports MIDETRA.DTM.FDT.Runtime.Comm

''' <summary>
''' One data exchange of a transaction group: a command sent to the device and the outcome of
''' its answer.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTTransaction

    Private ReadOnly m_Group As CRTTransactionGroup
    Private ReadOnly m_Command As IRTCommand
    Private ReadOnly m_bDownload As Boolean
    Private m_InvokeId As String = String.Empty
    Private m_StatusCode As CRTCommPacket.RTCommErrorCode = CRTCommPacket.RTCommErrorCode.cecNone
    Private m_bCompleted As Boolean = False

    Friend Sub New(ByVal aGroup As CRTTransactionGroup, ByVal aCommand As IRTCommand, ByVal aDownload As Boolean)
        m_Group = aGroup
        m_Command = aCommand
        m_bDownload = aDownload
    End Sub

    Public ReadOnly Property Group() As CRTTransactionGroup
        Get
            Return m_Group
        End Get
    End Property

    Public ReadOnly Property Command() As IRTCommand
        Get
            Return m_Command
        End Get
    End Property

    ''' <summary>True when the command writes to the device.</summary>
    Public ReadOnly Property Download() As Boolean
        Get
            Return m_bDownload
        End Get
    End Property

    ''' <summary>The invoke id of the request sent to the frame's channel.</summary>
    Public Property InvokeId() As String
        Get
            Return m_InvokeId
        End Get
        Friend Set(ByVal value As String)
            m_InvokeId = value
        End Set
    End Property

    ''' <summary>cecNone when the device answered the command, else the communication error.</summary>
    Public Property StatusCode() As CRTCommPacket.RTCommErrorCode
        Get
            Return m_StatusCode
        End Get
        Friend Set(ByVal value As CRTCommPacket.RTCommErrorCode)
            m_StatusCode = value
        End Set
    End Property

    Public Property Completed() As Boolean
        Get
            Return m_bCompleted
        End Get
        Friend Set(ByVal value As Boolean)
            m_bCompleted = value
        End Set
    End Property

    ''' <summary>True for errors of the connection rather than of the command.</summary>
    Public ReadOnly Property IsConnectionError() As Boolean
        Get
            Select Case m_StatusCode
                Case CRTCommPacket.RTCommErrorCode.cecAbort, CRTCommPacket.RTCommErrorCode.cecNoConnection, _
                     CRTCommPacket.RTCommErrorCode.cecTimeout, CRTCommPacket.RTCommErrorCode.cecInvalidCommunicationReference
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

End Class
