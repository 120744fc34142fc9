Option Strict On
Option Explicit On 

Namespace ApplicationArea
Partial Public Class CApplPanel
    Inherits Panel

    ' Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' Overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        m_Disposing = True

        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            If Not m_MessageLabel Is Nothing AndAlso Not m_MessageLabel.IsDisposed Then m_MessageLabel.Dispose()
            m_MessageLabel = Nothing

            ' Dispose Embedded GuiControl
            If Not m_ContainedControl Is Nothing AndAlso Not m_ContainedControl.IsDisposed Then m_ContainedControl.Dispose()
            m_ContainedControl = Nothing

            If Not m_ContainedParameterGrid Is Nothing AndAlso Not m_ContainedParameterGrid.IsDisposed Then
                m_ContainedParameterGrid.Dispose()
            End If
            m_ContainedParameterGrid = Nothing
            m_ContainedIExternGUIControl = Nothing

            If Controls.Count > 0 Then
                Controls.Clear()
            End If
        End If
        MyBase.Dispose(disposing)

        m_Disposing = False
    End Sub 'Dispose

    ' Required by the Windows Form Designer
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub
End Class
End Namespace
