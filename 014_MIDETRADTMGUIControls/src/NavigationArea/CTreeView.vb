' Tree view for the navigation area that holds CTreeNode items, offers a fixed right-click menu of
' device read and write commands, and keeps locked nodes from being selected or expanded. A right
' mouse press records the node under the cursor and attaches the menu only when there is such a
' node and ContextMenuAvailable is set. The menu's popup and clicks are then raised as events
' carrying that node. GetDictionaryText replaces the menu texts, and
' GetGuiCommunicationRequestByMenuItem turns a clicked item into a request. The remaining methods
' manage tooltips, the image list and node images on expand and collapse.
Imports System.Windows.Forms.VisualStyles.TreeViewState
Imports System.runtime.InteropServices

Namespace NavigationArea
Public Class CTreeView

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        PostInitializeComponent()
    End Sub

    ''' <summary>
    ''' Built once in PostInitializeComponent, then attached to or detached from ContextMenu on each
    ''' mouse press rather than rebuilt.
    ''' </summary>
    Private WithEvents m_ContextMenu As New System.Windows.Forms.ContextMenu

    Public Event ContextMenuClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)
    Public Event ContextMenuPopup(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs)

    Private m_Nodes As New CTreeNodeCollection(MyBase.Nodes)
    ''' <summary>
    ''' Node under the last right mouse press: set in MouseDown, read by the popup and click
    ''' handlers, and cleared after a click.
    ''' </summary>
    Private m_RightClickedNode As TreeNode
    Private m_ContextMenuAvailable As Boolean

    ''' <summary>
    ''' GWL_STYLE selects the window style word for Get/SetWindowLong, and TVS_NOTOOLTIPS is the
    ''' tree view style bit that turns off its built-in tooltips.
    ''' </summary>
    Private Const GWL_STYLE As Integer = -16
    Private Const TVS_NOTOOLTIPS As Integer = &H80

    <DllImport("user32.dll", EntryPoint:="GetWindowLong")> _
    Private Shared Function GetWindowLong32(ByVal hWnd As HandleRef, _
        ByVal nIndex As Integer) As Integer
    End Function

    ''' <summary>
    ''' user32 exports GetWindowLongPtr and SetWindowLongPtr only on 64-bit Windows, so the wrappers
    ''' below choose these entry points by pointer size.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetWindowLongPtr")> _
    Private Shared Function GetWindowLongPtr64(ByVal hWnd As HandleRef, _
        ByVal nIndex As Integer) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowLong")> _
    Private Shared Function SetWindowLong32(ByVal hWnd As HandleRef, ByVal nIndex As Integer, _
        ByVal dwStyle As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowLongPtr")> _
    Private Shared Function SetWindowLongPtr64(ByVal hWnd As HandleRef, ByVal nIndex As Integer, _
        ByVal dwStyle As IntPtr) As IntPtr
    End Function

    Private Sub PostInitializeComponent()
        Dim mi As CMenuItem
        Dim miIndex As Integer = -1

        Dim comp As New CComponents

        Dim prefix As String = vbTab
        Const separator = "-"

        ' One handler serves every item; the clicked item is identified later from the sender's
        ' Index.
        Dim handler As New EventHandler(AddressOf MenuItem_Click)

        ContextMenu = m_ContextMenu

        With ContextMenu
            Dim uploadImage, downloadImage As Image
            uploadImage = New System.Drawing.Bitmap(comp.ImageListToolBar.Images(2))
            downloadImage = New System.Drawing.Bitmap(comp.ImageListToolBar.Images(3))
            uploadImage.Dispose()
            downloadImage.Dispose()

            ' Items are added in MenuItemsId order, so each item's Index equals its enum value.
            ' GetDictionaryText and GetGuiCommunicationRequestByMenuItem rely on this, so
            ' reordering these Adds would break both.
            mi = New CMenuItem(prefix & "Complete Upload from device", handler)
            miIndex = .MenuItems.Add(mi)

            mi = New CMenuItem(prefix & "Read current directory from device", handler)
            miIndex = .MenuItems.Add(mi)

            mi = New CMenuItem(prefix & "Read current directory (sub) from device", handler)
            miIndex = .MenuItems.Add(mi)

            ' Windows Forms draws a menu item whose text is a single hyphen as a separator line;
            ' this one sits at index 3, matching MenuItemsId.Separator.
            mi = New CMenuItem(separator, handler)
            miIndex = .MenuItems.Add(mi)

            mi = New CMenuItem(prefix & "Complete Download to device", handler)
            miIndex = .MenuItems.Add(mi)

            mi = New CMenuItem(prefix & "Write current directory to device", handler)
            miIndex = .MenuItems.Add(mi)

            mi = New CMenuItem(prefix & "Write current directory (sub) to device", handler)
            miIndex = .MenuItems.Add(mi)
        End With
    End Sub

    Private Sub MenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A click with no recorded node raises nothing.
        If m_RightClickedNode Is Nothing Then
            Exit Sub
        End If

        RaiseEvent ContextMenuClick(sender, New TreeViewEventArgs(m_RightClickedNode))

        ' Cleared so a later click can't reuse a stale node; the next right press records a new
        ' one.
        m_RightClickedNode = Nothing
    End Sub

    Private Sub m_ContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ContextMenu.Popup
        If m_RightClickedNode Is Nothing Then
            Exit Sub
        End If

        'Inform the navigation Area to update the visualization of the context menu
        RaiseEvent ContextMenuPopup(sender, New TreeViewEventArgs(m_RightClickedNode))

    End Sub

    Private Sub CTreeView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' Every press resets the node, so a left press leaves it Nothing and detaches the menu.
        m_RightClickedNode = Nothing
        If e.Button = Windows.Forms.MouseButtons.Right Then
            m_RightClickedNode = GetNodeAt(e.X, e.Y)
        End If

        ' The menu appears only over a node and only while ContextMenuAvailable is True;
        ' right-clicking empty space shows nothing.
        If m_RightClickedNode Is Nothing Or Not m_ContextMenuAvailable Then
            ContextMenu = Nothing
        Else
            ContextMenu = m_ContextMenu
        End If
    End Sub

    'Get the Tree view context menu dictionary text. If the tree view has an instatiated context menu call the GetDictionaryTExts()
    'function otherwise the context menu is instantiated with its default texts, but it is not set as ContextMenu.
    'The ContextMenu is setted by the navigation area when the Online mode is active.
    Public Function GetDictionaryText(ByVal aGUIDataServer As MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataServer) As Boolean
        If aGUIDataServer Is Nothing Then
            Return False
        End If

        ' The ids are requested in this order, and the answer is read back by position, so
        ' aDictText must hold one text per id in the same order. Each text goes to the item whose
        ' Index matches its MenuItemsId value, and the separator at index 3 is left alone.
        Dim aDictIdText() As String = {"GuiNaContMenReadAll", _
                "GuiNaContMenReadNodeChilds", _
                "GuiNaContMenReadNodeOnly", _
                "GuiNaContMenWriteAll", _
                "GuiNaContMenWriteNodeChilds", _
                "GuiNaContMenWriteNodeOnly"}

        Dim aDictText() As String = aGUIDataServer.GetDictionaryTexts("STRING", aDictIdText)

        If aDictText Is Nothing Then
            Return False
        End If

        With m_ContextMenu.MenuItems
            .Item(0).Text = aDictText(Array.IndexOf(aDictIdText, "GuiNaContMenReadAll"))
            .Item(2).Text = aDictText(Array.IndexOf(aDictIdText, "GuiNaContMenReadNodeChilds"))
            .Item(1).Text = aDictText(Array.IndexOf(aDictIdText, "GuiNaContMenReadNodeOnly"))
            .Item(4).Text = aDictText(Array.IndexOf(aDictIdText, "GuiNaContMenWriteAll"))
            .Item(6).Text = aDictText(Array.IndexOf(aDictIdText, "GuiNaContMenWriteNodeChilds"))
            .Item(5).Text = aDictText(Array.IndexOf(aDictIdText, "GuiNaContMenWriteNodeOnly"))
        End With

        If Not (ContextMenu Is Nothing) Then
            ContextMenu = m_ContextMenu
        End If

        Return True
    End Function

#Region " Used Enums "

    ''' <summary>
    ''' Values match the positions of the menu items added in PostInitializeComponent: ReadAll is 0,
    ''' Separator is 3 and WriteNodeAndChilds is 6.
    ''' </summary>
    Friend Enum MenuItemsId
        ReadAll
        ReadNodeOnly
        ReadNodeAndChilds
        Separator
        WriteAll
        WriteNodeOnly
        WriteNodeAndChilds
    End Enum

#End Region

#Region " New Properties "

    ''' <summary>
    ''' Only stored here; MouseDown reads it, so a change takes effect on the next mouse press.
    ''' </summary>
    Public Property ContextMenuAvailable() As Boolean
        Get
            Return m_ContextMenuAvailable
        End Get
        Set(ByVal Value As Boolean)
            'Pre: the context menu should be previously filled and visible
            m_ContextMenuAvailable = Value
        End Set
    End Property

    Public ReadOnly Property Nodes() As CTreeNodeCollection
        Get
            Return m_Nodes
        End Get
    End Property

    Public Shadows Property SelectedNode() As CTreeNode
        Get
            Return CType(MyBase.SelectedNode, CTreeNode)
        End Get

        Set(ByVal Value As CTreeNode)

            ' Clearing a selection goes through the base property and then calls OnAfterSelect
            ' with a Nothing node, so AfterSelect handlers run for the cleared selection. Clearing
            ' when nothing is selected, or assigning the node already selected, does nothing.
            If Value Is Nothing AndAlso Not SelectedNode Is Nothing Then
                MyBase.SelectedNode = Nothing
                OnAfterSelect(New TreeViewEventArgs(MyBase.SelectedNode))

            ElseIf Value IsNot Nothing AndAlso Not Value.Equals(SelectedNode) Then
                MyBase.SelectedNode = Value

            End If
        End Set
    End Property

