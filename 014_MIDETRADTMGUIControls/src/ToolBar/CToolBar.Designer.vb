Namespace ToolBar
Partial Class CToolBar
    Inherits CCommonGUIColleague

    ''' <summary>
    ''' Release resources
    ''' </summary>
    ''' <param name="disposing">true to indicate explicit disposing, false to indicate disposing during garbage collection.</param>
    ''' <remarks>
    ''' Here all created resources should be freed. 
    ''' This method is called by the owner form's Dispose event. 
    ''' 1. Dispose resources created e.g. created forms 
    ''' 2. Unregister from event broker
    ''' </remarks>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If m_Disposed Then
            Exit Sub
        End If

        Try
            If disposing Then
                If Not (Me.components Is Nothing) Then
                    Me.components.Dispose()
                End If

                ' Freigabe angeforderter Ressourcen
                If Not m_ToolBarButtons Is Nothing Then
                    Dim oButton As CToolBarButton
                    For Each oButton In m_ToolBarButtons
                        If Not oButton.Icon Is Nothing Then
                            oButton.Icon.Dispose()
                        End If
                    Next
                    m_ToolBarButtons.Clear()
                    m_ToolBarButtons = Nothing
                End If

                'unregister event broker
                If (Not m_GUIMirror Is Nothing) Then
                    m_GUIMirror = Nothing
                End If

                If Not m_CurrDropDownButton Is Nothing Then
                    m_CurrDropDownButton = Nothing
                End If

                If (Not m_SelTreeNode Is Nothing) Then
                    m_SelTreeNode = Nothing
                End If

                If Not (Me.m_HelpNameFilePairs Is Nothing) Then
                    If (Me.m_HelpNameFilePairs.Count > 0) Then
                        Me.m_HelpNameFilePairs.Clear()
                    End If
                    Me.m_HelpNameFilePairs = Nothing
                End If
            End If
            m_Disposed = True

        Finally
            MyBase.Dispose(disposing)
        End Try

    End Sub

    Private components As System.ComponentModel.IContainer

    Private WithEvents ToolBar1 As CToolBarComp
    Private WithEvents ToolBar2 As System.Windows.Forms.ToolBar
    Private WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Private WithEvents lblOnline As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
        Me.lblOnline = New System.Windows.Forms.Label
        Me.ToolBar1 = New CToolBarComp
        Me.ToolBar2 = New System.Windows.Forms.ToolBar
        Me.SuspendLayout()
        '
        'lblOnline
        '
        Me.lblOnline.Anchor = (CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles))
        Me.lblOnline.BackColor = System.Drawing.Color.PaleGreen
        Me.lblOnline.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblOnline.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOnline.Location = New System.Drawing.Point(381, 3)
        Me.lblOnline.Name = "lblOnline"
        Me.lblOnline.Size = New System.Drawing.Size(72, 23)
        Me.lblOnline.TabIndex = 0
        Me.lblOnline.Text = "*Mode"
        Me.lblOnline.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblOnline.Visible = False
        '
        'ToolBar1
        '
        Me.ToolBar1.Anchor = (CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles))
        Me.ToolBar1.Appearance = System.Windows.Forms.ToolBarAppearance.Flat
        Me.ToolBar1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolBar1.DropDownArrows = True
        Me.ToolBar1.Location = New System.Drawing.Point(0, 0)
        Me.ToolBar1.Name = "ToolBar1"
        Me.ToolBar1.ShowToolTips = True
        Me.ToolBar1.Size = New System.Drawing.Size(328, 42)
        Me.ToolBar1.TabIndex = 0
        '
        'ToolBar2
        '
        Me.ToolBar2.Appearance = System.Windows.Forms.ToolBarAppearance.Flat
        Me.ToolBar2.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolBar2.DropDownArrows = True
        Me.ToolBar2.Enabled = False
        Me.ToolBar2.Location = New System.Drawing.Point(340, 0)
        Me.ToolBar2.Name = "ToolBar2"
        Me.ToolBar2.Size = New System.Drawing.Size(120, 42)
        Me.ToolBar2.TabIndex = 2
        '
        'CToolBar
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.lblOnline)
        Me.Controls.Add(Me.ToolBar2)
        Me.Controls.Add(Me.ToolBar1)
        Me.Name = "CToolBar"
        Me.Size = New System.Drawing.Size(456, 64)
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
