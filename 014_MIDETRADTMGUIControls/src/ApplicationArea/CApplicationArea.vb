Imports System.IO
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Pattern.Mediator
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Global.Tracing


Namespace ApplicationArea

	Partial Public Class CApplicationArea
		Implements IGUINotification


#Region "Interface implementation"
		Private Sub Exception(ByVal aException As System.Exception, ByVal aMethod As System.Reflection.MethodBase) Implements IGUINotification.Exception
			Me.ChangedGUI(New CGUIControlEventData(aException, aMethod), Me)
		End Sub
		Private Function Message(ByVal aMethod As System.Reflection.MethodBase, ByVal aMessage As String, Optional ByVal aTitle As String = Nothing, Optional ByVal aButtons As System.Windows.Forms.MessageBoxButtons = Nothing, Optional ByVal aIcon As System.Windows.Forms.MessageBoxIcon = System.Windows.Forms.MessageBoxIcon.Exclamation, Optional ByVal aDefButton As System.Windows.Forms.MessageBoxDefaultButton = Nothing, Optional ByVal aHelpFile As String = Nothing, Optional ByVal aHelpContext As String = Nothing) As System.Windows.Forms.DialogResult Implements IGUINotification.Message
			Return m_GUIMirror.Environment.DisplayMessage(aMessage, aTitle, aButtons, aIcon, aDefButton, aHelpFile, aHelpContext)
		End Function
		Private Sub Trace(ByVal aMessage As String, ByVal aMethod As System.Reflection.MethodBase, Optional ByVal aSeverity As MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity = MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Info) Implements IGUINotification.Trace
			MyBase.Trace(aMessage, aMethod, aSeverity)
		End Sub
		Private Function GetDictionaryTexts(ByVal aDictionary As String, ByVal aKeys() As String) As String() Implements MIDETRA.DTM.GUI.Interface.IGUINotification.GetDictionaryTexts
			' Before the first node is initialized no data server is stored, and Nothing is
			' returned.
			If m_GUIDataServer Is Nothing Then
				Return Nothing
			End If
			Return m_GUIDataServer.GetDictionaryTexts(aDictionary, aKeys)
		End Function
		Private Sub EditParameter(ByVal aParameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter, ByVal aValue As String) Implements IGUINotification.EditParameter
			If m_GUIMirror Is Nothing Then
				Return
			End If

			' Call ChangedGUIEditParameter-Event
			Dim lGUIResult As Boolean = ChangedGUIEditParameter(aParameter, aValue)

			'If Control is displayed in direct mode then the values are simulated as written to the station
			'(ASCET => Simulation; GUILift => Writing Signals without call to Application Core)
			If m_SelTreeNode.IsDirectMode Then
				' Simulate is sent in direct mode whatever answer the edit event got.
				ChangedGUISimulateButtonClicked(ActionAreaButton.Simulate)
			End If
		End Sub
		Private Function DoParameterAction(ByVal aParameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter) As Boolean Implements MIDETRA.DTM.GUI.Interface.IGUINotification.DoParameterAction
			' Call ChangedGUIParameterButtonClicked-Event
			Return ChangedGUIParameterButtonClicked(aParameter)
		End Function
		Private Function DoPreEdit(ByVal aParameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter) As Boolean Implements MIDETRA.DTM.GUI.Interface.IGUINotification.DoPreEdit
			' Call ChangedGUIParameterDoPreEdit-Event
			Return ChangedGUIParameterDoPreEdit(aParameter)
		End Function
#End Region


		' Local data declaration
		Private m_SelTreeNode As IGUINavigationNode
		Private m_UserLevel As Integer
		Private m_Locked As Boolean
		Private m_CommunicationSet As Boolean
		Private m_ParametersControlRegistered As Boolean
		Private m_ExtCtlInParamsCtlRegistered As Boolean
		Private m_ValueImageList As Hashtable
		Private m_ParameterImageList As Hashtable
		Private m_ShowInvisibleParameter As Boolean
		Private m_BorderStyle As BorderStyle
		Private m_ConfigurationEntries As Hashtable
		Private m_IgnoreDisabling As Boolean
		Private m_ParameterActionActive As Boolean
		Private m_bOnlineMode As Boolean = False
		Private m_bShowGuiMode As Boolean = False
		Private m_OnlineBackColor As Color = Color.Transparent
		Private m_SplitterMoving As Boolean = False
		Private m_SplitterBackcolor As Color
		Private m_SplitterWidth As Integer
		Private m_MinSplittedPanelHeight As Integer = 80
		''' <summary>
		''' Field initializers run in declaration order, so this takes 80 from the line above.
		''' Moving it above that line would start it at 0.
		''' </summary>
		Private m_PreferredExternControlHight As Integer = m_MinSplittedPanelHeight
		Private m_GUIDataServer As IGUIDataServer
		Private m_GUIMirror As IGUIMirror

		Friend WithEvents m_PanelParameterGrid As CApplPanel
		Friend WithEvents m_PanelExternControl As CApplPanel
		Friend WithEvents m_Splitter As Splitter
		Friend WithEvents m_OnlineLabel As Label = Nothing
		Private m_ImageListComps As CComponents = New CComponents

		'********   Public properties   **********
		' Property BorderStyle
#Region " Property BorderStyle "
		Public Property BorderStyle() As BorderStyle
			Get
				Return Me.m_BorderStyle
			End Get
			Set(ByVal Value As BorderStyle)
				' Panels are updated only on an actual change.
				If m_BorderStyle <> Value Then
					m_BorderStyle = Value
					UpdateBorderStyle(m_BorderStyle)
				End If
			End Set
		End Property
#End Region ' Property BorderStyle

#Region " Property SplitterBackcolor "
		Public Property SplitterBackcolor() As Color
			Get
				Return Me.m_SplitterBackcolor
			End Get
			Set(ByVal Value As Color)
				' The color is stored even without a splitter, and InitializeSplitter applies it
				' later.
				If Not m_SplitterBackcolor.Equals(Value) Then
					m_SplitterBackcolor = Value
					If Me.m_Splitter IsNot Nothing Then
						Me.m_Splitter.BackColor = m_SplitterBackcolor
					End If
				End If
			End Set
		End Property
#End Region ' Property SplitterBackcolor

#Region " Property SplitterWidth "
		Public Property SplitterWidth() As Integer
			Get
				Return Me.m_SplitterWidth
			End Get
			Set(ByVal Value As Integer)
				If m_SplitterWidth <> Value Then
					m_SplitterWidth = Value
					If Me.m_Splitter IsNot Nothing Then
						' Height is set because the splitter is horizontal; see
						' InitializeSplitter.
						Me.m_Splitter.Height = Me.m_SplitterWidth
					End If
				End If
			End Set
		End Property
#End Region ' Property SplitterWidth

#Region " Property CreateExternalControl "
		Public Overloads Function CreateExternalControl(ByVal aIExternalControl As IGUIExternalControl) As IGUIDataControl Implements IGUINotification.CreateExternalControl
			Return MyBase.CreateExternalControl(aIExternalControl)
		End Function
#End Region ' Property CreateExternalControl

