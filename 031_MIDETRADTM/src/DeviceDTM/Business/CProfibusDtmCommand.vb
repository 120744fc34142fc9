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
        If IsWrite(aDownload) Then
            Dim Data() As Byte = EncodeRequest(True, AddressOf CProfibusValueCoder.Encode)
            If Data Is Nothing Then Return False
            Packet.CommData = New CRTByteStream()
            Packet.CommData.Bytes = Data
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

        DecodeResponse(IsWrite(aDownload), Data, AddressOf CProfibusValueCoder.Decode)
        Return True
    End Function

End Class
End Namespace
