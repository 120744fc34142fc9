' Base for channel parameter objects that pair a channel type element with a channel element and
' move both to and from an XML form and a property bag. CreateXML loads the form named by the
' subclass's XmlFormName, then has the type element write first and the channel element second,
' giving it the type element. ReadXML parses the XML text and passes the FDTChannelType and
' FDTChannel nodes to the matching element. The two elements are set only by the constructor, so
' every read updates those same objects.
Imports System.Xml
Imports System.Runtime.InteropServices

<ComVisible(False)> _
Public MustInherit Class CRTChannelParameter

#Region "Constructor"

    ''' <summary>
    ''' Both element objects are kept as given and used by every later XML and property bag call.
    ''' </summary>
    Public Sub New(ByVal aFDTChannelTypeElement As CRTChannelTypeElement, ByVal aFDTChannelElement As CRTChannelElement)
        m_FDTChannelTypeElement = aFDTChannelTypeElement
        m_FDTChannelElement = aFDTChannelElement
    End Sub

#End Region

#Region "Reading and Writing to XML form"

    ''' <summary>
    ''' Returns the filled form text. If any step throws, it logs an error and returns an empty
    ''' string, because the result is only assigned after both elements have written.
    ''' </summary>
    Public Overridable Function CreateXML(ByVal aRtContext As CRTContext) As String

        Dim nReturnResult As String = String.Empty

        Try

            With aRtContext.XmlHelpers
                'Create the form
                Dim nXmlString As String = .GetInstanceXMLForm(XmlFormName, True, Nothing)
                '****************************************************************************************************************************
                'Write out channel type element
                m_FDTChannelTypeElement.WriteToXML(aRtContext.XmlHelpers, nXmlString)

                ' channel-related sub-elements
                m_FDTChannelElement.WriteToXML(aRtContext.XmlHelpers, nXmlString, m_FDTChannelTypeElement)

                nReturnResult = nXmlString

            End With

        Catch ex As Exception
            nReturnResult = String.Empty
            aRtContext.LogErrorMessage(Me.GetType.FullName & ": " & aRtContext.GetRuntimeDictionaryMessage("xml_create_error") & System.Environment.NewLine & System.Environment.NewLine & ex.Message)
        End Try

        Return nReturnResult

    End Function

    ''' <summary>
    ''' Returns True only after both nodes were read. Only ApplicationException is caught and
    ''' logged; exceptions of other types reach the caller.
    ''' </summary>
    Public Overridable Function ReadXML(ByVal aXmlString As String, ByVal aRtContext As CRTContext) As Boolean
        Dim nReturnValue As Boolean = False
        Try
            Dim nChannelNode As Xml.XmlNode
            With aRtContext.XmlHelpers
                Dim nXmlDoc As XmlDocument = .CreateDocFromXML(aXmlString, False)
                ' channel type element
                nChannelNode = .SelectSingleNode(nXmlDoc.DocumentElement, "FDTChannelType", True, Nothing)
                m_FDTChannelTypeElement.ReadFromXML(aRtContext.XmlHelpers, nChannelNode)

                'channel related elements
                nChannelNode = .SelectSingleNode(nXmlDoc.DocumentElement, "FDTChannel", True, Nothing)
                m_FDTChannelElement.ReadFromXML(aRtContext.XmlHelpers, nChannelNode)

                nReturnValue = True
            End With
        Catch ex As System.ApplicationException
            nReturnValue = False
            aRtContext.LogErrorMessage(Me.GetType.FullName & ": " & aRtContext.GetRuntimeDictionaryMessage("xml_read_error") & System.Environment.NewLine & System.Environment.NewLine & ex.Message)

        End Try
        Return nReturnValue
    End Function

#End Region

#Region "Reading and Writing to RuntimeDB"

    ''' <summary>
    ''' Both elements get the same prefix, channel element first; ReadFromPropBag keeps that same
    ''' order.
    ''' </summary>
    Public Overridable Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aChannelAttrPrefix As String)

        'Channel element
        m_FDTChannelElement.WriteToPropBag(aPropBag, aChannelAttrPrefix)
        'channel type
        m_FDTChannelTypeElement.WriteToPropBag(aPropBag, aChannelAttrPrefix)

    End Sub

    Public Overridable Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aChannelAttrPrefix As String)

        'Channel element
        m_FDTChannelElement.ReadFromPropBag(aPropBag, aChannelAttrPrefix)
        'channel type
        m_FDTChannelTypeElement.ReadFromPropBag(aPropBag, aChannelAttrPrefix)

    End Sub

#End Region

#Region "Properties"

    'FDT ChannelType Element 
    Private m_FDTChannelTypeElement As CRTChannelTypeElement
    Public ReadOnly Property FDTChannelTypeElement() As CRTChannelTypeElement
        Get
            Return m_FDTChannelTypeElement
        End Get
    End Property

    'FDT Channel Element
    Private m_FDTChannelElement As CRTChannelElement
    Public ReadOnly Property FDTChannelElement() As CRTChannelElement
        Get
            Return m_FDTChannelElement
        End Get
    End Property

    'XML form name

    Protected MustOverride ReadOnly Property XmlFormName() As String

#End Region

End Class
