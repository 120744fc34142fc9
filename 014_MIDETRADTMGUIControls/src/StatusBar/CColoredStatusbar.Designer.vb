Namespace StatusBar

  Partial Class CColoredStatusbar

    'Control overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      If disposing Then
        If Not (components Is Nothing) Then
          components.Dispose()
        End If
      End If
      MyBase.Dispose(disposing)
    End Sub

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
      '
      ' CColoredStatusbar
      '
      Me.Name = "CColoredStatusbar"
      Me.Size = New System.Drawing.Size(496, 160)
    End Sub

  End Class

End Namespace
