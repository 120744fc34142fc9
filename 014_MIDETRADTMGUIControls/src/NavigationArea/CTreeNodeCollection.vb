' Wraps a standard TreeNodeCollection, whether a node's or the tree view's, to expose its members
' as CTreeNode with key lookup and ordered insertion. Every operation goes straight to the wrapped
' collection, and enumeration and key lookup assume every member is a CTreeNode.
Imports System.Windows.Forms.VisualStyles.TreeViewState
Imports System.runtime.InteropServices

Namespace NavigationArea
Public Class CTreeNodeCollection
    Implements IEnumerable

    Private m_Nodes As System.Windows.Forms.TreeNodeCollection

    Public Sub New(ByVal aTreeNodes As System.Windows.Forms.TreeNodeCollection)
        m_Nodes = aTreeNodes
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Nodes.Count
        End Get
    End Property

    ''' <summary>
    ''' Scans in order and returns the first node whose Key matches, or Nothing; with duplicate
    ''' keys, later nodes are never found.
    ''' </summary>
    Default Public Property Item(ByVal aKey As String) As CTreeNode
        Get
            For Each TreeNode As CTreeNode In m_Nodes
                If TreeNode.Key = aKey Then
                    Return TreeNode
                End If
            Next TreeNode
            Return Nothing
        End Get
        Set(ByVal Value As CTreeNode)
            ' Replaces the first matching node at its position; if no key matches, nothing is
            ' stored.
            For Each TreeNode As CTreeNode In m_Nodes
                If TreeNode.Key = aKey Then
                    m_Nodes(TreeNode.Index) = Value
                    Exit Property
                End If
            Next TreeNode
        End Set
    End Property

    ''' <summary>
    ''' Appends without regard to ChildIndex and returns the position the node got; use Insert to
    ''' keep siblings ordered.
    ''' </summary>
    Public Function Add(ByVal aNode As CTreeNode) As Integer
        m_Nodes.Add(aNode)
        Return aNode.Index
    End Function


    Public Sub Clear()
        m_Nodes.Clear()
    End Sub

    Public Function Contains(ByVal aTreeNode As CTreeNode) As Boolean
        Return m_Nodes.Contains(aTreeNode)
    End Function

    'Insert a node in the right position
    Public Sub Insert(ByVal aTreeNode As CTreeNode)
        Dim Added As Boolean
        ' Keeps siblings in ascending ChildIndex order. The node goes before the first sibling
        ' with a larger ChildIndex, so equal values land after existing ones. Example: with
        ' siblings 1, 3 and 5, a new 4 goes in at position 2 and a new 7 is appended.
        For Each Node As CTreeNode In m_Nodes
            If Node.ChildIndex > aTreeNode.ChildIndex Then
                m_Nodes.Insert(Node.Index, aTreeNode)
                Added = True

                Exit For
            End If
        Next
        If Not (Added) Then m_Nodes.Add(aTreeNode)
    End Sub

    Public Sub Remove(ByVal aTreeNode As CTreeNode)
        m_Nodes.Remove(aTreeNode)
    End Sub

    Public Sub RemoveAt(ByVal aIndex As Integer)
        m_Nodes.RemoveAt(aIndex)
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_Nodes.GetEnumerator

    End Function
End Class
End Namespace
