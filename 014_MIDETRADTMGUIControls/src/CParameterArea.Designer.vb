Partial Public Class CParameterArea
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblLabel As System.Windows.Forms.Label
    Friend WithEvents lblState As System.Windows.Forms.Label
    Friend WithEvents lblUnit As System.Windows.Forms.Label
    Friend WithEvents lblValue As System.Windows.Forms.Label
    Friend WithEvents pictState As System.Windows.Forms.PictureBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip

    'NOTE : The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.lblLabel = New System.Windows.Forms.Label
        Me.lblState = New System.Windows.Forms.Label
        Me.lblUnit = New System.Windows.Forms.Label
        Me.lblValue = New System.Windows.Forms.Label
        Me.pictState = New System.Windows.Forms.PictureBox
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'lblLabel
        '
        Me.lblLabel.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblLabel.Location = New System.Drawing.Point(0, 0)
        Me.lblLabel.Name = "lblLabel"
        Me.lblLabel.Size = New System.Drawing.Size(64, 24)
        Me.lblLabel.TabIndex = 0
        Me.lblLabel.Text = "Label"
        Me.lblLabel.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblState
        '
        Me.lblState.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblState.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblState.Location = New System.Drawing.Point(64, 0)
        Me.lblState.Name = "lblState"
        Me.lblState.Size = New System.Drawing.Size(20, 24)
        Me.lblState.TabIndex = 1
        Me.lblState.Text = "Ico"
        Me.lblState.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblState.UseMnemonic = False
        '
        'lblUnit
        '
        Me.lblUnit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblUnit.Location = New System.Drawing.Point(204, 0)
        Me.lblUnit.Name = "lblUnit"
        Me.lblUnit.Size = New System.Drawing.Size(124, 24)
        Me.lblUnit.TabIndex = 3
        Me.lblUnit.Text = "Unit"
        Me.lblUnit.UseMnemonic = False
        '
        'lblValue
        '
        Me.lblValue.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblValue.Location = New System.Drawing.Point(104, 0)
        Me.lblValue.Name = "lblValue"
        Me.lblValue.Size = New System.Drawing.Size(100, 24)
        Me.lblValue.TabIndex = 3
        Me.lblValue.Text = "Value"
        Me.lblValue.UseMnemonic = False
        '
        'pictState
        '
        Me.pictState.Dock = System.Windows.Forms.DockStyle.Left
        Me.pictState.Location = New System.Drawing.Point(84, 0)
        Me.pictState.Name = "pictState"
        Me.pictState.Size = New System.Drawing.Size(20, 24)
        Me.pictState.TabIndex = 4
        Me.pictState.TabStop = False
        '
        'CParameterArea
        '
        Me.Controls.Add(Me.lblUnit)
        Me.Controls.Add(Me.lblValue)
        Me.Controls.Add(Me.pictState)
        Me.Controls.Add(Me.lblState)
        Me.Controls.Add(Me.lblLabel)
        Me.Name = "CParameterArea"
        Me.Size = New System.Drawing.Size(328, 24)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