#End Region

#Region " New Methods "

    Private Shared Function GetWindowLongPtr(ByVal hWnd As HandleRef, ByVal nIndex As Integer) As IntPtr
        ' An 8-byte IntPtr means a 64-bit process; in a 32-bit process the Int32 result is widened
        ' into an IntPtr.
        If IntPtr.Size = 8 Then
            Return GetWindowLongPtr64(hWnd, nIndex)
        Else
            Return New IntPtr(GetWindowLong32(hWnd, nIndex))
        End If
    End Function

    Private Shared Function SetWindowLongPtr(ByVal hWnd As HandleRef, ByVal nIndex As Integer, _
        ByVal dwStyle As IntPtr) As IntPtr
        If IntPtr.Size = 8 Then
            Return SetWindowLongPtr64(hWnd, nIndex, dwStyle)
        Else
            ' The 32-bit path passes only the low 32 bits, which hold the whole style in that
            ' process.
            Return New IntPtr(SetWindowLong32(hWnd, nIndex, dwStyle.ToInt32))
        End If
    End Function

    Public Sub SetTreeViewToolTip(ByVal aToolTipsVisible As Boolean)
        Dim hwnd As New HandleRef(Me, Handle)
        Dim dwStyle As IntPtr = GetWindowLongPtr(hwnd, GWL_STYLE)
        ' res is True when tooltips are currently shown, meaning the TVS_NOTOOLTIPS bit is clear.
        ' Example: a style with bit &H80 set and aToolTipsVisible True clears the bit; when the
        ' bit already matches the request, the style is not written. Reading Handle creates the
        ' window if it doesn't exist yet.
        Dim res As Boolean = (dwStyle.ToInt32 And TVS_NOTOOLTIPS) = 0

        If res <> aToolTipsVisible Then
            If aToolTipsVisible Then
                dwStyle = New IntPtr(dwStyle.ToInt32 And Not TVS_NOTOOLTIPS)
            Else
                dwStyle = New IntPtr(dwStyle.ToInt32 Or TVS_NOTOOLTIPS)
            End If
            SetWindowLongPtr(hwnd, GWL_STYLE, dwStyle)
        End If
    End Sub

    Public Sub RestoreDefaultTreeViewImages()
        Dim comp As New CComponents
        ' Without an image list the full default set is built. Otherwise each entry is overwritten
        ' in place, using the TreeNodeStates value as the index, so the list must already hold an
        ' image at every such index.
        If ImageList Is Nothing Then
            InitializeDefaultTreeViewImages()
        Else
            For Each state As TreeNodeStates In [Enum].GetValues(GetType(TreeNodeStates))
                ImageList.Images(state) = comp.GetTreeNodeImage(state)
            Next state
        End If
    End Sub

    Public Sub InitializeDefaultTreeViewImages()
        Dim comp As New CComponents
        If ImageList Is Nothing Then
            ImageList = New ImageList
        Else
            ImageList.Images.Clear()
        End If
        ' Adds one image per TreeNodeStates value, in the order Enum.GetValues returns them, which
        ' is ascending by value.
        For Each state As TreeNodeStates In [Enum].GetValues(GetType(TreeNodeStates))
            ImageList.Images.Add(comp.GetTreeNodeImage(state))
        Next state
    End Sub

    Public Sub UpdateTreeViewImages()
        ' Refreshes every root and, through UpdateTreeNodesImages, each root's whole subtree.
        For Each node As CTreeNode In Nodes
            node.UpdateTreeNodesImages()
        Next node
    End Sub

    Public Function GetGuiCommunicationRequestByMenuItem(ByVal aMenuItem As CMenuItem) As GuiCommunicationRequest

        If aMenuItem Is Nothing Then Return GuiCommunicationRequest.None

        ' Maps by the item's position in the menu, which matches MenuItemsId; the separator and
        ' any other index give None.
        Select Case aMenuItem.Index

            Case MenuItemsId.ReadAll
                Return GuiCommunicationRequest.ReadAll

            Case MenuItemsId.ReadNodeAndChilds
                Return GuiCommunicationRequest.ReadNodeChilds

            Case MenuItemsId.ReadNodeOnly
                Return GuiCommunicationRequest.ReadNodeOnly

            Case MenuItemsId.WriteAll
                Return GuiCommunicationRequest.WriteAll

            Case MenuItemsId.WriteNodeAndChilds
                Return GuiCommunicationRequest.WriteNodeChilds

            Case MenuItemsId.WriteNodeOnly
                Return GuiCommunicationRequest.WriteNodeOnly

            Case Else : Return GuiCommunicationRequest.None

        End Select
    End Function

