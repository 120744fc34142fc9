' Holds a DTM's runtime data, made of the root CDtmServer, the channel table and the protocol
' factory, and routes FDT data-model calls to them. Setup runs in order: a constructor, then
' Create to attach the server and an empty channel table, then CreateDataModel. CreateDataModel
' lets ReCreateFromInstanceData swap in a replacement model and calls Init on the result, which
' chooses the bus category, starts the server and builds its modules and channels. Most operations
' fetch the main sub-server through GetDataServer. Derived models add behaviour through the
' overridable hooks, whose base versions do nothing or accept everything.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Drawing
Imports System
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports MIDETRA.DTM.FDT.Runtime

Imports MIDETRA.DTM.FDT.Description
Imports MIDETRA.DTM.FDT.Runtime.Impl
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.Global.Versions
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.VirtDatabase
Imports MIDETRA.DTM.FDT.Runtime.DE
Imports System.Runtime.InteropServices
Imports MIDETRA.DTM.Communication.Models.Setup.BusTypes
Imports MIDETRA.DTM.Models.Data
Imports MIDETRA.DTM.FDT.RDL
Imports MIDETRA.DTM.Models.Setup

<ComVisible(False)> _
Public Class CDtmDataModel
    Implements IRTPersist, IRTDataModel

#Region "Class member"
    ''' <summary>
    ''' Shared context; besides being handed on, it supplies device info, the communicator, the
    ''' tracer, the language and the translator slot.
    ''' </summary>
    Private m_RtContext As CRTContext
    ''' <summary>
    ''' Starts as CleanState and changes only through DataSetState.
    ''' </summary>
    Private m_DataSetState As CRTDtmDataState.RTDtmDataSetState


    ''' <summary>
    ''' Channel table created empty by Create. Its values must be IRTChannel objects for
    ''' CDtmChannelList, and the copy constructor shares the same instance.
    ''' </summary>
    Private m_Channels As System.Collections.Hashtable
    ''' <summary>
    ''' Root server; every lookup goes through GetDataServer, which asks it for a sub-server by id.
    ''' </summary>
    Private m_DataServer As CDtmServer


    ''' <summary>
    ''' Holds the active bus category that ActiveBusCategory reads and writes; each constructor sets
    ''' it.
    ''' </summary>
    Private m_ProtocolFactory As CDtmProtocolFactory
#End Region


#Region "Events"
    ''' <summary>
    ''' Raised by CreateDataModel when ReCreateFromInstanceData returns another instance, before
    ''' that instance's Init runs, so handlers receive a model that has not started yet.
    ''' </summary>
    Public Event DataModelRecreated(ByVal aNewModel As CDtmDataModel)

#End Region


    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' Initializes a new CDtmDataModel
    ''' </summary>
    ''' <param name="aDtmInit">Parameters for initializing the data model.</param>
    ''' <remarks>Not used so far, see InitNew interface.</remarks>
    ''' <history>
    ''' </history>
    ''' ----------------------------------------------------------------------
    Public Overridable Sub InitNew(ByVal aDtmInit As CRTDtmInit) Implements IRTPersist.InitNew
    End Sub

    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' Reads the data model from the aPropBag property bag
    ''' </summary>
    ''' <param name="aPropBag">PropertyBag containing the data model data</param>
    ''' <remarks>PropertyBag section name actually is FDTGroup! CDtmBfccDM</remarks>
    ''' <history>
    ''' </history>
    ''' ----------------------------------------------------------------------
    Public Overridable Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.ReadFromPropBag
        ' Without an attached server nothing is read. When a server exists, Create or the copy
        ' constructor has also set the channel table that GetChannelList needs.
        Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
        If (dataServer Is Nothing) Then Return

        Dim channels As CDtmChannelList = CType(GetChannelList(), CDtmChannelList)
        ' Channels are restored before the server's parameters; WriteToPropBag follows the same
        ' order.
        channels.ReadFromPropBag(aPropBag)


        dataServer.ReadFromPropBag(aPropBag)
    End Sub

    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' Writes the data model to the aPropBag property bag
    ''' </summary>
    ''' <param name="aPropBag">PropertyBag used to save the data model.</param>
    ''' <remarks>PropertyBag section name actually is FDTGroup! CDtmBfccDM</remarks>
    ''' <history>
    ''' </history>
    ''' ----------------------------------------------------------------------
    Public Overridable Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.WriteToPropBag
        Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
        If (dataServer Is Nothing) Then Return

        Dim channels As CDtmChannelList = CType(GetChannelList(), CDtmChannelList)
        channels.WriteToPropBag(aPropBag)


        dataServer.WriteToPropBag(aPropBag)
    End Sub

