Namespace ApplicationArea

	Partial Class CApplicationArea
		Inherits CCommonGUIColleague

		Private components As System.ComponentModel.IContainer
		Friend WithEvents pnlApplArea As CApplPanel
		Friend WithEvents ToolTip1 As ToolTip

		Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
			If disposing Then
				If Not (components Is Nothing) Then
					components.Dispose()
				End If
				'
				DisposeMyObjects()
			End If
			MyBase.Dispose(disposing)
		End Sub

		<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
			Me.components = New System.ComponentModel.Container
			Me.pnlApplArea = New CApplPanel
			Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
			Me.SuspendLayout()
			'
			'pnlApplArea
			'
			Me.pnlApplArea.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
			Me.pnlApplArea.CommunicationSet = False
			Me.pnlApplArea.Controls.Add(Me.pnlApplArea.MessageLabel)
			Me.pnlApplArea.Language = 0
			Me.pnlApplArea.Location = New System.Drawing.Point(0, 0)
			Me.pnlApplArea.MessageLabel.Location = New System.Drawing.Point(0, 0)
			Me.pnlApplArea.MessageLabel.Name = ""
			Me.pnlApplArea.MessageLabel.TabIndex = 0
			Me.pnlApplArea.MessageLabel.Visible = False
			Me.pnlApplArea.Name = "pnlApplArea"
			Me.pnlApplArea.Size = New System.Drawing.Size(336, 120)
			Me.pnlApplArea.TabIndex = 0
			Me.pnlApplArea.UserLevel = 0
			'
			'CApplicationArea
			'
			Me.BackColor = System.Drawing.SystemColors.Control
			Me.Controls.Add(Me.pnlApplArea)
			Me.Name = "CApplicationArea"
			Me.Size = New System.Drawing.Size(328, 150)
			Me.ResumeLayout(False)

		End Sub

	End Class
End Namespace
