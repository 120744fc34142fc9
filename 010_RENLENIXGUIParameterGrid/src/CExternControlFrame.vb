Imports MIDETRA.DTM.GUI.Interface
Imports C1.Win.C1FlexGrid
Imports C1.Win
Imports System.Drawing.Design

Partial Public Class CExternControlFrame
    Implements C1.Win.IC1EmbeddedEditor

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#Region "IC1EmbeddedEditor Members"

    ''' <summary>
    ''' Gives format information about value in the editor.
    ''' </summary>
    ''' <param name="value">Value to format</param>
    ''' <param name="mask">Mask to apply to the value. 
    ''' This parameter is not used in this editor.</param>
    ''' <returns>The formatted value.</returns>
    ''' 
    Public Function C1EditorFormat(ByVal value As Object, ByVal mask As String) As String Implements C1.Win.IC1EmbeddedEditor.C1EditorFormat
        Return String.Empty
    End Function

    ''' <summary>
    ''' This call designates what style of editing is supported by the 
    ''' editor control.  
    ''' </summary>
    ''' <returns>UITypeEditorEditStyle</returns>
    Public Function C1EditorGetStyle() As System.Drawing.Design.UITypeEditorEditStyle Implements C1.Win.IC1EmbeddedEditor.C1EditorGetStyle
        Return UITypeEditorEditStyle.None
    End Function

    ''' <summary>
    ''' This call returns the edited value back to the host (FlexGrid)
    ''' </summary>
    ''' <returns>object</returns>
    Public Function C1EditorGetValue() As Object Implements C1.Win.IC1EmbeddedEditor.C1EditorGetValue

        'no need to update the value of the grid as editing has not yet been completed.
        Return Nothing
    End Function

    ''' <summary>
    ''' The FlexGrid control calls this function to initialize the editor.
    ''' value The object to edit.
    ''' </summary>
    Public Sub C1EditorInitialize(ByVal value As Object, ByVal editorAttributes As System.Collections.IDictionary) Implements C1.Win.IC1EmbeddedEditor.C1EditorInitialize

        ' The incoming value is ignored; the hosted editor manages its own data, so only the
        ' bounds helper is reset.
        m_UpdateBounds.InitializeBounds()

    End Sub

    ''' <summary>
    ''' This method is called when the Editor get the handle for key down event raised by FlexGrid.
    ''' </summary>
    ''' <param name="e">A KeyEventArgs that contains the event data.</param>
    Public Function C1EditorKeyDownFinishEdit(ByVal e As System.Windows.Forms.KeyEventArgs) As Boolean Implements C1.Win.IC1EmbeddedEditor.C1EditorKeyDownFinishEdit

        ' False means no key press ends editing from the editor side.
        Return False
    End Function

    Public Sub C1EditorSetValue(ByVal value As Object) Implements C1.Win.IC1EmbeddedEditor.C1EditorSetValue
    End Sub

    Public Sub C1EditorUpdateBounds(ByVal rc As System.Drawing.Rectangle) Implements C1.Win.IC1EmbeddedEditor.C1EditorUpdateBounds
        If Me.Parent Is Nothing Then
            Exit Sub
        End If

        ' Bounds are adjusted only when the parent is exactly C1FlexGrid; for a derived grid type,
        ' Equals is False and the bounds are left unchanged.
        If Me.Parent.GetType.Equals(GetType(C1.Win.C1FlexGrid.C1FlexGrid)) Then
            Dim FG As C1.Win.C1FlexGrid.C1FlexGrid = CType(Me.Parent, C1.Win.C1FlexGrid.C1FlexGrid)
            Me.Bounds = m_UpdateBounds.GetUpdateBounds(FG, rc, True)
        End If
    End Sub

    ''' <summary>
    ''' This call is required for the validating the value, it return true on success and false on error
    ''' </summary>
    ''' <returns>Boolean</returns>
    Public Function C1EditorValueIsValid() As Boolean Implements C1.Win.IC1EmbeddedEditor.C1EditorValueIsValid

        Return True
    End Function

#End Region

    Private m_UpdateBounds As New CUpdateBounds()

#Region "Formfunktionen"
    Public Function DrawToImage(ByVal aImageSize As Size) As Image
        Dim aOldBorderStyle As BorderStyle = Me.BorderStyle
        Dim aVisible As Boolean = Me.Visible
        Dim aOldLeft As Integer = Me.Left
        Dim aOldClientSize As Size = Me.ClientSize
        Dim pt As Point = Me.PointToScreen(Me.Location)
        ' The frame is moved off screen to the left while the snapshot is taken. For example, a
        ' screen X of 300 and an image width of 200 give -500.
        pt.X = 0 - pt.X - aImageSize.Width
        Me.Left = Me.PointToClient(pt).X
        Me.Visible = True
        Me.BorderStyle = BorderStyle.None
        Me.ClientSize = aImageSize
        ' The snapshot needs the frame visible, borderless and at the requested size. All four
        ' settings are restored afterwards.
        Dim lImage As Image = CWinApi.TakeSnapshot(Me.Handle, Me.ClientSize.Width, Me.ClientSize.Height)
        Me.BorderStyle = aOldBorderStyle
        Me.Visible = aVisible
        Me.Left = aOldLeft
        Me.ClientSize = aOldClientSize
        Return lImage
    End Function
#End Region

#Region "Eigentliche Funktion"

    Public Event ExternControlDisposed()

#Region "BorderStyle"

    Public Property BorderStyle() As BorderStyle
        Get
            Return Me.Panel1.BorderStyle
        End Get
        Set(ByVal Value As BorderStyle)
            If Me.Panel1.BorderStyle <> Value Then Me.Panel1.BorderStyle = Value
        End Set
    End Property

#End Region

    Private WithEvents m_ExternControl As Control

    Private m_ExternGUIControl As IGUIDataControl
    Public Property ExternGUIControl() As IGUIDataControl
        Get
            Return m_ExternGUIControl
        End Get
        Set(ByVal Value As IGUIDataControl)
            ' Control zurücksetzen
            If Value Is Nothing Then
                ' Nothing removes the hosted control from the panel and resets the initial size.
                If Not Me.m_ExternControl Is Nothing Then
                    Me.Panel1.Controls.Remove(Me.m_ExternControl)
                    Me.m_ExternControl = Nothing
                End If
                Me.m_ExternGUIControl = Nothing
                Me.m_ExternControlInitialSize = New Size
                Return
            End If
            ' The previous control is only removed from the panel here, not disposed.
            If Not Me.m_ExternControl Is Nothing Then
                Me.Panel1.Controls.Remove(Me.m_ExternControl)
                Me.m_ExternControl = Nothing
            End If
            ' neues Control hinzufügen
            Me.m_ExternGUIControl = Value
            Me.m_ExternControl = Value.FormControl
            If Not Me.m_ExternControl Is Nothing Then
                Me.Panel1.Controls.Add(Me.m_ExternControl)
                ' Initiale Creategrösse merken (Designer); zum optimieren von Resize 
                Me.m_ExternControlInitialSize = Me.m_ExternControl.Size
            End If
        End Set
    End Property

    Private m_ExternControlInitialSize As Size
    Public ReadOnly Property ExternControlInitialSize() As Size
        Get
            Return m_ExternControlInitialSize
        End Get
    End Property

    Public Shadows Property ClientSize() As Size
        Get
            Return Panel1.ClientSize
        End Get
        Set(ByVal Value As Size)
            If Not Me.Panel1.ClientSize.Equals(Value) Then
                ' Fensterposition nach Position umrechnen
                Dim lFormNonClientSize As Size
                Dim lControlNonClientSize As Size
                ' Weil min Value 1, keine Meldung
                ' "Parameter müssen grösser als 0 sein", erst anzeigen, wenn wirklich alles erledigt.
                Dim lFormVisible As Boolean = Me.Visible
                Dim lOldLeft As Integer = Me.Left
                ' A hidden frame is shown off screen to the left (Left = -Left - Width), so sizing
                ' works on a visible control without it appearing in view.
                If Not lFormVisible Then
                    Me.Left = 0 - Me.Left - Me.Width
                    Me.Visible = True
                End If
                Me.SuspendLayout()
                ' The panel gets the requested client size plus its own border. The frame then
                ' adds its own non-client size on top. With a panel border totalling 4, a
                ' requested width of 400 gives a panel width of 404.
                lControlNonClientSize = New Size(Value.Width + Me.Panel1.Size.Width - Me.Panel1.ClientSize.Width, _
                                                 Value.Height + Me.Panel1.Size.Height - Me.Panel1.ClientSize.Height)
                Dim lNonClientSize As Size = lControlNonClientSize
                lFormNonClientSize = New Size(lNonClientSize.Width + MyBase.Size.Width - MyBase.ClientSize.Width, _
                                              lNonClientSize.Height + MyBase.Size.Height - MyBase.ClientSize.Height)
                Me.Size = lFormNonClientSize
                Me.ResumeLayout()
                If Not lFormVisible Then
                    Me.Visible = lFormVisible
                    ' A frame that holds a control stays visible (VisibleChanged), so it stays off screen.
                    If Not Me.Visible Then Me.Left = lOldLeft
                End If
            End If
        End Set
    End Property

#End Region

#Region "Controls"

    Private Sub CExternControlFrame_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles MyBase.Layout
        If Me.m_ExternControl Is Nothing Then
            Exit Sub
        End If

        ' Fixed bottom, Resize, damitungerührtes Control wieder sichtbar

        ' Höhendifferenz bestimmen; minus Zahl
        Dim lDeltaHeight As Integer
        ' The hosted control keeps its own height and is aligned to the bottom: Y = client height
        ' - control height. A control 200 high in a client 150 high gets Y = -50, so its top 50
        ' pixels are cut off.
        lDeltaHeight = Me.m_ExternControl.Height - Me.ClientRectangle.Height
        Dim lNewControlBounds As Rectangle
        lNewControlBounds = New Rectangle(Me.ClientRectangle.X, -lDeltaHeight, Me.ClientRectangle.Width, Me.m_ExternControl.Height)
        Me.m_ExternControl.Bounds = lNewControlBounds
    End Sub

    Private Sub CExternControlFrame_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.VisibleChanged
        ' Whatever Visible is set to, the frame ends up visible only while it holds a hosted
        ' control.
        Me.Visible = Not Me.m_ExternControl Is Nothing
    End Sub

    ''' <summary>
    ''' When the hosted control is disposed, the frame releases it and hides itself. The grid then
    ''' closes the editor row through ExternControlDisposed.
    ''' </summary>
    Private Sub m_ExternControl_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles m_ExternControl.Disposed
        ' Control disposed, also rausgeben und entsorgen
        ' Externen Editor entsorgen
        Me.ExternGUIControl = Nothing
        Me.Visible = False
        ' GridControl informieren, die Durchschlagen auf Grid das weiterdimensionieren von Spalten oder Zeilen auslösen
        RaiseEvent ExternControlDisposed()
    End Sub

#End Region

End Class
