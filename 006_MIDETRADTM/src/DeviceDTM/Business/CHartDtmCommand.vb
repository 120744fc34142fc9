Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.FDT.Comm_HART
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.CommunicationModel.Hart


Namespace DeviceDTM.Business
''' <summary>
''' A HART command of the data model as one data exchange: the request holds the command number
''' and the request parameters' bytes; the response's data fill the response parameters, and its
''' command response, device status and communication status become the command's status.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CHartDtmCommand
    Inherits CDtmCommand

    Public Sub New(ByVal aCommand As CCommand, ByVal abDownload As Boolean, ByVal aRTContext As CRTContext, ByVal aSuspendedCommandList As CCommandList)
        MyBase.New(aCommand, abDownload, aRTContext, aSuspendedCommandList)
    End Sub

    Public Overrides Function BuildTransactionRequest(ByVal aRTContext As CRTContext, ByVal aRequestObj As CRTCommPacket, ByVal aDownload As Boolean) As Boolean
        Dim Packet As CCommHartPacket = TryCast(aRequestObj, CCommHartPacket)
        Dim Address As CHartAddress = TryCast(Command.Address, CHartAddress)
        If Packet Is Nothing OrElse Address Is Nothing OrElse Not Address.IsValid Then
            CommError = CRTCommPacket.RTCommErrorCode.cecInternal
            Return False
        End If
        Dim Data() As Byte = EncodeRequest(IsWrite(aDownload), AddressOf CHartValueCoder.Encode)
        If Data Is Nothing Then Return False
        Packet.CommandNumber = Address.CommandNumber
        ' A command without request data sends no communication data element.
        Packet.CommData = Nothing
        If Data.Length > 0 Then
            Packet.CommData = New CRTByteStream()
            Packet.CommData.Bytes = Data
        End If
        CommError = CRTCommPacket.RTCommErrorCode.cecNone
        Return True
    End Function

    ''' <summary>
    ''' True when the device answered this command, whatever its command response: that one
    ''' reaches the caller through the command's status, and a refusal (a failed command response)
    ''' leaves cecDtmSpecific as the command's CommError (a busy answer to be sent again gives False
    ''' with cecBusy). The response data are read only when the command response is not a failure
    ''' (a warning still carries them); missing bytes of an optional block mark the parameters as
    ''' not sent.
    ''' </summary>
    Public Overrides Function EvaluateTransactionResponse(ByVal aRTContext As CRTContext, ByVal aResponseObj As CRTCommPacket, ByVal aDownload As Boolean) As Boolean
        Dim Packet As CCommHartPacket = TryCast(aResponseObj, CCommHartPacket)
        Dim Address As CHartAddress = TryCast(Command.Address, CHartAddress)
        If Packet Is Nothing OrElse Address Is Nothing OrElse Packet.CommandNumber <> Address.CommandNumber Then
            CommError = CRTCommPacket.RTCommErrorCode.cecUnknownError
            Return False
        End If
        Dim Data() As Byte = New Byte() {}
        If Packet.CommData IsNot Nothing AndAlso Packet.CommData.Bytes IsNot Nothing Then Data = Packet.CommData.Bytes
        CommError = CRTCommPacket.RTCommErrorCode.cecNone

        If Packet.CommunicationStatus <> 0 Then
            ' The device (or the line) reported a communication error: no command response.
            Command.Status = New CHartCmdStatus(CCommandStatus.COMMERR_OTHER, String.Format("HART communication status {0:X2}", Packet.CommunicationStatus), New Byte() {Packet.CommunicationStatus})
            Return True
        End If
        Command.Status = New CHartCmdStatus(Packet.CommunicationStatus, Packet.CommandResponse, CByte(Packet.DeviceStatus), Data.Length > 0)
        ' The device status of this answer is the one the frame asks for (IDtmOnlineDiagnosis.GetDeviceStatus):
        ' a malfunction is an error, any other status bit a warning.
        Dim lFdtStatus As Jigfdt.Fdt100.FdtDeviceStatus = Jigfdt.Fdt100.FdtDeviceStatus.FDT_OK
        If (Packet.DeviceStatus And CCommHartPacket.HARTCommDeviceStatus.hcdsDeviceMalfunction) <> 0 Then
            lFdtStatus = Jigfdt.Fdt100.FdtDeviceStatus.FDT_ERROR
        ElseIf Packet.DeviceStatus <> 0 Then
            lFdtStatus = Jigfdt.Fdt100.FdtDeviceStatus.FDT_WARNING
        End If
        If aRTContext.DataModel IsNot Nothing Then aRTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.FDTDeviceStatus) = CInt(lFdtStatus)
        ' The database's class of the command response decides; a command without response
        ' codes in the database takes only 0 as success.
        Dim Code As CResponseCode = Command.ResponseCode
        ' A busy device (the database's DEVICE_BUSY class) gets the command again.
        If RetryWhenBusy(Code.Class = CProcessTagErrorCode.eClass.DeviceBusy) Then Return False
        If (Code Is CResponseCode.Empty AndAlso Packet.CommandResponse <> 0) OrElse (Code IsNot CResponseCode.Empty AndAlso Code.IsFailed) Then
            CommError = CRTCommPacket.RTCommErrorCode.cecDtmSpecific
            Return True
        End If

        DecodeResponse(IsWrite(aDownload), Data, AddressOf CHartValueCoder.Decode)
        Return True
    End Function

End Class
End Namespace
