Option Strict On
Option Explicit On

Imports MIDETRA.DTM.GUI.Pattern.Mediator

''' <remarks>
''' Event ids of the GUI areas. Every id travels as the Integer EventId of a CGUIEventData and is
''' dispatched with Select Case, so one meaning has one value in all id enums: the value of the
''' ChangeEvents member of that meaning, or of the CGUIEventData id (100 and above) where
''' ChangeEvents has none. Ids of their own, heard by one area only, go on from 101.
''' </remarks>
Friend Module GUIEventIdValues
    Friend Const StatusSubscribeObjectDisabledChanged As Integer = 101
    Friend Const StatusSubscribeObjectLockChanged As Integer = 102
    Friend Const ToolbarChanged As Integer = 103
    Friend Const ShowBeforeSelectGroup As Integer = 106
    Friend Const LoginPass As Integer = 107
    Friend Const Logout As Integer = 108
    Friend Const GPICommTimeout As Integer = 109
End Module

''' <summary>
''' Ids the GUI control sends to all areas.
''' </summary>
Public Enum IGUIEventId
    DoGuiLock = ChangeEvents.ControlsLock
    DoGuiUnLock = ChangeEvents.ControlsUnLock
    DoGuiDisable = ChangeEvents.ControlsDisable
    DoGuiEnable = ChangeEvents.ControlsEnable
    SetGuiUserLevel = ChangeEvents.SetUserLevel
    SetGuiFDTUserRole = ChangeEvents.SetFDTUserRole
    ChangedGuiCommunication = ChangeEvents.SetCommunication
    ChangedGuiConnenctionState = ChangeEvents.SetConnectionState
    ChangedGuiCommunicationInProgressState = ChangeEvents.SetCommunicationInProgressState
    ChangedGuiDataSourceState = ChangeEvents.SetDataSourceState
    ChangedGuiInstanceDataSetState = ChangeEvents.SetInstanceDataSetState
    ChangedGuiDeviceDiagnosisState = ChangeEvents.SetDeviceDiagnosisState
    ChangedGuiProcessProgress = ChangeEvents.SetProcessProgress
    ChangedGuiSetCommonLanguage = ChangeEvents.SetLanguage
    ChangedGuiUpdateParameterStates = ChangeEvents.ApplicationUpdateParameterStates
    DoValidateAllControlsOfGui = ChangeEvents.Validate
    DoUpdateAllControlsOfGui = ChangeEvents.DataModelUpdate
    ApplyToDataSource = ChangeEvents.DoApplyToDataSource
    SetGuiPrepareToRelease = ChangeEvents.CloseGUIControls
    SetGuiFinalPrepareToRelease = ChangeEvents.CloseGUIControlsForced
    ActionUpdateExternControl = ChangeEvents.CreateExternalControl
    TraceException = ChangeEvents.ExceptionThrown
    TraceMessage = ChangeEvents.Trace
End Enum

''' <summary>
''' Ids of the navigation area.
''' </summary>
Public Enum INavigationAreaEventId
    SelectNavigationNode = ChangeEvents.NavigationSelectNode
    SelectTreeView = ChangeEvents.NavigationAfterTreeViewSelected
    SetNavigationData = ChangeEvents.NavigationSetTreeViewStructure
    ChangedGuiSelectedNode = ChangeEvents.NavigationSelectedNodeInfo
    ChangedGuiUpdateNodeStates = ChangeEvents.NavigationUpdateNodeStates
    ShowNavigationArea = CGUIEventData.EventIds.NavigationAreaVisibleChanged
End Enum

''' <summary>
''' Ids the navigation area sends.
''' </summary>
Public Enum NavigationChangeEvents
    BeforeTreeViewSelected = ChangeEvents.NavigationBeforeTreeViewSelected
    AfterTreeViewSelected = ChangeEvents.NavigationAfterTreeViewSelected
    SizeChanged = CGUIEventData.EventIds.NavigationAreaVisibleChanged
End Enum

''' <summary>
''' Ids the navigation area hears.
''' </summary>
Public Enum CGUIEvents
    Toolbar_Clicked = ChangeEvents.ToolButtonClicked
    Toolbar_Changed = GUIEventIdValues.ToolbarChanged
    NavigationSelectTreeNode = ChangeEvents.NavigationSelectNode
    NavigationSetTreeViewStructure = ChangeEvents.NavigationSetTreeViewStructure
    NavigationGetTreeNode = ChangeEvents.NavigationSelectedNodeInfo
    NavigationUpdateNodeStates = ChangeEvents.NavigationUpdateNodeStates
    SetCommunicationIsSet = ChangeEvents.SetCommunication
    NavigationSetUserLevel = ChangeEvents.SetUserLevel
    NavigationSetDictionaryText = ChangeEvents.SetLanguage
    ObjectsDisabling = ChangeEvents.ControlsDisable
    ObjectsDisabled = ChangeEvents.ControlsEnable
    StatusSubscribeObjectDisabledChanged = GUIEventIdValues.StatusSubscribeObjectDisabledChanged
    StatusSubscribeObjectLockChanged = GUIEventIdValues.StatusSubscribeObjectLockChanged
End Enum

''' <summary>
''' Ids of the application area.
''' </summary>
Public Enum IApplAreaEventId
    SetApplicationAreaData = ChangeEvents.ApplicationUpdate
    DoParameterAction = ChangeEvents.ApplicationButtonParameterClicked
    BeforeEditParameter = ChangeEvents.ApplicationParameterDoPreEdit
    BeforeEditNode = ChangeEvents.ApplicationNodeDoPreEdit
    AfterEditNode = ChangeEvents.ApplicationNodeDoPostEdit
    ChangedDoParameterAction = ChangeEvents.ApplicationButtonParameterActionStart
    ChangedParameterActionDone = ChangeEvents.ApplicationButtonParameterActionDone
    EditParameter = ChangeEvents.ApplicationEditParameter
End Enum

''' <summary>
''' Ids of the tool bar. ReadWriteGroupParameter is the communication request (50).
''' </summary>
Public Enum IToolBarEventId
    SetToolBarData = ChangeEvents.ToolbarUpdate
    ButtonClicked = ChangeEvents.ToolButtonClicked
    MenuItemClicked = ChangeEvents.ToolButtonDropDownMenuClicked
    ChangedReadWriteActionDone = ChangeEvents.ToolButtonActionDone
    ReadWriteGroupParameter = ChangeEvents.CommunicationRequest
End Enum

''' <summary>
''' Ids of the identification area.
''' </summary>
Public Enum IdentAreaEventId
    SetIdentificationData = ChangeEvents.IdentificationUpdate
    ChangedGUISetIdentificationLanguage = ChangeEvents.IdentificationSetLanguage
End Enum

''' <summary>
''' Ids of the action area.
''' </summary>
Public Enum IActionAreaEventId
    SetActionAreaData = ChangeEvents.ActionAreaUpdate
    ActionUpdateGui = ChangeEvents.ActionAreaButtonClicked
End Enum

''' <summary>
''' Ids of the status bar.
''' </summary>
Public Enum IStatusBarEventId
    SetStatusBarData = ChangeEvents.StatusBarUpdate
    ChangedGuiSetStatusBarLanguage = ChangeEvents.StatusBarSetLanguage
End Enum

''' <summary>
''' Ids of the CGUIControlEventData constructors: a message, an exception, an extern control.
''' </summary>
Public Enum GUIEventCodes
    CustomException = ChangeEvents.ExceptionThrown
    CustomMessage = ChangeEvents.Trace
    UIClosed = ChangeEvents.CreateExternalControl
End Enum
