Imports MIDETRA.DTM.GUI.Pattern.Mediator

Namespace MenuBar
	Partial Class CMenuBar
		Inherits CGUIColleague

		Friend WithEvents Label1 As System.Windows.Forms.Label


		Private components As System.ComponentModel.IContainer

		'Form overrides dispose to clean up the component list.
		Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
			If disposing Then
				If Not (components Is Nothing) Then
					components.Dispose()
				End If
			End If
			MyBase.Dispose(disposing)
		End Sub

		'NOTE: The following procedure is required by the Windows Form Designer
		'It can be modified using the Windows Form Designer.  
		'Do not modify it using the code editor.
		<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
			Me.Label1 = New System.Windows.Forms.Label
			Me.SuspendLayout()
			'
			'Label1
			'
			Me.Label1.Location = New System.Drawing.Point(0, 0)
			Me.Label1.Name = "Label1"
			Me.Label1.Size = New System.Drawing.Size(240, 24)
			Me.Label1.TabIndex = 0
			Me.Label1.Text = "CMenuBar"
			'
			'CMenuBar
			'
			Me.Controls.Add(Me.Label1)
			Me.Name = "CMenuBar"
			Me.Size = New System.Drawing.Size(512, 40)
			Me.ResumeLayout(False)

		End Sub

	End Class
End Namespace