#Region "Constructor/ Destructor"
		Public Sub New()
			MyBase.New()

			'This call is required by the Windows Form Designer.
			InitializeComponent()

			' Insert code required after initialize components.
			PostInitializeComponent()
		End Sub
		' Insert code required after initialize components.
		' PostInitializeComponent is called at the end of Public Sub New()
		Private Sub PostInitializeComponent()
		End Sub

		Private Sub DisposeMyObjects()
			' The node and mirror are only dropped here, without deregistering from the mirror.
			m_SelTreeNode = Nothing
			m_GUIDataServer = Nothing
			m_GUIMirror = Nothing
			If Me.m_ValueImageList IsNot Nothing Then
				Me.m_ValueImageList.Clear()
				Me.m_ValueImageList = Nothing
			End If
			If Me.m_ParameterImageList IsNot Nothing Then
				Me.m_ParameterImageList.Clear()
				Me.m_ParameterImageList = Nothing
			End If
			If Me.m_ConfigurationEntries IsNot Nothing Then
				Me.m_ConfigurationEntries.Clear()
				Me.m_ConfigurationEntries = Nothing
			End If

			If m_ImageListComps IsNot Nothing Then
				m_ImageListComps.Dispose()
				m_ImageListComps = Nothing
			End If

			' Panels already disposed through Controls are skipped. The fields are cleared either
			' way.
			If Me.m_PanelParameterGrid IsNot Nothing AndAlso Not Me.m_PanelParameterGrid.IsDisposed Then
				Me.m_PanelParameterGrid.Dispose()
			End If
			Me.m_PanelParameterGrid = Nothing
			If Me.m_PanelExternControl IsNot Nothing AndAlso Not Me.m_PanelExternControl.IsDisposed Then
				Me.m_PanelExternControl.Dispose()
			End If
			Me.m_PanelExternControl = Nothing
			If Me.m_Splitter IsNot Nothing AndAlso Not Me.m_Splitter.IsDisposed Then
				Me.m_Splitter.Dispose()
			End If
			Me.m_Splitter = Nothing
		End Sub
#End Region ' Constructor/ Destructor

