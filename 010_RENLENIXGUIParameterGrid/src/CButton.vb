' Lets a button act as an embedded C1FlexGrid cell editor whose value is its Text. It can
' optionally keep a fixed width aligned left, right or centre inside the cell. CalculateBounds is
' the single place where a cell rectangle becomes the button rectangle. Grid positioning and the
' mouse hit test both go through it, so what is drawn and what is clickable stay the same. The
' SizeChanged handler undoes any resize while a fixed width is on.
Imports System.ComponentModel
Imports System.Windows.Forms.Design
Imports C1.Win.C1FlexGrid

Public Class CButton : Inherits System.Windows.Forms.Button : Implements C1.Win.IC1EmbeddedEditor

   Private components As System.ComponentModel.IContainer
   Private m_UpdateBounds As New CUpdateBounds

   Public Sub New()
      MyBase.New()

      ' This call is required by the windows form designer.
      InitializeComponent()

   End Sub

   Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
      If disposing Then
         If Not (components Is Nothing) Then
            components.Dispose()
         End If
      End If
      MyBase.Dispose(disposing)
   End Sub


   <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
      components = New System.ComponentModel.Container
   End Sub

   Public Function C1EditorFormat(ByVal value As Object, ByVal mask As String) As String Implements C1.Win.IC1EmbeddedEditor.C1EditorFormat
      ' Ignores both arguments and returns the current Text.
      Return C1EditorGetValue().ToString()
   End Function

#Region " C1EditorGetStyle "

   Public Function C1EditorGetStyle() As System.Drawing.Design.UITypeEditorEditStyle Implements C1.Win.IC1EmbeddedEditor.C1EditorGetStyle
      Return System.Drawing.Design.UITypeEditorEditStyle.None
   End Function

#End Region

#Region " C1EditorGetValue "

   Public Function C1EditorGetValue() As Object Implements C1.Win.IC1EmbeddedEditor.C1EditorGetValue
      Return Me.Text
   End Function

#End Region

#Region " C1EditorInitialize "

   Public Sub C1EditorInitialize(ByVal value As Object, ByVal editorAttributes As IDictionary) Implements C1.Win.IC1EmbeddedEditor.C1EditorInitialize
      ' Nothing leaves the current text unchanged.
      If Not value Is Nothing Then
         Me.Text = value.ToString
      End If
      m_UpdateBounds.InitializeBounds()
   End Sub

#End Region

#Region " C1EditorKeyDownFinishEdit "

   Public Function C1EditorKeyDownFinishEdit(ByVal e As System.Windows.Forms.KeyEventArgs) As Boolean Implements C1.Win.IC1EmbeddedEditor.C1EditorKeyDownFinishEdit
      Return False
   End Function

#End Region

#Region " C1EditorSetValue "

   Public Sub C1EditorSetValue(ByVal value As Object) Implements C1.Win.IC1EmbeddedEditor.C1EditorSetValue
      If Not value Is Nothing Then
         Me.Text = value.ToString
      End If
   End Sub

#End Region

#Region " C1EditorUpdateBounds "

   Public Sub C1EditorUpdateBounds(ByVal rc As System.Drawing.Rectangle) Implements C1.Win.IC1EmbeddedEditor.C1EditorUpdateBounds
      If Not Parent Is Nothing Then
         If Not Parent.GetType.Equals(GetType(C1FlexGrid)) Then
            Exit Sub
         End If
         Dim lGrid As C1FlexGrid = CType(Parent, C1FlexGrid)
         ' The grid-adjusted cell rectangle is narrowed further when a fixed width is on.
         Dim lRect As Rectangle = m_UpdateBounds.GetUpdateBounds(lGrid, rc, False)
         Bounds = CalculateBounds(lRect)
      End If
   End Sub

