Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.Model.CommunicationModel

''' <summary>
''' A device command of the data model as a transaction of the FDT communication. The protocol
''' factories create the bus-specific commands (request and response of the protocol) from it.
''' A write command carries the commands whose values it needed but nobody requested
''' (SuspendedCommandList). The busy retries are those of the device database (_SDC_ table).
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CDtmCommand
    Implements IRTCommand

    Private m_Command As CCommand
    Private m_bDownloadMode As Boolean
    Private m_RTContext As CRTContext
    Private m_SuspendedCommandList As CCommandList
    Private m_CommError As CRTCommPacket.RTCommErrorCode = CRTCommPacket.RTCommErrorCode.cecNone
    Private m_nBusyRetryCount As Integer = 0
    Private m_nBusyRetryDelay As Integer = 0
    Private m_nBusyRetries As Integer = 0

    Public Sub New(ByVal aCommand As CCommand, ByVal abDownload As Boolean, ByVal aRTContext As CRTContext, ByVal aSuspendedCommandList As CCommandList)
        m_Command = aCommand
        m_bDownloadMode = abDownload
        m_RTContext = aRTContext
        m_SuspendedCommandList = aSuspendedCommandList
    End Sub

#Region "Properties"

    ''' <summary>The command of the data model.</summary>
    Public ReadOnly Property Command() As CCommand
        Get
            Return m_Command
        End Get
    End Property

    ''' <summary>True: the command writes to the device.</summary>
    Public ReadOnly Property DownloadMode() As Boolean
        Get
            Return m_bDownloadMode
        End Get
    End Property

    Public ReadOnly Property RTContext() As CRTContext
        Get
            Return m_RTContext
        End Get
    End Property

    ''' <summary>Commands read for this write only; Nothing when none was needed.</summary>
    Public ReadOnly Property SuspendedCommandList() As CCommandList
        Get
            Return m_SuspendedCommandList
        End Get
    End Property

    ''' <summary>How often a command the device answers busy is sent again.</summary>
    Public Property BusyRetryCount() As Integer
        Get
            Return m_nBusyRetryCount
        End Get
        Set(ByVal Value As Integer)
            m_nBusyRetryCount = Value
        End Set
    End Property

    ''' <summary>Milliseconds to wait before a busy command is sent again.</summary>
    Public Property BusyRetryDelay() As Integer
        Get
            Return m_nBusyRetryDelay
        End Get
        Set(ByVal Value As Integer)
            m_nBusyRetryDelay = Value
        End Set
    End Property

    ''' <summary>
    ''' For an answer of the device: True when it is a busy answer (abBusy) that is to be sent
    ''' again, at most BusyRetryCount times in a row; the command then waits BusyRetryDelay and
    ''' carries cecBusy, which has the communicator send it again.
    ''' </summary>
    Protected Function RetryWhenBusy(ByVal abBusy As Boolean) As Boolean
        If Not abBusy OrElse m_nBusyRetries >= m_nBusyRetryCount Then
            m_nBusyRetries = 0
            Return False
        End If
        m_nBusyRetries += 1
        If m_nBusyRetryDelay > 0 Then Threading.Thread.Sleep(m_nBusyRetryDelay)
        m_CommError = CRTCommPacket.RTCommErrorCode.cecBusy
        Return True
    End Function

#End Region

#Region "IRTCommand"

    ''' <summary>The command's id in the device database.</summary>
    Public Overridable ReadOnly Property FullName() As String Implements IRTCommand.FullName
        Get
            Return m_Command.ID
        End Get
    End Property

    Public Property CommError() As CRTCommPacket.RTCommErrorCode Implements IRTCommand.CommError
        Get
            Return m_CommError
        End Get
        Set(ByVal Value As CRTCommPacket.RTCommErrorCode)
            m_CommError = Value
        End Set
    End Property

    Public MustOverride Function BuildTransactionRequest(ByVal aRTContext As CRTContext, ByVal aRequestObj As CRTCommPacket, ByVal aDownload As Boolean) As Boolean Implements IRTCommand.BuildTransactionRequest

    Public MustOverride Function EvaluateTransactionResponse(ByVal aRTContext As CRTContext, ByVal aResponseObj As CRTCommPacket, ByVal aDownload As Boolean) As Boolean Implements IRTCommand.EvaluateTransactionResponse

#End Region

    ''' <summary>
    ''' The status of the finished transaction. A transaction the channel did not answer
    ''' (any code but cecNone) gives the command a communication error status with the text of
    ''' the device dictionary; an answered one keeps the status its response gave.
    ''' </summary>
    Public Overridable Sub EvaluateTransactionStatusCode(ByVal aStatusCode As CRTCommPacket.RTCommErrorCode)
        If aStatusCode = CRTCommPacket.RTCommErrorCode.cecNone Then Return
        m_CommError = aStatusCode
        Dim ErrorText As String = String.Empty
        Dim DataModel As CDtmDataModel = TryCast(m_RTContext.DataModel, CDtmDataModel)
        If DataModel IsNot Nothing Then
            ErrorText = DataModel.GetDictonaryText(CCommErrorTable.GetCommErrorKey(CInt(aStatusCode)))
        End If
        m_Command.Status = New CCommErrorCommandStatus(CInt(aStatusCode), ErrorText)
    End Sub

End Class
