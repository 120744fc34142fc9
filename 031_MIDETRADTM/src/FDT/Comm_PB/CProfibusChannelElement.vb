' Holds one Profibus channel's number plus three optional sub-objects (cyclic DP address, acyclic
' DPV1 address, status information) and moves them between XML form strings, XML nodes and a
' property bag. Each sub-object keeps an IsInitialized flag that any setter or its Set method
' turns on and nothing turns off, and WriteToXML uses that flag to choose between filling an
' element's tags and removing them. ReadFromXML fills a sub-object only when its child node
' exists, so values already present survive a missing node. Every serialisation override calls the
' base class first for the elements common to all channels.
Imports System.Runtime.InteropServices
Imports MIDETRA.DTM.FDT.Runtime
Namespace FDT.Comm_PB

''' <summary>
''' <para>Represents a Zenvitec DTM channel element.</para>
''' </summary>
<ComVisible(False)> _
Public Class CProfibusChannelElement
	Inherits CRTChannelElement

    ''' <summary>
    ''' Logic of the status telegram bits, written to XML as "positive" or "negative".
    ''' </summary>
    Public Enum DPLogic
        dplPositive
        dplNegative
    End Enum

    Private m_Number As Integer
    Private m_DpAddress As New DpAddressElement
    Private m_DpV1Address As New DpV1AddressElement
    Private m_StatusInformation As New StatusinformationElement

#Region " XML support functions "
    ''' <summary>
    ''' A value outside the two members, such as CType(5, DPLogic), falls through the Select and
    ''' yields String.Empty.
    ''' </summary>
    Private Shared Function XMLEntryFromDPLogic(ByVal aDPLogic As DPLogic) As String
        Dim XMLEntry As String = String.Empty
        Select Case aDPLogic
            Case DPLogic.dplPositive
                XMLEntry = "positive"
            Case DPLogic.dplNegative
                XMLEntry = "negative"
        End Select
        Return XMLEntry
    End Function

    ''' <summary>
    ''' The match is case-sensitive: "Positive", an empty string or any other text leaves aDPLogic
    ''' at its default value 0, which is dplPositive.
    ''' </summary>
    Private Shared Function DPLogicFromXMLEntry(ByVal aXMLDPLogicEntry As String) As DPLogic
        Dim aDPLogic As DPLogic
        Select Case aXMLDPLogicEntry
            Case "positive"
                aDPLogic = DPLogic.dplPositive
            Case "negative"
                aDPLogic = DPLogic.dplNegative
        End Select
        Return aDPLogic
    End Function

    ''' <summary>
    ''' aXmlString is an XML form template whose tags are filled or removed in place.
    ''' aChannelTypeElement is cast to CProfibusChannelTypeElement, and because the status test uses
    ''' And rather than AndAlso, that cast is evaluated on every call.
    ''' </summary>
    Public Overrides Sub WriteToXML(ByVal aXMLHelpers As CRTXmlHelpers, ByRef aXmlString As String, ByVal aChannelTypeElement As MIDETRA.DTM.FDT.Runtime.CRTChannelTypeElement)
        ' Receives the extracted element, which is not used afterwards.
        Dim dummy As Integer
        'handles the elements common to the context and the export
        MyBase.WriteToXML(aXMLHelpers, aXmlString, aChannelTypeElement)
        'element Number:
        aXMLHelpers.ReplaceXMLFormTag(aXmlString, "number", m_Number, True)

        'element DpAddress:
        If Not DpAddress Is Nothing AndAlso DpAddress.IsInitialized Then
            'Dp Address is initialized
            aXMLHelpers.ReplaceXMLFormTag(aXmlString, "bitPosition", DpAddress.BitPosition, True)
            ' Bit length is written together with bit position, so both tags take their values
            ' from the same initialized DpAddress.
            aXMLHelpers.ReplaceXMLFormTag(aXmlString, "bitLength", DpAddress.BitLength, True)
        Else
            'Dp address is not initialized: ensure that tags and attributes are removed from XMLString
            aXMLHelpers.ExtractXMLFormTaggedElement(aXmlString, "bitPosition", dummy)
        End If
        ' The DPV1 tags are written once any one of Api, Slot or Index has been set. Otherwise the
        ' element is removed by way of its "api" attribute.
        If Not DpV1Address Is Nothing AndAlso DpV1Address.IsInitialized Then
            aXMLHelpers.ReplaceXMLFormTag(aXmlString, "api", DpV1Address.Api, True)
            aXMLHelpers.ReplaceXMLFormTag(aXmlString, "slotNumber", DpV1Address.Slot, True)
            aXMLHelpers.ReplaceXMLFormTag(aXmlString, "index", DpV1Address.Index, True)
        Else
            aXMLHelpers.ExtractXMLFormTaggedElement(aXmlString, "api", dummy)
        End If
        'element StatusInformation
        If CType(aChannelTypeElement, CProfibusChannelTypeElement).StatusChannel And Not StatusInformation Is Nothing Then
            'Output channels do not support the status telegram
            aXMLHelpers.ReplaceXMLFormTag(aXmlString, "logic", XMLEntryFromDPLogic(StatusInformation.Logic), True)
            ' The three status bits go through ProcessXMLFormTagAttribute rather than
            ' ReplaceXMLFormTag. The status block is written whenever the channel type is a status
            ' channel, whether or not StatusInformation.IsInitialized is set.
            aXMLHelpers.ProcessXMLFormTagAttribute(aXmlString, "invalidBit", StatusInformation.InvalidBit)
            aXMLHelpers.ProcessXMLFormTagAttribute(aXmlString, "simulationBit", StatusInformation.SimulationBit)
            aXMLHelpers.ProcessXMLFormTagAttribute(aXmlString, "substituteValueBit", StatusInformation.SubstituteValueBit)
        Else
            'Status information does not need to be initialized
            aXMLHelpers.ExtractXMLFormTaggedElement(aXmlString, "logic", dummy)
        End If
    End Sub

    ''' <summary>
    ''' "number" is read as a required attribute, and CInt throws on text that is not numeric. Each
    ''' sub-node is optional, and the sub-objects are filled through their property setters, which
    ''' mark them initialized.
    ''' </summary>
    Public Overrides Sub ReadFromXML(ByVal aXMLHelpers As CRTXmlHelpers, ByVal aNode As System.Xml.XmlNode)
        Dim aChannelNode As System.Xml.XmlNode
        Dim aValue As String
        'handles the elements common to the context and the export
        MyBase.ReadFromXML(aXMLHelpers, aNode)
        'element Number:
        Number = CInt(aXMLHelpers.ReadAttribute("number", aNode, Nothing, True))

        'Read DpAddress
        aChannelNode = aXMLHelpers.SelectSingleNode(aNode, "DpAddress")
        ' A missing DpAddress node leaves the current bit position, bit length and IsInitialized
        ' flag untouched.
        If Not aChannelNode Is Nothing Then
            DpAddress.BitPosition = CInt(aXMLHelpers.ReadAttribute("bitPosition", aChannelNode, Nothing, True))
            DpAddress.BitLength = CInt(aXMLHelpers.ReadAttribute("bitLength", aChannelNode, Nothing, True))
        End If
        'Read DpV1Address
        aChannelNode = aXMLHelpers.SelectSingleNode(aNode, "DpV1Address")
        If Not aChannelNode Is Nothing Then
            ' CByte throws OverflowException for values outside 0 to 255, for example an api of
            ' 256.
            DpV1Address.Api = CByte(aXMLHelpers.ReadAttribute("api", aChannelNode, Nothing, True))
            DpV1Address.Slot = CByte(aXMLHelpers.ReadAttribute("slotNumber", aChannelNode, Nothing, True))
            DpV1Address.Index = CByte(aXMLHelpers.ReadAttribute("index", aChannelNode, Nothing, True))
        End If
        'Read StatusInformation
        aChannelNode = aXMLHelpers.SelectSingleNode(aNode, "StatusInformation")
        If Not aChannelNode Is Nothing Then
            ' "logic" is required, but the three bits are optional. A Nothing result keeps the
            ' bit's previous value and does not touch the flag.
            StatusInformation.Logic = DPLogicFromXMLEntry(aXMLHelpers.ReadAttribute("logic", aChannelNode, Nothing, True))
            aValue = aXMLHelpers.ReadAttribute("invalidBit", aChannelNode, , False)
            If Not aValue Is Nothing Then
                StatusInformation.InvalidBit = CInt(aValue)
            End If
            aValue = aXMLHelpers.ReadAttribute("simulationBit", aChannelNode, , False)
            If Not aValue Is Nothing Then
                StatusInformation.SimulationBit = CInt(aValue)
            End If
            aValue = aXMLHelpers.ReadAttribute("substituteValueBit", aChannelNode, , False)
            If Not aValue Is Nothing Then
                StatusInformation.SubstituteValueBit = CInt(aValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only DpAddress.BitPosition is stored in the bag, under the key prefix plus ".BitPosition".
    ''' Bit length, the DPV1 address and the status information are not persisted here.
    ''' </summary>
    Public Overrides Sub WriteToPropBag(ByVal aPropBag As MIDETRA.DTM.FDT.Runtime.CRTPropertyBag, ByVal aChannelAttrPrefix As String)
        MyBase.WriteToPropBag(aPropBag, aChannelAttrPrefix)
        aPropBag.WriteProperty(aChannelAttrPrefix & ".BitPosition", DpAddress.BitPosition)
    End Sub

    Public Overrides Sub ReadFromPropBag(ByVal aPropBag As MIDETRA.DTM.FDT.Runtime.CRTPropertyBag, ByVal aChannelAttrPrefix As String)
        MyBase.ReadFromPropBag(aPropBag, aChannelAttrPrefix)
        ' Reads with a default of 0 and assigns through the setter, so after this call
        ' DpAddress.IsInitialized is true even when the bag held no entry. A later WriteToXML then
        ' emits the address tags, for example bitPosition 0.
        DpAddress.BitPosition = aPropBag.ReadProperty(aChannelAttrPrefix & ".BitPosition", 0)
    End Sub
#End Region

    ''' <summary>
    ''' Sets the base identity fields and Number in one call. The DP, DPV1 and status sub-objects
    ''' keep their current state.
    ''' </summary>
    Public Sub SetFDTChannel(ByVal aTag As String, ByVal aId As String, ByVal aProtectedByChannelAssignment As Boolean, ByVal aNumber As Integer, ByVal aDataType As eDataType, ByVal aSignalType As eSignalType)
        MyBase.Tag = aTag
        MyBase.Id = aId
        MyBase.ProtectedByChannelAssignment = aProtectedByChannelAssignment
        Number = aNumber
        MyBase.DataType = aDataType
        MyBase.SignalType = aSignalType
    End Sub

#Region " CProfibusTChannelElement persistent  properties "
    ' implement the interface IRTChannelElement
    Public Property Number() As Integer
        Get
            Return m_Number
        End Get
        Set(ByVal value As Integer)
            m_Number = value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts Nothing. WriteToXML guards against that, but ReadFromXML, WriteToPropBag
    ''' and ReadFromPropBag dereference DpAddress directly.
    ''' </summary>
    Public Property DpAddress() As DpAddressElement
        Get
            Return m_DpAddress
        End Get
        Set(ByVal Value As DpAddressElement)
            m_DpAddress = Value
        End Set
    End Property
    Public Property DpV1Address() As DpV1AddressElement
        Get
            Return m_DpV1Address
        End Get
        Set(ByVal Value As DpV1AddressElement)
            m_DpV1Address = Value
        End Set
    End Property
    Public Property StatusInformation() As StatusinformationElement
        Get
            Return m_StatusInformation
        End Get
        Set(ByVal Value As StatusinformationElement)
            m_StatusInformation = Value
        End Set
    End Property

    ''' <summary>
    ''' Each setter also marks the element initialized, and no member clears the flag again, so one
    ''' assignment of any field counts as initialized.
    ''' </summary>
    <ComVisible(False)> _
    Public Class StatusinformationElement
        Private m_Logic As DPLogic
        Private m_InvalidBit As Integer
        Private m_SimulationBit As Integer
        Private m_SubstituteValueBit As Integer
        Private m_IsInitialized As Boolean
        Property Logic() As DPLogic
            Get
                Return m_Logic
            End Get
            Set(ByVal Value As DPLogic)
                m_Logic = Value
                m_IsInitialized = True
            End Set
        End Property
        Property InvalidBit() As Integer
            Get
                Return m_InvalidBit
            End Get
            Set(ByVal Value As Integer)
                m_InvalidBit = Value
                m_IsInitialized = True
            End Set
        End Property
        Property SimulationBit() As Integer
            Get
                Return m_SimulationBit
            End Get
            Set(ByVal Value As Integer)
                m_SimulationBit = Value
                m_IsInitialized = True
            End Set
        End Property
        Property SubstituteValueBit() As Integer
            Get
                Return m_SubstituteValueBit
            End Get
            Set(ByVal Value As Integer)
                m_SubstituteValueBit = Value
                m_IsInitialized = True
            End Set
        End Property
        Public ReadOnly Property IsInitialized() As Boolean
            Get
                Return m_IsInitialized
            End Get
        End Property
        ''' <summary>
        ''' Sets all four values and the flag together, whereas the individual setters each set one
        ''' value plus the flag.
        ''' </summary>
        Public Sub SetStatusInformation(ByVal aDPLogic As DPLogic, ByVal aInvalidBit As Integer, ByVal aSimulationBit As Integer, ByVal aSubstituteValueBit As Integer)
            m_Logic = aDPLogic
            m_InvalidBit = aInvalidBit
            m_SimulationBit = aSimulationBit
            m_SubstituteValueBit = aSubstituteValueBit
            m_IsInitialized = True
        End Sub
    End Class
    ''' <summary>
    ''' Bit position and bit length of the channel in cyclic DP data. IsInitialized becomes true on
    ''' the first assignment to either value.
    ''' </summary>
    <ComVisible(False)> _
    Public Class DpAddressElement
        Private m_BitPosition As Integer
        Private m_BitLength As Integer
        Private m_IsInitialized As Boolean
        Property BitPosition() As Integer
            Get
                Return m_BitPosition
            End Get
            Set(ByVal Value As Integer)
                m_BitPosition = Value
                m_IsInitialized = True
            End Set
        End Property
        Property BitLength() As Integer
            Get
                Return m_BitLength
            End Get
            Set(ByVal Value As Integer)
                m_BitLength = Value
                m_IsInitialized = True
            End Set
        End Property
        Public ReadOnly Property IsInitialized() As Boolean
            Get
                Return m_IsInitialized
            End Get
        End Property
        Public Sub SetDpAddress(ByVal aBitPosition As Integer, ByVal aBitLength As Integer)
            m_BitPosition = aBitPosition
            m_BitLength = aBitLength
            m_IsInitialized = True
        End Sub
    End Class
    ''' <summary>
    ''' Acyclic DPV1 address. Each part is a Byte, so values are limited to 0 to 255.
    ''' </summary>
    <ComVisible(False)> _
   Public Class DpV1AddressElement
        Private m_Api As Byte
        Private m_Slot As Byte
        Private m_Index As Byte
        Private m_IsInitialized As Boolean
        Property Api() As Byte
            Get
                Return m_Api
            End Get
            Set(ByVal Value As Byte)
                m_Api = Value
                m_IsInitialized = True
            End Set
        End Property
        Property Slot() As Byte
            Get
                Return m_Slot
            End Get
            Set(ByVal Value As Byte)
                m_Slot = Value
                m_IsInitialized = True
            End Set
        End Property
        Property Index() As Byte
            Get
                Return m_Index
            End Get
            Set(ByVal Value As Byte)
                m_Index = Value
                m_IsInitialized = True
            End Set
        End Property
        Public ReadOnly Property IsInitialized() As Boolean
            Get
                Return m_IsInitialized
            End Get
        End Property
        Public Sub SetDpV1Address(ByVal aApi As Byte, ByVal aSlot As Byte, ByVal aIndex As Byte)
            m_Api = aApi
            m_Slot = aSlot
            m_Index = aIndex
            m_IsInitialized = True
        End Sub
    End Class
#End Region

End Class
End Namespace