#End Region


   Public Function C1EditorValueIsValid() As Boolean Implements C1.Win.IC1EmbeddedEditor.C1EditorValueIsValid
      Return True
   End Function

   ''' <summary>
   ''' While True, the width is pinned to m_FixedWidthValue both here and in the SizeChanged
   ''' handler.
   ''' </summary>
   Private m_FixedWidth As Boolean
   <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
   Public Property FixedWidth() As Boolean
      Get
         Return m_FixedWidth
      End Get
      Set(ByVal Value As Boolean)
         If m_FixedWidth <> Value Then
            m_FixedWidth = Value
            If m_FixedWidth Then
               Width = m_FixedWidthValue
            End If
         End If
      End Set
   End Property


   ''' <summary>
   ''' Starts at the button's width when the field is initialised.
   ''' </summary>
   Private m_FixedWidthValue As Integer = Me.Width
   <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
   Public Property FixedWidthValue() As Integer
      Get
         Return m_FixedWidthValue
      End Get
      Set(ByVal Value As Integer)
         If m_FixedWidthValue <> Value Then
            m_FixedWidthValue = Value
            If m_FixedWidth Then
               Width = m_FixedWidthValue
            End If
         End If
      End Set
   End Property


   Private m_FixedWidthAlignment As HorizontalAlignment = HorizontalAlignment.Right
   <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
   Public Property FixedWidthAlignment() As HorizontalAlignment
      Get
         Return m_FixedWidthAlignment
      End Get
      Set(ByVal Value As HorizontalAlignment)
         If m_FixedWidthAlignment <> Value Then
            m_FixedWidthAlignment = Value
         End If
      End Set
   End Property

   ''' <summary>
   ''' With a 100-pixel cell at X=10 and a fixed width of 30, Right gives X=80, Center gives X=45
   ''' and Left gives X=10. Right and Center keep the whole cell when it is not wider than the fixed
   ''' width, but Left always uses the fixed width.
   ''' </summary>
   Public Function CalculateBounds(ByVal rect As Rectangle) As Rectangle
      Dim lRes As Rectangle = rect
      If m_FixedWidth Then
         Select Case FixedWidthAlignment
            Case HorizontalAlignment.Left
               Dim lRect1 As New Rectangle(rect.X, rect.Y, m_FixedWidthValue, rect.Height)
               lRes = lRect1
            Case HorizontalAlignment.Right
               If rect.Width > m_FixedWidthValue Then
                  Dim lRect1 As New Rectangle(rect.X + rect.Width - m_FixedWidthValue, rect.Y, m_FixedWidthValue, rect.Height)
                  lRes = lRect1
               End If
            Case HorizontalAlignment.Center
               If rect.Width > m_FixedWidthValue Then
                  Dim lRect1 As New Rectangle(rect.X + (rect.Width - m_FixedWidthValue) \ 2, rect.Y, m_FixedWidthValue, rect.Height)
                  lRes = lRect1
               End If
         End Select
      End If
      Return lRes
   End Function

   ''' <summary>
   ''' The mouse point must be in the same coordinate space as cellRect. It is tested against the
   ''' button area inside the cell, not the whole cell.
   ''' </summary>
   Public Function IsMouseOverCellButton(ByVal cellRect As Rectangle, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean
      Dim lPoint As New Point(e.X, e.Y)
      Dim lMousePoint As Point = lPoint
      cellRect = CalculateBounds(cellRect)
      If cellRect.Contains(lMousePoint) = False Then
         Return False
      End If
      Return True
   End Function

   Public Sub PerfomMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
      ' Makes the protected OnMouseDown callable from outside, so grid code can pass a mouse press
      ' on to the button.
      OnMouseDown(e)
   End Sub


   Private Sub CButton_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.HandleCreated
      CWinApi.SetNoVisualStyles(Handle)
   End Sub

   Private Sub CButton_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
      If m_FixedWidth Then
         ' Puts back any width change made by layout or the designer while a fixed width is on.
         If Width <> m_FixedWidthValue Then
            Width = m_FixedWidthValue
         End If
      End If
   End Sub

End Class
