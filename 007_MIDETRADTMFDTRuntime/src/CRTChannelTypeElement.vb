' Holds a channel type's gateway bus category and version information and maps them to and from an
' XML form. The constructor takes the name and category from its arguments and the vendor,
' version, date and descriptor from the DTM data model. WriteToXML puts the name into the ChnName
' tag and the other values into form attributes. ReadFromXML reads them back from a node's
' gatewayBusCategory attribute and its fdt:VersionInformation child, keeping current values where
' optional attributes are absent. The property bag methods are empty overridables.
Imports System.Xml
Imports System.Runtime.InteropServices

<ComVisible(False)> _
Public Class CRTChannelTypeElement

#Region "Sub-types"

    ''' <summary>
    ''' Plain holder for the version fields; ChannelDate is a Date, and text read from XML becomes a
    ''' Date through Date.Parse.
    ''' </summary>
    <ComVisible(False)> _
    Public Class VersionInformationElement

        Private m_ChannelName As String
        Private m_ChannelVendor As String
        Private m_ChannelVersion As String
        Private m_ChannelDate As Date
        Private m_ChannelDescriptor As String

        Public Property ChannelName() As String
            Get
                Return m_ChannelName
            End Get
            Set(ByVal Value As String)
                m_ChannelName = Value
            End Set
        End Property

        Public Property ChannelVendor() As String
            Get
                Return m_ChannelVendor
            End Get
            Set(ByVal Value As String)
                m_ChannelVendor = Value
            End Set
        End Property

        Public Property ChannelVersion() As String
            Get
                Return m_ChannelVersion
            End Get
            Set(ByVal Value As String)
                m_ChannelVersion = Value
            End Set
        End Property

        Public Property ChannelDate() As Date
            Get
                Return m_ChannelDate
            End Get
            Set(ByVal Value As Date)
                m_ChannelDate = Value
            End Set
        End Property

        Public Property ChannelDescriptor() As String
            Get
                Return m_ChannelDescriptor
            End Get
            Set(ByVal Value As String)
                m_ChannelDescriptor = Value
            End Set
        End Property

    End Class

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Reads four data model entries by key. ToString throws if an entry is Nothing, and CDate
    ''' throws if the date entry cannot be converted.
    ''' </summary>
    Public Sub New(ByVal aRTDataModel As IRTDataModel, ByVal aChnTypeVersInfoChannelName As String, ByVal aChnTypeGatewayBusCategory As String)

        m_VersionInformation = New VersionInformationElement

        With m_VersionInformation
            .ChannelName = aChnTypeVersInfoChannelName
            .ChannelVendor = aRTDataModel(IRTDataModel.RTDtmPropertyKey.DtmVendor).ToString
            .ChannelVersion = aRTDataModel(IRTDataModel.RTDtmPropertyKey.DtmVersion).ToString
            .ChannelDate = CDate(aRTDataModel(IRTDataModel.RTDtmPropertyKey.DtmDate))
            .ChannelDescriptor = aRTDataModel(IRTDataModel.RTDtmPropertyKey.DtmDescriptor).ToString
        End With


        m_GatewayBusCategory = aChnTypeGatewayBusCategory
    End Sub

#End Region

#Region "Reading and Writing to XML form"

    ''' <summary>
    ''' ReadFromXML parses the date attribute with Date.Parse, so the text written for ChannelDate
    ''' must be in a form Date.Parse accepts.
    ''' </summary>
    Public Overridable Sub WriteToXML(ByVal aXMLHelpers As CRTXmlHelpers, ByRef aXmlString As String)
        With aXMLHelpers
            .ProcessXMLFormTagAttribute(aXmlString, "gatewayBusCategory", m_GatewayBusCategory)

            'ChnName
            .ReplaceXMLFormTag(aXmlString, "ChnName", m_VersionInformation.ChannelName, True)
            .ProcessXMLFormTagAttribute(aXmlString, "ChnVendor", m_VersionInformation.ChannelVendor)
            .ProcessXMLFormTagAttribute(aXmlString, "ChnVersion", m_VersionInformation.ChannelVersion)
            .ProcessXMLFormTagAttribute(aXmlString, "ChnDate", m_VersionInformation.ChannelDate)
            .ProcessXMLFormTagAttribute(aXmlString, "ChnDescriptor", m_VersionInformation.ChannelDescriptor)

        End With
    End Sub

    ''' <summary>
    ''' When the helper returns Nothing for an optional attribute, the current value stays, for
    ''' example the vendor set from the data model. The name is assigned whatever the helper
    ''' returns.
    ''' </summary>
    Public Overridable Sub ReadFromXML(ByVal aXMLHelpers As CRTXmlHelpers, ByVal aNode As XmlNode)

        With aXMLHelpers
            Dim nStringValueBuff As String = .ReadAttribute("gatewayBusCategory", aNode, Nothing, False)

            If nStringValueBuff IsNot Nothing Then
                GatewayBusCategory = nStringValueBuff
            End If

            Dim nVersionInfoNode As XmlNode = .SelectSingleNode(aNode, "fdt:VersionInformation", True, Nothing)

            VersionInformation.ChannelName = .ReadAttribute("name", nVersionInfoNode, Nothing, True)

            nStringValueBuff = .ReadAttribute("vendor", nVersionInfoNode, Nothing, False)
            If Not nStringValueBuff Is Nothing Then
                VersionInformation.ChannelVendor = nStringValueBuff
            End If

            nStringValueBuff = .ReadAttribute("version", nVersionInfoNode, Nothing, False)
            If Not nStringValueBuff Is Nothing Then
                VersionInformation.ChannelVersion = nStringValueBuff
            End If

            nStringValueBuff = .ReadAttribute("date", nVersionInfoNode, Nothing, False)
            If Not nStringValueBuff Is Nothing Then
                ' Date.Parse follows the current culture and throws FormatException on unreadable
                ' text; that exception is not an ApplicationException, so
                ' CRTChannelParameter.ReadXML passes it on to its caller.
                VersionInformation.ChannelDate = Date.Parse(nStringValueBuff)
            End If

            nStringValueBuff = .ReadAttribute("descriptor", nVersionInfoNode, Nothing, False)
            If Not nStringValueBuff Is Nothing Then
                VersionInformation.ChannelDescriptor = nStringValueBuff
            End If

        End With

    End Sub

#End Region

#Region "Reading and Writing to RuntimeDB"

    ''' <summary>
    ''' Empty: the channel type stores nothing in the property bag unless a subclass overrides these
    ''' methods.
    ''' </summary>
    Public Overridable Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aChannelAttrPrefix As String)

    End Sub

    Public Overridable Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aChannelAttrPrefix As String)

    End Sub

#End Region

#Region "Properties"

    'Version information
    Private m_VersionInformation As VersionInformationElement
    Public ReadOnly Property VersionInformation() As VersionInformationElement
        Get
            Return m_VersionInformation
        End Get
    End Property

    'Gateway Bus Category which the channel is created for

    Private m_GatewayBusCategory As String
    ''' <summary>
    ''' Set by the constructor; ReadFromXML overwrites it only when the gatewayBusCategory attribute
    ''' is present.
    ''' </summary>
    Public Property GatewayBusCategory() As String
        Get
            Return m_GatewayBusCategory
        End Get
        Set(ByVal Value As String)
            m_GatewayBusCategory = Value
        End Set
    End Property

#End Region

End Class