#Region "Private Methods"
		''''''''''
		'''   Set right component state. Register right components as GUIObserver in GUI.Mirror
		'''   Loads the right communication component for the properties
		'''
		'''   Parameter:	aSelTreeNode:				Node of the navigation tree
		'''
		'''   Result:								boolean
		'''
		'''   Created:	13.06.2001
		'''
		''''''''''
		Private Function RegisterParametersControl(ByVal aGUIMirror As IGUIMirror, ByVal aSelTreeNode As IGUINavigationNode) As Boolean
			If aGUIMirror Is Nothing Then
				Return False
			End If
			'Read fieldofactivitynode dependent System and User Config-Data
			If aSelTreeNode Is Nothing Then
				Return False
			End If
			Return aGUIMirror.RegisterGroup(aSelTreeNode.Key, aSelTreeNode.Key, Me, True)
		End Function
		''''''''''
		'''   Deregister right component as GUIObserver in GUI.Mirror
		'''
		'''   Parameter:	aSelTreeNode:				Node of the navigation tree
		'''
		'''   Result:								boolean
		'''
		'''   Created:	20.08.2002
		'''
		''''''''''
		Private Function DeregisterParametersControl(ByVal aGUIMirror As IGUIMirror, ByVal aSelTreeNode As IGUINavigationNode, ByVal aParametersControlRegistered As Boolean) As Boolean
			If aGUIMirror Is Nothing Then
				Return False
			End If
			'Read fieldofactivitynode dependent System and User Config-Data
			If aSelTreeNode Is Nothing Then
				Return False
			End If
			If aParametersControlRegistered Then
				Return aGUIMirror.DeregisterGroup(aSelTreeNode.Key, aSelTreeNode.Key, Me, True)
			End If
			Return False

		End Function
		Private Sub DeregisterClientControls()
			' The flag is cleared only when the mirror reports success. The node and mirror
			' references are dropped in every case.
			If DeregisterParametersControl(m_GUIMirror, m_SelTreeNode, m_ParametersControlRegistered) Then
				m_ParametersControlRegistered = False
			End If
			' Set variables = Nothing
			m_SelTreeNode = Nothing
			m_GUIMirror = Nothing
		End Sub

		''''''''''
		'''   HasVisibleNodeItems
		'''
		'''   Parameter:	ArrayList							List of the node items of a navigation tree node
		'''
		'''   Result:	Boolean								True when at leat one node item in the list is visible
		'''
		'''   Creation date:	01-10-2005
		''''''''''
		Private Function HasVisibleNodeItems(ByVal aNodeItems As ArrayList) As Boolean
			' HasVisibleNodeItems
			Dim nodeItemIdx As Integer
			Dim nodeItem As IGUINodeItem
			' Nothing entries are skipped; an empty list gives False.
			For nodeItemIdx = 0 To aNodeItems.Count - 1
				nodeItem = aNodeItems.Item(nodeItemIdx)
				If nodeItem IsNot Nothing Then
					If nodeItem.IsVisible(m_UserLevel) Then
						Return True
					End If
				End If
			Next
			Return False
		End Function

		''''''''''
		'''   Adds the CApplPanels according to the presence of the flags in teh TO
		'''
		'''   Parameter:	aNewNode							= New Selected Node in Navigation
		'''				aGUIDataServer:						Data Server
		'''   Result:	boolean								true: controls successfully initialized
		'''
		'''   Created:	13.06.2001
		''''''''''
		Private Function InitializeClientControls(ByVal aNewNode As IGUINavigationNode, ByVal aGUIDataServer As IGUIDataServer) As Boolean
			' Save current node
			m_SelTreeNode = aNewNode
			m_GUIDataServer = aGUIDataServer
			' aGUIDataServer must not be Nothing. The node, server and mirror are stored before
			' the node check, so a Nothing node still replaces them.
			m_GUIMirror = aGUIDataServer.Mirror

			If m_SelTreeNode Is Nothing Then
				Return False
			End If

			Dim lNodeItems As ArrayList = m_SelTreeNode.GetNodeItems
			' Visibility is judged with the user level at this moment. A later level change
			' updates the panels but does not rebuild them.
			Dim lHasVisibleNodeItems As Boolean = HasVisibleNodeItems(lNodeItems)
			Dim lHasExternControl As Boolean = m_SelTreeNode.IsControl("View")

			' Layout is suspended while panels are added, so docking is computed once, at
			' ResumeLayout(True).
			Me.SuspendLayout()

			' Initialize Online Label (online mode indicator)
			If m_bOnlineMode AndAlso m_bShowGuiMode Then
				InitializeOnlineLabel()
			Else
				TerminateOnlineLabel()
			End If

			' Initialize parameter grid
			If lHasVisibleNodeItems Then
				InitializeParametersControl(m_SelTreeNode, lNodeItems)
			End If

			' Initialize splitter
			If lHasVisibleNodeItems And lHasExternControl Then
				InitializeSplitter(DockStyle.Top)
			End If

			' Initialize extern control
			If lHasExternControl Then
				InitializeExternControl(m_SelTreeNode)
			End If


			' Bring application area controls to front
			If Me.m_PanelParameterGrid IsNot Nothing Then
				Me.m_PanelParameterGrid.BringToFront()
			End If
			If Me.m_Splitter IsNot Nothing Then
				Me.m_Splitter.BringToFront()
			End If
			If Me.m_PanelExternControl IsNot Nothing Then
				Me.m_PanelExternControl.BringToFront()
			End If

			If Me.pnlApplArea.MessageLabel IsNot Nothing Then
				Me.pnlApplArea.MessageLabel.DeleteErrorMessage()
			End If
			Me.pnlApplArea.BringToFront()

			Me.ResumeLayout(True)

			Me.UpdateTabStop()
			Me.UpdateBorderStyle(Me.m_BorderStyle)
			Me.UpdateBackColor(Me.BackColor)
			Me.UpdateFont(Me.Font)
			Me.UpdateDockStyle()
			Me.UpdateLayout()

			' After the updates the placeholder goes behind all panels, so it shows only where no
			' panel covers it.
			Me.pnlApplArea.SendToBack()

			' Return result
			Return True
		End Function

		''''''''''
		'''   TerminateClientControls
		'''
		'''   Parameter:	<aNewSelectedNode>:			New Selected Node in Navigation Tree
		'''				<aForcedClose>:				True: terminate controls without asking if the user wants to save the parameters
		'''
		'''   Result:	<Boolean>:					True = no error
		''''''''''
		Private Function TerminateClientControls(ByVal aNewSelectedNode As IGUINavigationNode, ByVal aForcedClose As Boolean) As Boolean
			Dim lIsClosed As Boolean
			Dim lIsValid As Boolean = False

			' Input validation
			If Me.m_SelTreeNode IsNot Nothing Then
				' lIsValid is True when the mediator did not answer resultOK, so True means "not
				' valid" here. Post-edit of the current node is asked first. Pre-edit of the
				' coming node is asked only when post-edit answered OK.
				lIsValid = Not ChangedGUINodeDoPostEdit(Me.m_SelTreeNode)
			End If

			If Not lIsValid AndAlso aNewSelectedNode IsNot Nothing Then
				lIsValid = Not ChangedGUINodeDoPreEdit(aNewSelectedNode)
			End If
			' Unless forced, a non-OK answer returns False before anything is applied or closed,
			' so the current panels stay in place.
			If Not aForcedClose Then
				If lIsValid Then ' False = ok; True = not valid
					Return False
				End If
			End If

			' The extern control's data is applied only when a node is passed. Save and DontSave
			' pass Nothing, so they close without applying.
			If aNewSelectedNode IsNot Nothing Then
				Me.DoApplyToDataSource()
			End If

			lIsClosed = Me.ClosePanels()

			' Deregistration and disposal happen only when every panel agreed to close, or when
			' forced. A forced close disposes the panels even if one refused.
			If lIsClosed Or aForcedClose Then ' ok
				Me.DeregisterClientControls()
				Me.TerminatePanels()
			End If

			Return lIsClosed Or aForcedClose
		End Function


		''''''''''
		'''   InitializeParametersControl
		'''
		'''   Parameter:	aSelTreeNode:				Node of the navigation tree
		''''''''''
		Private Sub InitializeParametersControl(ByVal aSelTreeNode As IGUINavigationNode, ByVal aNodeItems As ArrayList)
			' Initialize parameters controller
			If aSelTreeNode Is Nothing Then
				Return
			End If

			' Create Parameters Control
			Dim guiNotification As IGUINotification = Me
			Dim lParametersControl As New RENLENIX.GUI.ParameterGrid.CSimpleParametersView(guiNotification, aSelTreeNode, Me.m_UserLevel, Me.m_ImageListComps.GetStatusImageList(), Me.m_ImageListComps.GetSourceImageList(), Me.m_ValueImageList, Me.m_ConfigurationEntries)
			' Check for right Control
			If lParametersControl Is Nothing Then
				Return
			End If

			' Initialize properties
			lParametersControl.Locked = Me.m_Locked
			lParametersControl.CommunicationSet = Me.m_CommunicationSet
			lParametersControl.ShowInvisibleParameter = Me.m_ShowInvisibleParameter

			' Set the items to display together with the views
			lParametersControl.SetNodeItems(aNodeItems)

			' Creating the panel will trigger the screen refresh.
			Me.m_PanelParameterGrid = New CApplPanel(lParametersControl, Me.m_BorderStyle)
			Me.m_PanelParameterGrid.Name = "pnlParameterGrid"
			Me.Controls.Add(Me.m_PanelParameterGrid)
			Me.m_PanelParameterGrid.Locked = Me.m_Locked

			'register at Mirror, so that GUI can be updated
			If Not m_ParametersControlRegistered Then
				m_ParametersControlRegistered = RegisterParametersControl(m_GUIMirror, aSelTreeNode)
			End If
		End Sub

		Private Sub InitializeExternControl(ByVal aSelTreeNode As IGUINavigationNode)
			Dim size As System.Drawing.Size
			Dim externControl As IGUIDataControl = GetExternGUIControl(aSelTreeNode, Me.pnlApplArea.MessageLabel, "View")
			' Registration is needed even without a grid, so the extern control gets mirror
			' updates. The flag prevents registering twice for one node.
			If Not m_ParametersControlRegistered Then
				m_ParametersControlRegistered = RegisterParametersControl(m_GUIMirror, aSelTreeNode)
			End If

			Dim defaultSize As System.Drawing.Size = New System.Drawing.Size(Me.ClientSize.Width, Me.m_PreferredExternControlHight)
			size = defaultSize
			' The extern control's own size wins and becomes the preferred height for the split.
			' Otherwise the panel uses the client width and the current preferred height.
			If externControl IsNot Nothing AndAlso externControl.FormControl IsNot Nothing Then
				size = externControl.FormControl.Size
				Me.m_PreferredExternControlHight = size.Height
			End If

			' Creation of the Panel is initiating the screen refresh
			Me.m_PanelExternControl = New CApplPanel(externControl, Me.m_BorderStyle)
			Me.m_PanelExternControl.ClientSize = size
			Me.m_PanelExternControl.Locked = Me.m_Locked
			Me.m_PanelExternControl.CommunicationSet = Me.m_CommunicationSet
			Me.Controls.Add(Me.m_PanelExternControl)
			Me.m_PanelExternControl.Name = "pnlExternControl"

			If externControl Is Nothing Then
				If Me.m_PanelExternControl IsNot Nothing AndAlso Me.m_PanelExternControl.MessageLabel IsNot Nothing Then
					Me.m_PanelExternControl.MessageLabel.ShowErrorMessage("Cannot access extern control !" & System.Environment.NewLine & "IGUIDataControl is Nothing !")
				End If
			ElseIf externControl.FormControl Is Nothing Then
				If Me.m_PanelExternControl IsNot Nothing AndAlso Me.m_PanelExternControl.MessageLabel IsNot Nothing Then
					Me.m_PanelExternControl.MessageLabel.ShowErrorMessage("Cannot access extern control !" & System.Environment.NewLine & "IGUIDataControl.FormControl is Nothing !")
				End If
			End If
		End Sub

		Private Sub InitializeSplitter(ByVal aDockStyle As DockStyle)
			If aDockStyle = DockStyle.None Then
				Return
			End If
			Me.m_Splitter = New Splitter
			Me.Controls.Add(Me.m_Splitter)
			Me.m_Splitter.Dock = aDockStyle
			' The splitter is docked Top and so is horizontal; its Height is the splitter width.
			Me.m_Splitter.Height = Me.m_SplitterWidth
			Me.m_Splitter.BackColor = Me.m_SplitterBackcolor
			' MinSize limits the grid, which is docked before the splitter. MinExtra limits the
			' fill area left for the extern control. Both panels keep at least 80 pixels while
			' dragging.
			Me.m_Splitter.MinSize = Me.m_MinSplittedPanelHeight
			Me.m_Splitter.MinExtra = Me.m_MinSplittedPanelHeight
		End Sub

		Private Sub InitializeOnlineLabel()
			If Me.m_OnlineLabel Is Nothing Then
				Me.m_OnlineLabel = New System.Windows.Forms.Label
				Me.m_OnlineLabel.Text = "*Mode"
				Me.m_OnlineLabel.TextAlign = ContentAlignment.MiddleLeft
				Me.m_OnlineLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
				Me.Controls.Add(Me.m_OnlineLabel)

				' Set font size
				Me.m_OnlineLabel.AutoSize = True
				' AutoSize is switched on only to measure the text, then off so the height can be
				' padded. For example, a measured 120x15 becomes 120x20.
				Dim lFontSize As Size = Me.m_OnlineLabel.Size
				Me.m_OnlineLabel.AutoSize = False
				Me.m_OnlineLabel.Size = New Size(lFontSize.Width, lFontSize.Height + 5)

				' Set Dock
				Me.m_OnlineLabel.Dock = DockStyle.Top
				Me.m_OnlineLabel.Visible = True

				' The label text and tooltip come from the dictionary only once a data server is
				' set. Until then the initial text stays.
				Me.UpdateOnlineLabelTexts()
				Me.UpdateOnlineLabelColor(Me.m_CommunicationSet)

			End If

		End Sub

		Private Sub TerminateOnlineLabel()
			If Me.m_OnlineLabel IsNot Nothing Then
				Me.Controls.Remove(Me.m_OnlineLabel)
				Me.m_OnlineLabel.Dispose()
				Me.m_OnlineLabel = Nothing
				Me.m_OnlineLabel = Nothing
			End If
		End Sub

		Private Sub TerminatePanels()
			Me.SuspendLayout()
			' Terminate Panels in Controls Collection
			Dim lIdx As Integer
			' Disposing a panel removes it from Controls. Walking backwards, and rechecking the
			' index, keeps the remaining indices valid.
			For lIdx = Me.Controls.Count - 1 To 0 Step -1
				If lIdx < Me.Controls.Count Then
					Dim lControl As Control
					lControl = Me.Controls(lIdx)
					' Dispose APPL-Panels
					If lControl IsNot Nothing AndAlso _
					   lControl.Name <> "pnlApplArea" AndAlso _
					   lControl.GetType.Equals(GetType(CApplPanel)) Then
						Dim lcontrol1 As CApplPanel
						lcontrol1 = lControl
						If Not lcontrol1.IsDisposed Then
							' Disposing fires the panel's Disposed handler, which clears its
							' field, re-docks the rest and drops the splitter.
							lcontrol1.Dispose()
						End If
					End If
				End If
			Next
			Me.ResumeLayout()
		End Sub

		Private Sub TerminateSplitter()
			If Me.m_Splitter Is Nothing Then
				Return
			End If

			' The splitter only exists between two live panels. When either is gone it is disposed
			' and its Disposed handler clears the field.
			If Me.m_PanelParameterGrid Is Nothing OrElse Me.m_PanelParameterGrid.IsDisposed OrElse Me.m_PanelExternControl Is Nothing OrElse Me.m_PanelExternControl.IsDisposed Then
				Me.m_Splitter.Dispose()
			End If
		End Sub

		''''''''''
		'''   Closes the application panels of CApplicationArea
		'''
		'''   Result:								boolean:					True : all panels closed
		'''												False: a panel can not be closed
		'''
		'''   Created:	13.06.2001
		''''''''''
		Private Function ClosePanels() As Boolean
			Dim lCount As Integer
			For lCount = Me.Controls.Count - 1 To 0 Step -1
				If lCount < Me.Controls.Count Then
					Dim lControl As Control
					lControl = Me.Controls(lCount)
					' Close APPL-Panels
					If lControl IsNot Nothing AndAlso _
					   lControl.Name <> "pnlApplArea" AndAlso _
					   lControl.GetType.Equals(GetType(CApplPanel)) Then
						Dim lcontrol1 As CApplPanel
						lcontrol1 = lControl
						' The first panel that refuses stops the loop. Panels earlier in the walk
						' have already been asked.
						If Not lcontrol1.Close Then
							Return False
						End If
					End If
				End If
			Next
			Return True
		End Function

		''''''''''
		'''   Applies the data of the extern control to its data source
		'''
		'''   Result:	Boolean:					result of the extern control's update
		'''
		'''   Created:	01-Apr-2005
		''''''''''
		Private Function DoApplyToDataSource() As Boolean
			' False when there is no extern panel or control; otherwise the control's SetData
			' result.
			If Me.m_PanelExternControl Is Nothing Then
				Return False
			End If
			Dim externControl As IGUIDataControl = Me.m_PanelExternControl.IGUIDataControl
			If externControl Is Nothing Then
				Return False
			End If
			Return externControl.UpdateData(UpdateDataAction.SetData)
		End Function

		' Update.Parameters
		''''''''''
		'''   Update
		'''		Starts the update of the right components
		'''
		'''   Result:	<methodResult>:				Boolean
		'''
		'''   Created:	13.06.2001
		''''''''''
		Private Function UpdateParameters() As Boolean
			' UpdateParameters
			If m_SelTreeNode Is Nothing Then
				Return False
			End If

			Dim result As Boolean = True
			Dim lConstr As Boolean = False

			' Update new data to node items
			' Find the parameters panel
			Dim lCtrl As Control
			Dim lApplPanel As ApplicationArea.CApplPanel
			For Each lCtrl In Me.Controls
				If lCtrl.GetType.Equals(GetType(CApplPanel)) Then
					lApplPanel = lCtrl
					' Update parameter grid
					lConstr = lApplPanel.UpdateNodeItems()
					' Once one panel reports a violation the result stays False, but the remaining
					' panels are still updated.
					If result = True Then
						' True if no constraints violated
						result = lConstr
					End If
				End If
			Next

			Return result
		End Function

		' Update item states
		Private Function UpdateNodeItemStates(ByVal aCyclicUpdate As Boolean) As Boolean
			If m_SelTreeNode Is Nothing Then
				Return False
			End If

			Dim result As Boolean = True
			Dim lConstr As Boolean = False
			Dim lCtrl As Control
			Dim lApplPanel As ApplicationArea.CApplPanel
			For Each lCtrl In Me.Controls
				If lCtrl.GetType.Equals(GetType(CApplPanel)) Then
					lApplPanel = lCtrl
					' Update node item states of the panel
					lConstr = lApplPanel.UpdateNodeItemStates(aCyclicUpdate)
					' Every panel is still updated after a False result; only the first False is
					' kept.
					If result Then
						' True if no constraints violated
						result = lConstr
					End If
				End If
			Next
			Return result
		End Function

		' Validate.Parameters
		''''''''''
		'''   ValidateParameters
		'''		Starts the validation of the right components
		'''
		'''   Result:	<methodResult>:				Boolean
		'''
		'''   Created:	13.06.2001
		''''''''''
		Private Function ValidateParameters() As Boolean
			' ValidateParameters
			Dim result As Boolean = True
			Dim lConstr As Boolean = False
			Dim lCtrl As Control
			Dim lApplPanel As ApplicationArea.CApplPanel
			For Each lCtrl In Me.Controls
				If lCtrl.GetType.Equals(GetType(CApplPanel)) Then
					lApplPanel = lCtrl
					lConstr = lApplPanel.ValidateParameters()
					' All panels validate even after one fails, so each can show its own
					' violations.
					If result Then
						result = lConstr
					End If
				End If
			Next
			Return result
		End Function
		Private Sub UpdateOnlineLabelColor(ByVal aCommnuciationSet As Boolean)
			If Me.m_OnlineLabel Is Nothing Then
				Return
			End If
			' The online color shows only while communication is set; otherwise the label is
			' transparent.
			If aCommnuciationSet Then
				Me.m_OnlineLabel.BackColor = Me.m_OnlineBackColor
			Else
				Me.m_OnlineLabel.BackColor = Color.Transparent
			End If
		End Sub

		Private Sub UpdateOnlineLabelTexts()
			If Me.m_OnlineLabel Is Nothing OrElse Me.m_GUIDataServer Is Nothing Then
				Return
			End If
			' Two keys are requested, and both result entries are read, so the data server must
			' return at least two texts.
			Dim lKeys(1) As String
			lKeys(0) = "GuiOnlineDialog"
			lKeys(1) = "GuiSbDssDeviceToolTip"
			Dim lTexts() As String
			lTexts = Me.m_GUIDataServer.GetDictionaryTexts("STRING", lKeys)

			' The leading space keeps the text off the label's left edge.
			Me.m_OnlineLabel.Text = " " & lTexts(0)
			Me.ToolTip1.SetToolTip(Me.m_OnlineLabel, lTexts(1))
		End Sub

		Private Sub UpdateParameterActionDone()
			Dim lCtrl As Control
			Dim lApplPanel As ApplicationArea.CApplPanel
			For Each lCtrl In Me.Controls
				If lCtrl.GetType.Equals(GetType(CApplPanel)) Then
					lApplPanel = lCtrl
					lApplPanel.UpdateParameterActionDone()
				End If
			Next

		End Sub

		' TabStop
		Private Sub UpdateTabStop()
			' Set the TabStop value of the application area control
			Dim lCtrl As Control
			Dim lApplPanel As ApplicationArea.CApplPanel
			For Each lCtrl In Me.Controls
				If lCtrl.GetType.Equals(GetType(CApplPanel)) Then
					lApplPanel = lCtrl
					' The area accepts focus by Tab if any panel does.
					If lApplPanel.TabStop Then
						Me.TabStop = True
						Exit Sub
					End If
				End If
			Next
			Me.TabStop = False
		End Sub

		' SetBackColor
		Private Sub UpdateBackColor(ByVal aBackcolor As System.Drawing.Color)
			Dim lCtrl As Control
			Dim lApplPanel As ApplicationArea.CApplPanel
			For Each lCtrl In Me.Controls
				If lCtrl.GetType.Equals(GetType(CApplPanel)) Then
					lApplPanel = lCtrl
					lApplPanel.BackColor = aBackcolor
				End If
			Next
		End Sub

		' SetFont
		Private Sub UpdateFont(ByVal aFont As System.Drawing.Font)
			Dim lCtrl As Control
			Dim lApplPanel As ApplicationArea.CApplPanel
			For Each lCtrl In Me.Controls
				If lCtrl.GetType.Equals(GetType(CApplPanel)) Then
					lApplPanel = lCtrl
					lApplPanel.Font = aFont
				End If
			Next
		End Sub

		' BorderStyle
		Private Sub UpdateBorderStyle(ByVal aBorderStyle As BorderStyle)
			Dim lCtrl As Control
			Dim lApplPanel As ApplicationArea.CApplPanel
			For Each lCtrl In Me.Controls
				If lCtrl.GetType.Equals(GetType(CApplPanel)) Then
					lApplPanel = lCtrl
					lApplPanel.BorderStyle = aBorderStyle
				End If
			Next
			Me.pnlApplArea.BorderStyle = Me.m_BorderStyle
		End Sub

		' CommunicationSet
		Private Sub UpdateCommunicationSet(ByVal aCommunicationSet As Boolean)
			' The value is stored so panels created later start with it.
			m_CommunicationSet = aCommunicationSet

			' Right panel (all cagetories) are all application specific and
			' therefor call of method in above named classes
			Dim lCtrl As Control
			Dim lApplPanel As ApplicationArea.CApplPanel
			For Each lCtrl In Me.Controls
				If lCtrl.GetType.Equals(GetType(CApplPanel)) Then
					lApplPanel = lCtrl
					lApplPanel.CommunicationSet = aCommunicationSet
				End If
			Next
			Me.UpdateOnlineLabelColor(aCommunicationSet)
		End Sub

		' Language
		Private Sub UpdateLanguage(ByVal aLanguage As Integer)
			' Right panel (all cagetories) are all application specific and
			' therefor call of method in above named classes
			Dim lCtrl As Control
			Dim lApplPanel As ApplicationArea.CApplPanel
			For Each lCtrl In Me.Controls
				If lCtrl.GetType.Equals(GetType(CApplPanel)) Then
					lApplPanel = lCtrl
					lApplPanel.Language = aLanguage
				End If
			Next
			Me.UpdateOnlineLabelTexts()
		End Sub

		' Locked
		Private Sub UpdateLocked(ByVal aLocked As Boolean)
			' Stored for panels created later.
			m_Locked = aLocked

			' Right panel (all cagetories) are all application specific and
			' therefor call of method in above named classes
			Dim lCtrl As Control
			Dim lApplPanel As ApplicationArea.CApplPanel
			For Each lCtrl In Me.Controls
				If lCtrl.GetType.Equals(GetType(CApplPanel)) Then
					lApplPanel = lCtrl
					lApplPanel.Locked = aLocked
				End If
			Next
		End Sub

		' Enabled
		Private Sub UpdateEnabled(ByVal aEnabled As Boolean)
			' With IGNORE_DISABLING set, enable and disable requests only reach the panels during
			' a parameter action.
			If Me.m_IgnoreDisabling And Not Me.m_ParameterActionActive Then
				Return
			End If
			Dim lCtrl As Control
			Dim lApplPanel As ApplicationArea.CApplPanel
			For Each lCtrl In Me.Controls
				If lCtrl.GetType.Equals(GetType(CApplPanel)) Then
					lApplPanel = lCtrl
					lApplPanel.Enabled = aEnabled
				End If
			Next
		End Sub

		' UserLevel
		Private Sub UpdateUserLevel(ByVal aUserLevel As Integer)
			' Stored for panels created later and for the visibility check in HasVisibleNodeItems.
			m_UserLevel = aUserLevel
			Dim lCtrl As Control
			Dim lApplPanel As ApplicationArea.CApplPanel
			For Each lCtrl In Me.Controls
				If lCtrl.GetType.Equals(GetType(CApplPanel)) Then
					lApplPanel = lCtrl
					lApplPanel.UserLevel = aUserLevel
				End If
			Next
		End Sub

		' Update Layout
		Private Sub UpdateLayout()
			If Me.m_Splitter Is Nothing Then
				If Me.m_PanelParameterGrid Is Nothing And _
				   Me.m_PanelExternControl Is Nothing Then
					' With no panels, the placeholder panel covers the whole client area. When a
					' panel exists without a splitter, docking alone sizes it.
					Me.pnlApplArea.Bounds = Me.ClientRectangle
					Return
				End If
			Else
				Dim lClientHeight As Integer
				Dim lPanelHeight As Integer

				' The Extern control and the parameters grid are splitted
				lClientHeight = Me.ClientSize.Height
				' Example: a client height of 400, a preferred extern height of 120 and a splitter
				' height of 4 give 276, the bottom the grid should reach.
				lPanelHeight = lClientHeight - _
					Me.m_PreferredExternControlHight - _
					Me.m_Splitter.Height


				' The preferred extern height plus the splitter fills the client area or more, for
				' example a client height of 100 against 120. The layout is left unchanged.
				If lPanelHeight <= 0 Then
					Return
				End If

				' The Parameters grid exists
				If Me.m_PanelParameterGrid Is Nothing Then
					Return
				End If

				' Test if splitter need to be repositioned
				If Me.m_PanelParameterGrid.Bottom <> lPanelHeight Then
					' The splitter is not well positionned
					If lPanelHeight < Me.m_Splitter.MinSize Then
						lPanelHeight = Me.m_Splitter.MinSize
					End If
					If lPanelHeight > lClientHeight - Me.m_Splitter.MinExtra Then
						lPanelHeight = lClientHeight - Me.m_Splitter.MinExtra
					End If
					' The grid is docked Top, so its height is the target bottom minus its top. An
					' online label above it raises Top.
					Me.m_PanelParameterGrid.Height = lPanelHeight - Me.m_PanelParameterGrid.Top
				End If
			End If
		End Sub

		' Dock style
		Private Sub UpdateDockStyle()
			If Me.m_PanelParameterGrid Is Nothing And _
			   Me.m_PanelExternControl Is Nothing Then
				Return
			End If
			Dim lParamDockStyle As DockStyle
			lParamDockStyle = DockStyle.Fill
			' The Extern control and the parameters grid are splitted
			If Me.m_PanelParameterGrid IsNot Nothing Then
				' The grid fills the area unless a visible extern panel shares it; then the grid
				' is docked Top above it.
				If Me.m_PanelExternControl IsNot Nothing AndAlso Me.m_PanelExternControl.Visible Then
					lParamDockStyle = DockStyle.Top
				End If
				Me.m_PanelParameterGrid.Dock = lParamDockStyle
			End If
			If Me.m_PanelExternControl IsNot Nothing AndAlso Me.m_PanelExternControl.Visible Then
				Me.m_PanelExternControl.Dock = DockStyle.Fill
			End If
		End Sub

		''''''''''
		'''   GetTableIconByPath
		'''
		'''   Parameter:	<aPath>:					Path of the icon file
		'''
		'''   Result:	<aIcon>:					The icon or Nothing if the file doesn't exist
		'''
		'''   Created:	12.10.2004
		''''''''''
		Private Function GetTableIconByPath(ByVal aPath As String) As Drawing.Icon
			' GetTableIconByPath
			If Not File.Exists(aPath) Then
				Return Nothing
			End If

			Return New Drawing.Icon(aPath)
		End Function

		Private Sub DisposeIcons(ByVal aImageList As Hashtable)
			For Each lEntry As Object In aImageList.Values
				Dim lIcon As Drawing.Icon = TryCast(lEntry, Drawing.Icon)
				If lIcon IsNot Nothing Then
					lIcon.Dispose()
				End If
			Next
		End Sub

		''''''''''
		'''   Read the Configurations out of the Data Server
		'''
		'''   Parameter:	aConfEntries:				Configuration entries
		'''				applPath:							Section path passed from signature sensor
		'''
		'''   Created:	13.06.2001
		'''
		'''   !!! Must be a method because the DataAccess Var must be defined
		''''''''''
		Private Sub SetConfiguration(ByVal aConfEntries As System.Collections.Hashtable, ByVal applPath As String)
			Dim lEntriesReadDB As Boolean
			Dim lIsUnknown As Boolean
			Dim lConfValue As String
			Dim lConfKey As String
			Dim lBackColor As Color
			Dim lSplitterBackcolor As Color
			Dim lOnlineBackColor As Color
			Const C_BACKCOLOR As String = "BACKCOLOR"												' Key For Background Color
			Const C_SPLITTER_BACKCOLOR As String = "SPLITTER_BACKCOLOR"							' Key For splitter color
			Const C_3DVIEW As String = "3D_VIEW"													' Key for 3D View ON/OFF
			Const C_SEPARATOR_BACKCOLOR As String = "SEPARATOR_BACKCOLOR"							' Key for separator backcolor ON/OFF
			Const C_SEPARATOR_FORECOLOR As String = "SEPARATOR_FORECOLOR"							' Key for separator forecolor ON/OFF
			Const C_COLUMN_ORDER As String = "COLUMN_ORDER"											' Key for column order
			Const C_COLUMN_VISIBLE As String = "COLUMN_VISIBLE"										' Key for column visible
			Const C_GRIDHEADER_BACKCOLOR As String = "GRIDHEADER_BACKCOLOR"							' Key for column header backcolor
			Const C_GRIDHEADER_FORECOLOR As String = "GRIDHEADER_FORECOLOR"							' Key for column header forecolor
			Const C_DISPLAY_CYCLIC_REFRESH_ICON As String = "DISPLAY_CYCLIC_REFRESH_ICON"			' Key for displaying the cyclin update icons
			Const C_IGNORE_DISABLING As String = "IGNORE_DISABLING"													' Key for ignoring disabling of leaves in the tree
			Const C_SHOW_GUI_MODE As String = "SHOW_GUI_MODE"												' Key for displaying GUI Mode (online/offline...) into application area
			Const C_ONLINE_BACKCOLOR As String = "ONLINE_BACKCOLOR"

			For Each lConfKey In aConfEntries.Keys
				Dim lConfValue1 As Object
				lConfValue1 = aConfEntries.Item(lConfKey)
				' Values are trimmed before use. A Nothing value in the table would throw on
				' ToString.
				lConfValue = lConfValue1.ToString.Trim
				lEntriesReadDB = False
				lIsUnknown = False

				Select Case lConfKey
					Case C_BACKCOLOR
						lBackColor = CGUIHelpers.ColorFromConfiguration(lConfValue)
						' Comparing with Nothing tests against the default Color, so a default
						' result is not applied and is logged.
						If lBackColor <> Nothing Then
							Me.BackColor = lBackColor
							lEntriesReadDB = True
						End If

					Case C_SPLITTER_BACKCOLOR
						lSplitterBackcolor = CGUIHelpers.ColorFromConfiguration(lConfValue)
						If lSplitterBackcolor <> Nothing Then
							Me.SplitterBackcolor = lSplitterBackcolor
							lEntriesReadDB = True
						End If

					Case C_3DVIEW
						' 1 = True
						If (String.Compare(lConfValue, Boolean.FalseString, True) = Nothing) Or _
						   String.Compare(lConfValue, Boolean.TrueString, True) = Nothing Then
							If Boolean.Parse(lConfValue) Then
								' Setting the property repaints the panels only when the style
								' actually changes.
								Me.BorderStyle = BorderStyle.Fixed3D
							Else
								Me.BorderStyle = BorderStyle.None
							End If
							lEntriesReadDB = True
						End If

					' These keys are accepted so they are not logged, but this control does not
					' apply them.
					Case C_SEPARATOR_BACKCOLOR, C_SEPARATOR_FORECOLOR, C_COLUMN_ORDER, C_COLUMN_VISIBLE, C_GRIDHEADER_BACKCOLOR, C_GRIDHEADER_FORECOLOR, C_DISPLAY_CYCLIC_REFRESH_ICON
						' not used and not error
						lEntriesReadDB = True

					Case C_IGNORE_DISABLING
						If (String.Compare(lConfValue, Boolean.FalseString, True) = Nothing) Or _
						   String.Compare(lConfValue, Boolean.TrueString, True) = Nothing Then
							Me.m_IgnoreDisabling = Boolean.Parse(lConfValue)
							lEntriesReadDB = True
						End If

					Case C_SHOW_GUI_MODE
						If (String.Compare(lConfValue, Boolean.FalseString, True) = Nothing) Or _
						   String.Compare(lConfValue, Boolean.TrueString, True) = Nothing Then
							Me.m_bShowGuiMode = Boolean.Parse(lConfValue)
							lEntriesReadDB = True
						End If

					Case C_ONLINE_BACKCOLOR
						lOnlineBackColor = CGUIHelpers.ColorFromConfiguration(lConfValue)
						If lOnlineBackColor <> Nothing Then
							Me.m_OnlineBackColor = lOnlineBackColor
							lEntriesReadDB = True
						End If

					Case Else
						lIsUnknown = True
				End Select

				If Not lEntriesReadDB Then
					' Get the application name
					Dim lKey As String = System.Enum.GetName(GetType(TableNames), TableNames.ApplicationArea)

					' An unknown key is logged at Error with ApplicationAreaConfigEntryInvalid. A
					' known key with an unusable value is logged at Info with
					' ApplicationAreaConfigEntryUnknown.
					If lIsUnknown Then
						' Log Entry could not be evaluated
						ChangedGUI( _
								New CGUIControlEventData( _
								String.Format(CGUIMessages.Item(CGUIMessages.Keys.ApplicationAreaConfigEntryInvalid), lKey, lConfKey), _
								System.Reflection.MethodBase.GetCurrentMethod(), _
								MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.[Error] _
								), Me)
					Else
						' Log Entry is not enabled to evaluate
						ChangedGUI( _
								New CGUIControlEventData( _
								String.Format(CGUIMessages.Item(CGUIMessages.Keys.ApplicationAreaConfigEntryUnknown), lKey, lConfKey), _
								System.Reflection.MethodBase.GetCurrentMethod(), _
								MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Info _
								), Me)
					End If

				End If
			Next
		End Sub

