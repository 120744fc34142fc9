Imports LANTAVIA.Libraries.ProcessModel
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

#Region "Request and response data"

    ''' <summary>True when the exchange writes: the transfer writes and the command can write.</summary>
    Public Function IsWrite(ByVal aDownload As Boolean) As Boolean
        Return aDownload AndAlso Command.IsTypeOf(CCommand.eType.ctWrite)
    End Function

    ''' <summary>
    ''' The value sent for a request parameter: a constant's own value, for a parameter nobody
    ''' asked to write the value the suspended commands read just before, else the parameter's.
    ''' </summary>
    Private Function GetRequestValue(ByVal aParameter As CCommandParameter) As Object
        If aParameter.IsConstant Then Return aParameter.ConstantValue
        If aParameter.NotRequested AndAlso SuspendedCommandList IsNot Nothing Then
            For i As Integer = 0 To SuspendedCommandList.Count - 1
                Dim Suspended As CCommand = SuspendedCommandList.Me(i)
                Dim nIndex As Integer = Suspended.FindServerKey(aParameter.ServerKey)
                If nIndex <> -1 AndAlso Not Suspended.GetValue(nIndex).IsEmpty Then
                    Return Suspended.GetParameter(nIndex).DeviceValue
                End If
            Next
        End If
        Return aParameter.DeviceValue
    End Function

    ''' <summary>
    ''' The request parameters' bytes, each value coded by aEncode; Nothing, with an internal
    ''' communication error, when a value is missing or can't be coded.
    ''' </summary>
    Protected Function EncodeRequest(ByVal abWrite As Boolean, ByVal aEncode As Func(Of CCommandDataType, Object, Byte())) As Byte()
        Dim Data As New List(Of Byte)
        For i As Integer = 0 To Command.RequestCount(abWrite) - 1
            Dim Parameter As CCommandParameter = Command.GetRequest(abWrite, i)
            Dim Value As Object = GetRequestValue(Parameter)
            If Value Is Nothing Then
                Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetWriteValueEmpty
                CommError = CRTCommPacket.RTCommErrorCode.cecInternal
                Return Nothing
            End If
            Try
                Data.AddRange(aEncode(Parameter.DataType, Value))
                Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetNoError
            Catch ex As OverflowException
                Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetWriteValueTooLarge
                CommError = CRTCommPacket.RTCommErrorCode.cecInternal
                Return Nothing
            Catch ex As Exception
                Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetWriteValueException
                CommError = CRTCommPacket.RTCommErrorCode.cecInternal
                Return Nothing
            End Try
        Next
        Return Data.ToArray()
    End Function

    ''' <summary>
    ''' Fills the response parameters from the answer's bytes, each value decoded by aDecode;
    ''' missing bytes of an optional block mark the parameters as not sent.
    ''' </summary>
    Protected Sub DecodeResponse(ByVal abWrite As Boolean, ByVal aData() As Byte, ByVal aDecode As Func(Of CCommandDataType, Byte(), Integer, Object))
        Dim nOffset As Integer = 0
        For i As Integer = 0 To Command.ResponseCount(abWrite) - 1
            Dim Parameter As CCommandParameter = Command.GetResponse(abWrite, i)
            Dim nSize As Integer = Parameter.SizeOf
            If nSize < 0 Then nSize = aData.Length - nOffset
            If nOffset + nSize > aData.Length Then
                ' A shorter answer that ends at a block boundary leaves out optional blocks.
                If Command.IsValidSize(abWrite, nOffset) Then
                    Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetReadNoOptionalValue
                Else
                    Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetReadStreamTooShort
                End If
            ElseIf Parameter.IsConstant Then
                Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetNoError
            Else
                Try
                    ' A new value each time, so no value object the caller holds is changed.
                    Parameter.Value = New CProcessValue(aDecode(Parameter.DataType, aData, nOffset), Parameter.DataType.MirrorType)
                    Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetNoError
                Catch ex As Exception
                    Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetReadValueException
                End Try
            End If
            nOffset += nSize
        Next
    End Sub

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
    ''' the device dictionary; an answered one keeps the status its response gave, and one the
    ''' device refused (cecDtmSpecific) is told to the frame with the text of its response.
    ''' </summary>
    Public Overridable Sub EvaluateTransactionStatusCode(ByVal aStatusCode As CRTCommPacket.RTCommErrorCode)
        If aStatusCode = CRTCommPacket.RTCommErrorCode.cecNone Then
            If m_CommError = CRTCommPacket.RTCommErrorCode.cecDtmSpecific Then m_RTContext.LogErrorMessage(m_Command.ResponseCode.ErrorText)
            Return
        End If
        m_CommError = aStatusCode
        Dim ErrorText As String = String.Empty
        Dim DataModel As CDtmDataModel = TryCast(m_RTContext.DataModel, CDtmDataModel)
        If DataModel IsNot Nothing Then
            ErrorText = DataModel.GetDictonaryText(CCommErrorTable.GetCommErrorKey(CInt(aStatusCode)))
        End If
        m_Command.Status = New CCommErrorCommandStatus(CInt(aStatusCode), ErrorText)
    End Sub

End Class
