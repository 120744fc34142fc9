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

    ''' <summary>The write orders apply when the transfer writes and the command can write.</summary>
    Private Function IsWrite(ByVal aDownload As Boolean) As Boolean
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

    Public Overrides Function BuildTransactionRequest(ByVal aRTContext As CRTContext, ByVal aRequestObj As CRTCommPacket, ByVal aDownload As Boolean) As Boolean
        Dim Packet As CCommHartPacket = TryCast(aRequestObj, CCommHartPacket)
        Dim Address As CHartAddress = TryCast(Command.Address, CHartAddress)
        If Packet Is Nothing OrElse Address Is Nothing OrElse Not Address.IsValid Then
            CommError = CRTCommPacket.RTCommErrorCode.cecInternal
            Return False
        End If
        Dim bWrite As Boolean = IsWrite(aDownload)
        Dim Data As New List(Of Byte)
        For i As Integer = 0 To Command.RequestCount(bWrite) - 1
            Dim Parameter As CCommandParameter = Command.GetRequest(bWrite, i)
            Dim Value As Object = GetRequestValue(Parameter)
            If Value Is Nothing Then
                Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetWriteValueEmpty
                CommError = CRTCommPacket.RTCommErrorCode.cecInternal
                Return False
            End If
            Try
                Data.AddRange(CHartValueCoder.Encode(Parameter.DataType, Value))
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
        Packet.CommandNumber = Address.CommandNumber
        ' A command without request data sends no communication data element.
        Packet.CommData = Nothing
        If Data.Count > 0 Then
            Packet.CommData = New CRTByteStream()
            Packet.CommData.Bytes = Data.ToArray()
        End If
        CommError = CRTCommPacket.RTCommErrorCode.cecNone
        Return True
    End Function

    ''' <summary>
    ''' True when the device answered this command, whatever its command response: that one
    ''' reaches the caller through the command's status (a busy answer to be sent again gives False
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
        ' The database's class of the command response decides; a command without response
        ' codes in the database takes only 0 as success.
        Dim Code As CResponseCode = Command.ResponseCode
        ' A busy device (the database's DEVICE_BUSY class) gets the command again.
        If RetryWhenBusy(Code.Class = CProcessTagErrorCode.eClass.DeviceBusy) Then Return False
        If Code Is CResponseCode.Empty Then
            If Packet.CommandResponse <> 0 Then Return True
        ElseIf Code.IsFailed Then
            Return True
        End If

        Dim bWrite As Boolean = IsWrite(aDownload)
        Dim nOffset As Integer = 0
        For i As Integer = 0 To Command.ResponseCount(bWrite) - 1
            Dim Parameter As CCommandParameter = Command.GetResponse(bWrite, i)
            Dim nSize As Integer = Parameter.SizeOf
            If nSize < 0 Then nSize = Data.Length - nOffset
            If nOffset + nSize > Data.Length Then
                ' A shorter answer that ends at a block boundary leaves out optional blocks.
                If Command.IsValidSize(bWrite, nOffset) Then
                    Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetReadNoOptionalValue
                Else
                    Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetReadStreamTooShort
                End If
            ElseIf Parameter.IsConstant Then
                Parameter.ConversionError = CCommandParameter.ConvertErrorType.cetNoError
            Else
                Try
                    ' A new value each time, so no value object the caller holds is changed.
                    Parameter.Value = New CProcessValue(CHartValueCoder.Decode(Parameter.DataType, Data, nOffset), Parameter.DataType.MirrorType)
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
