' Builds PROFIBUS channel parameters. Each constructor creates a CProfibusChannelTypeElement and a
' new CProfibusChannelElement, hands both to the base class, then fills the channel element with
' its FDT identity, its DP bit address and its DPV1 API, slot and index address. The first
' constructor can mark the channel as a status channel and set status bits. The second always
' builds a plain channel. The third builds a root parameter whose id also serves as the name and
' tag, with a fixed bus-category string. The typed properties cast the base elements back to the
' PROFIBUS types the constructors supplied.
Option Strict On
Option Explicit On 
Imports System


Namespace FDT.Comm_PB
<Global.System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class CProfibusChannelParameter
    Inherits MIDETRA.DTM.FDT.Runtime.CRTChannelParameter


#Region "Constructors"


    ' ****************************************************************************
    ' 
    ' DescriptiveConstructur1
    ' =======================
    ' For creating new parameters
    ' 
    '
    ' the parameter is an IO parameter element and should have a Channel type
    ' 
    ' ****************************************************************************
    Public Sub New(ByVal aRTDataModel As MIDETRA.DTM.FDT.Runtime.IRTDataModel, ByVal aChnTypeVersInfoChannelName As String, ByVal aChnTypeGatewayBusCategory As String, ByVal aChnTypeStatusChannel As Boolean, ByVal aChnTag As String, ByVal aChnId As String, ByVal aChnProtectedByChannelAssignment As Boolean, ByVal aChnNumber As Integer, ByVal aChnPDDataType As MIDETRA.DTM.FDT.Runtime.CRTChannelElement.eDataType, ByVal aChnSignalType As MIDETRA.DTM.FDT.Runtime.CRTChannelElement.eSignalType, ByVal aChnBitPosition As Integer, ByVal aChnBitLength As Integer, ByVal aChnApi As Byte, ByVal aChnSlot As Byte, ByVal aChnIndex As Byte, ByVal aChnDPLogic As CProfibusChannelElement.DPLogic, ByVal aChnInvalidBit As Integer, ByVal aChnSimulationBit As Integer, ByVal aChnSubstituteValueBit As Integer)
        ' The base constructor receives the type element first, so the status flag is already
        ' known when the channel element is filled below.
        MyBase.New(New CProfibusChannelTypeElement(aRTDataModel, aChnTypeVersInfoChannelName, aChnTypeGatewayBusCategory, aChnTypeStatusChannel), New CProfibusChannelElement)

        ' Goes through the shadowing typed property, which exposes DpAddress, DpV1Address and
        ' StatusInformation on the PROFIBUS element.
        With Me.FDTChannelElement
            .SetFDTChannel(aChnTag, aChnId, aChnProtectedByChannelAssignment, aChnNumber, aChnPDDataType, aChnSignalType)
            .DpAddress.SetDpAddress(aChnBitPosition, aChnBitLength)
            .DpV1Address.SetDpV1Address(aChnApi, aChnSlot, aChnIndex)
            ' aChnDPLogic and the three status bit positions are applied only for status channels;
            ' otherwise they are ignored.
            If Me.FDTChannelTypeElement.StatusChannel Then
                .StatusInformation.SetStatusInformation(aChnDPLogic, aChnInvalidBit, aChnSimulationBit, aChnSubstituteValueBit)
            End If
        End With
    End Sub

    ' ****************************************************************************
    ' 
    ' DescriptiveConstructur2
    ' =======================
    ' For creating new parameters
    ' 
    '
    ' the parameter is an IO parameter element and should have a Channel type
    ' 
    ' ****************************************************************************
    Public Sub New(ByVal aRTDataModel As MIDETRA.DTM.FDT.Runtime.IRTDataModel, ByVal aChnTypeVersInfoChannelName As String, ByVal aChnTypeGatewayBusCategory As String, ByVal aChnTag As String, ByVal aChnId As String, ByVal aChnProtectedByChannelAssignment As Boolean, ByVal aChnNumber As Integer, ByVal aChnPDDataType As MIDETRA.DTM.FDT.Runtime.CRTChannelElement.eDataType, ByVal aChnSignalType As MIDETRA.DTM.FDT.Runtime.CRTChannelElement.eSignalType, ByVal aChnBitPosition As Integer, ByVal aChnBitLength As Integer, ByVal aChnApi As Byte, ByVal aChnSlot As Byte, ByVal aChnIndex As Byte)
        ' The status flag is fixed at False, so this constructor never sets status information.
        MyBase.New(New CProfibusChannelTypeElement(aRTDataModel, aChnTypeVersInfoChannelName, aChnTypeGatewayBusCategory, False), New CProfibusChannelElement)

        With Me.FDTChannelElement
            .SetFDTChannel(aChnTag, aChnId, aChnProtectedByChannelAssignment, aChnNumber, aChnPDDataType, aChnSignalType)
            .DpAddress.SetDpAddress(aChnBitPosition, aChnBitLength)
            .DpV1Address.SetDpV1Address(aChnApi, aChnSlot, aChnIndex)
        End With
    End Sub

    ' ****************************************************************************
    ' 
    ' DescriptiveConstructur3
    ' =======================
    ' For creating the root parameters
    ' 
    '
    ' the parameter is an IO parameter element and should have a Channel type
    ' 
    ' ****************************************************************************
    Public Sub New(ByVal aRTDataModel As MIDETRA.DTM.FDT.Runtime.IRTDataModel, ByVal aChnId As String, ByVal aChnProtectedByChannelAssignment As Boolean, ByVal aChnNumber As Integer, ByVal aChnPDDataType As MIDETRA.DTM.FDT.Runtime.CRTChannelElement.eDataType, ByVal aChnSignalType As MIDETRA.DTM.FDT.Runtime.CRTChannelElement.eSignalType, ByVal aChnBitPosition As Integer, ByVal aChnBitLength As Integer, ByVal aChnApi As Byte, ByVal aChnSlot As Byte, ByVal aChnIndex As Byte)
        ' The channel id is passed as the type element's channel name, and the bus category is a
        ' fixed string.
        MyBase.New(New CProfibusChannelTypeElement(aRTDataModel, aChnId, "036D1497-387B-11D4-86E1-00E0987270B9", False), New CProfibusChannelElement)

        With Me.FDTChannelElement
            ' The id fills both the tag and id arguments, so root channels have identical tag and
            ' id.
            .SetFDTChannel(aChnId, aChnId, aChnProtectedByChannelAssignment, aChnNumber, aChnPDDataType, aChnSignalType)
            .DpAddress.SetDpAddress(aChnBitPosition, aChnBitLength)
            .DpV1Address.SetDpV1Address(aChnApi, aChnSlot, aChnIndex)
        End With
    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' Return the xml form name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides ReadOnly Property XmlFormName() As String
        Get
            ' Supplies the XML form name that the base class uses for this parameter type.
            Return "ProfibusChannelParameter"
        End Get
    End Property

    ''' <summary>
    ''' Return the channel type element 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FDTChannelTypeElement() As CProfibusChannelTypeElement
        Get
            ' The cast succeeds for objects built by these constructors, because each one passes a
            ' CProfibusChannelTypeElement to the base.
            Return CType(MyBase.FDTChannelTypeElement, CProfibusChannelTypeElement)
        End Get
    End Property

    ''' <summary>
    ''' Return the channel element 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FDTChannelElement() As CProfibusChannelElement
        Get
            Return CType(MyBase.FDTChannelElement, CProfibusChannelElement)
        End Get
    End Property

#End Region

End Class
End Namespace
