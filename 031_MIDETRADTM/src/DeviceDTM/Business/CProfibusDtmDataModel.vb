Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.Model.ChannelModel.Profibus
Imports MIDETRA.DTM.FDT.Comm_PB
Imports MIDETRA.DTM.Model.CommunicationModel.Profibus

Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.DataServer
Imports MIDETRA.DTM.Model.ChannelModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports RENLENIX.Comm_PB.BMCP


Namespace DeviceDTM.Business
    ''' <summary> Specialised implementation of a Datamodel Object for Profibus </summary>
    <System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Class CProfibusDtmDataModel
        Inherits CDtmDataModel

#Region "new member vars for constraint handling"
        ' container for fast access to internal parameter values (referred by address)
        Private m_ParamValues As New Hashtable
        Private m_BMCPParamAddress As String = ""
#End Region

        ''' <summary> Basic Constructor </summary>
        Public Sub New(ByVal aRtContext As CRTContext)
            ' Without an explicit factory a new Profibus protocol factory is used.
            MyBase.New(aRtContext, New CProfibusProtocolFactory())
        End Sub

        ''' <summary> Basic Constructor for DTM objects without associated DTMView (i.e. plugin devices) </summary>
        Public Sub New(ByVal aRtContext As CRTContext, ByVal aProtocolFactory As CProfibusProtocolFactory)
            MyBase.New(aRtContext, aProtocolFactory)
        End Sub

        ''' <summary> Copy constructor </summary>
        Public Sub New(ByVal aDataModel As CDtmDataModel)
            MyBase.new(aDataModel)
        End Sub

        ''' <summary>
        ''' Adds the parameter item with the given address to the dynamic dependency buffer, if not already there.
        ''' </summary>
        ''' <param name="aParameter">address of dynamic dependent parameter</param>
        ''' <remarks>Beside adding the dependency to the buffer the OnResolveDepend() delegate
        ''' is installed for the paramter.</remarks>
        Protected Sub AddDynamicDependency(ByVal aParameter As CParameter)
            If Not aParameter Is Nothing Then
                ' SyncLock is reentrant for the same thread. InitDependencyBuffer already holds
                ' this lock when it calls in here, and that does not deadlock.
                SyncLock (m_ParamValues)
                    aParameter.OnResolveDepend = New CParameter.OnResolveDependDelegate(AddressOf OnResolveDepend)
                    ' Hashtable.Add throws on a key that is already present, so an address that
                    ' is already registered is skipped. InitDependencyBuffer clears the
                    ' buffer before registering again. Assigning OnResolveDepend replaces any
                    ' delegate the parameter already had.
                    If Not m_ParamValues.ContainsKey(aParameter.Address) Then m_ParamValues.Add(aParameter.Address, aParameter.Value.ToString())
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Initializes the dynamic dependency buffer with the values of the associated parameters of all dynamic depending parameters
        ''' </summary>
        ''' <remarks>Every profibus module defines its associtated parameter.
        ''' The changing value of this asociated parameter leads to a new value of the 
        ''' BMCP paramter.
        ''' The channels addresses are defined by the BMCP parameter only.</remarks>
        Protected Sub InitDependencyBuffer()

            SyncLock (m_ParamValues)
                m_ParamValues.Clear()
                Dim serv As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
                Dim aChannelModule As CChannelModule = serv.ChannelModule
                ' With no channel database or no known BMCP address, the buffer stays empty and
                ' OnResolveDepend never triggers any synchronisation.
                If (Not aChannelModule Is Nothing) AndAlso (m_BMCPParamAddress <> "") Then
                    AddDynamicDependency(serv.GetParameter(m_BMCPParamAddress))
                    For Each aEntry As CProfibusModuleDefault In aChannelModule.CfgDataDefaults.Values
                        ' GetParameter may yield Nothing for an unknown address, and
                        ' AddDynamicDependency skips Nothing.
                        AddDynamicDependency(serv.GetParameter(aEntry.AssocParameter))
                    Next
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Updates the given parameter in the dynamic dependency buffer with a new value, if not already done
        ''' </summary>
        ''' <param name="aParameter">parameter to update in dynamic dependency buffer</param>
        ''' <remarks>Only an already existing dynamic dependency parameter can be renewed. If the parameter is not yet 
        ''' buffered the function returns. Use AddDynamicDependency for this purpose.Resetting of the dependency buffer
        ''' (i.e. update all BMCP dependent parameter) should be called by the OnDefaultChange delegate.</remarks>
        Protected Sub RefreshDynamicDependencyBuffer(ByVal aParameter As CParameter)

            SyncLock (m_ParamValues)
                ' Refresh only overwrites entries that already exist and never adds one. A
                ' parameter missing from the buffer stays untracked.
                Dim actValue As String = CType(m_ParamValues.Item(aParameter.Address), String)
                If Not actValue Is Nothing Then
                    Dim newValue As String = aParameter.Value.ToString()
                    If actValue <> newValue Then
                        m_ParamValues.Item(aParameter.Address) = newValue
                    End If
                End If
            End SyncLock
        End Sub


        ''' <summary>
        ''' Updates Parameter Values in dynamic Dependency Buffer and calls the OnDefaultChange function
        ''' </summary>
        ''' <param name="aParameter">new value to be updated</param>
        ''' <remarks>This function is called as OnResolveDepend delegate of the CParameter class.
        ''' It recognises parameter which value are buffered and changes.
        ''' Only those parameters are buffered which are a default parameter value of a dynamic dependant
        ''' parameter or parameter itself (BMCP parameter).</remarks>
        Protected Sub OnResolveDepend(ByVal aParameter As CParameter)
            SyncLock (m_ParamValues)
                ' Hashtable.Item returns Nothing for an unknown key, so parameters that were never
                ' registered are ignored here.
                Dim actValue As String = CType(m_ParamValues.Item(aParameter.Address), String)
                If Not actValue Is Nothing Then
                    Dim newValue As String = aParameter.Value.ToString()
                    If actValue <> newValue Then
                        ' The buffer takes the new value before either update runs. The update
                        ' methods refresh the buffer for every parameter they write, so a later
                        ' call for those values stops at the comparison above instead of bouncing
                        ' between the BMCP and the module parameters.
                        m_ParamValues.Item(aParameter.Address) = newValue
                        ' A change of the BMCP string is pushed out to the module parameters. A
                        ' change of any module parameter is folded back into the BMCP string.
                        If aParameter.Address = m_BMCPParamAddress Then
                            UpdateParametersfromBMCP()
                        Else
                            UpdateBMCPFromParameters()
                        End If
                    End If
                End If
            End SyncLock
        End Sub

        ''' <summary>Translates a given description of a module type into its key</summary>
        ''' <param name="aModuleTypeDescr">module type description</param>
        ''' <returns>associated module type key</returns>
        ''' <remarks>Uses TypeD datafield from the matching CProfibusModuleCode instance from the channel database.
        ''' Returns an empty string if the given description can not be mapped to a number key, uses an empty KeyString if a key is not found in 
        ''' back-mapping.</remarks>
        Protected Function GetModuleTypeIdFromModuleTypeDescr(ByVal aModuleTypeDescr As String) As String
            Dim serv As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
            Dim aChannelModule As CChannelModule = serv.ChannelModule
            If Not aChannelModule Is Nothing Then
                For Each aEntry As CProfibusModuleCode In aChannelModule.CfgDataCodes.Values
                    ' The comparison is case-sensitive, and the first matching code wins. An empty
                    ' result means no channel database or no match.
                    If String.Compare(aEntry.TypeD, aModuleTypeDescr) = 0 Then
                        Return aEntry.ID
                    End If
                Next
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Returns CSlaveBmcp Object for a given BMCP String
        ''' </summary>
        ''' <param name="aBMCPString">string to initialize the BMCP object</param>
        ''' <returns>new BMCP object</returns>
        ''' <remarks>If the given string is empty or has an invalid length returns the BMCP of the
        ''' entry specified with DefaultModules within the channel database.
        ''' Otherwise initializes the Slave BMCP with the given string.</remarks>
        Protected Function GetBMCPObjectFromModule(ByVal aBMCPString As String) As CSlaveBMCP
            ' Static keeps this array across calls instead of rebuilding it each time.
            Static mandCodes As String() = {"SI_Flag", "Slave_Type", "Max_Diag_Data_Len", "Max_Alarm_Len", "Max_Channel_Data_Len", "Diag_Update_Delay", "Alarm_Mode", "Add_SI_Flag", "C1_Timeout", "Prm_Data_Station_Status", _
                "Prm_Data_WD_Fact_1", "Prm_Data_WD_Fact_2", "Prm_Data_Min_Tsdr", "Prm_Data_Ident_Number", "Prm_Data_Group_Ident", "Prm_Data_DPV1_Status_1", "Prm_Data_DPV1_Status_2", "Prm_Data_DPV1_Status_3"}
            Dim slvBmcp As New CSlaveBMCP(False)
            Dim serv As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
            Dim aChannelModule As CChannelModule = serv.ChannelModule
            If (Not aChannelModule Is Nothing) Then
                For Each aEntry As CProfibusModuleCode In aChannelModule.CfgDataCodes.Values
                    ' Module types are registered on the object before any string or default is
                    ' applied. The ModuleTypeExists check below runs against these registrations.
                    If Not slvBmcp.AddModuleType(aEntry.ID, aEntry.HexCode, aEntry.TypeD) Then
                        RTContext.Tracer.ReportMessage(String.Format("Cannot add BMCP data code of entry {0}", aEntry.ID), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Error)
                    End If
                Next
                ' A non-empty string that SetBMCP rejects is only traced. The returned object is
                ' not filled from the channel database defaults in that case.
                If aBMCPString <> "" Then ' is there a BMCP string ?
                    If Not slvBmcp.SetBMCP(aBMCPString) Then
                        RTContext.Tracer.ReportMessage(String.Format("Cannot initialize BMCP object from invalid string '{0}'", aBMCPString), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Error)
                    End If
                Else
                    ' These names are only checked for presence. A missing one is traced, and the
                    ' remaining defaults are still applied.
                    For Each aName As String In mandCodes ' check if mandatory entries exist
                        If aChannelModule.BMCPDefaults.Item(aName) Is Nothing Then
                            RTContext.Tracer.ReportMessage(String.Format("Mandatory BMCP default code entry {0} not defined", aName), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Error)
                        End If
                    Next
                    ' IDs not listed below are traced and skipped. If an ID occurs twice, the
                    ' later entry's HexValue overwrites the earlier one.
                    For Each aEntry As CProfibusBMCPDefault In aChannelModule.BMCPDefaults.Values
                        Dim defId As String = aEntry.ID
                        If defId = "SI_Flag" Then
                            slvBmcp.Std_Sl_Flag = aEntry.HexValue
                        ElseIf defId = "Slave_Type" Then
                            slvBmcp.Std_Slave_Type = aEntry.HexValue
                        ElseIf defId = "Max_Diag_Data_Len" Then
                            slvBmcp.Std_Max_Diag_Data_Len = aEntry.HexValue
                        ElseIf defId = "Max_Alarm_Len" Then
                            slvBmcp.Std_Max_Alarm_Len = aEntry.HexValue
                        ElseIf defId = "Max_Channel_Data_Len" Then
                            slvBmcp.Std_Max_Channel_Data_Len = aEntry.HexValue
                        ElseIf defId = "Diag_Update_Delay" Then
                            slvBmcp.Std_Diag_Update_Delay = aEntry.HexValue
                        ElseIf defId = "Alarm_Mode" Then
                            slvBmcp.Std_Alarm_Mode = aEntry.HexValue
                        ElseIf defId = "Add_SI_Flag" Then
                            slvBmcp.Std_Add_Sl_Flag = aEntry.HexValue
                        ElseIf defId = "C1_Timeout" Then
                            slvBmcp.Std_C1_Timeout = aEntry.HexValue
                        ElseIf defId = "Prm_Data_Station_Status" Then
                            slvBmcp.Prm_Station_Status = aEntry.HexValue
                        ElseIf defId = "Prm_Data_WD_Fact_1" Then
                            slvBmcp.Prm_WD_Fact_1 = aEntry.HexValue
                        ElseIf defId = "Prm_Data_WD_Fact_2" Then
                            slvBmcp.Prm_WD_Fact_2 = aEntry.HexValue
                        ElseIf defId = "Prm_Data_Min_Tsdr" Then
                            slvBmcp.Prm_Min_Tsdr = aEntry.HexValue
                        ElseIf defId = "Prm_Data_Ident_Number" Then
                            slvBmcp.Prm_Ident_Number = aEntry.HexValue
                        ElseIf defId = "Prm_Data_Group_Ident" Then
                            slvBmcp.Prm_Group_Ident = aEntry.HexValue
                        ElseIf defId = "Prm_Data_DPV1_Status_1" Then
                            slvBmcp.Prm_DPV1_Status_1 = aEntry.HexValue
                        ElseIf defId = "Prm_Data_DPV1_Status_2" Then
                            slvBmcp.Prm_DPV1_Status_2 = aEntry.HexValue
                        ElseIf defId = "Prm_Data_DPV1_Status_3" Then
                            slvBmcp.Prm_DPV1_Status_3 = aEntry.HexValue
                        ElseIf defId = "User_Prm_Data" Then
                            slvBmcp.Prm_User_Prm_Data = aEntry.HexValue
                        ElseIf defId = "Add_Tab" Then
                            slvBmcp.Add_Tab = aEntry.HexValue
                        ElseIf defId = "Slave_User_Data" Then
                            slvBmcp.Slave_User_Data = aEntry.HexValue
                        ElseIf defId = "Ext_Prm_Data" Then
                            slvBmcp.Ext_Prm_Data = aEntry.HexValue
                        Else
                            RTContext.Tracer.ReportMessage(String.Format("Unknown BMCP default code {0}", aEntry.ID), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Error)
                        End If

                    Next
                    ' fill BMCP with defaults out of chan DB
                    If aChannelModule.CfgDataDefaults.Count > 0 Then
                        Dim ndx As Integer = 0
                        For Each aEntry As CProfibusModuleDefault In aChannelModule.CfgDataDefaults.Values
                            ' ndx counts only module types that were actually set, so slots stay
                            ' contiguous from 1. Example: defaults A, B (unknown type), C give A
                            ' in slot 1 and C in slot 2.
                            If slvBmcp.ModuleTypeExists(aEntry.ModuleTypeID) Then
                                If slvBmcp.SetModuleTypeID(ndx + 1, aEntry.ModuleTypeID) Then
                                    ndx += 1
                                Else
                                    RTContext.Tracer.ReportMessage(String.Format("Cannot add BMCP cfg data default of entry {0}", aEntry.ID), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Error)
                                End If
                            Else
                                RTContext.Tracer.ReportMessage(String.Format("Unknown module type Id {0}", aEntry.ModuleTypeID), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Error)
                            End If
                        Next
                    Else
                        RTContext.Tracer.ReportMessage("No cfg data defaults defined", MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                    End If
                End If
            Else
                RTContext.Tracer.ReportMessage("No valid channel database found", MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
            End If
            ' Always returns an object, never Nothing. Without a channel database it carries no
            ' module types.
            Return slvBmcp
        End Function

        ''' <summary>
        ''' Creates Profibus channel for a given channel element
        ''' </summary>
        ''' <param name="aModelChannel">Model channel element with all needed parameters</param>
        ''' <returns>true if created, false otherwise</returns>
        ''' <remarks></remarks>
        Protected Function CreateProfibusChannel(ByVal aModelChannel As CProfibusIOChannel) As Boolean
            Try
                Dim dataType As CRTChannelElement.eDataType = CRTChannelElement.eDataType.Unknown
                Dim cDataType As CCommandDataType = New CProfibusCommandDesc().Parse(aModelChannel.DataType)
                Dim chName As String = aModelChannel.ChannelName
                Select Case cDataType.DeviceType
                    Case CCommandDataType.eDataType.eBOOLEAN
                        dataType = CRTChannelElement.eDataType.Boolean
                    Case CCommandDataType.eDataType.eINT16
                        dataType = CRTChannelElement.eDataType.Int16
                    Case CCommandDataType.eDataType.eUINT16
                        dataType = CRTChannelElement.eDataType.UInt16
                    ' Smaller and odd-sized integers are widened to the runtime type. The bit
                    ' length below is still derived from the parsed device type, not from the
                    ' widened one.
                    Case CCommandDataType.eDataType.eINT8, CCommandDataType.eDataType.eINT24, CCommandDataType.eDataType.eINT32
                        dataType = CRTChannelElement.eDataType.Int32
                    Case CCommandDataType.eDataType.eUINT8, CCommandDataType.eDataType.eUINT32
                        dataType = CRTChannelElement.eDataType.UInt32
                    Case CCommandDataType.eDataType.eREAL
                        dataType = CRTChannelElement.eDataType.Float
                    Case CCommandDataType.eDataType.eSTRING
                        Select Case cDataType.Encoding
                            Case CCommandDataType.eStringEncoding.ASCII
                                dataType = CRTChannelElement.eDataType.TextCP437
                            ' These encodings leave dataType Unknown, so the channel is rejected
                            ' just below. So is any device type not listed here.
                            Case CCommandDataType.eStringEncoding.ISO5211, CCommandDataType.eStringEncoding.PackedASCII
                                ' not supported
                            Case CCommandDataType.eStringEncoding.UCS2
                                dataType = CRTChannelElement.eDataType.UnicodeLE
                        End Select
                    Case CCommandDataType.eDataType.eBITSTRING
                        dataType = CRTChannelElement.eDataType.ByteString
                End Select
                If dataType = CRTChannelElement.eDataType.Unknown Then
                    RTContext.Tracer.ReportMessage(String.Format("Not supported datatype {0} in channel {1}", cDataType.DeviceType.ToString, chName), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                    Return False
                End If

                Dim bitLength As Integer = aModelChannel.BitLength
                Dim dataBitLength As Integer = -1

                If cDataType.IsBitType Then
                    dataBitLength = cDataType.BitSizeOf
                Else
                    dataBitLength = 8 * cDataType.SizeOf
                End If

                ' check bit length
                If dataBitLength < 0 AndAlso bitLength < 0 Then
                    RTContext.Tracer.ReportMessage(String.Format("BitLength of variable data type {0} not configured in channel {1}", cDataType.DeviceType.ToString, chName), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                    Return False
                ElseIf bitLength < 0 Then
                    bitLength = dataBitLength
                ElseIf dataBitLength >= 0 AndAlso dataBitLength <> bitLength Then
                    RTContext.Tracer.ReportMessage(String.Format("Configured BitLength of channel {0} doesn't match data type length", chName), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                    Return False
                End If

                ' validate uniqueness of channel name
                If Channels.ContainsKey(chName) Then
                    RTContext.Tracer.ReportMessage(String.Format("Channel '{0}' already registered. Check unambiguousness of channel definitions.", chName), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                    Return False
                End If

                ' Get Signaltype
                Dim signalType As CRTChannelElement.eSignalType = CRTChannelElement.eSignalType.Input
                If aModelChannel.SignalType = CProfibusIOChannel.eSignalType.Output Then
                    signalType = CRTChannelElement.eSignalType.Output
                End If

                ' Create chan param 
                Dim ChanParam As New CProfibusChannelParameter(Me, chName, False, Channels.Count + 1, dataType, signalType, 0, bitLength, aModelChannel.Api, aModelChannel.Slot, aModelChannel.Index)
                'Append Desired channel
                Channels.Add(chName, New CDtmChannel(RTContext, ChanParam))
                Return True
            Catch ex As Exception
                RTContext.Tracer.ReportException(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Creates all channels in channel model database which are referred by actual state of BMCP parameter.
        ''' </summary>
        Protected Overrides Sub CreateChannels()
            Dim serv As CDtmServer = Me.GetDataServer(CProcessTransServer.MainServerId)
            Dim bmcpPar As CDtmParameter = serv.GetParameter(DeviceDataKeyToParamName(IRTDataModel.RTDeviceDataKey.Communication))
            If bmcpPar Is Nothing = False Then
                ' Every BMCP synchronisation, lock and configuration method checks this address
                ' and does nothing while it is empty. This method is the only place that sets it.
                m_BMCPParamAddress = bmcpPar.Address
                Dim aChannelModule As CChannelModule = serv.ChannelModule
                If Not (aChannelModule Is Nothing) Then
                    Dim createdChannels As New ArrayList
                    ' Channels are created for every child of every module default, whatever
                    ' module type is configured. Which of them are used is decided later by
                    ' ConfigureChannelsFromBMCP through the Active flag.
                    For Each aEntry As CProfibusModuleDefault In aChannelModule.CfgDataDefaults.Values
                        For Each aIoChan As CProfibusIOChannel In aEntry.Children.Values
                            If CreateProfibusChannel(aIoChan) Then
                                createdChannels.Add(aIoChan.ChannelName)
                            End If
                        Next
                    Next
                    Dim chanNames() As String = CType(createdChannels.ToArray(GetType(String)), String())
                    RTContext.Tracer.ReportMessage(String.Format("Created data model channels: {0}", String.Join(",", chanNames)), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Info)
                End If
            Else
                m_BMCPParamAddress = ""
                RTContext.Tracer.ReportMessage("BMCP parameter not found. Could not create channel objects.", MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
            End If

        End Sub


        ''' <summary>
        ''' Updates value of BMCP device data according to actual parameter values
        ''' </summary>
        ''' <remarks>Changes of module values should be done using SetModuleValueById() function only.</remarks>
        Protected Overrides Sub UpdateBMCPFromParameters()
            Dim serv As CDtmServer = Me.GetDataServer(CProcessTransServer.MainServerId)
            Dim aChannelModule As CChannelModule = serv.ChannelModule
            If (Not aChannelModule Is Nothing) AndAlso (m_BMCPParamAddress <> "") Then
                Dim bmcpPar As IRTParameter = serv.GetParameter(m_BMCPParamAddress)
                ' Create a BMCP Object out of actual BMCP value
                Dim slvBmcp As CSlaveBMCP = GetBMCPObjectFromModule(bmcpPar.Value.ToString)
                Dim updateNecessary As Boolean = False
                Dim ndx As Integer = 0
                ' ndx advances for every default, including those without a parameter, so slot n
                ' always pairs with the n-th default.
                For Each aModDefault As CProfibusModuleDefault In aChannelModule.CfgDataDefaults.Values
                    ndx += 1
                    Dim moduleTypeID As String = slvBmcp.GetModuleTypeID(ndx)
                    Dim bmcpModulePar As CDtmParameter = serv.GetParameter(aModDefault.AssocParameter)
                    If Not bmcpModulePar Is Nothing Then
                        Dim moduleTypeStr As String = bmcpModulePar.GetClassDisplayValue
                        Dim moduleTypeIDParam As String = GetModuleTypeIdFromModuleTypeDescr(moduleTypeStr)
                        If moduleTypeIDParam <> "" Then
                            ' The comparison ignores case, and only slots whose module type
                            ' actually differs go on to the checks below.
                            If String.Compare(moduleTypeID, moduleTypeIDParam, True) <> 0 Then
                                ' Module type in parameter has changed. Modification leads to changes of all channels (i.e. device data) 
                                ' connected with that module.
                                If RTContext.DtmInterface.FdtState <> CRTDtmInterface.RTDtmFdtState.Configured Then
                                    RTContext.Tracer.ReportMessage("BMCP may be changed in configured-state only.", MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                                    Exit Sub
                                Else
                                    ' check for activated and protected channels connected with that module
                                    For Each aIoChan As CProfibusIOChannel In aModDefault.Children.Values
                                        Dim dtmChan As CDtmChannel = CType(Channels.Item(aIoChan.Name), CDtmChannel)
                                        If (Not dtmChan Is Nothing) AndAlso dtmChan.Active AndAlso dtmChan.ChannelParameter.FDTChannelElement.ProtectedByChannelAssignment Then
                                            RTContext.Tracer.ReportMessage(String.Format("Cannot change module type of slot {0} because associated channel '{1}' is protected.", ndx.ToString, aIoChan.Name), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                                            ' An empty ID vetoes only this slot. The remaining
                                            ' slots are still examined.
                                            moduleTypeIDParam = ""
                                            Exit For
                                        End If
                                    Next
                                End If

                                If moduleTypeIDParam <> "" Then
                                    If slvBmcp.SetModuleTypeID(ndx, moduleTypeIDParam) Then
                                        updateNecessary = True
                                    Else
                                        RTContext.Tracer.ReportMessage(String.Format("Cannot set module type id '{0}' to the BMCP.", moduleTypeIDParam), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                                    End If
                                End If
                            End If
                        Else
                            RTContext.Tracer.ReportMessage(String.Format("Unknown module type description '{0}'.", moduleTypeStr), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                        End If
                    Else
                        ' A slot with neither an associated parameter nor a module in the BMCP is
                        ' reported.
                        If moduleTypeID.Length = 0 Then
                            RTContext.Tracer.ReportMessage(String.Format("Module slot No. {0} is not defined in BMCP.", ndx.ToString), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                        End If
                    End If
                Next
                If updateNecessary Then
                    ' The BMCP parameter is written once after all slots are examined. The buffer
                    ' is refreshed at once so the new value does not come back through
                    ' OnResolveDepend as a change.
                    bmcpPar.Value = slvBmcp.GetBMCP
                    RefreshDynamicDependencyBuffer(bmcpPar)
                    RTContext.Tracer.ReportMessage(String.Format("New BMCP '{0}' created.", bmcpPar.Value), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Info)
                End If
                ' check module types of cfgDataModules
                ' if module type has changed through the client : setmoduletype
                ' else actual module type
            End If
        End Sub


        ''' <summary>
        ''' Updates the values of Parameters comming from BMCP device data
        ''' </summary>
        Protected Overrides Sub UpdateParametersfromBMCP()
            Dim serv As CDtmServer = Me.GetDataServer(CProcessTransServer.MainServerId)
            Dim aChannelModule As CChannelModule = serv.ChannelModule
            If (Not aChannelModule Is Nothing) AndAlso (m_BMCPParamAddress <> "") Then
                Dim bmcpPar As IRTParameter = serv.GetParameter(m_BMCPParamAddress)
                ' Create a BMCP Object out of actual BMCP value
                Dim slvBmcp As CSlaveBMCP = GetBMCPObjectFromModule(bmcpPar.Value.ToString)
                Dim ndx As Integer = 0
                ' The loop relies on GetModuleTypeID returning an empty string past the last
                ' module. The first empty slot ends the walk.
                While True
                    ndx += 1
                    Dim moduleTypeID As String = slvBmcp.GetModuleTypeID(ndx)
                    If moduleTypeID = "" Then
                        Exit While
                    End If
                    'Check if module default refer to that Module-ID or if module is changed.
                    Dim cfgDataEntry As CProfibusModuleDefault = CType(aChannelModule.CfgDataDefaults(ndx - 1), CProfibusModuleDefault)
                    If Not cfgDataEntry Is Nothing Then
                        Dim bmcpModulePar As CDtmParameter = serv.GetParameter(cfgDataEntry.AssocParameter)
                        If Not bmcpModulePar Is Nothing Then
                            Dim moduleTypeID2 As CProfibusModuleCode = CType(aChannelModule.CfgDataCodes.Item(moduleTypeID), CProfibusModuleCode)
                            If Not moduleTypeID2 Is Nothing Then
                                ' The parameter receives the module's description text, not its
                                ' ID. GetModuleTypeIdFromModuleTypeDescr maps it back when the
                                ' user edits it.
                                bmcpModulePar.ValueFromString(moduleTypeID2.TypeD)
                                ' Refreshing keeps this write from being fed back into
                                ' UpdateBMCPFromParameters through OnResolveDepend.
                                RefreshDynamicDependencyBuffer(bmcpModulePar)
                            Else
                                RTContext.Tracer.ReportMessage(String.Format("BMCP configuration error: No Module Type Id {0} not defined in DPVO database.", moduleTypeID), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                            End If
                        End If
                    Else
                        RTContext.Tracer.ReportMessage(String.Format("BMCP configuration error: No defaults for module {0} in DPVO database found.", ndx.ToString), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                    End If
                End While
            End If
        End Sub

        ''' <summary>
        '''     Callback that will be asked for if the registry server want to update an BMCP parameter.
        ''' </summary>
        ''' <param name="aRTBmcpPar">RT BMCP parameter</param>
        ''' <param name="aNewValue">intended new value of devicedata element that created the DD change event</param>
        ''' <remarks>The function has to accept or reject the new parameter value.</remarks>
        Protected Overrides Function UpdateBMCPFromFrame(ByVal aRTBmcpPar As IRTParameter, ByVal aNewValue As String) As Boolean
            Dim accepted As Boolean = True
            ' An unchanged value is accepted without validity or state checks.
            If aNewValue <> aRTBmcpPar.Value.ToString Then
                If Not CSlaveBMCP.IsValidBMCP(aNewValue) Then
                    RTContext.Tracer.ReportMessage("Empty or invalid BMCP rejected.", MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Error)
                    accepted = False
                ElseIf RTContext.DtmInterface.FdtState <> CRTDtmInterface.RTDtmFdtState.Configured Then
                    RTContext.Tracer.ReportMessage("BMCP may be changed in configured-state only.", MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                    accepted = False
                Else
                    Dim curBMCPObj As CSlaveBMCP = GetBMCPObjectFromModule(aRTBmcpPar.Value.ToString)
                    Dim newBMCPobj As CSlaveBMCP = GetBMCPObjectFromModule(aNewValue)
                    ' We are allowed to change only some internal slave values during frame.
                    ' We are not allowed to change slave modul types. Because the number of channel and I/O-length
                    ' could be changed as well as the address of the other modules which would lead to a severe change 
                    ' of the device data representation already in remaining operation mode.
                    ' Thus we have to accept modul type changes only when the DD representation will remain equal
                    ' Everything else may lead to schrecklich ugly conditions ;->
                    If curBMCPObj.GetModulesCount() = newBMCPobj.GetModulesCount Then
                        For ndx As Integer = 1 To curBMCPObj.GetModulesCount
                            If String.Compare(curBMCPObj.GetModuleTypeID(ndx), newBMCPobj.GetModuleTypeID(ndx), True) <> 0 Then
                                accepted = False
                                Exit For
                            End If
                        Next
                    Else
                        accepted = False
                    End If
                    If accepted Then
                        aRTBmcpPar.Value = aNewValue
                        ' Module types are unchanged at this point, so only the BMCP entry in the
                        ' buffer needs refreshing. The module parameters stay as they are.
                        RefreshDynamicDependencyBuffer(aRTBmcpPar)
                        RTContext.Tracer.ReportMessage(String.Format("BMCP updated from frame. New value='{0}'", aNewValue), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Info)
                    Else
                        RTContext.Tracer.ReportMessage("Changing BMCP modules via SetParameters is not legal.", MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Error)
                    End If
                End If
            End If
            Return accepted
        End Function

        ''' <summary>
        ''' Configures all data objects of all channels for Profibus frame communication using the current BMCP and adjusts active state of channels.
        ''' </summary>
        ''' <remarks>Format of the entries given in the input-config string is:
        ''' [deviceAdd] IN/OUT api.slot.index channelname;...;...
        ''' ">" signs at the beginning of the line indicates additional config information of a channel</remarks>
        Protected Overrides Sub ConfigureChannelsFromBMCP()
            ' deactivate all channels before activating selected
            For Each aDtmChannel As CDtmChannel In Channels.Values
                ' Every channel is deactivated first, so channels of modules no longer in the BMCP
                ' stay inactive. Without a channel database or BMCP address, all channels end up
                ' inactive.
                aDtmChannel.Active = False
            Next

            Dim serv As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
            Dim aChannelModule As CChannelModule = serv.ChannelModule
            If (Not aChannelModule Is Nothing) AndAlso (m_BMCPParamAddress <> "") Then
                Dim bmcpPar As IRTParameter = serv.GetParameter(m_BMCPParamAddress)
                ' Create a BMCP Object out of actual BMCP value
                Dim slvBmcp As CSlaveBMCP = GetBMCPObjectFromModule(bmcpPar.Value.ToString)
                ' Inputs and outputs each get their own running bit offset, starting at 0 on every
                ' call. Offsets follow slot order, then the order of each module's children.
                ' Example: inputs of 8 and 16 bits, then an output of 1 bit, get inputs at 0 and
                ' 8, output at 0, and the next input at 24.
                Dim outOffset As Integer = 0
                Dim inOffset As Integer = 0
                Dim moduleIndex As Integer = 0
                While True ' Step into the BMCP until no moduletype entries is false (no more modules)
                    moduleIndex += 1
                    Dim moduleTypeID As String = slvBmcp.GetModuleTypeID(moduleIndex)
                    If moduleTypeID = "" Then
                        Exit While
                    End If
                    'Check if module default refer to that Module-ID or if module is changed.
                    Dim cfgDataEntry As CProfibusModuleDefault = CType(aChannelModule.CfgDataDefaults(moduleIndex - 1), CProfibusModuleDefault)
                    If Not cfgDataEntry Is Nothing Then
                        ' Go for "Activate channels per module"
                        For Each aIoChan As CProfibusIOChannel In cfgDataEntry.Children.Values
                            ' Only channels valid for the module type found in this slot are
                            ' activated and given an offset. Others keep whatever BitPosition they
                            ' had.
                            If aIoChan.IsActiveFor(moduleTypeID) Then
                                Dim dtmChan As CDtmChannel = CType(Channels.Item(aIoChan.Name), CDtmChannel)
                                If Not dtmChan Is Nothing Then
                                    dtmChan.Active = True
                                    RTContext.Tracer.ReportMessage(String.Format("Activate channel {0}.", aIoChan.ToString), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Info)
                                    ' Set communication address for present channel
                                    Dim chanElem As MIDETRA.DTM.FDT.Comm_PB.CProfibusChannelElement = CType(dtmChan.ChannelParameter, MIDETRA.DTM.FDT.Comm_PB.CProfibusChannelParameter).FDTChannelElement
                                    If chanElem.SignalType = CRTChannelElement.eSignalType.Input Then
                                        chanElem.DpAddress.BitPosition = inOffset
                                        inOffset += chanElem.DpAddress.BitLength
                                    Else
                                        chanElem.DpAddress.BitPosition = outOffset
                                        outOffset += chanElem.DpAddress.BitLength
                                    End If
                                    chanElem = Nothing
                                End If
                            End If
                        Next
                    Else
                        RTContext.Tracer.ReportMessage(String.Format("BMCP configuration error: No defaults for module {0} in DPVO database found.", moduleIndex.ToString), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                    End If
                End While
            End If
        End Sub


#Region "constraint handling"
        ''' <summary>
        ''' Checks if parameter modifications that interfere with communication where done since last commit or download
        ''' </summary>
        ''' <returns>True if parameters locking relevant for communication are modified, false otherwise</returns>
        Public Overrides Function IsCommunicationParameterModified() As Boolean
            Dim serv As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
            Dim aChannelModule As CChannelModule = serv.ChannelModule
            ' Without a channel database or BMCP address, nothing counts as modified. Otherwise
            ' the first modified BMCP or module parameter ends the scan with True.
            If (Not aChannelModule Is Nothing) AndAlso (m_BMCPParamAddress <> "") Then
                Dim aParam As CDtmParameter = serv.GetParameter(m_BMCPParamAddress)
                If aParam.IsModified Then
                    Return True
                End If
                For Each cfgDataEntry As CProfibusModuleDefault In aChannelModule.CfgDataDefaults.Values
                    Dim bmcpModulePar As CDtmParameter = serv.GetParameter(cfgDataEntry.AssocParameter)
                    If Not bmcpModulePar Is Nothing Then
                        If bmcpModulePar.IsModified Then
                            Return True
                        End If
                    End If
                Next
            End If
            Return False
        End Function

        ''' <summary>
        ''' Locks parameters and channel which interfere with communication. 
        ''' </summary>
        Public Overrides Sub UpdateCommuncicationParameterLocks()
            Dim serv As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
            Dim aChannelModule As CChannelModule = serv.ChannelModule
            If (Not aChannelModule Is Nothing) AndAlso (m_BMCPParamAddress <> "") Then
                ' Any state other than Configured counts as offline and locks every communication
                ' parameter.
                Dim isOffLine As Boolean = (RTContext.DtmInterface.FdtState <> CRTDtmInterface.RTDtmFdtState.Configured)
                Dim isChannelProtected As Boolean = False
                For Each cfgDataEntry As CProfibusModuleDefault In aChannelModule.CfgDataDefaults.Values
                    ' AssocParameter holds a parameter address here.
                    Dim moduleTypeID As String = cfgDataEntry.AssocParameter
                    Dim bmcpModulePar As CDtmParameter = serv.GetParameter(moduleTypeID)
                    If Not bmcpModulePar Is Nothing Then
                        ' A module parameter is locked when offline or when any active channel of
                        ' that module is protected by a channel assignment. Once offline, the
                        ' channel scan is skipped.
                        Dim isBmcpLocked As Boolean = isOffLine
                        ' Only necessary to check channel state if not yet locked. Then it is locked at all.
                        If Not isBmcpLocked Then
                            ' Check for active and protected channels depending from that parameter (module)
                            For Each aIoChan As CProfibusIOChannel In cfgDataEntry.Children.Values
                                Dim dataChan As CDtmChannel = CType(Channels.Item(aIoChan.Name), CDtmChannel)
                                If Not dataChan Is Nothing Then
                                    If dataChan.Active AndAlso dataChan.ChannelParameter.FDTChannelElement.ProtectedByChannelAssignment Then
                                        isBmcpLocked = True
                                        isChannelProtected = True
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                        bmcpModulePar.SetLocked(isBmcpLocked)
                    End If
                Next
                Dim aBmcpPar As CDtmParameter = serv.GetParameter(m_BMCPParamAddress)
                ' The BMCP itself is locked when offline or when at least one module had a
                ' protected active channel. Example: Configured with one protected channel in slot
                ' 2 locks the slot 2 parameter and the BMCP, but not the other slot parameters.
                aBmcpPar.SetLocked(isOffLine Or isChannelProtected)  ' available and internal modified paramters
            End If
        End Sub
#End Region

#Region "IStorableProperty"
        ''' <summary>
        '''  called explicitly by RT after the DTM creation if a new DTM which is not an copy 
        '''  of an other DTM is created.
        ''' </summary>
        ''' <param name="aDtmInit">RT wrapper for DtmInit property bag</param>
        ''' <remarks>Can be used by the DTM to initialize properties that should be
        ''' initialized before they are accessed via other interfaces the first time.
        ''' Overrides the base Class function of CDtmDataModel</remarks>
        Public Overrides Sub InitNew(ByVal aDtmInit As CRTDtmInit)
            MyBase.InitNew(aDtmInit)
            ' The address is only known once CreateChannels has run. If it is still empty, the
            ' default BMCP is neither checked nor replaced.
            If m_BMCPParamAddress <> "" Then
                Dim serv As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
                Dim bmcpPar As IRTParameter = serv.GetParameter(m_BMCPParamAddress)
                Dim defaultBMCP As String = bmcpPar.Value.ToString
                ' An empty or invalid default is replaced by a BMCP built from the channel
                ' database defaults. Only a non-empty invalid value is reported as an error.
                If Not CSlaveBMCP.IsValidBMCP(defaultBMCP) Then
                    If defaultBMCP <> "" Then
                        RTContext.Tracer.ReportMessage(String.Format("BMCP parameter default value '{0}' is not valid. Module defaults from channel database are used.", defaultBMCP), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Error)
                    End If
                    ' Fill BMCP with defaults comming from cfgDBModules of the CF-file
                    defaultBMCP = GetBMCPObjectFromModule("").GetBMCP
                    bmcpPar.Value = defaultBMCP
                End If
                RTContext.Tracer.ReportMessage(String.Format("Default BMCP '{0}' used.", defaultBMCP), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Info)
            End If
            ' Order matters. The module parameters and the channel activation are derived from the
            ' final BMCP first, and the buffer is filled last. That way it records the values just
            ' written rather than values that would then look changed.
            UpdateParametersfromBMCP()
            ConfigureChannelsFromBMCP()
            ' initialize internal dependency buffer
            InitDependencyBuffer()
        End Sub

        ''' <summary>
        ''' called explicitly by RT after the DTM creation if a DTM is created using the
        ''' IStorableProperty interface (load from file or copy of an other DTM)
        ''' </summary>
        ''' <param name="aPropBag">RT wrapper for a DTM PropertyBag</param>
        ''' <remarks>Is currently used only if a copy of an already existing DTM is created as
        ''' Loadfromfile is not directly supported by the DTM root object
        ''' Overrides the base Class function of CDtmDataModel</remarks>
        Public Overrides Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag)
            ' The loaded values are used as they are. The buffer is rebuilt after the base load so
            ' it records them and not the previous state.
            MyBase.ReadFromPropBag(aPropBag)
            ' initialize internal dependency buffer
            InitDependencyBuffer()
        End Sub

        ''' <summary>
        '''  Allows the DTM to save its internal non device relevant configuration.
        ''' </summary>
        ''' <param name="aPropBag">RT wrapper for a DTM PropertyBag</param>
        ''' <remarks>called whenever a DTM is saved using the IStorableProperty interface.
        ''' RT explicitly calls the IStorablePropBag.WriteToPropBag function whenever a DTM
        ''' or the project containing the DTM is saved.
        ''' Overrides the base Class function of CDtmDataModel</remarks>
        Public Overrides Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag)
            ' Channel activation and bit positions are recomputed from the current BMCP before the
            ' base class saves.
            ConfigureChannelsFromBMCP()
            ' writing the project data should not be in this call
            MyBase.WriteToPropBag(aPropBag)
        End Sub
#End Region

    End Class

End Namespace