#Region "IDtmDataModel object properties"
    Public Property ActiveBusCategory() As String Implements IRTDataModel.ActiveBusCategory
        Get
            Return ProtocolFactory.ActiveBusCategory
        End Get
        Set(ByVal Value As String)
            ' Setting the current value again does nothing, even while communication is set.
            If Not Value = ProtocolFactory.ActiveBusCategory Then
                ' The category cannot change once the communicator holds a protocol object.
                If Not m_RtContext.Communicator.CommProtocolObject Is Nothing Then
                    Throw New InvalidOperationException("Cannot change active bus category while communication is set.")
                End If

                Dim aBusCategories() As String = m_RtContext.DtmDeviceInfo.BusCategories

                If Not aBusCategories Is Nothing Then
                    ' Check if there is such bus type
                    For Each aBusCategory As String In aBusCategories
                        ' The new value is stored as passed only when it matches one of the
                        ' device's bus categories; a missing list or no match leads to the
                        ' exception below.
                        If CRTContext.GuidStringsMatch(aBusCategory, Value) Then
                            ProtocolFactory.ActiveBusCategory = Value
                            Return
                        End If
                    Next
                End If

                Throw New InvalidOperationException(String.Format("Unsupported bus category '{0}' rejected.", Value))
            End If
        End Set
    End Property


#End Region
    Public Sub CreateDataModel(ByVal aDtmInit As CRTDtmInit) Implements IRTDataModel.CreateDataModel
        Trace.WriteLine(String.Format("CreateDataModel called for device/subdevice {0}/{1} and version {2}.", aDtmInit.DeviceTypeId, aDtmInit.SubDeviceType, aDtmInit.DeviceVersion))

        ' If data model is instance data replace static data model
        Dim aResultingDataModel As CDtmDataModel = ReCreateFromInstanceData(aDtmInit)

        ' The base ReCreateFromInstanceData returns Me, so no event is raised. An override may
        ' return a different model, which then receives Init instead of this one.
        If Not aResultingDataModel Is Me Then
            ' The data mode has been re-created.
            RaiseEvent DataModelRecreated(aResultingDataModel)
        End If

        aResultingDataModel.Init(aDtmInit)
    End Sub

