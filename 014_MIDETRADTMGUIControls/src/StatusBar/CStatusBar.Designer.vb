Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting

Namespace StatusBar
Partial Class CStatusBar

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            'If disposing call has not yet been processed.
            Try
                If disposing Then
                    'If dispose method is called explicitly.
                    'free other state.
                    'release all other resources this object controls.
                    If Not components Is Nothing Then components.Dispose()
                    If Not m_TimerIcon Is Nothing Then
                        m_TimerIcon.Dispose()
                    End If
                    If Not m_NavigationRootNode Is Nothing Then
                        m_NavigationRootNode = Nothing
                    End If

                    Dim aPanel As CPanel
                    Dim aState As CState
                    For Each aPanel In m_Panels
                        For Each aState In aPanel.ConfiguredStates
                            If Not aState.Icon Is Nothing Then
                                aState.Icon.Dispose()
                                aState.Icon = Nothing
                            End If
                            If Not aState.Icon(CState.Icons.Icon2) Is Nothing Then
                                aState.Icon(CState.Icons.Icon2).Dispose()
                                aState.SetIcon(Nothing, CState.Icons.Icon2, aState.AnimatedIcon)
                            End If
                        Next
                    Next
                End If
                m_Disposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End If
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents m_PnlInstanceDataSet As System.Windows.Forms.StatusBarPanel
    Friend WithEvents m_PnlDirectMode As System.Windows.Forms.StatusBarPanel
	Friend WithEvents m_PnlDataSource As System.Windows.Forms.StatusBarPanel
	Friend WithEvents m_PnlDeviceDiagnosis As System.Windows.Forms.StatusBarPanel
    Friend WithEvents m_PnlCommunicationInProgress As System.Windows.Forms.StatusBarPanel
	Friend WithEvents m_PnlUserRole As System.Windows.Forms.StatusBarPanel
	Friend WithEvents m_PnlConnection As System.Windows.Forms.StatusBarPanel
    Friend WithEvents m_PnlProgress As System.Windows.Forms.StatusBarPanel
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents m_TimerIcon As System.Windows.Forms.Timer
    Friend WithEvents m_Statusbar As CColoredStatusbar
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	Friend WithEvents m_PnlApplicationStatus As System.Windows.Forms.StatusBarPanel

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        Me.Name = "CStatusBar"
        Me.Size = New System.Drawing.Size(936, 64)
        Me.ResumeLayout(False)
    End Sub

End Class
End Namespace
