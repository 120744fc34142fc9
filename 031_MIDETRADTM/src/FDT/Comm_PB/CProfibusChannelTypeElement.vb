' Extends the FDT channel type with a status-channel flag that is kept in memory and persisted as
' the statusChannel XML attribute. WriteToXML and ReadFromXML let the base class handle its own
' content first, then add or read this single attribute.
Option Strict On
Option Explicit On 
Imports System
Imports MIDETRA.DTM.FDT.Runtime
Imports System.Xml

Namespace FDT.Comm_PB
<Global.System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class CProfibusChannelTypeElement
    Inherits CRTChannelTypeElement
    Private m_StatusChannel As Boolean

    ''' <summary>
    ''' Without a status argument the channel type defaults to a non-status channel.
    ''' </summary>
    Public Sub New(ByVal aRTDataModel As MIDETRA.DTM.FDT.Runtime.IRTDataModel, ByVal aChnTypeVersInfoChannelName As String, ByVal aChnTypeGatewayBusCategory As String)
        MyBase.New(aRTDataModel, aChnTypeVersInfoChannelName, aChnTypeGatewayBusCategory.ToString)

        m_StatusChannel = False

    End Sub

    Public Sub New(ByVal aRTDataModel As MIDETRA.DTM.FDT.Runtime.IRTDataModel, ByVal aChnTypeVersInfoChannelName As String, ByVal aChnTypeGatewayBusCategory As String, ByVal aStatusChannel As Boolean)
        MyBase.New(aRTDataModel, aChnTypeVersInfoChannelName, aChnTypeGatewayBusCategory.ToString)

        m_StatusChannel = aStatusChannel

    End Sub

    Public Overrides Sub WriteToXML(ByVal aXMLHelpers As MIDETRA.DTM.FDT.Runtime.CRTXmlHelpers, ByRef aXmlString As String)
        MyBase.WriteToXML(aXMLHelpers, aXmlString)
        ' Runs after the base writes its tags, so the attribute is added to the form the base has
        ' already filled.
        aXMLHelpers.ProcessXMLFormTagAttribute(aXmlString, "statusChannel", StatusChannel)
    End Sub

    Public Overrides Sub ReadFromXML(ByVal aXMLHelpers As MIDETRA.DTM.FDT.Runtime.CRTXmlHelpers, ByVal aNode As System.Xml.XmlNode)
        MyBase.ReadFromXML(aXMLHelpers, aNode)

        ' A missing attribute leaves StatusChannel at its current value; text that CBool cannot
        ' convert throws InvalidCastException to the caller.
        Dim lStrStatusChannel As String = aXMLHelpers.ReadAttribute("statusChannel", aNode, Nothing, False)
        If (lStrStatusChannel IsNot Nothing) Then
            StatusChannel = CBool(lStrStatusChannel)
        End If
    End Sub

    Public Property StatusChannel() As Boolean
        Get
            Return m_StatusChannel
        End Get
        Set(ByVal value As Boolean)
            m_StatusChannel = value
        End Set
    End Property
End Class
End Namespace
