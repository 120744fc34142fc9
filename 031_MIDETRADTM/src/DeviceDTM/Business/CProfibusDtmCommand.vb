Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.FDT.Comm_PB
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.CommunicationModel.Profibus


Namespace DeviceDTM.Business
''' <summary>
''' A Profibus command of the data model as one DPV1 data exchange: a read of the command's slot
''' and index, or (downloading a write command) a write of the request parameters' bytes. The
''' response's data fill the response parameters; its DPV1 error code (three bytes) becomes the
''' command's status.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CProfibusDtmCommand
    Inherits CDtmCommand

    Public Sub New(ByVal aCommand As CCommand, ByVal abDownload As Boolean, ByVal aRTContext As CRTContext, ByVal aSuspendedCommandList As CCommandList)
        MyBase.New(aCommand, abDownload, aRTContext, aSuspendedCommandList)
    End Sub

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
    ''' Fills the DPV1 request: API (the device's API key, else 0), slot and index of the command,
    ''' and for a write the request parameters' bytes.
    ''' </summary>
    Public Overrides Function BuildTransactionRequest(ByVal aRTContext As CRTContext, ByVal aRequestObj As CRTCommPacket, ByVal aDownload As Boolean) As Boolean
        Dim Packet As CCommDpv1Packet = TryCast(aRequestObj, CCommDpv1Packet)
        Dim Address As CProfibusAddress = TryCast(Command.Address, CProfibusAddress)
        If Packet Is Nothing OrElse Address Is Nothing OrElse Not Address.IsValid OrElse Address.Slot > Byte.MaxValue OrElse Address.AbsIndex > Byte.MaxValue Then
            CommError = CRTCommPacket.RTCommErrorCode.cecInternal
            Return False
        End If
        Packet.Api = 0
        If aRTContext.DataModel IsNot Nothing Then
            Dim nApi As Byte
            If Byte.TryParse(Convert.ToString(aRTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.ApuKey), Globalization.CultureInfo.InvariantCulture), nApi) Then Packet.Api = nApi
        End If
        Packet.Slot = CByte(Address.Slot)
        Packet.Index = CByte(Address.AbsIndex)
        Packet.CommData = Nothing
        Dim bWrite As Boolean = IsWrite(aDownload)
        If bWrite Then
            Dim Data As New List(Of Byte)
            For i As Integer = 0 To Command.RequestCount(True) - 1
                Dim Parameter As CCommandParameter = Command.GetRequest(True, i)
                Dim Value As Object = GetRequestValue(Parameter)
                If Value Is Nothing Then
                    Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetWriteValueEmpty
                    CommError = CRTCommPacket.RTCommErrorCode.cecInternal
                    Return False
                End If
                Try
                    Data.AddRange(CProfibusValueCoder.Encode(Parameter.DataType, Value))
                    Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetNoError
                Catch ex As OverflowException
                    Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetWriteValueTooLarge
                    CommError = CRTCommPacket.RTCommErrorCode.cecInternal
                    Return False
                Catch ex As Exception
                    Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetWriteValueException
                    CommError = CRTCommPacket.RTCommErrorCode.cecInternal
                    Return False
                End Try
            Next
            Packet.CommData = New CRTByteStream()
            Packet.CommData.Bytes = Data.ToArray()
        End If
        CommError = CRTCommPacket.RTCommErrorCode.cecNone
        Return True
    End Function

    ''' <summary>
    ''' True when the device answered this command's slot and index, whatever its DPV1 error code:
    ''' that one reaches the caller through the command's status (a busy answer to be sent again
    ''' gives False with cecBusy). Response data are read only without an error code.
    ''' </summary>
    Public Overrides Function EvaluateTransactionResponse(ByVal aRTContext As CRTContext, ByVal aResponseObj As CRTCommPacket, ByVal aDownload As Boolean) As Boolean
        Dim Packet As CCommDpv1Packet = TryCast(aResponseObj, CCommDpv1Packet)
        Dim Address As CProfibusAddress = TryCast(Command.Address, CProfibusAddress)
        If Packet Is Nothing OrElse Address Is Nothing OrElse Packet.Slot <> Address.Slot OrElse Packet.Index <> Address.AbsIndex Then
            CommError = CRTCommPacket.RTCommErrorCode.cecUnknownError
            Return False
        End If
        CommError = CRTCommPacket.RTCommErrorCode.cecNone
        Dim Data() As Byte = New Byte() {}
        If Packet.CommData IsNot Nothing AndAlso Packet.CommData.Bytes IsNot Nothing Then Data = Packet.CommData.Bytes
        Dim bError As Boolean = False
        If Packet.ErrorCodes IsNot Nothing Then
            For Each B As Byte In Packet.ErrorCodes
                If B <> 0 Then bError = True
            Next
        End If
        Command.Status = New CProfibusCmdStatus(If(Packet.ErrorCodes, New Byte() {0, 0, 0}), Data.Length > 0)
        ' A busy device (the database's DEVICE_BUSY class) gets the command again.
        If RetryWhenBusy(Command.ResponseCode.Class = CProcessTagErrorCode.eClass.DeviceBusy) Then Return False
        If bError Then Return True

        Dim bWrite As Boolean = IsWrite(aDownload)
        Dim nOffset As Integer = 0
        For i As Integer = 0 To Command.ResponseCount(bWrite) - 1
            Dim Parameter As CCommandParameter = Command.GetResponse(bWrite, i)
            Dim nSize As Integer = Parameter.SizeOf
            If nSize < 0 Then nSize = Data.Length - nOffset
            If nOffset + nSize > Data.Length Then
                If Command.IsValidSize(bWrite, nOffset) Then
                    Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetReadNoOptionalValue
                Else
                    Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetReadStreamTooShort
                End If
            ElseIf Parameter.IsConstant Then
                Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetNoError
            Else
                Try
                    Parameter.Value = New CProcessValue(CProfibusValueCoder.Decode(Parameter.DataType, Data, nOffset), Parameter.DataType.MirrorType)
                    Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetNoError
                Catch ex As Exception
                    Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetReadValueException
                End Try
            End If
            nOffset += nSize
        Next
        Return True
    End Function

End Class
End Namespace
