namespace MIDETRA.DTM.GUI.Pattern.Mediator
{

	/// <summary>
	/// EventData
	/// </summary>
	public class CGUIEventData
	{
		public enum eResult : int
		{
			nError = 0x0,
			nSucceed = 0x1,

			// The names the GUI areas use for the same two results: a failed or unprocessed
			// event is 0, a processed one 1 (the mediator keeps the first result that is not
			// nSucceed).
			Failed = nError,
			UpdateFailed = nError,
			resultError = nError,
			eNotProcessed = nError,
			Done = nSucceed,
			Ok = nSucceed,
			resultOK = nSucceed,
			succeed = nSucceed,
			UpdateAccepted = nSucceed,
			eProcessed = nSucceed,
			Dispatched = nSucceed,
			NoAction = nSucceed
		}

		// Event ids. The GUI dispatches every id as an Integer, so one meaning has one value in
		// all id enums: the value of the GUI's ChangeEvents member of that meaning (0 to 53),
		// ids that ChangeEvents lacks from 100 on.

		/// <summary>
		/// Ids heard by the status bar.
		/// </summary>
		public enum eId : int
		{
			ConfigureStatusbar = 28,           // ChangeEvents.StatusBarUpdate
			UpdateStatusbar = 29,              // ChangeEvents.StatusBarSetLanguage
			RequestCommunicationStates = 30,   // ChangeEvents.StatusBarPanelStateChanged
			CommunicationSetChanged = 31,      // ChangeEvents.SetCommunication
			NewCommunicationState = 32,        // ChangeEvents.SetConnectionState
			NewCommunicationInProgressState = 33,
			NewDataSourceState = 34,
			NewInstanceDataSetState = 35,
			NewDeviceDiagnosisState = 36,
			NewFDTUserRole = 37,
			ProgressChanged = 39,              // ChangeEvents.SetProcessProgress
			NavigationTreeCreated = 13,        // ChangeEvents.NavigationSetTreeViewStructure
			NavigationUpdateNodeStates = 15,
			GUIConfigChanged = 105
		}

		/// <summary>
		/// Ids heard and sent by the application area.
		/// </summary>
		public enum EventIdentifier : int
		{
			UpdateEvent_SelectTreeNode = 11,            // ChangeEvents.NavigationBeforeTreeViewSelected
			UpdateEvent_SelectedTreeNodeChanged = 14,   // ChangeEvents.NavigationSelectedNodeInfo
			UpdateEvent_OnlineMode = 16,                // ChangeEvents.ApplicationUpdate
			UpdateEvent_CyclicGuiData = 17,             // ChangeEvents.ApplicationUpdateParameterStates
			UpdateEvent_ParameterActionClicked = 18,    // ChangeEvents.ApplicationButtonParameterClicked
			UpdateEvent_PreEdit_Parameter = 19,         // ChangeEvents.ApplicationParameterDoPreEdit
			UpdateEvent_PreEdit_Node = 20,              // ChangeEvents.ApplicationNodeDoPreEdit
			UpdateEvent_PostEdit_Node = 21,             // ChangeEvents.ApplicationNodeDoPostEdit
			UpdateEvent_BeginParameterAction = 22,      // ChangeEvents.ApplicationButtonParameterActionStart
			UpdateEvent_EndParameterAction = 23,        // ChangeEvents.ApplicationButtonParameterActionDone
			UpdateEvent_EditParameter = 24,             // ChangeEvents.ApplicationEditParameter
			UpdateEvent_ButtonClicked = 26,             // ChangeEvents.ActionAreaButtonClicked
			UpdateEvent_CommunicationSet = 31,          // ChangeEvents.SetCommunication
			UpdateEvent_UserLevel = 38,
			UpdateEvent_Language = 40,
			UpdateEvent_ValidateParameter = 41,         // ChangeEvents.Validate
			UpdateEvent_LockedTrue = 42,                // ChangeEvents.ControlsLock
			UpdateEvent_LockedFalse = 43,
			UpdateEvent_DisableControl = 44,
			UpdateEvent_EnableControl = 45,
			UpdateEvent_Save = 46,                      // ChangeEvents.CloseGUIControls
			UpdateEvent_DontSave = 47,                  // ChangeEvents.CloseGUIControlsForced
			UpdateEvent_ApplyParameterChanges = 51,     // ChangeEvents.DataModelUpdate
			UpdateEvent_ApplyToDataSource = 52          // ChangeEvents.DoApplyToDataSource
		}

		/// <summary>
		/// Ids heard and sent by the tool bar.
		/// </summary>
		public enum EventIds : int
		{
			IdentAreaVisibleChanged = 3,       // ChangeEvents.IdentificationVisibleChanged
			ToolBarButtonsCreated = 4,         // ChangeEvents.ToolbarUpdate
			ToolBarButtonCreated = 5,          // ChangeEvents.ToolButtonCreated
			ToolBarButtonClicked = 6,          // ChangeEvents.ToolButtonClicked
			DropDownButtonClicked = 7,         // ChangeEvents.ToolButtonDropDownMenuClicked
			ToolBarButtonReleased = 8,         // ChangeEvents.ToolButtonActionDone
			NavigationNodeChangedWithLastDetailedViewType = 14, // ChangeEvents.NavigationSelectedNodeInfo
			CommunicationStateChanged = 31,    // ChangeEvents.SetCommunication
			UserLevelChanged = 38,             // ChangeEvents.SetUserLevel
			DictionaryTextRefresh = 40,        // ChangeEvents.SetLanguage
			GuiLocked = 42,
			GuiUnLocked = 43,
			GuiDisabled = 44,
			GuiEnabled = 45,
			NavigationAreaVisibleChanged = 100,
			FunctionChanged = 104
		}

		private int m_nEventId;

		private CGUIEventData() : base()
		{

			m_nEventId = 0;
		}

		public CGUIEventData(int aEventId) : base()
		{

			m_nEventId = 0;
			m_nEventId = aEventId;
		}

		public int EventId
		{
			get
			{
				return m_nEventId;
			}
		}
	}
}
