' A TextBox that serves as an embedded cell editor for a C1FlexGrid. The editor interface hands it
' the cell value as text and reads the text back unchanged, with no validation, no key that
' finishes the edit and no drop-down style. A CUpdateBounds instance handles positioning:
' C1EditorInitialize resets it, the next C1EditorUpdateBounds captures the cell geometry, and
' later calls move that geometry by the grid's scroll position. When the handle is created, visual
' styles are switched off if a theme is active.
Imports System.Windows.Forms
Imports System.Drawing.Design
Imports C1.Win

Public Class CTextBox
    Inherits System.Windows.Forms.TextBox
    Implements C1.Win.IC1EmbeddedEditor

#Region "Private members"

    Private m_UpdateBounds As New CUpdateBounds
    ''' <summary>
    ''' Captures the base MaxLength when the box is constructed, so DefaultMaxLength keeps that
    ''' value after MaxLength is changed.
    ''' </summary>
    Private m_DefaultMaxLength As Integer = MyBase.MaxLength
    Private m_Initialzed As Boolean = False

#End Region

#Region "Public methods"

    Public Sub New()
        ' This call is required for the Windows.Forms Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

#End Region

#Region "Embedded editor interface"

    Public Function C1EditorFormat(ByVal value As Object, ByVal mask As String) As String Implements IC1EmbeddedEditor.C1EditorFormat
        ' Ignores value and mask and returns the editor's current text.
        Return Me.C1EditorGetValue().ToString()
    End Function

    Public Function C1EditorGetStyle() As UITypeEditorEditStyle Implements IC1EmbeddedEditor.C1EditorGetStyle
        Return UITypeEditorEditStyle.None
    End Function

    Public Function C1EditorGetValue() As Object Implements IC1EmbeddedEditor.C1EditorGetValue
        Return Me.Text
    End Function

    Public Sub C1EditorInitialize(ByVal value As Object, ByVal editorAttributes As System.Collections.IDictionary) Implements IC1EmbeddedEditor.C1EditorInitialize
        ' Initialzed reads False while Text is assigned below, so any TextChanged raised by that
        ' assignment sees False.
        m_Initialzed = False
        ' A Nothing value keeps the previous text.
        If (Not value Is Nothing) Then
            Me.Text = value.ToString()
        End If
        ' Makes the next GetUpdateBounds call recompute the base cell rectangle and title bottom.
        m_UpdateBounds.InitializeBounds()
        m_Initialzed = True
    End Sub

    Public Function C1EditorKeyDownFinishEdit(ByVal e As System.Windows.Forms.KeyEventArgs) As Boolean Implements IC1EmbeddedEditor.C1EditorKeyDownFinishEdit
        Return False
    End Function 'C1EditorKeyDownFinishEdit

    Public Sub C1EditorSetValue(ByVal value As Object) Implements IC1EmbeddedEditor.C1EditorSetValue
        If Not value Is Nothing Then
            Me.Text = value.ToString()
        End If
    End Sub

    Public Sub C1EditorUpdateBounds(ByVal rc As Rectangle) Implements IC1EmbeddedEditor.C1EditorUpdateBounds
        If Not Me.Parent Is Nothing Then
            ' This is an exact type match, so a parent derived from C1FlexGrid leaves the bounds
            ' unchanged.
            If Not Me.Parent.GetType.Equals(GetType(C1.Win.C1FlexGrid.C1FlexGrid)) Then
                Exit Sub
            End If
            Dim l_fg As C1FlexGrid.C1FlexGrid
            l_fg = CType(Me.Parent, C1FlexGrid.C1FlexGrid)
            ' aReduceHeightAtTop keeps its False default. When the cell scrolls above the title
            ' rows, the box moves to a negative Y instead of shrinking.
            Me.Bounds = m_UpdateBounds.GetUpdateBounds(l_fg, rc)
        End If
    End Sub


    ' IC1EmbeddedEditor.C1EditorValueIsValid
    Public Function C1EditorValueIsValid() As Boolean Implements IC1EmbeddedEditor.C1EditorValueIsValid
        Return True
    End Function

#End Region

#Region "Property "

    Public ReadOnly Property DefaultMaxLength() As Integer
        Get
            Return m_DefaultMaxLength
        End Get
    End Property

    Public ReadOnly Property Initialzed() As Boolean
        Get
            Return m_Initialzed
        End Get
    End Property

#End Region
    Private Sub CTextBox_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.HandleCreated
        CWinApi.SetNoVisualStyles(Me.Handle)
    End Sub

End Class
