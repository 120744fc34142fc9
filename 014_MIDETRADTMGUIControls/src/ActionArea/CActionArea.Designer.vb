Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace ActionArea

    Partial Public Class CActionArea
        Inherits MIDETRA.DTM.GUI.Pattern.Mediator.CGUIColleague

        Private components As IContainer

#Region " Windows Form Designer generated code "

        ''' <summary>
        ''' Dispose the control from memory.
        ''' </summary>
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not components Is Nothing Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        Friend WithEvents pnlBtns As Panel
        Friend WithEvents cmdOk As Button
        Friend WithEvents cmdCancel As Button
        Friend WithEvents cmdApply As Button
        Friend WithEvents cmdClose As Button

        Friend WithEvents ToolTip1 As ToolTip

        ''' <summary>
        ''' Required method for Designer support - do not modify
        ''' the contents of this method with the code editor.
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            components = New ComponentModel.Container
            pnlBtns = New Panel
            cmdClose = New Button
            cmdOk = New Button
            cmdCancel = New Button
            cmdApply = New Button
            ToolTip1 = New ToolTip(components)
            pnlBtns.SuspendLayout()
            SuspendLayout()
            '
            'pnlBtns
            '
            pnlBtns.Controls.Add(cmdClose)
            pnlBtns.Controls.Add(cmdOk)
            pnlBtns.Controls.Add(cmdCancel)
            pnlBtns.Controls.Add(cmdApply)
            pnlBtns.Dock = DockStyle.Right
            pnlBtns.DockPadding.Top = 10
            pnlBtns.Location = New Point(252, 0)
            pnlBtns.Name = "pnlBtns"
            pnlBtns.Size = New Size(364, 64)
            pnlBtns.TabIndex = 4
            '
            'cmdClose
            '
            cmdClose.Enabled = False
            cmdClose.Location = New Point(248, 24)
            cmdClose.Name = "cmdClose"
            cmdClose.Size = New Size(100, 20)
            cmdClose.TabIndex = 3
            cmdClose.Text = "Close*"
            cmdClose.Visible = False
            '
            'cmdOk
            '
            cmdOk.Enabled = False
            cmdOk.Location = New Point(16, 24)
            cmdOk.Name = "cmdOk"
            cmdOk.Size = New Size(100, 20)
            cmdOk.TabIndex = 0
            cmdOk.Text = "Ok*"
            cmdOk.Visible = False
            '
            'cmdCancel
            '
            cmdCancel.Enabled = False
            cmdCancel.Location = New Point(132, 24)
            cmdCancel.Name = "cmdCancel"
            cmdCancel.Size = New Size(100, 20)
            cmdCancel.TabIndex = 1
            cmdCancel.Text = "Cancel*"
            cmdCancel.Visible = False
            '
            'cmdApply
            '
            cmdApply.Enabled = False
            cmdApply.Location = New Point(248, 24)
            cmdApply.Name = "cmdApply"
            cmdApply.Size = New Size(100, 20)
            cmdApply.TabIndex = 2
            cmdApply.Text = "Apply*"
            cmdApply.Visible = False
            '
            'CActionArea
            '
            BackColor = SystemColors.Control
            Controls.Add(pnlBtns)
            Name = "CActionArea"
            Size = New Size(616, 64)
            pnlBtns.ResumeLayout(False)
            ResumeLayout(False)

        End Sub

#End Region
    End Class

End Namespace
