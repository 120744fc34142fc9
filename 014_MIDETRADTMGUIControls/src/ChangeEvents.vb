Option Strict On
Option Explicit On

''' <summary>
''' No member has an explicit value, so None is 0 and each later member is one more, in
''' declaration order. Event ids are passed as Int32 (see CActionAreaEventData), so inserting,
''' removing or reordering a member renumbers every member after it. Any stored or compared
''' numeric id then points to a different event. New members therefore belong at the end.
''' CActionArea handles SetUserLevel, ControlsLock, ControlsUnLock, ControlsDisable,
''' ControlsEnable, NavigationSetTreeViewStructure, NavigationSelectedNodeInfo, SetLanguage and
''' ActionAreaUpdate, and sends ActionAreaButtonClicked.
''' </summary>
Public Enum ChangeEvents

       ''' <summary>
       ''' Nothing has happend. <br/>
       ''' Currently not used.
       ''' </summary>
       None

       ''' <summary>
       '''The IdentificationArea needs an update.<br/>
       ''' <b>EventData:</b> <see cref="IdentificationArea.CIdentificationAreaEventData">CIdentificationAreaEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - GUIDataServer.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - Identification.<br/>
       ''' <b>Sender:</b><br/>
       ''' - <see cref="NavigationArea.CNavigationArea">CNavigationArea</see>.
       ''' </summary>
       IdentificationUpdate
       ''' <summary>
       '''The IdentificationArea needs an update.<br/>
       ''' <b>EventData:</b> <see cref="IdentificationArea.CIdentificationAreaEventData">CIdentificationAreaEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - GUIDataServer.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - Identification.<br/>
       ''' <b>Sender:</b><br/>
       ''' - <see cref="NavigationArea.CNavigationArea">CNavigationArea</see>.
       ''' </summary>
       IdentificationSetLanguage
       ''' <summary>
       '''The IdentificationArea visibility has changed.<br/>
       ''' <b>EventData:</b> <see cref="IdentificationArea.CIdentificationAreaEventData">CIdentificationAreaEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - Visible.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="ToolBar.CToolBar">CToolBar</see>.<br/>
       ''' <b>Sender:</b><br/>
       ''' - Identification.
       ''' </summary>
       IdentificationVisibleChanged
       ''' <summary>
       ''' The visibles of all tool buttons must get updated.<br/>
       ''' <b>EventData:</b> <see cref="ToolBar.CToolBarEventData">CToolBarEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - UserLevel.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - ToolBarButton.<br/>
       ''' <b>Sender:</b><br/>
       ''' - <see cref="CGUI">CGUI</see>.
       ''' </summary>
       ToolbarUpdate
       ''' <summary>
       ''' A new tool button has been created.<br/>
       ''' <b>EventData:</b> <see cref="ToolBar.CToolBarEventData">CToolBarEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - Object to which the event occured.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="CGUI">CGUI</see>.<br/>
       ''' <b>Sender:</b><br/>
       ''' - CToolBar.
       ''' </summary>
       ToolButtonCreated
       ''' <summary>
       ''' A tool button has been clicked.<br/>
       ''' <b>EventData:</b> <see cref="ToolBar.CToolBarEventData">CToolBarEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - Object to which the event occured.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="IGUIActionManager">IGUIActionManager</see>.<br/>
       ''' <b>Sender:</b><br/>
       ''' - ToolBarButton.
       ''' </summary>
       ToolButtonClicked
       ''' <summary>
       ''' Currently not used.
       ''' </summary>
       ToolButtonDropDownMenuClicked
       ''' <summary>
       '''<br/>
       ''' <b>EventData:</b> <see cref="ToolBar.CToolBarEventData">CToolBarEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - ToolButtonState.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - ToolBarButton.<br/>
       ''' <b>Sender:</b><br/>
       ''' - <see cref="IGUIActionManager">IGUIActionManager</see>.
       ''' </summary>
       ToolButtonActionDone

       ''' <summary>
       ''' The NavigationArea needs an update.<br/>
       ''' <b>EventData:</b> <see cref="NavigationArea.CNavigationAreaEventData">NavigationArea.CNavigationAreaEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - NodeChildOption.<br/>
       ''' - GUIDataServer.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="NavigationArea.CNavigationArea">CNavigationArea</see>.
       ''' <b>Sender:</b><br/>
       ''' - <see cref="IGUIActionManager">IGUIActionManager</see>.
       ''' </summary>
	NavigationChanged
	''' <summary>
	''' These three members have no description. CActionArea does not handle them, and its
	''' UpdateGUI ignores them. Their numbers follow from their position like every other
	''' member.
	''' </summary>
	NavigationSelectNode
	NavigationBeforeTreeViewSelected
	NavigationAfterTreeViewSelected
       ''' <summary>
       ''' The new treeview structure of a node must get assigned.<br/>
       ''' <b>EventData:</b> <see cref="NavigationArea.CNavigationAreaEventData">NavigationArea.CNavigationAreaEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - NodeChildOption.<br/>
       ''' - GUIDataServer.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="NavigationArea.CNavigationArea">CNavigationArea</see>.<br/>
       ''' <b>Sender:</b><br/>
       ''' - Toolbar.
       ''' </summary>
	NavigationSetTreeViewStructure
       ''' <summary>
       ''' The node data setup must get updated.<br/>
       ''' <b>EventData:</b> <see cref="NavigationArea.CNavigationAreaEventData">NavigationArea.CNavigationAreaEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - NodeChildOption.<br/>
       ''' - GUIDataServer.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="ActionArea.CActionArea">CActionArea</see>.<br/>
       ''' - ApplicationArea.<br/>
       ''' <b>Sender:</b><br/>
       ''' - TreeView.
       ''' </summary>
	NavigationSelectedNodeInfo
       ''' <summary>
       ''' The visibility or enable state of the nodes needs an update.<br/>
       ''' <b>EventData:</b> <see cref="NavigationArea.CNavigationAreaEventData">NavigationArea.CNavigationAreaEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - NodeChildOption.<br/>
       ''' - GUIDataServer.<br/>
       ''' - UserLevel.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="NavigationArea.CNavigationArea">CNavigationArea</see>.<br/>
       ''' <b>Sender:</b><br/>
       ''' - GUI.
       ''' </summary>
	NavigationUpdateNodeStates

       ''' <summary>
       ''' The ApplicationArea has a change in DataItems or Security settings.<br/>
       ''' <b>EventData:</b> <see cref="NavigationArea.CNavigationAreaEventData">NavigationArea.CNavigationAreaEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - GUIDataServer.<br/>
       ''' - CGUINavigationNode on which the ApplicationArea must be refreshed.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - ApplicationArea.<br/>
       ''' <b>Sender:</b><br/>
       ''' - CAction, TreeView.
       ''' </summary>
       ApplicationUpdate
       ''' <summary>
       ''' The parameter states must be udpated.<br/>
       ''' <b>EventData:</b> <see cref="ApplicationArea.CApplicationAreaEventData">ApplicationArea.CApplicationAreaEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - GUIDataServer.<br/>
       ''' - UserLevel.<br/>
       ''' - CGUINavigationNode on which the states must be checked.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - ApplicationArea.<br/>
       ''' <b>Sender:</b><br/>
       ''' - TreeView.
       ''' </summary>
       ApplicationUpdateParameterStates

       ''' <summary>
       ''' The ApplicationArea has a ButtonParameter which has been clicked.<br/>
       ''' <b>EventData:</b> <see cref="ApplicationArea.CButtonParameterEventData">ApplicationArea.CButtonParameterEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - ParameterControl which generated the event.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="IGUIActionManager">IGUIActionManager</see>.<br/>
       ''' <b>Sender:</b><br/>
       ''' - Button.
       ''' </summary>
       ApplicationButtonParameterClicked
       ''' <summary>
       ''' This event received by the CDataHandler, results in a call
       ''' to the PlugIn to giove the PlugIn the opportunity to fill 
       ''' in the work parameter values.
       ''' Only for ExternalDataItems!<br/>
       ''' <b>EventData:</b> <see cref="DataAccess.CCommunicationEventData">DataAccess.CCommunicationEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - ParameterControls which generated the event.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="DataAccess.CDataHandler">CDataHandler</see>.<br/>
       ''' <b>Sender:</b><br/>
       ''' - CButtonParameterBase.
       ''' </summary>
       ApplicationParameterDoPreEdit
       ''' <summary>
       ''' This event received by the CDataHandler, results in a call
       ''' to the PlugIn to give the PlugIn the opportunity to fill 
       ''' in the Node, processvalue parameter values. <br/>
       ''' Only for ExternalDataItems!<br/>
       ''' <b>EventData:</b> <see cref="DataAccess.CCommunicationEventData">DataAccess.CCommunicationEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - Node which generated the event.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="DataAccess.CDataHandler">CDataHandler</see>.<br/>
       ''' <b>Sender:</b><br/>
       ''' - CButtonParameterBase.
       ''' </summary>
       ApplicationNodeDoPreEdit
       ''' <summary>
       ''' After this event received by the CDataHandler, results in CGUI
       ''' calling the CAction.csCheckReadWriteStateItems to 
       ''' read the ProcessVariable Parameters. 
       ''' Only for ExternalDataItems!<br/>
       ''' <b>EventData:</b> <see cref="DataAccess.CCommunicationEventData">DataAccess.CCommunicationEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - Node which generated the event.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="DataAccess.CDataHandler">CDataHandler</see>.<br/>
       ''' <b>Sender:</b><br/>
       ''' - CButtonParameterBase.
       ''' </summary>
       ApplicationNodeDoPostEdit
       ''' <summary>
       ''' These three members have no description and are ignored by CActionArea. Moving any of
       ''' them shifts the numbers of all later members, including ActionAreaUpdate and
       ''' ActionAreaButtonClicked.
       ''' </summary>
       ApplicationButtonParameterActionStart
       ApplicationButtonParameterActionDone
       ApplicationEditParameter
       ''' <summary>
       ''' The actions must be checked for enabled state. This notification will
       ''' be triggered by a change in the GUI User Level, security settings, online modus or
       ''' new Meta Data
       ''' <b>EventData:</b> <see cref="ApplicationArea.CApplicationAreaEventData">ApplicationArea.CApplicationAreaEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - CGUIActionManager must update the enable/disable state of the it's actions <br/>
       ''' <b>Receiver:</b><br/>
       '''    - CActionArea (Ok, Apply, Cancel button,)
       ''' <b>Sender:</b><br/>
       ''' - GUI 
       '''    - CGUIUserLevelStatusbarPanel
       '''    - CMetaData 
       ''' </summary>
       ActionAreaUpdate
       ''' <summary>
       ''' Sent by the action buttons. Triggerd by the user. 
       ''' <b>EventData:</b> <see cref="ActionArea.CActionAreaEventData">ActionArea.CActionAreaEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - The button which must be handled.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="IGUIActionManager">IGUIActionManager</see>.<br/>
       ''' <b>Sender:</b><br/>
       ''' - CollQAction (Ok, Apply, Cancel button,)
       ''' </summary>
       ActionAreaButtonClicked


       ''' <summary>
       ''' Request for FDT DTM to establish a control window for the 
       ''' Communication Settings of a Connection.
       ''' <b>EventData:</b> <see cref="CGUIControlEventData">CGUIControlEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - IDataConnection
       ''' <b>Receiver:</b><br/>
       ''' - IDataSetControlGUI. (from IGUI)
       ''' <b>Sender:</b><br/>
       ''' - GUI
       ''' </summary>
       CreateExternalControl

       ''' <summary>
       ''' The StatusBar required an update.<br/>
       ''' <b>EventData:</b> <see cref="StatusBar.CStatusBarEventData">CStatusBarEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - UserLevel.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - StatusBar.<br/>
       ''' <b>Sender:</b><br/>
       ''' - GUI.
       ''' </summary>
       StatusBarUpdate
       ''' <summary>
       ''' No description. CActionArea reacts only to SetLanguage, not to this member.
       ''' </summary>
       StatusBarSetLanguage
       ''' <summary>
       ''' A status bar panel has changed it's state.<br/>
       ''' <b>EventData:</b> <see cref="StatusBar.CStatusBarEventData">CStatusBarEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - PanelId.<br/>
       ''' - State.<br/>
       ''' - Value.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - StatusBar.<br/>
       ''' <b>Sender:</b><br/>
       ''' - StatusBarPanel.
       ''' </summary>
       StatusBarPanelStateChanged

       ''' <summary>
       ''' The Connections, Deviceinfo's, and Device settings must be read from file.
       ''' Triggered by the plugin object, after the user clicked on the Connect command
       ''' <b>EventData:</b> <see cref="DataAccess.CCommunicationEventData">DataAccess.CCommunicationEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - Text written to History Logger Window (plus some attributes)<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="DataAccess.CCATFileDataLayer.HandleCommunicationCalls">DataAccess.CCATFileDataLayer.HandleCommunicationCalls</see><br/>
       ''' <b>Sender:</b><br/>
       ''' - FDTDTM Object.
       ''' </summary>
       SetCommunication

       ''' <summary>
       ''' The Connection Symbol in the Status Bar has to be set.
       ''' <b>EventData:</b> <see cref="DataAccess.CCommunicationEventData">DataAccess.CCommunicationEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - The Connection state.
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="StatusBar.StatusBarPanels.Connection">StatusBar.StatusBarPanels.Connection</see>.
       ''' <b>Sender:</b><br/>
       ''' - FDTDTM
       ''' </summary>
       SetConnectionState


       ''' <summary>
       ''' The Connection Symbol in the Status Bar has to be set.
       ''' <b>EventData:</b> <see cref="DataAccess.CCommunicationEventData">DataAccess.CCommunicationEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - The CommunicationInProgress state.
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="StatusBar.StatusBarPanels.CommunicationInProgress">StatusBar.StatusBarPanels.CommunicationInProgress</see>.
       ''' <b>Sender:</b><br/>
       ''' - FDTDTM
       ''' </summary>
       SetCommunicationInProgressState

       ''' <summary>
       ''' The Datasource Symbol in the Status Bar has to be set.
       ''' <b>EventData:</b> <see cref="DataAccess.CCommunicationEventData">DataAccess.CCommunicationEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - The Datasource state.
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="StatusBar.StatusBarPanels.DatasourceState">StatusBar.StatusBarPanels.DatasourceState</see>.
       ''' <b>Sender:</b><br/>
       ''' - FDTDTM
       ''' </summary>
       SetDataSourceState

       ''' <summary>
       ''' The InstanceDataSet State Symbol in the Status Bar has to be set.
       ''' <b>EventData:</b> <see cref="DataAccess.CCommunicationEventData">DataAccess.CCommunicationEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - The InstanceDataSet states.
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="StatusBar.StatusBarPanels.InstanceDataSetState">StatusBar.StatusBarPanels.InstanceDataSetState</see>.
       ''' <b>Sender:</b><br/>
       ''' - FDTDTM
       ''' </summary>
       SetInstanceDataSetState

       ''' <summary>
       ''' The DeviceDiagnosis Symbol in the Status Bar has to be set.
       ''' <b>EventData:</b> <see cref="DataAccess.CCommunicationEventData">DataAccess.CCommunicationEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - The DeviceDiagnosis state.
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="StatusBar.StatusBarPanels.DeviceDiagnosisState">StatusBar.StatusBarPanels.DeviceDiagnosisState</see>.
       ''' <b>Sender:</b><br/>
       ''' - FDTDTM
       ''' </summary>
       SetDeviceDiagnosisState

       ''' <summary>
       ''' The Data Instance File has been read so the FDTDTM object knows the correct FDTUserRole.
       ''' <b>EventData:</b> <see cref="DataAccess.CCommunicationEventData">DataAccess.CCommunicationEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - The FDTUserRole state.
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="GUI.CGUI">CGUI</see> object which sets the CoperationMode.
       '''    - how to display data: Optical on the screen or logging without screen updates
       '''        This is called the NavigationMode in the GUI
       '''    - or affect the tree under Communicaton Settings in the NavigationArea
       '''        This is called the Role in the FDTDTM Object
       ''' <b>Sender:</b><br/>
       ''' - FDTDTM
       ''' </summary>
       SetFDTUserRole

       ''' <summary>
       ''' The CAction object must be updated with the --UserLevel-- of the active User.<br/>
       ''' <b>EventData:</b> <see cref="CGUIControlEventData">CGUIControlEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - UserLevel.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="GUI.CGUI">CGUI</see> object which sets the CoperationMode.
       ''' </summary>
       SetUserLevel

       ''' <summary>
       ''' A process is in progress between the start and endtme.
       ''' <b>EventData:</b> <see cref="CGUIControlEventData">CGUIControlEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - The visibility 
       ''' - text initial value.
       ''' - whether the Progressbar is continues or step
       ''' - Minimum, and Maximum inital values.
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="Controls.StatusBar.IStatusBarPanel">CStatusBarPanel</see>.<br/>
       ''' <b>Sender:</b><br/>
       ''' - GUI.
       ''' </summary>
       SetProcessProgress

       ''' <summary>
       ''' A language selected from ToolBarbutton must be changed.<br/>
       ''' <b>EventData:</b> <see cref="CGUIControlEventData">CGUIControlEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - GuiDataServer.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="GUI.CGUI">CGUI</see> and all it's componennts.
       ''' <b>Sender:</b><br/>
       ''' - GUI.
       ''' </summary>
       SetLanguage

       ''' <summary>
       ''' Check whether a operation is allowed.<br/>
       ''' </summary>
       ''' <remarks>
       ''' Currently not used.
       ''' </remarks>
       Validate
       ''' <summary>
       ''' The communciation must be setup in private mode.
       ''' <b>EventData:</b> <see cref="CGUIControlEventData">CGUIControlEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - Boolean which set if the CommunicationArea must be locked.
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="CGUIActionManager">CGUIActionManager</see>.
       ''' <b>Sender:</b><br/>
       ''' - GUI.
       ''' </summary>
	ControlsLock
       ''' <summary>
       ''' The communciation may go into public mode.
       ''' <b>EventData:</b> <see cref="CGUIControlEventData">CGUIControlEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - Boolean which set if the CommunicationArea must be locked.
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="CGUIActionManager">CGUIActionManager</see>.
       ''' <b>Sender:</b><br/>
       ''' - GUI.
       ''' </summary>
       ControlsUnLock
       ''' <summary>
       ''' All GUI activities must be disabled.<br/>
       ''' <b>EventData:</b> <see cref="CGUIControlEventData">CGUIControlEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - Whether the disable state must be ignored or not.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="CGUIActionManager">CGUIActionManager</see> and all it's components.
       ''' <br/>
       ''' <b>Sender:</b><br/>
       ''' - GUI.
       ''' </summary>
	ControlsDisable
       ''' <summary>
       ''' All GUI activities must be enabled.<br/>
       ''' <b>EventData:</b> <see cref="CGUIControlEventData">CGUIControlEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - Whether the enable state must be ignored or not.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - <see cref="CGUIActionManager">CGUIActionManager</see> and all it's components.
       ''' <br/>
       ''' <b>Sender:</b><br/>
       ''' - GUI.
       ''' </summary>
	ControlsEnable

       ''' <summary>
       ''' <b>EventData:</b> <see cref="CCommonGUIEventData">CCommonGUIEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - ancestor FormMain wants to pass the closing of the form to the GUI object so that the
       '''   Cyclic refresh (if in online mode) can first be turned off before the form is closed.<br/>
       ''' <b>Receiver:</b><br/>
       ''' - - <see cref="CGUIActionManager">CGUIActionManager</see> and all it's components.
       ''' <b>Sender:</b><br/>
       ''' - GUI.
       ''' </summary>
       CloseGUIControls
	''' <summary>
	''' No description. The summary above belongs to CloseGUIControls only. CActionArea handles
	''' neither member.
	''' </summary>
	CloseGUIControlsForced

       ''' <summary>
       ''' Exceptions thrown and passed to the GUI. They are treated in an ExceptionHandlerConsumer
       ''' 
       ''' <b>EventData:</b> <see cref="CCommonGUIEventData">CCommonGUIEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' - The exception
       ''' - The source of the exception.
       ''' - The severity of the exception.
       ''' <b>Receiver:</b><br/>
       ''' - The ExceptionHandler (implemenation see ConsumerHandler class) 
       ''' <b>Sender:</b><br/>
       ''' - Any subclass of any Control 
       '''   - CFDTDTMParameterControl (main window plus setting form)
       '''   - CButtonParameterBase (main window plus setting form)
       '''   - CTreeNodeBase (node in navigation tree and setting forms)
       ''' </summary>
       ExceptionThrown

       ''' <summary>
       ''' Trace and CommunicationRequest have no description and are ignored by CActionArea.
       ''' </summary>
       Trace
       CommunicationRequest
       ''' <summary>
       ''' The FDTDatamodel has been modified.<br/>
       ''' <b>EventData:</b> <see cref="CGUIControlEventData">CGUIControlEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' The name of the Meta Data
       ''' <b>Sender:</b><br/>
       ''' - FDTDTM
       ''' </summary>
       DataModelUpdate
       ''' <summary>
       ''' No description. The summary on the next member repeats the DataModelUpdate text word for
       ''' word.
       ''' </summary>
       DoApplyToDataSource
       ''' <summary>
       ''' The FDTDatamodel has been modified.<br/>
       ''' <b>EventData:</b> <see cref="CGUIControlEventData">CGUIControlEventData</see> with:<br/>
       ''' Fields:<br/>
       ''' The name of the Meta Data
       ''' <b>Sender:</b><br/>
       ''' - FDTDTM
       ''' </summary>
       InvokedDataModelUpdate
   End Enum

   ''' <summary>
   ''' None is explicitly 0, and the rest count on from it. The read requests are 1 to 3
   ''' (ReadNodeOnly, ReadNodeChilds, ReadAll) and the write requests are 4 to 6 (WriteNodeOnly,
   ''' WriteNodeChilds, WriteAll).
   ''' </summary>
   Public Enum GuiCommunicationRequest
       None = 0

       ReadNodeOnly
       ReadNodeChilds
       ReadAll

       WriteNodeOnly
       WriteNodeChilds
       WriteAll
   End Enum
