' Shows a hierarchy of navigation nodes in a tree view driven by mediator events, and reports
' selection, size and configuration problems back through ChangedGUI. UpdateGUI is the entry
' point: a NavigationSetTreeViewStructure event stores the root node and data server, applies
' configuration entries, builds the tree and loads dictionary text. Later events re-sync the tree
' for a new user level, refresh node states or texts, or select a node by key. Tree nodes whose
' data is not visible at the current user level are detached and parked in m_InvisibleNodes by
' key, so a later pass can reinsert the same node objects with their subtrees. A width of zero
' means hidden; the hidden and width fields change only when a SizeChanged notification succeeds,
' and BeforeSelect can veto a selection while AfterSelect stores its outcome for a later
' NavigationSelectTreeNode request.
#If NotConfigured = 0 Then
Imports MIDETRA.DTM.GUI.Pattern.Mediator
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.IO
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Global.Tracing
Namespace NavigationArea
    Public Class CNavigationArea

        ''' <summary>
        ''' Width at the last accepted hidden/visible notification; it is only written, in
        ''' ChangedGUIHiddenChanged.
        ''' </summary>
        Private m_LastWidth As Integer
        ''' <summary>
        ''' Hidden state at the last accepted notification; TreeView1_SizeChanged compares it with
        ''' the current width so that a notification goes out only when the state flips.
        ''' </summary>
        Private m_Hidden As Boolean
        ''' <summary>
        ''' Last nonzero width, which the toolbar toggle restores when the area is shown again.
        ''' </summary>
        Private m_LastExpandedWidth As Integer
        ''' <summary>
        ''' User level passed to every visibility, lock and expansion check on the data nodes; set
        ''' by NavigationSetUserLevel.
        ''' </summary>
        Private m_UserLevel As Integer
        ''' <summary>
        ''' Root of the navigation data; its Key is also the key of the single top-level tree node.
        ''' </summary>
        Private m_NavigationRootNode As IGUINavigationNode
        ''' <summary>
        ''' Tree nodes removed because their data node is invisible at the current user level, keyed
        ''' by node key, so that reinsertion reuses the node together with its subtree.
        ''' </summary>
        Private m_InvisibleNodes As Hashtable
        ''' <summary>
        ''' Set after the first build; once True, SetTreeViewNodes stops expanding nodes from the
        ''' data, so later re-syncs keep the user's expand state.
        ''' </summary>
        Private m_TreeViewCreated As Boolean
        ''' <summary>
        ''' Set from HIDE_NAVIGATION_IF_NO_CHILD_NODES; False until configured.
        ''' </summary>
        Private m_ConfigHiddenIfNoChilds As Boolean
        ''' <summary>
        ''' Set by SetCommunicationIsSet and passed to the context menu checks.
        ''' </summary>
        Private m_CommunicationIsSet As Boolean
        ''' <summary>
        ''' Passed with m_Disabled to the readable/writeable checks of the context menu.
        ''' </summary>
        Private m_Locked As Boolean
        Private m_Disabled As Boolean
        ''' <summary>
        ''' Node taken from the last NavigationGetTreeNode event.
        ''' </summary>
        Private m_SelTreeNode As IGUINavigationNode
        ''' <summary>
        ''' Outcome of the last AfterSelect notification; it starts True so that a select request is
        ''' not failed before any selection has happened.
        ''' </summary>
        Private m_SuccessAfterSelected As Boolean
        ''' <summary>
        ''' Mirror used by the context menu handlers to look up groups by node key; set only by
        ''' NavigationGetTreeNode when the event carries a data server.
        ''' </summary>
        Private m_GUIMirror As IGUIMirror
        Private m_GUIDataServer As IGUIDataServer
        ''' <summary>
        ''' Set from IGNORE_DISABLING; when True, ObjectsDisabling and ObjectsDisabled leave Enabled
        ''' unchanged.
        ''' </summary>
        Private m_IgnoreDisabling As Boolean
        ''' <summary>
        ''' While True, context menu items 0 and 4, which are checked against the whole data set,
        ''' stay disabled.
        ''' </summary>
        Private m_bOnlineMode As Boolean
        Public Sub New()
            MyBase.New()

            ' Width is read before InitializeComponent runs, so these start from the control's
            ' size at that point; the Load handler reports the hidden state again later.
            m_Hidden = Me.Width = 0
            m_LastExpandedWidth = Me.Width
            m_InvisibleNodes = New Hashtable
            m_ConfigHiddenIfNoChilds = False
            m_SuccessAfterSelected = True
            'This call is required by the Windows Form Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call
            PostInitializeComponent()
        End Sub
        ''' <summary>
        ''' Exposes the designer's tree view; the code uses this property and TreeView1 for the same
        ''' control.
        ''' </summary>
        Public ReadOnly Property TreeView() As CTreeView
            Get
                TreeView = TreeView1
            End Get
        End Property
        ''' <summary>
        ''' Default images are loaded first so that TNI_ entries applied later in SetConfiguration
        ''' overwrite them one state at a time.
        ''' </summary>
        Private Sub PostInitializeComponent()
            Call TreeView.InitializeDefaultTreeViewImages()
        End Sub
        ''' <summary>
        ''' Any parameter state without its own case maps to Initial.
        ''' </summary>
        Private Function ParameterStateToNodeState(ByVal aParameterState As ParameterState) As NodeDataSetStates
            Select Case aParameterState
                Case ParameterState.initial
                    Return NodeDataSetStates.Initial
                Case ParameterState.validModified
                    Return NodeDataSetStates.ValidModified
                Case ParameterState.invalidModified
                    Return NodeDataSetStates.InvalidModified
                Case Else
                    Return NodeDataSetStates.Initial
            End Select
        End Function
        ''' <summary>
        ''' Resolves a configured path; empty or Nothing yields "", which SetTreeViewImageList
        ''' treats as failure. A path without a root is joined to the application path, e.g.
        ''' "img\a.bmp" with "C:\App" gives "C:\App\img\a.bmp", while a rooted path is kept.
        ''' GetFullPath then normalizes it, e.g. "C:\App\..\img\a.bmp" becomes "C:\img\a.bmp".
        ''' </summary>
        Private Function GetAbsolutePath(ByVal aConfigPath As String, ByVal aApplPath As String) As String
            If aConfigPath = "" Or aConfigPath Is Nothing Then
                Return ""
            End If
            Dim mRootPath As String
            Dim mAbsolutePath As String
            mRootPath = Path.GetPathRoot(aConfigPath)
            If mRootPath = "" Then
                mAbsolutePath = Path.Combine(aApplPath, aConfigPath)
            Else
                mAbsolutePath = aConfigPath
            End If
            mAbsolutePath = System.IO.Path.GetFullPath(mAbsolutePath)
            Return mAbsolutePath
        End Function
        ''' <summary>
        ''' Returns False for an empty path or a missing file, which makes SetConfiguration report
        ''' the entry as wrong; the bitmap is disposed in Finally even if the assignment throws.
        ''' </summary>
        Private Function SetTreeViewImageList(ByVal aTreeImageList As System.Windows.Forms.ImageList, ByVal aTreeNodeState As TreeNodeStates, ByVal aImgPath As String) As Boolean
            If aImgPath = "" Or aImgPath Is Nothing Then
                Return False
            End If

            If Not File.Exists(aImgPath) Then Return False
            Dim mBitmap As Bitmap
            mBitmap = New Bitmap(aImgPath)
            If mBitmap Is Nothing Then Return False
            Try
                ' The numeric value of the node state serves as the image index.
                aTreeImageList.Images(aTreeNodeState) = mBitmap
            Finally
                mBitmap.Dispose()
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Collapses the area to zero width only when configured and the tree holds just the root
        ''' with no child nodes; an area that is already hidden, or that has more than one top node,
        ''' is left alone.
        ''' </summary>
        Private Sub SetNavigationHiddenIfNoChilds()
            If Me.Width = 0 Then Return
            If TreeView.Nodes.Count <> 1 Then Return
            If m_NavigationRootNode Is Nothing Then Return
            Dim mRoot As CTreeNode
            ' Nodes are looked up by key; a missing root ends the check.
            mRoot = TreeView1.Nodes(m_NavigationRootNode.Key)
            If mRoot Is Nothing Then Return
            If mRoot.Nodes.Count <> 0 Then Return
            If m_ConfigHiddenIfNoChilds Then
                Me.Width = 0
                ' The hidden state is reported right away, so the mediator learns of the collapse
                ' without waiting for a size event.
                Call ChangedGUIHiddenChanged(Me.Width = 0)
            End If
        End Sub
        ''' <summary>
        ''' A failed text load is only reported as a message; callers carry on and the event result
        ''' is not affected.
        ''' </summary>
        Private Sub GetDictionaryText(ByVal aGUIDataServer As IGUIDataServer)
            If aGUIDataServer Is Nothing Then Return
            Dim mSuccess As Boolean
            mSuccess = TreeView.GetDictionaryText(aGUIDataServer)
            If mSuccess = False Then Call ChangedGUI(New CGUIControlEventData("No language text defined", System.Reflection.MethodBase.GetCurrentMethod()), Me)
        End Sub
        ''' <summary>
        ''' Applies each configuration key and its trimmed value. Boolean entries are accepted only
        ''' when the text is "true" or "false" in any letter case; anything else, e.g. "1" or "yes",
        ''' is reported as a wrong entry with error severity. Keys without a case are reported as
        ''' unknown with warning severity, and a failed image load also counts as a wrong entry.
        ''' </summary>
        Private Sub SetConfiguration(ByVal aConfEntries As Hashtable, ByVal applPath As String)
            Dim mEntry As String
            Dim mCase As String
            Dim lEntryOK As Boolean
            Dim lUnknownEntry As Boolean
            ' Hashtable order is undefined, so the entries must not depend on the order in which
            ' they are applied.
            For Each mCase In aConfEntries.Keys
                mEntry = aConfEntries(mCase).ToString.Trim
                lEntryOK = False
                lUnknownEntry = False
                Select Case mCase
                    Case "BACKCOLOR"
                        Dim mColor As Color = CGUIHelpers.ColorFromConfiguration(mEntry)
                        If Not mColor.IsEmpty Then
                            Me.BackColor = mColor
                            lEntryOK = True
                        End If
                    Case "FONT"
                        Dim mFont As Font = CGUIHelpers.FontFromConfiguration(mEntry)
                        If Not mFont Is Nothing Then
                            TreeView.Font = mFont
                            lEntryOK = True
                        End If
                    Case "SHOW_ROOT_LINES"
                        If String.Compare(mEntry, Boolean.FalseString, True) = 0 Or _
                            String.Compare(mEntry, Boolean.TrueString, True) = 0 Then
                            TreeView.ShowRootLines = Boolean.Parse(mEntry)
                            lEntryOK = True
                        End If
                    Case "SHOW_PLUS_MINUS"
                        If String.Compare(mEntry, Boolean.FalseString, True) = 0 Or _
                            String.Compare(mEntry, Boolean.TrueString, True) = 0 Then
                            TreeView.ShowPlusMinus = Boolean.Parse(mEntry)
                            lEntryOK = True
                        End If
                    Case "3D_VIEW"
                        If String.Compare(mEntry, Boolean.FalseString, True) = 0 Or _
                            String.Compare(mEntry, Boolean.TrueString, True) = 0 Then
                            If Boolean.Parse(mEntry) Then
                                TreeView1.BorderStyle = BorderStyle.Fixed3D
                            Else
                                TreeView1.BorderStyle = BorderStyle.None
                            End If
                            lEntryOK = True
                        End If
                    ' Each TNI_ key loads one image for one node state, with the path resolved
                    ' against the application path.
                    Case "TNI_NONE"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.none, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_INITIAL"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.initial, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_INITIAL_SELECTED"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.initialSelected, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_LEAF_INITIAL"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.leafInitial, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_LEAF_INITIAL_SELECTED"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.leafInitialSelected, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_LEAF_VALID_MODIFIED"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.leafValidModified, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_LEAF_VALID_MODIFIED_SELECTED"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.leafValidModifiedSelected, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_LEAF_INVALID_MODIFIED"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.leafInvalidModified, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_LEAF_INVALID_MODIFIED_SELECTED"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.leafInvalidModifiedSelected, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_COLLAPSED_INITIAL"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.collapsedInitial, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_COLLAPSED_INITIAL_SELECTED"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.collapsedInitialSelected, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_COLLAPSED_VALID_MODIFIED"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.collapsedValidModified, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_COLLAPSED_VALID_MODIFIED_SELECTED"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.collapsedValidModifiedSelected, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_COLLAPSED_INVALID_MODIFIED"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.collapsedInvalidModified, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_COLLAPSED_INVALID_MODIFIED_SELECTED"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.collapsedInvalidModifiedSelected, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_EXPANDED_INITIAL"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.expandedInitial, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_EXPANDED_INITIAL_SELECTED"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.expandedInitialSelected, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_EXPANDED_VALID_MODIFIED"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.expandedValidModified, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_EXPANDED_VALID_MODIFIED_SELECTED"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.expandedValidModifiedSelected, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_EXPANDED_INVALID_MODIFIED"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.expandedInvalidModified, GetAbsolutePath(mEntry, applPath))
                    Case "TNI_EXPANDED_INVALID_MODIFIED_SELECTED"
                        lEntryOK = SetTreeViewImageList(TreeView.ImageList, TreeNodeStates.expandedInvalidModifiedSelected, GetAbsolutePath(mEntry, applPath))
                    Case "NO_VISUAL_STYLES"
                        If String.Compare(mEntry, Boolean.FalseString, True) = 0 Or _
                        String.Compare(mEntry, Boolean.TrueString, True) = 0 Then
                            ' Only "true" changes anything; "false" is accepted as valid but
                            ' leaves the theme as it is, and the helper's return value is not
                            ' checked.
                            If Boolean.Parse(mEntry) Then
                                Dim lRet As Boolean = CGUIHelpers.SetNoWindowTheme(TreeView1.Handle)
                            End If
                            lEntryOK = True
                        End If
                    Case "HIDE_NAVIGATION_IF_NO_CHILD_NODES"
                        If String.Compare(mEntry, Boolean.FalseString, True) = 0 Or _
                            String.Compare(mEntry, Boolean.TrueString, True) = 0 Then
                            ' During NavigationSetTreeViewStructure this runs before the tree is
                            ' rebuilt, so UpdateGUI calls SetNavigationHiddenIfNoChilds again
                            ' after BuildTreeView.
                            m_ConfigHiddenIfNoChilds = Boolean.Parse(mEntry)
                            Call SetNavigationHiddenIfNoChilds()
                            lEntryOK = True
                        End If
                    Case "CONTEXT_MENU_AVAILABLE"
                        If String.Compare(mEntry, Boolean.FalseString, True) = 0 Or _
                            String.Compare(mEntry, Boolean.TrueString, True) = 0 Then
                            TreeView.ContextMenuAvailable = Boolean.Parse(mEntry)
                            lEntryOK = True
                        End If
                    Case "IGNORE_DISABLING"
                        If String.Compare(mEntry, Boolean.FalseString, True) = 0 Or _
                            String.Compare(mEntry, Boolean.TrueString, True) = 0 Then
                            m_IgnoreDisabling = Boolean.Parse(mEntry)
                            lEntryOK = True
                        End If
                    Case Else
                        lUnknownEntry = True
                End Select
                If Not lEntryOK Then
                    ' The enum name of the table is the first format argument and the offending
                    ' key the second.
                    Dim mTNTranslated As String = System.Enum.GetName(GetType(TableNames), TableNames.NavigationArea)
                    If lUnknownEntry Then
                        Call ChangedGUI(New CGUIControlEventData(String.Format(CGUIMessages.Item(CGUIMessages.Keys.ConfUnknownEntry), mTNTranslated, mCase), System.Reflection.MethodBase.GetCurrentMethod, ITracer.RTSeverity.warnings), Me)
                    Else
                        Call ChangedGUI(New CGUIControlEventData(String.Format(CGUIMessages.Item(CGUIMessages.Keys.ConfWrongEntry), mTNTranslated, mCase), System.Reflection.MethodBase.GetCurrentMethod, ITracer.RTSeverity.errors), Me)
                    End If
                End If
            Next
        End Sub


        ''' <summary>
        ''' Rebuilds from scratch: node states are refreshed on the data, the tree and the parked
        ''' invisible nodes are cleared, and the root node is added under the data key before the
        ''' recursive fill. m_TreeViewCreated is False only until the first build finishes, so
        ''' expansion from the data is applied on that first build and not on later ones.
        ''' </summary>
        Private Function BuildTreeView(ByVal aNodeData As IGUINavigationNode) As Boolean

            Dim mTNode As CTreeNode
            aNodeData.UpdateNodeState()
            TreeView1.Nodes.Clear()
            m_InvisibleNodes.Clear()
            Dim mCreated As Boolean
            mTNode = New CTreeNode(aNodeData.Key, 0)
            TreeView1.Nodes.Add(mTNode)
            mCreated = SetTreeViewNodes(aNodeData, mTNode)
            m_TreeViewCreated = mCreated
            ' The root's image is refreshed after its subtree has been filled.
            Call mTNode.UpdateTreeNodeImage()
            Return mCreated
        End Function
        ''' <summary>
        ''' Refreshes texts only, walking visible data children and matching tree nodes by key. A
        ''' visible child missing from the tree yields Nothing, which the guard turns into True, so
        ''' that subtree is skipped instead of failing; as shown, every path ends in True.
        ''' </summary>
        Private Function SetTreeViewNodesLanguage(ByVal aNodeData As IGUINavigationNode, ByVal aTreeNode As CTreeNode) As Boolean
            If aTreeNode Is Nothing Or aNodeData Is Nothing Then Return True
            Dim mNData As IGUINavigationNode
            Dim mTreeNode As CTreeNode
            Dim i As Integer
            Dim lReturn As Boolean
            aTreeNode.Text = aNodeData.Text
            If aNodeData.ChildNodeCount > 0 Then
                For i = 0 To aNodeData.ChildNodeCount - 1
                    mNData = aNodeData.ChildNode(i)
                    If mNData.IsVisible(m_UserLevel) Then
                        mTreeNode = aTreeNode.Nodes(mNData.Key)
                        lReturn = SetTreeViewNodesLanguage(mNData, mTreeNode)
                        If Not lReturn Then
                            Return False
                        End If
                    End If
                Next
            End If
            Return True
        End Function
        ''' <summary>
        ''' Syncs one tree node with its data node: state, text and lock are copied, then each
        ''' visible child is found by key, taken back from m_InvisibleNodes, or created, and synced
        ''' recursively. Invisible children still in the tree are detached and parked. Example: if
        ''' the user level drops and child "B" becomes invisible, its node moves to
        ''' m_InvisibleNodes; when the level rises again, the same node with its subtree is
        ''' reinserted and then refreshed by the recursion.
        ''' </summary>
        Private Function SetTreeViewNodes(ByVal aNodeData As IGUINavigationNode, ByVal aTreeNode As CTreeNode) As Boolean
            If aTreeNode Is Nothing Or aNodeData Is Nothing Then Return True
            Dim mNData As IGUINavigationNode
            Dim mKey As String
            Dim mTreeNode As CTreeNode
            Dim i As Integer
            Dim lReturn As Boolean
            aTreeNode.DataState = ParameterStateToNodeState(aNodeData.State)
            aTreeNode.Text = aNodeData.Text
            aTreeNode.Locked = aNodeData.IsLocked(m_UserLevel)
            For i = 0 To aNodeData.ChildNodeCount - 1
                mNData = aNodeData.ChildNode(i)
                mKey = mNData.Key
                mTreeNode = aTreeNode.Nodes(mKey)
                If mNData.IsVisible(m_UserLevel) Then
                    If mTreeNode Is Nothing Then
                        If m_InvisibleNodes.ContainsKey(mKey) Then
                            mTreeNode = m_InvisibleNodes(mKey)
                            aTreeNode.Nodes.Insert(mTreeNode)
                            Call m_InvisibleNodes.Remove(mKey)
                        Else
                            ' i, the child's position in the data, is passed along with the key.
                            mTreeNode = New CTreeNode(mKey, i)
                            aTreeNode.Nodes.Insert(mTreeNode)
                        End If
                    End If
                    lReturn = SetTreeViewNodes(mNData, mTreeNode)
                    If Not lReturn Then
                        Return False
                    End If
                Else
                    If Not mTreeNode Is Nothing Then
                        Dim mSelectedNode As CTreeNode
                        mSelectedNode = aTreeNode.TreeView.SelectedNode
                        ' If the node about to be hidden is selected or holds the selection, the
                        ' selection moves to a nearby unlocked node and the method returns at
                        ' once. The node then stays in the tree, and later siblings and the expand
                        ' step are skipped in this pass.
                        If (Not mSelectedNode Is Nothing) AndAlso ((mSelectedNode.Key = mTreeNode.Key) Or mSelectedNode.IsDescendantOf(mTreeNode)) Then
                            TreeView1.SelectedNode = mTreeNode.GetNearUnlockedNode
                            Return True
                        End If
                        aTreeNode.Nodes.Remove(mTreeNode)
                        m_InvisibleNodes.Add(mTreeNode.Key, mTreeNode)
                    End If
                End If
            Next
            ' Expansion from the data is applied only while the first build is running.
            If (Not m_TreeViewCreated) Then
                If aNodeData.IsExpanded(m_UserLevel) Then aTreeNode.Expand()
            End If
            Return True
        End Function
        ''' <summary>
        ''' Enables context menu items by fixed index from the lock, disabled, communication and
        ''' user level values. Items 0 and 4 test the whole data set for reading and writing and are
        ''' off in online mode. Items 1 and 5 test the selected node alone, and items 2 and 6 test
        ''' it with all its subnodes. Index 3 is not touched here.
        ''' </summary>
        Private Sub SetContextMenuItemsEnableState(ByVal aDataSetRootNode As IGUINavigationNode, ByVal aSelectedTreeNode As IGUINavigationNode, ByVal aLocked As Boolean, ByVal aDisabled As Boolean, ByVal aCommunicationIsSet As Boolean, ByVal aUserLevel As Integer, ByVal abOnlineMode As Boolean)
            Dim MenuItems As Menu.MenuItemCollection = TreeView1.ContextMenu.MenuItems
            MenuItems.Item(0).Enabled = Not abOnlineMode AndAlso IsNodeReadable(aDataSetRootNode, NodeChildOption.MainAndAllSubNodes, aLocked, aDisabled, aCommunicationIsSet, aUserLevel)
            MenuItems.Item(2).Enabled = IsNodeReadable(aSelectedTreeNode, NodeChildOption.MainAndAllSubNodes, aLocked, aDisabled, aCommunicationIsSet, aUserLevel)
            MenuItems.Item(1).Enabled = IsNodeReadable(aSelectedTreeNode, NodeChildOption.MainNodeOnly, aLocked, aDisabled, aCommunicationIsSet, aUserLevel)
            MenuItems.Item(4).Enabled = Not abOnlineMode AndAlso IsNodeWriteable(aDataSetRootNode, NodeChildOption.MainAndAllSubNodes, aLocked, aDisabled, aCommunicationIsSet, aUserLevel)
            MenuItems.Item(6).Enabled = IsNodeWriteable(aSelectedTreeNode, NodeChildOption.MainAndAllSubNodes, aLocked, aDisabled, aCommunicationIsSet, aUserLevel)
            MenuItems.Item(5).Enabled = IsNodeWriteable(aSelectedTreeNode, NodeChildOption.MainNodeOnly, aLocked, aDisabled, aCommunicationIsSet, aUserLevel)
        End Sub
        ''' <summary>
        ''' Mediator entry point. The result is succeed unless a case returns failed, and events
        ''' without a case fall through with succeed. StatusSubscribeObjectLockChanged and
        ''' StatusSubscribeObjectDisabledChanged are accepted with no action.
        ''' </summary>
        Public Overloads Overrides Function UpdateGUI(ByVal aEventData As CGUIEventData) As CGUIEventData.eResult
            Dim lSuccess As CGUIEventData.eResult = CGUIEventData.eResult.succeed
            Dim mDataSetButton As MIDETRA.DTM.GUI.Controls.ToolBar.CToolBarEventData
            Dim mToolBarButton As MIDETRA.DTM.GUI.Controls.ToolBar.CToolBarEventData
            Dim lEventData As CNavigationAreaEventData
            Select Case aEventData.EventId
                Case CGUIEvents.NavigationSetUserLevel
                    Dim lGUIEventData As CGUIControlEventData = aEventData
                    ' The tree is re-synced only when the level really changes; SetTreeViewNodes
                    ' is used rather than BuildTreeView, so parked nodes are reused and the expand
                    ' state is kept.
                    Dim UserLevelChanged As Boolean = m_UserLevel <> lGUIEventData.UserLevel
                    m_UserLevel = lGUIEventData.UserLevel
                    If Not m_NavigationRootNode Is Nothing Then
                        If UserLevelChanged Then
                            If Not SetTreeViewNodes(m_NavigationRootNode, TreeView1.Nodes(m_NavigationRootNode.Key)) Then
                                Return CGUIEventData.eResult.failed
                            End If
                        End If
                    End If
                Case CGUIEvents.Toolbar_Clicked
                    mToolBarButton = aEventData
                    Select Case mToolBarButton.Button.Key
                        Case MIDETRA.DTM.GUI.Controls.ToolBar.ToolBarButtons.ShowNavigationArea.ToString
                            ' A pushed button means hide (width 0); releasing it restores the last
                            ' expanded width.
                            If mToolBarButton.Button.Pushed Then
                                Me.Width = 0
                            Else
                                Me.Width = m_LastExpandedWidth
                            End If
                    End Select
                Case CGUIEvents.Toolbar_Changed
                    mDataSetButton = aEventData
                    Dim lButtonKey As String = mDataSetButton.Button.Key
                    Select Case lButtonKey
                        Case MIDETRA.DTM.GUI.Controls.ToolBar.ToolBarButtons.ShowNavigationArea.ToString
                            ' Reports the current hidden state after the toolbar change.
                            Call ChangedGUIHiddenChanged(Me.Width = 0)
                    End Select
                Case CGUIEvents.NavigationSelectTreeNode
                    lEventData = aEventData
                    If lEventData Is Nothing OrElse lEventData.NavigationNode Is Nothing Then
                        Return CGUIEventData.eResult.failed
                    End If
                    ' When the selection changes, the BeforeSelect and AfterSelect handlers run. A
                    ' vetoed change leaves a different node selected, which the key comparison
                    ' turns into failed, and a failed AfterSelect notification is caught through
                    ' m_SuccessAfterSelected.
                    TreeView1.SelectedNode = TreeView1.Nodes(lEventData.NavigationNode.Key)
                    If (TreeView1.SelectedNode Is Nothing) Then Return CGUIEventData.eResult.failed
                    If TreeView1.SelectedNode.Key <> lEventData.NavigationNode.Key Then Return CGUIEventData.eResult.failed
                    If Not m_SuccessAfterSelected Then Return CGUIEventData.eResult.failed
                Case CGUIEvents.NavigationGetTreeNode
                    lEventData = aEventData
                    If Not lEventData Is Nothing Then
                        m_SelTreeNode = lEventData.NavigationNode
                        If Not lEventData.GUIDataServer Is Nothing Then
                            m_GUIMirror = lEventData.GUIDataServer.Mirror
                        End If
                    End If
                Case CGUIEvents.NavigationSetTreeViewStructure
                    lEventData = aEventData
                    ' These fields are stored before the root check, so a failing event still
                    ' replaces the previous root with Nothing.
                    m_NavigationRootNode = lEventData.NavigationNode
                    m_GUIDataServer = lEventData.GUIDataServer
                    m_bOnlineMode = lEventData.OnlineMode
                    If m_NavigationRootNode Is Nothing Then
                        Call ChangedGUI(New CGUIControlEventData("ChangeEvents.NavigationSetTreeViewStructure: No root node.", System.Reflection.MethodBase.GetCurrentMethod()), Me)
                        Return CGUIEventData.eResult.failed
                    End If
                    If Not lEventData.ConfigurationEntries Is Nothing AndAlso lEventData.ConfigurationEntries.Count > 0 Then
                        ' This local variable is separate from the field of the same name, so the
                        ' field keeps its value; only the application path is read from it.
                        Dim m_GUIMirror As IGUIMirror = lEventData.GUIDataServer.Mirror
                        Call SetConfiguration(lEventData.ConfigurationEntries, m_GUIMirror.Environment.ApplicationPath)
                    End If
                    ' Order matters: configuration first (fonts, images, hide flag), then the
                    ' build, then the hide check now that the tree exists, then the texts.
                    If Not BuildTreeView(m_NavigationRootNode) Then Return CGUIEventData.eResult.failed
                    Call SetNavigationHiddenIfNoChilds()
                    Call GetDictionaryText(lEventData.GUIDataServer)
                Case CGUIEvents.NavigationSetDictionaryText
                    Dim lEvent As CGUIControlEventData = aEventData
                    If lEvent Is Nothing Then Return CGUIEventData.eResult.failed
                    ' Texts are loaded before the root check, so they are fetched even when the
                    ' request then fails for lack of a root.
                    Call GetDictionaryText(lEvent.GUIDataServer)
                    If m_NavigationRootNode Is Nothing Then
                        Call ChangedGUI(New CGUIControlEventData("ChangeEvents.SetLanguage: No root node.", System.Reflection.MethodBase.GetCurrentMethod()), Me)
                        Return CGUIEventData.eResult.failed
                    End If
                    If Not SetTreeViewNodesLanguage(m_NavigationRootNode, TreeView1.Nodes(m_NavigationRootNode.Key)) Then Return CGUIEventData.eResult.failed
                Case CGUIEvents.NavigationUpdateNodeStates
                    If m_NavigationRootNode Is Nothing Then
                        Call ChangedGUI(New CGUIControlEventData("ChangeEvents.NavigationUpdateNodeStates: No root node.", System.Reflection.MethodBase.GetCurrentMethod()), Me)
                        Return CGUIEventData.eResult.failed
                    End If
                    ' Re-syncs states, texts, locks and visibility in place without rebuilding.
                    If Not SetTreeViewNodes(m_NavigationRootNode, TreeView1.Nodes(m_NavigationRootNode.Key)) Then Return CGUIEventData.eResult.failed
                Case CGUIEvents.SetCommunicationIsSet
                    Dim lEvent As CGUIControlEventData = aEventData
                    If lEvent IsNot Nothing Then
                        m_CommunicationIsSet = lEvent.CommunicationIsSet
                    End If
                Case CGUIEvents.StatusSubscribeObjectLockChanged
                Case CGUIEvents.StatusSubscribeObjectDisabledChanged
                Case CGUIEvents.ObjectsDisabling
                    ' Disabling and re-enabling come as a pair of events; both are skipped when
                    ' IGNORE_DISABLING is set.
                    If Not m_IgnoreDisabling Then
                        Me.Enabled = False
                    End If
                Case CGUIEvents.ObjectsDisabled
                    If Not m_IgnoreDisabling Then
                        Me.Enabled = True
                    End If
            End Select
            Return lSuccess
        End Function
        ''' <summary>
        ''' Sends a SizeChanged notification and commits the local state only if the mediator
        ''' returns succeed; m_Hidden takes the Hidden value from the event object after the call.
        ''' Example: at width 180 the width is stored as last expanded, the toolbar then sets it to
        ''' 0, and releasing the button restores 180.
        ''' </summary>
        Private Sub ChangedGUIHiddenChanged(ByVal aHidden As Boolean)
            Dim lGUIEventData As New CNavigationAreaEventData(NavigationChangeEvents.SizeChanged)
            lGUIEventData.Hidden = aHidden
            If ChangedGUI(lGUIEventData, Me) = CGUIEventData.eResult.succeed Then
                m_LastWidth = Me.Width
                m_Hidden = lGUIEventData.Hidden
                If Me.Width > 0 Then m_LastExpandedWidth = Me.Width
            End If
        End Sub
        ''' <summary>
        ''' Returning False makes BeforeSelect cancel the selection. This event carries the data
        ''' server, unlike the after-select one; with no node, the event goes out without an index
        ''' or key.
        ''' </summary>
        Private Function BeforeGUITreeViewSelected(ByVal aSelectedNode As CTreeNode) As Boolean
            Dim lGUIEventData As New CNavigationAreaEventData(NavigationChangeEvents.BeforeTreeViewSelected, m_GUIDataServer)
            If Not aSelectedNode Is Nothing Then
                lGUIEventData.SelectedNodeIndex = aSelectedNode.Index
                lGUIEventData.SelectedNodeKey = aSelectedNode.Key
            End If
            If ChangedGUI(lGUIEventData, Me) = CGUIEventData.eResult.succeed Then
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' The result is stored by TreeView1_AfterSelect in m_SuccessAfterSelected.
        ''' </summary>
        Private Function AfterGUITreeViewSelected(ByVal aSelectedNode As CTreeNode) As Boolean
            Dim lGUIEventData As New CNavigationAreaEventData(NavigationChangeEvents.AfterTreeViewSelected)
            If Not aSelectedNode Is Nothing Then
                lGUIEventData.SelectedNodeIndex = aSelectedNode.Index
                lGUIEventData.SelectedNodeKey = aSelectedNode.Key
            End If
            If ChangedGUI(lGUIEventData, Me) = CGUIEventData.eResult.succeed Then
                Return True
            End If
            Return False
        End Function
        ''' <summary>
        ''' Reports the initial hidden state once the control is loaded.
        ''' </summary>
        Private Sub CNavigationArea_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            TreeView.Refresh()
            Call ChangedGUIHiddenChanged(Me.Width = 0)
        End Sub
        ''' <summary>
        ''' Switches both the tooltip component and the tree's own tooltip setting.
        ''' </summary>
        Private Sub CNavigationArea_ShowToolTipsChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ShowToolTipsChanged
            Dim lThisNavigationView As CNavigationArea = sender
            ToolTip1.Active = lThisNavigationView.ShowToolTips
            TreeView1.SetTreeViewToolTip(ToolTip1.Active)
        End Sub
        ''' <summary>
        ''' Keeps the tree's colors and font in step with the control's; the FONT configuration
        ''' entry sets the tree's font directly instead.
        ''' </summary>
        Private Sub CNavigationArea_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.BackColorChanged
            Dim lThisNavigationView As CNavigationArea = sender
            Me.TreeView.BackColor = lThisNavigationView.BackColor
        End Sub
        Private Sub CNavigationArea_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.FontChanged
            Dim lThisNavigationView As CNavigationArea = sender
            TreeView.Font = lThisNavigationView.Font
        End Sub
        Private Sub CNavigationArea_ForeColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ForeColorChanged
            Dim lThisNavigationView As CNavigationArea = sender
            TreeView.ForeColor = lThisNavigationView.ForeColor
        End Sub
        Private Sub CNavigationArea_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
            ' An empty message with severity none is sent when the control is disposed.
            Call ChangedGUI(New CGUIControlEventData("", System.Reflection.MethodBase.GetCurrentMethod, ITracer.RTSeverity.none), Me)
        End Sub
        ''' <summary>
        ''' Shows a wait cursor during the notification and restores it in Finally; the flag is
        ''' reset to True before each attempt so that an earlier failure does not persist.
        ''' </summary>
        Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect
            Dim currCursor As Cursor = Me.Cursor
            Try
                Me.Cursor = Cursors.WaitCursor
                m_SuccessAfterSelected = True
                If Not AfterGUITreeViewSelected(TreeView.SelectedNode) Then
                    m_SuccessAfterSelected = False
                End If
            Finally
                Me.Cursor = currCursor
            End Try
        End Sub
        Private Sub TreeView1_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles TreeView1.BeforeSelect
            ' A selection already cancelled elsewhere sends no notification.
            If e.Cancel Then Return
            If Not BeforeGUITreeViewSelected(e.Node) Then
                e.Cancel = True
            End If
        End Sub
        Private Sub TreeView1_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TreeView1.SizeChanged
            ' Notifies only when the zero-width state differs from the one last accepted, so
            ' repeated resizes in the same state are ignored.
            If m_Hidden <> (Me.Width = 0) Then
                Call ChangedGUIHiddenChanged(Me.Width = 0)
            End If
        End Sub
        ''' <summary>
        ''' Enable states are computed at popup from the mirror's group for the clicked node and the
        ''' root group; without a mirror, the items keep their previous states.
        ''' </summary>
        Private Sub TreeView1_ContextMenuPopup(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.ContextMenuPopup
            If e.Node Is Nothing Then Return
            Dim mNode As CTreeNode = e.Node
            Dim mRootNode As IGUINavigationNode = Nothing
            If m_GUIMirror Is Nothing Then Return
            Dim mSelectedNode As IGUINavigationNode = m_GUIMirror.GetGroup(mNode.Key)
            mRootNode = m_GUIMirror.GetRootGroupOfFunction(Nothing)
            SetContextMenuItemsEnableState(mRootNode, mSelectedNode, m_Locked, m_Disabled, m_CommunicationIsSet, m_UserLevel, m_bOnlineMode)
        End Sub
        Private Sub TreeView1_ContextMenuClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.ContextMenuClick
            ' Only senders whose exact type is CMenuItem are handled; subclasses fail the Equals
            ' test.
            If Not sender.GetType.Equals(GetType(CMenuItem)) Then Return
            Dim lMenuItem As CMenuItem = sender
            Dim mNode As CTreeNode = e.Node
            Dim selectedNode As IGUINavigationNode = Nothing
            If Not (m_GUIMirror Is Nothing) Then
                ' Without a mirror, the request is sent with Nothing as the node.
                selectedNode = m_GUIMirror.GetGroup(mNode.Key)
            End If
            Dim lRequest As GuiCommunicationRequest = TreeView1.GetGuiCommunicationRequestByMenuItem(lMenuItem)
            Call SendCommunicationRequest(lRequest, selectedNode)
        End Sub
    End Class
End Namespace
#End If
