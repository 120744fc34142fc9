' Presents the runtime DTM data state through the GUI remoting data-state interface. An instance
' either wraps a live runtime data state or works from locally held snapshot values. With a live
' state, data-set state, persist state, foreign lock and lock calls are delegated to it. Snapshot
' values are used when the context has no data state, and always in copies. The source state
' combines two boolean flags, held in CVariantValue holders, with the foreign-lock status. Without
' a live state, LockData and UnlockData grant observer and non-online functions without touching
' the runtime lock.
Option Strict On
Imports LANTAVIA.Libraries

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmDataState
    Implements GUI.Interface.Remoting.IGUIDataState

    ''' <summary>
    ''' Raised only by the DataSetState setter, and only when a live runtime state is wrapped and
    ''' the value actually changes.
    ''' </summary>
    Public Event DataSetChanged As EventHandler

#Region "Members"
    Private m_RTContext As MIDETRA.DTM.FDT.Runtime.CRTContext = Nothing
    ''' <summary>
    ''' Live runtime data state; it is Nothing when the context had none and always Nothing in
    ''' copies, and then every member uses the snapshot fields below.
    ''' </summary>
    Private m_DataState As MIDETRA.DTM.FDT.Runtime.CRTDtmDataState = Nothing
    ''' <summary>
    ''' Snapshot values, read and written only while m_DataState is Nothing.
    ''' </summary>
    Private m_DataSetState As MIDETRA.DTM.FDT.Runtime.CRTDtmDataState.RTDtmDataSetState = Nothing
    Private m_DataPersistState As MIDETRA.DTM.FDT.Runtime.IRTPersist.RTDataPersistState = Nothing
    'DTM and DTM instance state
    Private m_LoadedfromDevice As LANTAVIA.Libraries.Core.CVariantValue = Nothing
    ''' <summary>
    ''' Flag set from outside this class; together with InstanceDataSetLoaded and IsForeignLocked it
    ''' decides DataSourceState.
    ''' </summary>
    Public Property LoadedfromDevice() As Boolean
        Get
            Dim llbLoadedfromDevice As Boolean
            m_LoadedfromDevice.GetValue(llbLoadedfromDevice)
            Return llbLoadedfromDevice
        End Get
        Set(ByVal Value As Boolean)
            m_LoadedfromDevice.SetValue(CType(Value, Boolean))
        End Set
    End Property
    Private m_InstanceDataSetLoaded As LANTAVIA.Libraries.Core.CVariantValue = Nothing
    Public Property InstanceDataSetLoaded() As Boolean
        Get
            Dim lbInstanceDataSetLoaded As Boolean
            m_InstanceDataSetLoaded.GetValue(lbInstanceDataSetLoaded)
            Return lbInstanceDataSetLoaded
        End Get
        Set(ByVal Value As Boolean)
            m_InstanceDataSetLoaded.SetValue(CType(Value, Boolean))
        End Set
    End Property
#End Region

#Region "Constructor"
    Public Sub New(ByVal aRTContext As MIDETRA.DTM.FDT.Runtime.CRTContext)

        m_RTContext = aRTContext
        m_DataState = aRTContext.DtmDataState  'can be nothing 
        ' Snapshot fields are filled only from a live state; otherwise they keep their Nothing
        ' defaults, which are the zero enum values.
        If Not m_DataState Is Nothing Then
            m_DataSetState = m_DataState.DataSetState
            m_DataPersistState = m_DataState.DataPersistState
        End If

        'instance data
        m_LoadedfromDevice = New LANTAVIA.Libraries.Core.CVariantValue(TypeCode.Boolean)
        m_InstanceDataSetLoaded = New LANTAVIA.Libraries.Core.CVariantValue(TypeCode.Boolean)
    End Sub

    ''' <summary>
    ''' Makes a detached copy: clearing m_DataState means the copy never delegates or raises
    ''' DataSetChanged, and its data-set and persist states are fixed at the values the original
    ''' reports now.
    ''' </summary>
    Public Sub New(ByVal aOriginalState As CDtmDataState)

        m_RTContext = aOriginalState.m_RTContext
        m_DataState = Nothing
        ' Read through the original's properties, so a live original contributes its current
        ' runtime values rather than its own snapshot fields.
        m_DataSetState = aOriginalState.DataSetState
        m_DataPersistState = aOriginalState.DataPersistState
        'instance data
        m_LoadedfromDevice = aOriginalState.m_LoadedfromDevice
        m_InstanceDataSetLoaded = aOriginalState.m_InstanceDataSetLoaded
    End Sub
