' Combo box that works as an embedded C1FlexGrid cell editor by implementing IC1EmbeddedEditor.
' The grid passes the cell value in through C1EditorInitialize or C1EditorSetValue and reads it
' back as the control's Text. It positions the box through C1EditorUpdateBounds, which gets its
' rectangle from a CUpdateBounds instance that is initialized again at the start of each edit.
' GetButtonImage snapshots the control and returns a cropped bitmap of its right-hand button area.
Option Explicit On 

Imports System.Drawing.Design
Imports C1.Win
Imports C1.Win.C1FlexGrid

Partial Public Class CComboBox
    Implements C1.Win.IC1EmbeddedEditor

    Public Sub New()
        MyBase.New()
        '
        ' This call is required by the Windows Form Designer.
        '
        InitializeComponent()
    End Sub

#Region "IC1EmbeddedEditor Members"
    ''' <summary>
    ''' Ignores both value and mask and formats the current Text instead, so the grid shows exactly
    ''' what the box holds.
    ''' </summary>
    Public Function C1EditorFormat(ByVal value As Object, ByVal mask As String) As String Implements C1.Win.IC1EmbeddedEditor.C1EditorFormat
        Return Me.C1EditorGetValue.ToString
    End Function

    Public Function C1EditorGetStyle() As System.Drawing.Design.UITypeEditorEditStyle Implements C1.Win.IC1EmbeddedEditor.C1EditorGetStyle
        Return UITypeEditorEditStyle.None
    End Function

    Public Function C1EditorGetValue() As Object Implements C1.Win.IC1EmbeddedEditor.C1EditorGetValue
        Return Me.Text
    End Function

    Public Sub C1EditorInitialize(ByVal value As Object, ByVal editorAttributes As System.Collections.IDictionary) Implements C1.Win.IC1EmbeddedEditor.C1EditorInitialize
        If Not value Is Nothing Then
            Me.Text = value.ToString()
        End If
        ' Calls InitializeBounds on the same helper that C1EditorUpdateBounds uses, once for each
        ' new edit.
        m_UpdateBounds.InitializeBounds()
    End Sub

    ''' <summary>
    ''' Returning False means no key press ends the edit from the editor's side.
    ''' </summary>
    Public Function C1EditorKeyDownFinishEdit(ByVal e As System.Windows.Forms.KeyEventArgs) As Boolean Implements C1.Win.IC1EmbeddedEditor.C1EditorKeyDownFinishEdit
        Return False
    End Function

    Public Sub C1EditorSetValue(ByVal value As Object) Implements C1.Win.IC1EmbeddedEditor.C1EditorSetValue
        ' A Nothing value leaves the current Text unchanged, as in C1EditorInitialize.
        If Not value Is Nothing Then
            Me.Text = value.ToString()
        End If
    End Sub

    Private m_UpdateBounds As New CUpdateBounds()

    Public Sub C1EditorUpdateBounds(ByVal rc As System.Drawing.Rectangle) Implements C1.Win.IC1EmbeddedEditor.C1EditorUpdateBounds
        If Me.Parent Is Nothing Then
            Exit Sub
        End If

        ' Only a parent whose exact type is C1FlexGrid is handled. For any other parent, including
        ' a subclass, the bounds stay as they are.
        If Me.Parent.GetType.Equals(GetType(C1.Win.C1FlexGrid.C1FlexGrid)) Then
            Dim FG As C1.Win.C1FlexGrid.C1FlexGrid = CType(Me.Parent, C1.Win.C1FlexGrid.C1FlexGrid)
            ' The flag passed here is False, while CExternControlFrame passes True to the same
            ' helper.
            Me.Bounds = m_UpdateBounds.GetUpdateBounds(FG, rc, False)
        End If
    End Sub

    Public Function C1EditorValueIsValid() As Boolean Implements C1.Win.IC1EmbeddedEditor.C1EditorValueIsValid
        Return True
    End Function
#End Region

#Region "Formfunktionen"
    ''' <summary>
    ''' Copies the aRect region of aImage to the origin of a new bitmap of aRect's size. The caller
    ''' owns the returned image and must dispose it.
    ''' </summary>
    Private Function GetRectImage(ByVal aImage As Image, ByVal aRect As Rectangle) As Image
        Dim aBitmap As Image = New System.Drawing.Bitmap(aRect.Width, aRect.Height)
        Dim aGraph As Graphics = Graphics.FromImage(aBitmap)
        aGraph.DrawImage(aImage, 0, 0, aRect, GraphicsUnit.Pixel)
        aGraph.Dispose()
        GetRectImage = aBitmap
    End Function

    Public Function GetButtonImage() As Image
        ' Button Image aus der aktuellen Größe von True ablesen
        ' Notnagel, nur einmal der TakeSnapshot, ansonsten Coredump
        Dim lOldVisible As Boolean = Me.Visible
        ' The control is made visible for the snapshot, and its previous visibility is restored
        ' before returning.
        Me.Visible = True
        Dim lTotalImage As Image
        lTotalImage = CWinApi.TakeSnapshot(Me.Handle, Me.Width, Me.Height)
        ' Vorderteil wegschneiden, weil die buggy sind, Hoehe unterscheidet sich
        Dim lButtonHeight As Integer = Me.Height - 4
        Dim lButtonWidth As Integer = 16
        ' Crops a 16-pixel-wide strip inset 2 pixels from the right and top edges, with a height
        ' of Height - 4. For example, a 100x21 snapshot gives X = 82, Y = 2, width 16, height 17.
        Dim lButtonRect As New Rectangle(lTotalImage.Width - 2 - lButtonWidth, 2, lButtonWidth, lButtonHeight)
        Dim lImage As Image
        lImage = GetRectImage(lTotalImage, lButtonRect)
        ' Only the cropped copy survives; the full snapshot is disposed here.
        lTotalImage.Dispose()
        ' doch nicht anzeigen, nur halbe Groesse vom Grid hindert beim gehen;-(
        Me.Visible = lOldVisible
        Return lImage
    End Function
#End Region

    ''' <summary>
    ''' Runs on every handle creation, so the call is repeated if the handle is ever recreated.
    ''' </summary>
    Private Sub CComboBox_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.HandleCreated
        ' Sonst laesst ca. alle 10 bis 30 Sekunden die erweiterte Darstellung nach, falsche Werte, dann Clipping;-(
        CWinApi.SetNoVisualStyles(MyBase.Handle)
    End Sub
End Class
