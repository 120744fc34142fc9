Namespace IdentificationArea
    Partial Class CIdentArea
        Inherits MIDETRA.DTM.GUI.Controls.CCommonGUIColleague

        'UserControl overrides dispose to clean up the component list.
        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If

                If Not (Me.ToolTip1 Is Nothing) Then
                    ToolTip1.RemoveAll()
                    Me.ToolTip1.Dispose()
                    ToolTip1 = Nothing
                End If

                If Not (Me.pictDevice Is Nothing) Then
                    If (Not (Me.pictDevice.Image Is Nothing)) Then
                        Me.pictDevice.Image.Dispose()
                        Me.pictDevice.Image = Nothing
                    End If

                    If Not Me.pictDevice.IsDisposed Then
                        Me.pictDevice.Dispose()
                        pictDevice = Nothing
                    End If
                End If

                If Not (Me.pictCompany Is Nothing) Then
                    If (Not (Me.pictCompany.Image Is Nothing)) Then
                        Me.pictCompany.Image.Dispose()
                        Me.pictCompany.Image = Nothing
                    End If

                    If Not Me.pictCompany.IsDisposed Then
                        Me.pictCompany.Dispose()
                        pictCompany = Nothing
                    End If
                End If

                If Not (Me.m_DeviceImage Is Nothing) Then Me.m_DeviceImage.Dispose()
                m_DeviceImage = Nothing

                If Not (Me.m_CompanyImage Is Nothing) Then Me.m_CompanyImage.Dispose()
                m_CompanyImage = Nothing

                m_InfoLineParameter = Nothing

                If Not (m_ValueImageList Is Nothing) Then
                    m_ValueImageList.Clear()

                    m_ValueImageList = Nothing
                End If

                If Not (Me.m_AddInfoUpdateFlashTimer Is Nothing) Then
                    Me.m_AddInfoUpdateFlashTimer.Dispose()
                    m_AddInfoUpdateFlashTimer = Nothing
                End If

                m_Environment = Nothing

                m_GuiDataServer = Nothing
                m_NavigationRootNode = Nothing
                If ((Not m_MessageLabel Is Nothing) AndAlso (Not m_MessageLabel.IsDisposed)) Then
                    m_MessageLabel.Dispose()
                End If
                m_MessageLabel = Nothing
            End If

            MyBase.Dispose(disposing)
        End Sub

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
        Friend WithEvents pictDevice As System.Windows.Forms.PictureBox
        Friend WithEvents pictCompany As System.Windows.Forms.PictureBox
        Friend WithEvents pnlDevice As System.Windows.Forms.Panel
        Friend WithEvents pnlCompany As System.Windows.Forms.Panel
        Friend WithEvents pnlMiddle As System.Windows.Forms.Panel
        Friend WithEvents pnlSpecificArea As System.Windows.Forms.Panel
        Friend WithEvents pnlLines As System.Windows.Forms.Panel
        Friend WithEvents lblLine3Text As System.Windows.Forms.Label
        Friend WithEvents pnlLinesMargin As System.Windows.Forms.Panel
        Friend WithEvents pnlLine3 As System.Windows.Forms.Panel
        Friend WithEvents lblLine3Label As System.Windows.Forms.Label
        Friend WithEvents pnlLine2 As System.Windows.Forms.Panel
        Friend WithEvents lblLine2Text As System.Windows.Forms.Label
        Friend WithEvents lblLine2Label As System.Windows.Forms.Label
        Friend WithEvents pnlLine1 As System.Windows.Forms.Panel
        Friend WithEvents lblLine1Text As System.Windows.Forms.Label
        Friend WithEvents lblLine1Label As System.Windows.Forms.Label

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container
            Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(CIdentArea))
            Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
            Me.pnlCompany = New System.Windows.Forms.Panel
            Me.pictCompany = New System.Windows.Forms.PictureBox
            Me.pnlDevice = New System.Windows.Forms.Panel
            Me.pictDevice = New System.Windows.Forms.PictureBox
            Me.pnlMiddle = New System.Windows.Forms.Panel
            Me.pnlLines = New System.Windows.Forms.Panel
            Me.pnlLinesMargin = New System.Windows.Forms.Panel
            Me.pnlLine3 = New System.Windows.Forms.Panel
            Me.lblLine3Text = New System.Windows.Forms.Label
            Me.lblLine3Label = New System.Windows.Forms.Label
            Me.pnlLine2 = New System.Windows.Forms.Panel
            Me.lblLine2Text = New System.Windows.Forms.Label
            Me.lblLine2Label = New System.Windows.Forms.Label
            Me.pnlLine1 = New System.Windows.Forms.Panel
            Me.lblLine1Text = New System.Windows.Forms.Label
            Me.lblLine1Label = New System.Windows.Forms.Label
            Me.pnlSpecificArea = New System.Windows.Forms.Panel
            Me.pnlCompany.SuspendLayout()
            Me.pnlDevice.SuspendLayout()
            Me.pnlMiddle.SuspendLayout()
            Me.pnlLines.SuspendLayout()
            Me.pnlLinesMargin.SuspendLayout()
            Me.pnlLine3.SuspendLayout()
            Me.pnlLine2.SuspendLayout()
            Me.pnlLine1.SuspendLayout()
            Me.SuspendLayout()
            '
            'pnlCompany
            '
            Me.pnlCompany.Controls.Add(Me.pictCompany)
            Me.pnlCompany.Dock = System.Windows.Forms.DockStyle.Right
            Me.pnlCompany.Location = New System.Drawing.Point(590, 0)
            Me.pnlCompany.Name = "pnlCompany"
            Me.pnlCompany.Size = New System.Drawing.Size(130, 150)
            Me.pnlCompany.TabIndex = 2
            '
            'pictCompany
            '
            Me.pictCompany.Dock = System.Windows.Forms.DockStyle.Fill
            Me.pictCompany.Image = CType(resources.GetObject("pictCompany.Image"), System.Drawing.Image)
            Me.pictCompany.Location = New System.Drawing.Point(0, 0)
            Me.pictCompany.Name = "pictCompany"
            Me.pictCompany.Size = New System.Drawing.Size(130, 150)
            Me.pictCompany.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
            Me.pictCompany.TabIndex = 0
            Me.pictCompany.TabStop = False
            Me.pictCompany.Visible = False
            '
            'pnlDevice
            '
            Me.pnlDevice.Controls.Add(Me.pictDevice)
            Me.pnlDevice.Dock = System.Windows.Forms.DockStyle.Left
            Me.pnlDevice.Location = New System.Drawing.Point(0, 0)
            Me.pnlDevice.Name = "pnlDevice"
            Me.pnlDevice.Size = New System.Drawing.Size(130, 150)
            Me.pnlDevice.TabIndex = 4
            '
            'pictDevice
            '
            Me.pictDevice.Dock = System.Windows.Forms.DockStyle.Fill
            Me.pictDevice.Image = CType(resources.GetObject("pictDevice.Image"), System.Drawing.Image)
            Me.pictDevice.Location = New System.Drawing.Point(0, 0)
            Me.pictDevice.Name = "pictDevice"
            Me.pictDevice.Size = New System.Drawing.Size(130, 150)
            Me.pictDevice.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
            Me.pictDevice.TabIndex = 2
            Me.pictDevice.TabStop = False
            Me.pictDevice.Visible = False
            '
            'pnlMiddle
            '
            Me.pnlMiddle.Controls.Add(Me.pnlLines)
            Me.pnlMiddle.Controls.Add(Me.pnlSpecificArea)
            Me.pnlMiddle.Dock = System.Windows.Forms.DockStyle.Fill
            Me.pnlMiddle.Location = New System.Drawing.Point(130, 0)
            Me.pnlMiddle.Name = "pnlMiddle"
            Me.pnlMiddle.Size = New System.Drawing.Size(460, 150)
            Me.pnlMiddle.TabIndex = 6
            '
            'pnlLines
            '
            Me.pnlLines.Controls.Add(Me.pnlLinesMargin)
            Me.pnlLines.Dock = System.Windows.Forms.DockStyle.Fill
            Me.pnlLines.Location = New System.Drawing.Point(0, 0)
            Me.pnlLines.Name = "pnlLines"
            Me.pnlLines.Size = New System.Drawing.Size(260, 150)
            Me.pnlLines.TabIndex = 7
            '
            'pnlLinesMargin
            '
            Me.pnlLinesMargin.Controls.Add(Me.pnlLine3)
            Me.pnlLinesMargin.Controls.Add(Me.pnlLine2)
            Me.pnlLinesMargin.Controls.Add(Me.pnlLine1)
            Me.pnlLinesMargin.Location = New System.Drawing.Point(16, 16)
            Me.pnlLinesMargin.Name = "pnlLinesMargin"
            Me.pnlLinesMargin.Size = New System.Drawing.Size(424, 120)
            Me.pnlLinesMargin.TabIndex = 13
            '
            'pnlLine3
            '
            Me.pnlLine3.Controls.Add(Me.lblLine3Text)
            Me.pnlLine3.Controls.Add(Me.lblLine3Label)
            Me.pnlLine3.Dock = System.Windows.Forms.DockStyle.Fill
            Me.pnlLine3.Location = New System.Drawing.Point(0, 48)
            Me.pnlLine3.Name = "pnlLine3"
            Me.pnlLine3.Size = New System.Drawing.Size(424, 72)
            Me.pnlLine3.TabIndex = 15
            '
            'lblLine3Text
            '
            Me.lblLine3Text.Dock = System.Windows.Forms.DockStyle.Fill
            Me.lblLine3Text.Location = New System.Drawing.Point(152, 0)
            Me.lblLine3Text.Name = "lblLine3Text"
            Me.lblLine3Text.Size = New System.Drawing.Size(272, 72)
            Me.lblLine3Text.TabIndex = 4
            Me.lblLine3Text.Text = "Line3 Text"
            Me.lblLine3Text.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblLine3Text.UseMnemonic = False
            '
            'lblLine3Label
            '
            Me.lblLine3Label.Dock = System.Windows.Forms.DockStyle.Left
            Me.lblLine3Label.Location = New System.Drawing.Point(0, 0)
            Me.lblLine3Label.Name = "lblLine3Label"
            Me.lblLine3Label.Size = New System.Drawing.Size(152, 72)
            Me.lblLine3Label.TabIndex = 3
            Me.lblLine3Label.Text = "Line3 Label"
            Me.lblLine3Label.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pnlLine2
            '
            Me.pnlLine2.Controls.Add(Me.lblLine2Text)
            Me.pnlLine2.Controls.Add(Me.lblLine2Label)
            Me.pnlLine2.Dock = System.Windows.Forms.DockStyle.Top
            Me.pnlLine2.Location = New System.Drawing.Point(0, 24)
            Me.pnlLine2.Name = "pnlLine2"
            Me.pnlLine2.Size = New System.Drawing.Size(424, 24)
            Me.pnlLine2.TabIndex = 14
            '
            'lblLine2Text
            '
            Me.lblLine2Text.Dock = System.Windows.Forms.DockStyle.Fill
            Me.lblLine2Text.Location = New System.Drawing.Point(152, 0)
            Me.lblLine2Text.Name = "lblLine2Text"
            Me.lblLine2Text.Size = New System.Drawing.Size(272, 24)
            Me.lblLine2Text.TabIndex = 4
            Me.lblLine2Text.Text = "Line2 Text"
            Me.lblLine2Text.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblLine2Text.UseMnemonic = False
            '
            'lblLine2Label
            '
            Me.lblLine2Label.Dock = System.Windows.Forms.DockStyle.Left
            Me.lblLine2Label.Location = New System.Drawing.Point(0, 0)
            Me.lblLine2Label.Name = "lblLine2Label"
            Me.lblLine2Label.Size = New System.Drawing.Size(152, 24)
            Me.lblLine2Label.TabIndex = 3
            Me.lblLine2Label.Text = "Line2 Label"
            Me.lblLine2Label.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pnlLine1
            '
            Me.pnlLine1.Controls.Add(Me.lblLine1Text)
            Me.pnlLine1.Controls.Add(Me.lblLine1Label)
            Me.pnlLine1.Dock = System.Windows.Forms.DockStyle.Top
            Me.pnlLine1.Location = New System.Drawing.Point(0, 0)
            Me.pnlLine1.Name = "pnlLine1"
            Me.pnlLine1.Size = New System.Drawing.Size(424, 24)
            Me.pnlLine1.TabIndex = 13
            '
            'lblLine1Text
            '
            Me.lblLine1Text.Dock = System.Windows.Forms.DockStyle.Fill
            Me.lblLine1Text.Location = New System.Drawing.Point(152, 0)
            Me.lblLine1Text.Name = "lblLine1Text"
            Me.lblLine1Text.Size = New System.Drawing.Size(272, 24)
            Me.lblLine1Text.TabIndex = 4
            Me.lblLine1Text.Text = "Line1 Text"
            Me.lblLine1Text.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.lblLine1Text.UseMnemonic = False
            '
            'lblLine1Label
            '
            Me.lblLine1Label.Dock = System.Windows.Forms.DockStyle.Left
            Me.lblLine1Label.Location = New System.Drawing.Point(0, 0)
            Me.lblLine1Label.Name = "lblLine1Label"
            Me.lblLine1Label.Size = New System.Drawing.Size(152, 24)
            Me.lblLine1Label.TabIndex = 3
            Me.lblLine1Label.Text = "Line1 Label"
            Me.lblLine1Label.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            '
            'pnlSpecificArea
            '
            Me.pnlSpecificArea.Dock = System.Windows.Forms.DockStyle.Right
            Me.pnlSpecificArea.Location = New System.Drawing.Point(260, 0)
            Me.pnlSpecificArea.Name = "pnlSpecificArea"
            Me.pnlSpecificArea.Size = New System.Drawing.Size(200, 150)
            Me.pnlSpecificArea.TabIndex = 6
            Me.pnlSpecificArea.Visible = False
            '
            'CIdentArea
            '
            Me.BackColor = System.Drawing.Color.White
            Me.Controls.Add(Me.pnlMiddle)
            Me.Controls.Add(Me.pnlDevice)
            Me.Controls.Add(Me.pnlCompany)
            Me.Name = "CIdentArea"
            Me.Size = New System.Drawing.Size(720, 150)
            Me.pnlCompany.ResumeLayout(False)
            Me.pnlDevice.ResumeLayout(False)
            Me.pnlMiddle.ResumeLayout(False)
            Me.pnlLines.ResumeLayout(False)
            Me.pnlLinesMargin.ResumeLayout(False)
            Me.pnlLine3.ResumeLayout(False)
            Me.pnlLine2.ResumeLayout(False)
            Me.pnlLine1.ResumeLayout(False)
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