#End Region

#Region "Data State functions"
    ''' <summary>
    ''' DataSet_Empty and any unlisted runtime state both map to Undefined.
    ''' </summary>
    Private Shared Function FDTDataStateToGUIInstanceDataSetState(ByVal aDataState As MIDETRA.DTM.FDT.Runtime.CRTDtmDataState.RTDtmDataSetState) As MIDETRA.DTM.GUI.Interface.Remoting.InstanceDataSetStates
        Select Case aDataState
            Case MIDETRA.DTM.FDT.Runtime.CRTDtmDataState.RTDtmDataSetState.DataSet_Consistent
                Return GUI.Interface.Remoting.InstanceDataSetStates.Is_uptodate
            Case MIDETRA.DTM.FDT.Runtime.CRTDtmDataState.RTDtmDataSetState.DataSet_Inconsistent
                Return GUI.Interface.Remoting.InstanceDataSetStates.Is_outdated
            Case MIDETRA.DTM.FDT.Runtime.CRTDtmDataState.RTDtmDataSetState.Checksum_Available
                Return GUI.Interface.Remoting.InstanceDataSetStates.CRC_available
            Case MIDETRA.DTM.FDT.Runtime.CRTDtmDataState.RTDtmDataSetState.Checksum_Unvalid
                Return GUI.Interface.Remoting.InstanceDataSetStates.CRC_unvalid
            Case MIDETRA.DTM.FDT.Runtime.CRTDtmDataState.RTDtmDataSetState.DataSet_Empty
                Return GUI.Interface.Remoting.InstanceDataSetStates.Undefined
            Case Else
                Return GUI.Interface.Remoting.InstanceDataSetStates.Undefined
        End Select
    End Function

    ''' <summary>
    ''' Example: instance set loaded, not from device and foreign locked gives
    ''' DtmLibraryFile_Locked, while both flags set and unlocked gives DeviceFile_LoadedByUser. The
    ''' Device case ignores the lock, and with neither flag set the result is DeviceFile or
    ''' DeviceFile_Locked.
    ''' </summary>
    Private Shared Function FDTToGUIDataSourceState( _
            ByVal abLoadedfromDevice As Boolean, ByVal abInstanceDataSetLoaded As Boolean, _
            ByVal abIsForeignLocked As Boolean) As MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates
        If abInstanceDataSetLoaded And abLoadedfromDevice Then
            If abIsForeignLocked Then
                Return MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates.DeviceFile_LoadedByUser_Locked
            Else
                Return MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates.DeviceFile_LoadedByUser
            End If

        Else
            ' the source of the instance data set
            If abInstanceDataSetLoaded Then
                If abIsForeignLocked Then
                    Return MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates.DtmLibraryFile_Locked
                Else
                    Return MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates.DtmLibraryFile
                End If

            ElseIf abLoadedfromDevice Then
                Return MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates.Device

            Else
                If abIsForeignLocked Then
                    Return MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates.DeviceFile_Locked
                Else
                    Return MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates.DeviceFile ' default
                End If
            End If
        End If
    End Function
#End Region

#Region "Interface Properties"
    ' returns if the data source (from which a file was loaded or possibly later saved to)
    Public ReadOnly Property DataSourceState() As MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataState.DataSourceState
        Get
            Return FDTToGUIDataSourceState(LoadedfromDevice, InstanceDataSetLoaded, IsForeignLocked())
        End Get
    End Property

    Public ReadOnly Property InstanceDataSetState() As MIDETRA.DTM.GUI.Interface.Remoting.InstanceDataSetStates Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataState.InstanceDataSetState
        Get
            ' Goes through DataSetState, so m_DataState or the local snapshot is used, copies
            ' included.
            Return FDTDataStateToGUIInstanceDataSetState(DataSetState)
        End Get
    End Property

#End Region

#Region "Interface Functions"

    ''' <summary>
    ''' Always False for a detached instance, because only a live runtime state can report a foreign
    ''' lock.
    ''' </summary>
    Public ReadOnly Property IsForeignLocked() As Boolean Implements GUI.Interface.Remoting.IGUIDataState.IsForeignLocked
        Get
            If Not m_DataState Is Nothing Then
                Return m_DataState.IsForeignLocked()
            Else
                Return False
            End If
        End Get
    End Property

    Public Property DataSetState() As MIDETRA.DTM.FDT.Runtime.CRTDtmDataState.RTDtmDataSetState
        Get
            If Not m_DataState Is Nothing Then
                Return m_DataState.DataSetState
            Else
                Return m_DataSetState
            End If
        End Get
        Set(ByVal Value As MIDETRA.DTM.FDT.Runtime.CRTDtmDataState.RTDtmDataSetState)
            If Not m_DataState Is Nothing Then
                ' Assigning the current value again changes nothing and raises no event.
                If m_DataState.DataSetState <> Value Then
                    m_DataState.DataSetState = Value
                    ' Send a change event
                    RaiseEvent DataSetChanged(Me, New EventArgs)
                End If
            Else
                ' A detached instance only updates its snapshot and never raises DataSetChanged.
                m_DataSetState = Value
            End If
        End Set
    End Property

    ' to lock the DTM data, depending on the data access possibilities
    Public Function LockData(ByVal aClientFunctionId As String) As Boolean Implements GUI.Interface.Remoting.IGUIDataState.LockData
        ' A live runtime state decides on its own, whatever the function id is.
        If Not m_DataState Is Nothing Then
            Return m_DataState.LockData
        End If
        ' VB string comparison treats Nothing like an empty string, so a missing id also skips the
        ' function check; a non-numeric id makes CType throw InvalidCastException.
        If (aClientFunctionId <> "") Then
            Dim lFunctionInfo As FDT.Runtime.CRTDtmFunctions.CRTFunctionInfo
            lFunctionInfo = m_RTContext.FunctionMan.DtmFunctions.GetCachedFunctionInfo(CType(aClientFunctionId, Integer))
            If Not lFunctionInfo Is Nothing Then
                ' Observer functions, and functions whose application id is not an online one, get
                ' True without any runtime lock being taken.
                If (FDT.Runtime.CRTFunctionCall.IsObserverApplicationId(lFunctionInfo.ApplicationId) OrElse _
                            Not FDT.Runtime.CRTFunctionCall.IsOnlineApplicationId(lFunctionInfo.ApplicationId)) Then
                    Return True
                End If
            End If
        End If
        ' Otherwise the lock is requested from the context's current data state, which a detached
        ' copy still reaches even though its own m_DataState is Nothing.
        Return m_RTContext.DtmDataState.LockData
    End Function
    ' to unlock the DTM data
    Public Function UnlockData(ByVal aClientFunctionId As String) As Boolean Implements GUI.Interface.Remoting.IGUIDataState.UnlockData
        If Not m_DataState Is Nothing Then
            Return m_DataState.UnlockData()
        End If
        ' Same function check as in LockData, so a function granted without a lock is also
        ' released without calling the runtime unlock.
        If (aClientFunctionId <> "") Then
            Dim lFunctionInfo As FDT.Runtime.CRTDtmFunctions.CRTFunctionInfo
            lFunctionInfo = m_RTContext.FunctionMan.DtmFunctions.GetCachedFunctionInfo(CType(aClientFunctionId, Integer))
            If Not lFunctionInfo Is Nothing Then
                If (FDT.Runtime.CRTFunctionCall.IsObserverApplicationId(lFunctionInfo.ApplicationId) OrElse _
                            Not FDT.Runtime.CRTFunctionCall.IsOnlineApplicationId(lFunctionInfo.ApplicationId)) Then
                    Return True
                End If
            End If
        End If
        Return m_RTContext.DtmDataState.UnlockData
    End Function

    ' data persist state
    Public Property DataPersistState() As MIDETRA.DTM.FDT.Runtime.IRTPersist.RTDataPersistState
        Get
            ' As with DataSetState, the live value wins when present, but setting this property
            ' raises no event in either case.
            If Not m_DataState Is Nothing Then
                Return m_DataState.DataPersistState
            Else
                Return m_DataPersistState
            End If
        End Get
        Set(ByVal Value As MIDETRA.DTM.FDT.Runtime.IRTPersist.RTDataPersistState)
            If Not m_DataState Is Nothing Then
                m_DataState.DataPersistState = Value
            Else
                m_DataPersistState = Value
            End If
        End Set
    End Property

#End Region

End Class