#End Region

    'Suppresses the erasing of the background.
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' WM_ERASEBKGND is answered with zero without calling the base procedure, so the default
        ' background erase never runs.
        Const WM_ERASEBKGND As Integer = &H14
        Select Case m.Msg
            Case WM_ERASEBKGND
                m.Result = IntPtr.Zero
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

    Private Sub CTreeView_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles Me.AfterExpand
        ' Expanding switches the node's own image pair from the collapsed to the expanded one. Its
        ' direct children are refreshed as well, but deeper levels are left as they were.
        Dim expandedTreeNode As CTreeNode = DirectCast(e.Node, CTreeNode)
        expandedTreeNode.UpdateTreeNodeImage()
        For Each node As CTreeNode In expandedTreeNode.Nodes
            node.UpdateTreeNodeImage()
        Next node
    End Sub

    Private Sub CTreeView_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles Me.AfterCollapse
        ' Collapsing only changes the node's own image pair, so its children are not touched.
        Dim collapsedTreeNode As CTreeNode = DirectCast(e.Node, CTreeNode)
        collapsedTreeNode.UpdateTreeNodeImage()
    End Sub

    Private Sub CTreeView_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles Me.BeforeSelect
        ' Cancelling here keeps a locked node from becoming selected.
        Dim selectedtreeNode As CTreeNode = DirectCast(e.Node, CTreeNode)
        If selectedtreeNode.Locked Then
            e.Cancel = True
        End If
    End Sub

    Private Sub CTreeView_BeforeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles Me.BeforeExpand
        ' Expansion is refused under the same rule, matching the collapse done when a node is
        ' locked.
        Dim selectedtreeNode As CTreeNode = DirectCast(e.Node, CTreeNode)
        If selectedtreeNode.Locked Then
            e.Cancel = True
        End If
    End Sub
End Class
End Namespace
