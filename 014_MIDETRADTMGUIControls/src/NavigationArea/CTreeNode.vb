' Extends the standard tree node with a string key, an ordering index, a data-set state that picks
' its image pair, and a lock flag that grays the text, collapses the node and moves any selection
' off it. Child nodes are reached through a CTreeNodeCollection that wraps the base Nodes. The
' navigation properties cast base results to CTreeNode, so the tree is expected to hold only this
' type. Locking runs UpdateSelectedNode, which calls GetNearUnlockedNode and its helper to search
' previous siblings, then next siblings, then ancestors. Image indexes are recomputed on state
' changes and, through CTreeView, after expand and collapse.
Imports System.Windows.Forms.VisualStyles.TreeViewState
Imports System.runtime.InteropServices


Namespace NavigationArea
Public Class CTreeNode
    Inherits TreeNode

    ''' <summary>
    ''' Key identifies the node for CTreeNodeCollection.Item and for the ancestry and selection
    ''' checks below, which compare keys rather than references. ChildIndex is the sort value
    ''' CTreeNodeCollection.Insert uses to place the node among its siblings. Neither can change
    ''' after construction.
    ''' </summary>
    Public Sub New(ByVal aKey As String, ByVal aChildIndex As Integer)
        m_Key = aKey
        m_ChildIndex = aChildIndex
    End Sub

    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Field initializers run after the base constructor, so MyBase.Nodes already exists here. The
    ''' wrapper shares that collection, so changes made through it change the real child list.
    ''' </summary>
    Private m_Nodes As New CTreeNodeCollection(MyBase.Nodes)
    Private m_Key As String
    Private m_ToolTipText As String
    Private m_DataSetState As NodeDataSetStates
    Private m_ChildIndex As Integer
    Private m_Locked As Boolean
    Private m_ForeColor As Color

    Public ReadOnly Property Key() As String
        Get
            Return m_Key
        End Get
    End Property

    Public ReadOnly Property ChildIndex() As Integer
        Get
            Return m_ChildIndex
        End Get
    End Property

    ''' <summary>
    ''' The text is kept only in this field; the setter doesn't pass it on to the base node.
    ''' </summary>
    Public Property ToolTipText() As String
        Get
            Return m_ToolTipText
        End Get
        Set(ByVal Value As String)
            If m_ToolTipText <> Value Then
                m_ToolTipText = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting a different state recomputes the image indexes at once; assigning the current value
    ''' does nothing.
    ''' </summary>
    Public Property DataState() As NodeDataSetStates
        Get
            Return m_DataSetState
        End Get
        Set(ByVal Value As NodeDataSetStates)
            If m_DataSetState <> Value Then
                m_DataSetState = Value
                UpdateTreeNodeImage()
            End If
        End Set
    End Property

    Public Property Locked() As Boolean
        'Lock in the navigation area the linked nodes that are not accesible due of the authorization level
        Get
            Return m_Locked
        End Get
        Set(ByVal Value As Boolean)
            ' The flag is stored before the updates run because both read m_Locked:
            ' UpdateSelectedNode acts only when it is True, and UpdateForeColor picks gray from
            ' it. Unlocking restores the stored color but doesn't re-expand or reselect the node.
            If m_Locked <> Value Then
                m_Locked = Value
                UpdateSelectedNode()
                UpdateForeColor()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the wrapper built at construction, so callers get key lookup and ordered Insert over
    ''' the same children the base class holds.
    ''' </summary>
    Public Shadows ReadOnly Property Nodes() As CTreeNodeCollection
        Get
            Return m_Nodes
        End Get
    End Property

    ''' <summary>
    ''' This and the following shadowed properties cast with CType, which throws
    ''' InvalidCastException if the neighbor is a plain TreeNode; a missing neighbor gives Nothing.
    ''' </summary>
    Public Shadows ReadOnly Property FirstNode() As CTreeNode
        Get
            Return CType(MyBase.FirstNode, CTreeNode)
        End Get
    End Property


    Public Shadows ReadOnly Property LastNode() As CTreeNode
        Get
            Return CType(MyBase.LastNode, CTreeNode)
        End Get
    End Property

    Public Shadows ReadOnly Property NextNode() As CTreeNode
        Get
            Return CType(MyBase.NextNode, CTreeNode)
        End Get
    End Property

    Public Shadows ReadOnly Property NextVisibleNode() As CTreeNode
        Get
            Return CType(MyBase.NextVisibleNode, CTreeNode)
        End Get
    End Property

    Public Shadows ReadOnly Property PrevNode() As CTreeNode
        Get
            Return CType(MyBase.PrevNode, CTreeNode)
        End Get
    End Property

    Public Shadows ReadOnly Property PrevVisibleNode() As CTreeNode
        Get
            Return CType(MyBase.PrevVisibleNode, CTreeNode)
        End Get
    End Property

    Public Shadows ReadOnly Property Parent() As CTreeNode
        Get
            Return CType(MyBase.Parent, CTreeNode)
        End Get
    End Property

    Public Shadows ReadOnly Property TreeView() As CTreeView
        Get
            Return CType(MyBase.TreeView, CTreeView)
        End Get
    End Property

    Public Shadows Property ForeColor() As Color
        'Set the Text color of the Node in the Navigaiton Area. If the node is locked the default Gray color will be used.
        Get
            Return m_ForeColor
        End Get
        Set(ByVal Value As Color)
            ' The requested color is remembered even while locked, so unlocking can restore it;
            ' while locked, UpdateForeColor keeps the base color gray.
            If Not (m_ForeColor.Equals(Value)) Then
                m_ForeColor = Value
                UpdateForeColor()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Applies the text color to the base node: GrayText while locked, otherwise the color last
    ''' given to the shadowed ForeColor property, which is Color.Empty until set.
    ''' </summary>
    Private Sub UpdateForeColor()
        If m_Locked Then
            MyBase.ForeColor = SystemColors.GrayText
        Else
            MyBase.ForeColor = ForeColor
        End If
    End Sub

    'Deselect the node when it has been locked
    Private Sub UpdateSelectedNode()
        ' Only locking needs work; when the node is unlocked, nothing is collapsed or reselected.
        If Not (m_Locked) Then Exit Sub

        'The node is locked and has to be collapsed and unselected
        If IsExpanded Then Me.Collapse()
        ' A node not yet added to a CTreeView has no selection to move, so the method stops after
        ' collapsing.
        If TreeView Is Nothing Then Exit Sub
        Dim SelectedNode As CTreeNode = TreeView.SelectedNode
        ' If the locked node or one of its descendants is selected, selection moves to a nearby
        ' unlocked node. When none exists the result is Nothing, and the SelectedNode setter then
        ' clears the selection and raises AfterSelect.
        If Not (SelectedNode Is Nothing ) Then
            'Select the near node when the selected node has been locked
            If Me.Key = SelectedNode.Key Or SelectedNode.IsDescendantOf(Me) = True Then TreeView.SelectedNode = GetNearUnlockedNode(Me)
        End If
    End Sub

    'Return the nearest unlocked node between aTreeNode and its child nodes
    Private Function GetNearUnlockedNode(ByVal aTreeNode As CTreeNode) As CTreeNode
        ' Looks one step out from aTreeNode: previous sibling first, then next sibling, then
        ' parent. When the chosen sibling is locked, the helper does a full sibling scan. A locked
        ' parent restarts the search from the parent's own level. Example: with siblings A
        ' (locked), B and C (unlocked), searching from B finds A locked, so the helper scans
        ' backward, finds nothing, then scans forward and returns C.
        If aTreeNode Is Nothing Then
            Throw New NullReferenceException

            'Previous sibling
        ElseIf Not (aTreeNode.PrevNode Is Nothing) Then
            If Not (aTreeNode.PrevNode.Locked) Then
                Return aTreeNode.PrevNode
            Else
                Return GetNearUnlockedSiblingOrParent(aTreeNode)
            End If

            'Next sibling
        ElseIf Not (aTreeNode.NextNode Is Nothing) Then
            If Not (aTreeNode.NextNode.Locked) Then
                Return aTreeNode.NextNode
            Else
                Return GetNearUnlockedSiblingOrParent(aTreeNode)
            End If

            'Parent
        ElseIf Not (aTreeNode.Parent Is Nothing) Then
            If Not (aTreeNode.Parent.Locked) Then
                Return aTreeNode.Parent
            Else
                ' A locked parent leads further up the tree until an unlocked ancestor or an
                ' ancestor's sibling is found, or Nothing at root level.
                Return GetNearUnlockedNode(aTreeNode.Parent)
            End If
        End If

        'No unlocked sibling or parents
        Return Nothing
    End Function

    'Return the nearest unlocked previous sibling, then next sibling, then the nearest unlocked node from the parent
    Private Function GetNearUnlockedSiblingOrParent(ByVal aTreeNode As CTreeNode) As CTreeNode
        ' Scans all previous siblings nearest first, then all next siblings nearest first, and
        ' only then moves up to the parent. If the parent is locked too, it recurses through
        ' GetNearUnlockedNode. Each step goes strictly outward or upward, so the search ends at
        ' the root.
        Dim Sibling As CTreeNode = aTreeNode.PrevNode
        Do While Not (Sibling Is Nothing)
            If Not (Sibling.Locked) Then Return Sibling
            Sibling = Sibling.PrevNode
        Loop
        Sibling = aTreeNode.NextNode
        Do While Not (Sibling Is Nothing)
            If Not (Sibling.Locked) Then Return Sibling
            Sibling = Sibling.NextNode
        Loop
        If aTreeNode.Parent Is Nothing Then Return Nothing
        If Not (aTreeNode.Parent.Locked) Then Return aTreeNode.Parent
        Return GetNearUnlockedNode(aTreeNode.Parent)
    End Function

    'Updates the state images of the tree node considering its content state.
    Public Sub UpdateTreeNodeImage()
        Dim IsSelectedNode As Boolean = IsSelected
        ' A node with no children counts as a leaf and uses a leaf image pair; otherwise the pair
        ' depends on whether the node is expanded.
        Dim IsNodeLeaf As Boolean = Nodes.Count = 0
        'ValidImage At index 1 deselected, and index 2 selected
        Dim deselectedImage As Integer = 1
        Dim selectedImage As Integer = 2


        ' Each state picks a deselected and a selected image index. For example, a collapsed
        ' ValidModified node with children gets 11 and 12, and 17 for both once expanded.
        Select Case m_DataSetState

            Case NodeDataSetStates.ValidModified 'Modified Valid Node

                If IsNodeLeaf Then
                    deselectedImage = 5
                    selectedImage = 6
                Else
                    If IsExpanded Then
                        deselectedImage = 17
                        selectedImage = 17
                    Else
                        deselectedImage = 11
                        selectedImage = 12
                    End If
                End If

            Case NodeDataSetStates.InvalidModified 'Invalid Modified Node

                If IsNodeLeaf Then
                    deselectedImage = 7
                    selectedImage = 7
                Else
                    If IsExpanded Then
                        deselectedImage = 19
                        selectedImage = 20
                    Else
                        deselectedImage = 13
                        selectedImage = 14
                    End If
                End If

            ' Every state other than the two modified ones falls here, so any added enum value
            ' would also get these images.
            Case Else 'Valid Node (NodeDataSetStates.ValidNotModified or NodeDataSetStates.ReadOnly)

                If IsNodeLeaf Then
                    deselectedImage = 3
                    selectedImage = 4
                Else
                    If IsExpanded Then
                        deselectedImage = 15
                        selectedImage = 16
                    Else
                        deselectedImage = 9
                        selectedImage = 10
                    End If
                End If

        End Select

        'Bug! When the node are deselected the selection rectangle width height reflect the largest image in the relevant image list.
        MyBase.ImageIndex = deselectedImage

        ' These indexes refer to images in the owning tree view's ImageList, which CTreeView can
        ' fill with InitializeDefaultTreeViewImages or RestoreDefaultTreeViewImages.
        MyBase.SelectedImageIndex = selectedImage
    End Sub

    Public Sub UpdateTreeNodesImages()
        ' Updates this node first, then recurses depth-first into every descendant, so the whole
        ' subtree gets images that match its current states.
        UpdateTreeNodeImage()
        For Each node As CTreeNode In Nodes
            node.UpdateTreeNodesImages()
        Next node
    End Sub


    ''' <summary>
    ''' Public entry point for the search from this node. The result is a sibling, an ancestor, or a
    ''' node at an ancestor's level, never one of this node's own children.
    ''' </summary>
    Public Function GetNearUnlockedNode() As CTreeNode
        Return GetNearUnlockedNode(Me)
    End Function

    ''' <summary>
    ''' Walks up the parent chain comparing keys, so any ancestor whose Key equals aTreeNode.Key
    ''' counts, even if it is a different object. Example: for a node under B under A,
    ''' IsDescendantOf(A) checks B's key, then recurses from B and matches A. A node is not its own
    ''' descendant, and root nodes return False.
    ''' </summary>
    Public Function IsDescendantOf(ByVal aTreeNode As CTreeNode) As Boolean
        If aTreeNode Is Nothing Then Return False
        If Parent Is Nothing Then Return False

        If Parent.Key = aTreeNode.Key Then
            Return True
        Else
            Return Parent.IsDescendantOf(aTreeNode)
        End If

    End Function

End Class
End Namespace
