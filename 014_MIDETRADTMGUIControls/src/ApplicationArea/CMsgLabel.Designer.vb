Option Strict On
Option Explicit On 

Namespace ApplicationArea
Partial Public Class CMsgLabel
    Inherits Label

    ' Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Release the designer Model
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' Required by the Control Designer
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub
End Class
End Namespace