#Region "IDtmDataModel object methods"
    Public Overridable Property DeviceData(ByVal aKey As IRTDataModel.RTDeviceDataKey) As Object Implements IRTDataModel.DeviceData
        Get
            Dim sParamName As String = DeviceDataKeyToParamName(aKey)
            ' Keys without a parameter name read as Nothing. This includes BMCP when the device
            ' lists bus categories but none matches the one DeviceDataKeyToParamName checks.
            If sParamName.Length = 0 Then Return Nothing

            Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
            Dim aParameter As IRTParameter = dataServer.GetParameter(sParamName)

            If aParameter Is Nothing Then Return Nothing

            Return aParameter.Value
        End Get
        Set(ByVal Value As Object)
            Dim sParamName As String = DeviceDataKeyToParamName(aKey)
            If sParamName.Length = 0 Then Return

            Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
            Dim aParameter As IRTParameter = dataServer.GetParameter(sParamName)

            If aParameter Is Nothing Then Return

            ' BMCP writes go through UpdateBMCPFromFrame as text, and a False result throws; other
            ' keys assign the value directly.
            If aKey = IRTDataModel.RTDeviceDataKey.BMCP Then
                If Not UpdateBMCPFromFrame(aParameter, Value.ToString()) Then
                    Throw New ApplicationException(String.Format("BMCP '{0}' is rejected.", Value.ToString()))
                End If
            Else
                aParameter.Value = Value
            End If
        End Set
    End Property

    Public ReadOnly Property DtmProperty(ByVal aKey As IRTDataModel.RTDtmPropertyKey) As Object Implements IRTDataModel.DtmProperty
        Get
            ' Attributes come from the assembly that defines the type of the context's DTM
            ' interface object, which can differ from this class's assembly.
            Dim thisAsmb As System.Reflection.Assembly = Me.m_RtContext.DtmInterface.GetType().Assembly

            Select Case aKey
                Case IRTDataModel.RTDtmPropertyKey.BuildDate
                    Dim uri As System.Uri = New System.Uri(thisAsmb.CodeBase)
                    ' BuildDate is the last write time of that assembly file with the time of day
                    ' dropped.
                    Return System.IO.File.GetLastWriteTime(uri.LocalPath).Date

                Case IRTDataModel.RTDtmPropertyKey.Description
                    ' Description, Name and Vendor read assembly-level attributes, and each
                    ' expects its attribute to be declared on that assembly.
                    Return CType(System.Attribute.GetCustomAttribute(thisAsmb, _
                        GetType(System.Reflection.AssemblyDescriptionAttribute)), System.Reflection.AssemblyDescriptionAttribute).Description

                Case IRTDataModel.RTDtmPropertyKey.Name
                    Return CType(System.Attribute.GetCustomAttribute(thisAsmb, _
                        GetType(System.Reflection.AssemblyTitleAttribute)), System.Reflection.AssemblyTitleAttribute).Title

                Case IRTDataModel.RTDtmPropertyKey.Vendor
                    Return CType(System.Attribute.GetCustomAttribute(thisAsmb, _
                        GetType(System.Reflection.AssemblyCompanyAttribute)), System.Reflection.AssemblyCompanyAttribute).Company

                Case IRTDataModel.RTDtmPropertyKey.Version
                    ' Version is the assembly version as text, in the form 1.2.3.4.
                    Return thisAsmb.GetName().Version.ToString

                Case Else
                    Return Nothing

            End Select
        End Get
    End Property


    Public Function TriggerUpDownload(ByVal aInvokeId As String, ByVal aParameterPath As String, ByVal abDownload As Boolean) As Boolean Implements IRTDataModel.TriggerUpDownload
        Dim aDataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
        ' Returns False when no server is attached; otherwise the main server's result is passed
        ' through. CancelUpDownload follows the same pattern.
        If aDataServer Is Nothing Then Return False

        Return aDataServer.TriggerUpDownload(aInvokeId, aParameterPath, abDownload)
    End Function

    Public Function CancelUpDownload(ByVal aInvokeId As String) As Boolean Implements IRTDataModel.CancelUpDownload
        Dim aDataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
        If aDataServer Is Nothing Then Return False

        Return aDataServer.CancelUpDownload(aInvokeId)
    End Function


    Public Function TriggerReadWrite(ByVal aInvokeId As String, ByVal aParameterList As IRTParameterList, ByVal abWrite As Boolean, ByVal aAuditTrailText As String, ByVal aCallback As IRTProgress) As Boolean Implements IRTDataModel.TriggerReadWrite
        ' Read/write uses the server stored in the list, so a list built for a dataset acts on
        ' that dataset's sub-server. A list of any other IRTParameterList type gets False.
        If TypeOf aParameterList Is CDtmParameterList Then
            Dim aCDtmParameterList As CDtmParameterList = DirectCast(aParameterList, CDtmParameterList)
            Return aCDtmParameterList.DtmServer.TriggerReadWrite(aInvokeId, aCDtmParameterList.ParameterNames, abWrite, aAuditTrailText, aCallback)
        End If

        Return False
    End Function

    Public Function CancelReadWrite(ByVal aInvokeId As String, ByVal aParameterList As IRTParameterList) As Boolean Implements IRTDataModel.CancelReadWrite
        ' Cancels by invoke id on the list's own server.
        If TypeOf aParameterList Is CDtmParameterList Then
            Dim aCDtmParameterList As CDtmParameterList = DirectCast(aParameterList, CDtmParameterList)
            Return aCDtmParameterList.DtmServer.CancelReadWrite(aInvokeId)
        End If

        Return False
    End Function

    Public Function ReadDeviceStatus(ByVal aInvokeId As String, ByVal aParameterList As IRTParameterList, ByVal aCallback As IRTProgress) As Boolean Implements IRTDataModel.ReadDeviceStatus

        If TypeOf aParameterList Is CDtmParameterList Then
            Dim aCDtmParameterList As CDtmParameterList = DirectCast(aParameterList, CDtmParameterList)
            Return aCDtmParameterList.DtmServer.ReadDeviceStatus(aInvokeId, aCallback)
        End If

        Return False
    End Function

    Public Function GetParameterList(ByVal aParameterPath As String, Optional ByVal aFunctionCall As CRTFunctionCall = Nothing) As IRTParameterList Implements IRTDataModel.GetParameterList
        ' Realtime DM doesn't care about function calls. Therefore, instead of outsourcing code
        ' into other functions it runs through the function body here.

        Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
        ' Lists here bind to the main sub-server; the Guid overloads bind to the sub-server of a
        ' dataset created by CreateDataset.
        Return New CDtmParameterList(aParameterPath, dataServer)
    End Function

    Public Function GetParameterList(ByVal aParameterPath As String, ByVal aDatasetId As Guid) As IRTParameterList Implements IRTDataModel.GetParameterList
        Return New CDtmParameterList(aParameterPath, GetDataServer(aDatasetId))
    End Function

    Public Function GetParameterList(ByVal aParameterNames As String()) As IRTParameterList Implements IRTDataModel.GetParameterList
        Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
        Return New CDtmParameterList(aParameterNames, dataServer)
    End Function

    Public Function GetParameterList(ByVal aParameterNames As String(), ByVal aDatasetId As Guid) As IRTParameterList Implements IRTDataModel.GetParameterList
        Return New CDtmParameterList(aParameterNames, GetDataServer(aDatasetId))
    End Function

    Public Function CreateDataset(Optional ByVal aParameterPath As String = "") As Guid Implements IRTDataModel.CreateDataset
        Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
        ' Starts a sub-server with a new, empty condition set and returns the Guid that the Guid
        ' overloads of GetParameterList accept.
        Return dataServer.StartSubServer(New CSelectConditionSet)
    End Function


    ''' <summary>
    ''' Returns list of channels.
    ''' </summary>
    Public Function GetChannelList() As IRTChannelList Implements IRTDataModel.GetChannelList
        ' Each call wraps the current table in a new list. Its First/NextOf position is therefore
        ' not shared between callers, and the snapshot does not see channels added later.
        Return New CDtmChannelList(m_Channels)
    End Function

    ''' <summary>
    ''' Returns a collection of all parameters.
    ''' </summary>
    Public ReadOnly Property Parameters() As System.Collections.ArrayList
        Get
            Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
            ' Requires an attached server; the list is whatever the main sub-server returns.
            Dim aParameters As ArrayList = dataServer.GetParameters()

            Return aParameters
        End Get
    End Property

    ''' <summary>
    ''' Sets or returns state of the data set.
    ''' </summary>
    Public Property DataSetState() As CRTDtmDataState.RTDtmDataSetState Implements IRTDataModel.DataSetState
        Get
            Return m_DataSetState
        End Get
        Set(ByVal Value As CRTDtmDataState.RTDtmDataSetState)
            If Value <> m_DataSetState Then
                m_DataSetState = Value
            End If
        End Set
    End Property

#End Region

    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' Initializes a DtmDataModel for read access only
    ''' </summary>
    ''' <param name="aRtContext">CRTContext definition</param>
    ''' <remarks>For read access no tag collection is necessary!</remarks>
    ''' <history>
    ''' </history>
    ''' ----------------------------------------------------------------------
    Public Sub New(ByVal aRtContext As CRTContext)
        ' The channel table and server stay Nothing until Create runs.
        m_RtContext = aRtContext
        m_DataSetState = CRTDtmDataState.RTDtmDataSetState.CleanState

        ' Set default behaviour. 
        m_ProtocolFactory = New CDtmDefaultProtocolFactory()
    End Sub

    Public Sub New(ByVal aRtContext As CRTContext, ByVal aProtocolFactory As CDtmProtocolFactory)
        m_RtContext = aRtContext
        m_DataSetState = CRTDtmDataState.RTDtmDataSetState.CleanState

        ' Set given behaviour. 
        m_ProtocolFactory = aProtocolFactory
    End Sub


    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' Initializes a DtmDataModel for read access only
    ''' </summary>
    ''' <param name="aDataModel">Reference to the data model this class is a replacement of.</param>
    ''' <remarks>For read access no tag collection is necessary!</remarks>
    ''' <history>
    ''' </history>
    ''' ----------------------------------------------------------------------
    Public Sub New(ByVal aDataModel As CDtmDataModel)
        ' The channel table, server and factory are shared with the source model, not copied, so
        ' both models see the same channels and server state.
        m_RtContext = aDataModel.m_RtContext
        m_DataSetState = aDataModel.m_DataSetState

        m_Channels = aDataModel.m_Channels
        m_DataServer = aDataModel.m_DataServer

        ' Set given behaviour. 
        m_ProtocolFactory = aDataModel.m_ProtocolFactory
    End Sub

    Protected Sub Init(ByVal aDtmInit As CRTDtmInit)

        ' Specify as active bus type the first supported bus. 
        ' (Needs to be done here rather than CDtmDataModel::Create
        ' because primary parameter access in this method must know which bus type is active.)
        Try
            ' Set directly on the factory, bypassing the checks in ActiveBusCategory. An empty or
            ' missing category list is only traced, and initialization continues.
            ProtocolFactory.ActiveBusCategory = aDtmInit.BusCategories(0).ToString()
        Catch e As Exception
            m_RtContext.Tracer.ReportException(e, MethodBase.GetCurrentMethod())
        End Try

        ' Requires Create to have attached a server; a False startup aborts with an exception.
        If m_DataServer.Startup(aDtmInit) = True Then

            m_DataServer.SetLanguage(m_RtContext.CurrentLanguageId)

            ' The communication module maps the parameters to the commands of the device.
            If Not m_DataServer.CreateCommunicationModule() Then
                ' A missing communication module is only reported, and initialization continues.
                m_RtContext.Tracer.ReportMessage("No communication module has been created.", ITracer.RTSeverity.Info)
            End If

            If m_DataServer.CreateChannelModule() Then
                ' Channels are built only when the server created a channel module. The base
                ' CreateChannels adds none, so in that case the message reports 0.
                CreateChannels()
                m_RtContext.Tracer.ReportMessage(String.Format("{0} channels created.", Me.Channels.Count), ITracer.RTSeverity.Info)
            Else
                m_RtContext.Tracer.ReportMessage("No channels have been created.", ITracer.RTSeverity.Info)
            End If
        Else
            ' No database has been found?
            Throw New Exception("Could not create data model! Perhaps XML data base is missing.")
        End If
    End Sub

#Region "Abstract methods"
    Protected Overridable Function DeviceDataKeyToParamName(ByVal aKey As IRTDataModel.RTDeviceDataKey) As String
        ' Maps a key to a main-section parameter name. An empty result means the key is
        ' unsupported: DeviceData then reads Nothing and ignores writes.
        Select Case aKey
            Case IRTDataModel.RTDeviceDataKey.DeviceAddress
                Return "_MAIN.DEVICE_ADDRESS"

            Case IRTDataModel.RTDeviceDataKey.DeviceTag
                Return "_MAIN.DEVICE_TAG"

            Case IRTDataModel.RTDeviceDataKey.ApuKey
                Return "_MAIN.API"

            Case IRTDataModel.RTDeviceDataKey.BMCP
                Dim sParamName As String = "_MAIN.BMCP"

                If Not m_RtContext.DtmDeviceInfo Is Nothing Then
                    Dim aBusCategories() As String = m_RtContext.DtmDeviceInfo.BusCategories

                    If Not aBusCategories Is Nothing Then
                        ' Check if the BfccM bus type is supported
                        sParamName = String.Empty
                        For i As Int32 = 0 To aBusCategories.Length - 1
                            ' With bus categories listed, BMCP maps only when one of them matches
                            ' this fixed category id; without device info or a category list, the
                            ' name is kept.
                            If CRTContext.GuidStringsMatch(aBusCategories(i), "036D1499-387B-11D4-86E1-00E0987270B9") Then
                                Return "_MAIN.BMCP"
                            End If
                        Next
                    End If
                End If

                Return sParamName

            Case IRTDataModel.RTDeviceDataKey.FDT_DeviceStatus
                Return "_MAIN.FDT_DEVICE_STATUS"

            Case Else
                Return String.Empty

        End Select
    End Function

    Protected Overridable Function ReCreateFromInstanceData(ByVal aDtmInit As CRTDtmInit) As CDtmDataModel
        ' The base version returns Me, which means no replacement.
        Return Me
    End Function

#End Region

    Public Overridable Function Create(ByVal aServer As CDtmServer) As Boolean
        ' Replaces any previous channel table with an empty one and always reports True.
        m_Channels = New System.Collections.Hashtable
        m_DataServer = aServer

        m_DataServer.SetLanguage(Me.RTContext.CurrentLanguageId)
        ' The translator is installed on the shared context, so it serves every user of that
        ' context.
        m_RtContext.Translator = New CDtmTranslator(m_DataServer)

        Return True
    End Function

    Public Sub Clear()
        ' Shuts the server down but keeps the references, so later calls still reach the stopped
        ' server.
        If Not m_DataServer Is Nothing Then
            m_DataServer.Shutdown()
        End If
    End Sub


#Region "Legacy methods"

    Public Sub SetLanguage(ByVal anLCID As Integer)
        Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
        ' Ignored when no server is attached, unlike Create, which expects one.
        If Not dataServer Is Nothing Then dataServer.SetLanguage(anLCID)
    End Sub


    Public Function GetDictonaryText(ByVal astrKey As String) As String
        Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
        ' The text comes from the main sub-server's DtmMirror, so a server must be attached.
        Dim translator As CDtmMirror = dataServer.DtmMirror
        Return translator.GetDictonaryText(astrKey)
    End Function

#End Region

#Region "Public Properties"
    Public ReadOnly Property RTContext() As CRTContext
        Get
            Return m_RtContext
        End Get
    End Property


    Public ReadOnly Property Channels() As System.Collections.Hashtable
        Get
            Return m_Channels
        End Get
    End Property

    Public Function GetDataServer(ByVal aServerId As Guid) As CDtmServer
        If m_DataServer Is Nothing Then Return Nothing
        ' Returns Nothing before Create; otherwise it returns the sub-server for the id, and
        ' CProcessTransServer.MainServerId gives the main one.
        Return CType(m_DataServer.GetSubServer(aServerId), CDtmServer)
    End Function


    Public Property ProtocolFactory() As CDtmProtocolFactory
        Get
            Return m_ProtocolFactory
        End Get
        Set(ByVal aProtocolFactory As CDtmProtocolFactory)
            ' Replacing the factory also changes what ActiveBusCategory returns, because the
            ' getter reads the value from the factory.
            m_ProtocolFactory = aProtocolFactory
        End Set
    End Property

#End Region


#Region "Protected Methods"

    ''' <summary>
    ''' Called from Init after the channel module exists; whatever an override adds to Channels is
    ''' what GetChannelList and persistence go through.
    ''' </summary>
    Protected Overridable Sub CreateChannels()
    End Sub

    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' Updates BMCP to represent the current active communication parameters.
    ''' </summary>
    ''' <remarks>By default nothing is done.</remarks>
    ''' <history>
    ''' </history>
    ''' ----------------------------------------------------------------------
    Protected Overridable Sub UpdateBMCPFromParameters()
    End Sub

    Protected Overridable Sub UpdateParametersfromBMCP()
    End Sub

    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' Updates the BMCP parameter and optionally the proper protocol &amp; channel to a framed DCP request.
    ''' </summary>
    ''' <param name="aBmcpPar">BMCP parameter</param>
    ''' <param name="aNewValue">DCP request as base64 string.</param>
    ''' <returns>Returns true if DCP is accepted.</returns>
    ''' <remarks>By default BMCP is set. Derived DTMs should override this function and
    ''' analyze the DCP request content.
    ''' </remarks>
    ''' <history>
    ''' </history>
    ''' ----------------------------------------------------------------------
    Protected Overridable Function UpdateBMCPFromFrame(ByVal aBmcpPar As IRTParameter, ByVal aNewValue As String) As Boolean
        ' Accepts any text without checking it.
        aBmcpPar.Value = aNewValue

        Return True
    End Function

    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' Configures I/O channels from BMCP communication parameter.
    ''' </summary>
    ''' <remarks>Default implementation does nothing. Overriding classes must override 
    ''' this method.</remarks>
    ''' <history>
    ''' </history>
    ''' ----------------------------------------------------------------------
    Protected Overridable Sub ConfigureChannelsFromBMCP()
    End Sub

    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' Returns true if any communication parameter has been modified.
    ''' </summary>
    ''' <remarks>Default implementation assumes, no communication parameter has 
    ''' been changed.</remarks>
    ''' <history>
    ''' </history>
    ''' ----------------------------------------------------------------------
    Public Overridable Function IsCommunicationParameterModified() As Boolean
        ' Because this returns False, CDtmChannel.Fdt100SetChannelParameters is never refused by
        ' this check.
        Return False
    End Function

    ''' <summary>
    ''' Called by CDtmChannel after a successful channel parameter write; it does nothing in this
    ''' class.
    ''' </summary>
    Public Overridable Sub UpdateCommuncicationParameterLocks()
    End Sub

#End Region


End Class
