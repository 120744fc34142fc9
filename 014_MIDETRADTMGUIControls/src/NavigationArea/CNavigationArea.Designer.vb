#If NotConfigured = 0 Then
Namespace NavigationArea
    Partial Class CNavigationArea
        Inherits CCommonGUIColleague

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
                If m_SelTreeNode IsNot Nothing Then
                    m_SelTreeNode = Nothing
                End If
                If m_NavigationRootNode IsNot Nothing Then
                    m_NavigationRootNode = Nothing
                End If
                If m_GUIMirror IsNot Nothing Then
                    m_GUIMirror = Nothing
                End If
                If m_GUIDataServer IsNot Nothing Then
                    m_GUIDataServer = Nothing
                End If
                If m_InvisibleNodes IsNot Nothing Then
                    If m_InvisibleNodes.Count > 0 Then
                        Call m_InvisibleNodes.Clear()
                    End If
                    m_InvisibleNodes = Nothing
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        Private components As System.ComponentModel.IContainer
        Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
        Friend WithEvents TreeView1 As CTreeView
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container
            Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
            Me.TreeView1 = New MIDETRA.DTM.GUI.Controls.NavigationArea.CTreeView
            Me.SuspendLayout()
            '
            'TreeView1
            '
            Me.TreeView1.Dock = System.Windows.Forms.DockStyle.Fill
            Me.TreeView1.HideSelection = False
            Me.TreeView1.ImageIndex = -1
            Me.TreeView1.Location = New System.Drawing.Point(0, 0)
            Me.TreeView1.Name = "TreeView1"
            Me.TreeView1.SelectedImageIndex = -1
            Me.TreeView1.Size = New System.Drawing.Size(352, 184)
            Me.TreeView1.TabIndex = 0
            '
            'CNavigationArea
            '
            Me.Controls.Add(Me.TreeView1)
            Me.Name = "CNavigationArea"
            Me.Size = New System.Drawing.Size(352, 184)
            Me.ResumeLayout(False)

        End Sub
    End Class
End Namespace
#End If
