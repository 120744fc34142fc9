' Represents one communication channel of the DTM. It exposes the channel's id, bus category, path
' and XML parameter document from a CRTChannelParameter, and it persists its active flag and
' parameters into a property bag. The channel reads its id from the parameter object, so that
' object must be passed to the constructor before any property or persistence call. Parameter
' writes go through the context's data model, which must be a CDtmDataModel: that model can refuse
' the write, and on success it refreshes its locks while the context's persist state becomes
' Dirty.
Option Explicit On
Option Strict On

Imports System.Drawing
Imports System
Imports System.Xml
Imports MIDETRA.DTM.FDT.Runtime

Imports MIDETRA.DTM.FDT.Description
Imports MIDETRA.DTM.FDT.Runtime.Impl
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.Global.Versions
Imports LANTAVIA.Libraries.VirtDatabase
Imports MIDETRA.DTM.FDT.Runtime.DE
Imports System.Runtime.InteropServices
Imports MIDETRA.DTM.Communication.Models.Setup.BusTypes
Imports MIDETRA.DTM.Models.Data
Imports MIDETRA.DTM.FDT.RDL
Imports MIDETRA.DTM.Models.Setup

<ComVisible(False)> _
Public Class CDtmChannel
    Implements IRTChannel, IRTPersist

    ''' <summary>
    ''' Prefix of every property-bag key of a channel: a channel with id Ch1 stores its flag under
    ''' _Channel.Ch1.Active and its parameters under the section _Channel.Ch1.
    ''' </summary>
    Protected Const ChannelPropbagPrefix As String = "_Channel."

#Region "Class member"
    ''' <summary>
    ''' Activation flag; it starts False and is restored and saved by ReadFromPropBag and
    ''' WriteToPropBag.
    ''' </summary>
    Private m_bActive As Boolean
    Private m_ChannelParameter As CRTChannelParameter
    ''' <summary>
    ''' Context shared with the data model; it supplies the system tag, the data model and the
    ''' persist state used by the methods below.
    ''' </summary>
    Private m_RtContext As CRTContext
#End Region

#Region "Properties"
    Public Property Active() As Boolean Implements IRTChannel.Active
        Get
            Return m_bActive
        End Get
        Set(ByVal Value As Boolean)
            m_bActive = Value
        End Set
    End Property


    Public ReadOnly Property ChannelId() As String Implements IRTChannel.ChannelId
        Get
            Return m_ChannelParameter.FDTChannelElement.Id
        End Get
    End Property

    Public ReadOnly Property BusCategory() As String Implements IRTChannel.BusCategory
        Get
            Return m_ChannelParameter.FDTChannelTypeElement.GatewayBusCategory
        End Get
    End Property

#End Region


#Region "Methods"
    ' This method will not move to IRTChannel but still to IRTContext
    Public Function Fdt100GetChannelParameters( _
        ByVal parameterPath As String, _
        ByVal protocolId As String) As String Implements IRTChannel.Fdt100GetChannelParameters
        ' The XML is built entirely from the stored channel parameter and the context.
        Return m_ChannelParameter.CreateXML(m_RtContext)
    End Function

    Public Function Fdt100GetChannelPath() As String Implements IRTChannel.Fdt100GetChannelPath
        ' The path is the context's system tag and the channel id joined by a slash, so tag T1 and
        ' channel Ch1 give T1/Ch1.
        Return m_RtContext.SystemTag + "/" + Me.m_ChannelParameter.FDTChannelElement.Id
    End Function

    Public Function Fdt100SetChannelParameters( _
        ByVal parameterPath As String, _
        ByVal protocolId As String, _
        ByVal XmlDocument As String) As Boolean Implements IRTChannel.Fdt100SetChannelParameters

        ' The cast requires the context's data model to be a CDtmDataModel; any other model type
        ' raises InvalidCastException here.
        Dim dataModel As CDtmDataModel = CType(m_RtContext.DataModel, CDtmDataModel)
        Dim bModified As Boolean = dataModel.IsCommunicationParameterModified()
        ' While the data model reports modified communication parameters, the new channel XML is
        ' refused without being parsed.
        If bModified Then Return False

        Dim ok As Boolean = m_ChannelParameter.ReadXML(XmlDocument, m_RtContext)
        If ok Then
            ' Only a successful parse refreshes the locks and marks the data Dirty, so a rejected
            ' document leaves the persist state as it was.
            dataModel.UpdateCommuncicationParameterLocks()
            m_RtContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.Dirty
        End If

        Return ok
    End Function
#End Region

#Region " IDtmChannel methods"
    Public Sub InitNew(ByVal aDtmInit As CRTDtmInit) Implements IRTPersist.InitNew
    End Sub

    Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.ReadFromPropBag
        ' The section key depends on ChannelId, so reading only finds the values if the id matches
        ' the one used when the bag was written; a missing Active key yields False.
        Dim sSection As String = ChannelPropbagPrefix + ChannelId

        ' Read values from property bag. 
        Active = CType(aPropBag.ReadProperty(sSection + ".Active", False), Boolean)

        ChannelParameter.ReadFromPropBag(aPropBag, sSection)
    End Sub

    Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.WriteToPropBag
        Dim sSection As String = ChannelPropbagPrefix + ChannelId

        ' Write current parameter value to property bag. 
        aPropBag.WriteProperty(sSection + ".Active", Active)

        ChannelParameter.WriteToPropBag(aPropBag, sSection)
    End Sub

#End Region

#Region "Methods"
    ''' <summary>
    ''' Neither argument is checked; a Nothing channel parameter makes ChannelId and both
    ''' persistence methods fail later.
    ''' </summary>
    Public Sub New( _
            ByVal aRtContext As CRTContext, _
            ByVal aChannelParameter As CRTChannelParameter)
        m_RtContext = aRtContext
        m_bActive = False ' By default not active
        m_ChannelParameter = aChannelParameter
    End Sub

    Public ReadOnly Property ChannelParameter() As CRTChannelParameter
        Get
            Return m_ChannelParameter
        End Get
    End Property
#End Region

End Class