#End Region 'Private Methods

#Region "GUI - Notifications"
		''''''''''
		'''   ChangedGUIParameterButtonClicked
		'''
		'''   Parameter:	<aParameter>:				The clicked parameter
		''''''''''
		Private Function ChangedGUIParameterButtonClicked(ByVal aParameter As IGUIParameter) As Boolean
			Dim lEventData As New CApplAreaEventData(CApplAreaEventData.EventIdentifier.UpdateEvent_ParameterActionClicked, aParameter)
			Dim lRes As CGUIEventData.eResult = ChangedGUI(lEventData, Me)
			' Only resultError rejects the action; any other result counts as OK. The pre-edit and
			' post-edit checks require resultOK exactly.
			If lRes = CGUIEventData.eResult.resultError Then
				' Don't press button if not ok
				Return False
			Else
				' Press button if ok
				Return True
			End If
		End Function

		''''''''''
		'''   ChangedGUIParameterDoPreEdit
		'''
		'''   Parameter:	<aParameter>:				The parameter by which the pre-edit is  started
		''''''''''
		Private Function ChangedGUIParameterDoPreEdit(ByVal aParameter As IGUIParameter) As Boolean
			' ChangedGUIParameterDoPreEdit
			Dim lEventData As New CApplAreaEventData(CApplAreaEventData.EventIdentifier.UpdateEvent_PreEdit_Parameter, aParameter)
			' True only for resultOK.
			Return ChangedGUI(lEventData, Me) = CGUIEventData.eResult.resultOK
		End Function

		''''''''''
		'''   ChangedGUINodeDoPreEdit
		'''
		'''   Parameter:	<aNode>:				The node by which the pre-edit is  started
		''''''''''
		Private Function ChangedGUINodeDoPreEdit(ByVal aNode As IGUINavigationNode) As Boolean
			' ChangedGUINodeDoPreEdit
			Dim lEventData As New CApplAreaEventData(CApplAreaEventData.EventIdentifier.UpdateEvent_PreEdit_Node, aNode)
			Return ChangedGUI(lEventData, Me) = CGUIEventData.eResult.resultOK
		End Function

		''''''''''
		'''   ChangedGUINodeDoPostEdit
		'''
		'''   Parameter:	<aNode>:				The node whose editing is finished
		''''''''''
		Private Function ChangedGUINodeDoPostEdit(ByVal aNode As IGUINavigationNode) As Boolean
			Dim lEventData As New CApplAreaEventData(CApplAreaEventData.EventIdentifier.UpdateEvent_PostEdit_Node, aNode)
			Return ChangedGUI(lEventData, Me) = CGUIEventData.eResult.resultOK
		End Function

		''''''''''
		'''   ChangedGUIEditParameter
		'''
		'''   Parameter:	<aParameter>:				The changed parameter
		'''				<aValue>:					The value entered
		''''''''''
		Private Function ChangedGUIEditParameter(ByVal aParameter As IGUIParameter, ByVal aValue As String) As Boolean
			' ChangedGUIEditParameter
			Dim lEventData As New CApplAreaEventData(CApplAreaEventData.EventIdentifier.UpdateEvent_EditParameter, aParameter, aValue)
			Return ChangedGUI(lEventData, Me) = CGUIEventData.eResult.resultOK
		End Function

		''''''''''
		'''   ChangedGUISimulateButtonClicked
		'''
		'''   Parameter:	<aButtonID>:				The clicked button
		''''''''''
		Private Function ChangedGUISimulateButtonClicked(ByVal aButtonID As ActionAreaButton) As Boolean
			Dim lEventData As New MIDETRA.DTM.GUI.Controls.ActionArea.CActionAreaEventData(MIDETRA.DTM.GUI.Controls.ActionArea.CActionAreaEventData.EventIdentifier.UpdateEvent_ButtonClicked, aButtonID)
			Dim lRes As CGUIEventData.eResult = ChangedGUI(lEventData, Me)
			If lRes = CGUIEventData.eResult.resultError Then
				' Don't press button if not ok
				Return False
			Else
				' Press button if ok
				Return True
			End If
		End Function

#End Region

#Region "Highlevel GUI - Update-Function"
		''''''''''
		'''   UpdateGUI
		'''
		'''   Parameter:	<aEventData>:				The update event data
		'''
		'''   Result:	<>:							eResult (OK, error)
		'''
		'''   Possible Updates:
		'''				UserLevel, CommunicationSet, SelectedNode, Language, Locked, ControlEnabled,...
		'''
		'''   Created:	26.03.2001
		''''''''''
		Public Overrides Function UpdateGUI(ByVal aEventData As CGUIEventData) As CGUIEventData.eResult
			' Default result of this method
			Dim lResult As CGUIEventData.eResult = CGUIEventData.eResult.resultOK

			Select Case aEventData.EventId
				Case CGUIEventData.EventIdentifier.UpdateEvent_UserLevel
					Dim lEventDataControl As CGUIControlEventData = aEventData
					If lEventDataControl IsNot Nothing Then
						Me.UpdateUserLevel(lEventDataControl.UserLevel)
					End If
				Case CGUIEventData.EventIdentifier.UpdateEvent_CommunicationSet
					Dim lEventDataControl As CGUIControlEventData = aEventData
					If lEventDataControl IsNot Nothing Then
						Me.UpdateCommunicationSet(lEventDataControl.CommunicationIsSet)
					End If
				Case CGUIEventData.EventIdentifier.UpdateEvent_OnlineMode
					' Update all images
					Dim lApplAreaEventData As CApplAreaEventData
					Dim lFileNames As IDictionaryEnumerator
					Dim lFileID As String
					Dim lFileName As String
					lApplAreaEventData = aEventData

					' If online mode use an icon for online otherwise an icon for offline is used
					Me.m_bOnlineMode = lApplAreaEventData.OnlineMode()

					If Me.m_ValueImageList IsNot Nothing Then
						Me.DisposeIcons(Me.m_ValueImageList)
						Me.m_ValueImageList.Clear()
					End If
					If Me.m_ParameterImageList IsNot Nothing Then
						Me.DisposeIcons(Me.m_ParameterImageList)
						Me.m_ParameterImageList.Clear()
					End If
					' And initialize again
					Me.m_ValueImageList = New Hashtable
					Me.m_ParameterImageList = New Hashtable
					lFileNames = lApplAreaEventData.ValueImageList.GetEnumerator


					While lFileNames.MoveNext
						lFileID = lFileNames.Key
						lFileName = lApplAreaEventData.ValueImageList.Item(lFileID)

						' A missing file still adds its key, with a Nothing icon. Keys come from a
						' dictionary enumeration, so Add does not meet duplicates.
						Me.m_ValueImageList.Add(lFileID, GetTableIconByPath(lFileName))
					End While

					lFileNames = lApplAreaEventData.ParameterImageList.GetEnumerator
					While lFileNames.MoveNext
						lFileID = lFileNames.Key
						lFileName = lApplAreaEventData.ParameterImageList.Item(lFileID)

						Me.m_ParameterImageList.Add(lFileID, GetTableIconByPath(lFileName))
					End While

					'**************************************************
					'   Update ShowInvisibleParameter Property
					'**************************************************
					Me.m_ShowInvisibleParameter = lApplAreaEventData.ShowInvisibleParameter

					'**************************************************
					'   Update Configuration entries
					'**************************************************
					' Either read Configuration entries
					If lApplAreaEventData.ConfigurationEntries IsNot Nothing AndAlso _
							(lApplAreaEventData.ConfigurationEntries.Count > 0) Then

						' The same table is kept and handed to parameter grids created later.
						Me.m_ConfigurationEntries = lApplAreaEventData.ConfigurationEntries
						Me.SetConfiguration(lApplAreaEventData.ConfigurationEntries, Nothing)

					End If

				Case CGUIEventData.EventIdentifier.UpdateEvent_CyclicGuiData
					Dim lEventDataControl As CGUIControlEventData = aEventData
					If lEventDataControl IsNot Nothing Then
						Dim lUpdate As Boolean = UpdateNodeItemStates(lEventDataControl.CyclicUpdate)
					End If

				Case CGUIEventData.EventIdentifier.UpdateEvent_BeginParameterAction
					' The flag must be set before disabling, because UpdateEnabled ignores
					' requests while IGNORE_DISABLING is on unless a parameter action is active.
					Me.m_ParameterActionActive = True
					Me.UpdateEnabled(False)

				Case CGUIEventData.EventIdentifier.UpdateEvent_EndParameterAction
					' Re-enable before clearing the flag, for the same reason. Swapping the two
					' lines would leave the panels disabled when IGNORE_DISABLING is on.
					Me.UpdateEnabled(True)
					Me.m_ParameterActionActive = False
					Me.UpdateParameterActionDone()

				Case CGUIEventData.EventIdentifier.UpdateEvent_SelectTreeNode
					'**************************************************
					'   Terminates Last Node and Close all Patterns
					'**************************************************
					Dim lEventDataNavigate As MIDETRA.DTM.GUI.Controls.NavigationArea.CNavigationAreaEventData
					lEventDataNavigate = aEventData
					If lEventDataNavigate Is Nothing Then
						Return 0
					End If

					Dim lOldNode As IGUINavigationNode
					lOldNode = Nothing
					If lEventDataNavigate.GUIDataServer IsNot Nothing AndAlso lEventDataNavigate.GUIDataServer.Mirror IsNot Nothing Then
						' The group found by SelectedNodeKey is passed as the coming node. Without
						' a data server or mirror it stays Nothing, so the pre-edit check and the
						' apply step are skipped.
						lOldNode = lEventDataNavigate.GUIDataServer.Mirror.GetGroup(lEventDataNavigate.SelectedNodeKey)
					End If

					' Get FieldOfActivity Node
					If Not Me.TerminateClientControls(lOldNode, False) Then
						Return 0
					End If

				Case CGUIEventData.EventIdentifier.UpdateEvent_SelectedTreeNodeChanged
					Dim lEventDataNavigate As MIDETRA.DTM.GUI.Controls.NavigationArea.CNavigationAreaEventData
					lEventDataNavigate = aEventData
					If lEventDataNavigate Is Nothing Then
						Return 0
					End If

					'**************************************************
					'   Init new Node and Close all Patterns
					'**************************************************
					If Not Me.InitializeClientControls(lEventDataNavigate.NavigationNode, lEventDataNavigate.GUIDataServer) Then
						Return 0
					End If

					' Language
				Case CGUIEventData.EventIdentifier.UpdateEvent_Language
					Dim lEventDataControl As CGUIControlEventData = aEventData
					If lEventDataControl IsNot Nothing Then
						Me.UpdateLanguage(lEventDataControl.LanguageId)
					End If

					' Take over changed Parameters to DataSource
				Case CGUIEventData.EventIdentifier.UpdateEvent_ApplyToDataSource
					Dim lDoApply As Boolean
					lDoApply = DoApplyToDataSource()

				Case CGUIEventData.EventIdentifier.UpdateEvent_ApplyParameterChanges
					Dim lUpdate As Boolean
					lUpdate = UpdateParameters() ' must be UPDATE that the parameters

					' TabStop is re-read after the panels take over their changes.
					UpdateTabStop() ' Reads wether the user can use the TabStop (does't work if set to false durring the PreHandleMesage )

				Case CGUIEventData.EventIdentifier.UpdateEvent_ValidateParameter
					' returns wether the constraints are violated
					Dim lValid As Boolean
					lValid = ValidateParameters()

				Case CGUIEventData.EventIdentifier.UpdateEvent_Save
					' Closing asks post-edit and lets panels refuse, but does not apply extern
					' data.
					If Not Me.TerminateClientControls(Nothing, False) Then
						Return 0
					End If

				Case CGUIEventData.EventIdentifier.UpdateEvent_DontSave
					'*****************************
					'  Close and remove Pattern, but do not test if Pattern is changed
					'   Parameter change will not beeing saved
					'*****************************
					If Not Me.TerminateClientControls(Nothing, True) Then
						Return 0
					End If

				Case CGUIEventData.EventIdentifier.UpdateEvent_LockedTrue
					' Locked
					Me.UpdateLocked(True)

				Case CGUIEventData.EventIdentifier.UpdateEvent_LockedFalse
					' UnLocked
					Me.UpdateLocked(False)

				Case CGUIEventData.EventIdentifier.UpdateEvent_DisableControl
					' Disable Control
					Me.UpdateEnabled(False)

				Case CGUIEventData.EventIdentifier.UpdateEvent_EnableControl
					' Enable Control
					Me.UpdateEnabled(True)

			End Select

			Return CGUIEventData.eResult.resultOK
		End Function

		Protected Overrides Function CommonGUIRelease() As Integer
			If Me.m_SelTreeNode IsNot Nothing Then
			End If
		End Function
#End Region

#Region "Self Events"


		''''''''''
		'''   CApplicationArea_BackColorChanged
		'''
		'''   Created:	26.03.2001
		''''''''''
		Private Sub CApplicationArea_BackColorChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.BackColorChanged
			' CApplicationArea_BackColorChanged
			Me.UpdateBackColor(Me.BackColor)
		End Sub

		''''''''''
		'''   CApplicationArea_FontChanged
		'''
		'''   Created:	26.03.2001
		''''''''''
		Private Sub CApplicationArea_FontChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.FontChanged
			' CApplicationArea_FontChanged
			Me.UpdateFont(Me.Font)
		End Sub

		''''''''''
		'''   Event Disposed()
		'''
		'''   Created:	26.03.2001
		''''''''''
		Private Sub CApplicationArea_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
			' CApplicationArea_Disposed
			ChangedGUI(New CGUIControlEventData("", System.Reflection.MethodBase.GetCurrentMethod, ITracer.RTSeverity.Detail), Me)
		End Sub

		''''''''''
		'''   Handels Layout Refresh
		'''
		'''   Created:	26.03.2001
		'''
		''''''''''
		Private Sub CApplicationArea_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles MyBase.Layout
			' RePaint controls
			If Me.m_SplitterMoving Then
				' Layout cannot be updated when the splitter was moved by the user
				Return
			End If
			Me.UpdateLayout()
		End Sub

		''''''''''
		'''   m_Splitter_SplitterMoved
		'''
		'''   Created:	26.03.2001
		''''''''''
		Private Sub m_Splitter_SplitterMoved(ByVal sender As Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles m_Splitter.SplitterMoved
			' Only a drag that raised SplitterMoving is taken over. The new extern height becomes
			' the preferred height, so later resizes keep the user's split.
			If Not Me.m_SplitterMoving Then
				Return
			End If
			Me.m_SplitterMoving = False
			' Remember moved splitter hight
			Me.m_PreferredExternControlHight = Me.m_PanelExternControl.Height
			Me.UpdateLayout()
		End Sub

		''''''''''
		'''   m_Splitter_SplitterMoving
		'''
		'''   Created:	26.03.2001
		'''
		''''''''''
		Private Sub m_Splitter_SplitterMoving(ByVal sender As Object, ByVal e As System.Windows.Forms.SplitterEventArgs) Handles m_Splitter.SplitterMoving
			Me.m_SplitterMoving = True
		End Sub

		''''''''''
		'''   m_OnlineLabel_Click
		''''''''''
		Private Sub m_OnlineLabel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_OnlineLabel.Click
			' Active is switched off and on again whenever the label is clicked.
			Me.ToolTip1.Active = False
			Me.ToolTip1.Active = True
		End Sub

		''''''''''
		'''   m_PanelParameterGrid_Disposed
		'''
		'''   Created:	26.03.2001
		''''''''''
		Private Sub m_PanelParameterGrid_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_PanelParameterGrid.Disposed
			' Clear the field before re-docking, so UpdateDockStyle and TerminateSplitter see the
			' panel as gone.
			Me.m_PanelParameterGrid = Nothing
			Me.UpdateDockStyle()
			Me.TerminateSplitter()
			Me.UpdateLayout()
		End Sub

		''''''''''
		'''   m_PanelExternControl_Disposed
		'''
		'''   Created:	26.03.2001
		''''''''''
		Private Sub m_PanelExternControl_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_PanelExternControl.Disposed
			Me.m_PanelExternControl = Nothing
			Me.UpdateDockStyle()
			Me.TerminateSplitter()
			Me.UpdateLayout()
		End Sub

		''''''''''
		'''   m_Splitter_Disposed
		'''
		'''   Created:	26.03.2001
		''''''''''
		Private Sub m_Splitter_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Splitter.Disposed
			Me.m_Splitter = Nothing
		End Sub

#End Region

	End Class
End Namespace
