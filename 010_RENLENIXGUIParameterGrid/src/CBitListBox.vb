' Shows up to 64 named flags as a checked list and packs their check states into a 64-bit mask,
' serving as an embedded cell editor for a C1FlexGrid. m_EntryArray maps each bit position to a
' name, and only non-empty names become list items, so list indices and bit positions differ
' wherever names are blank. ItemsUpdate must run before the checks are read or written.
' CheckedIndicesToVal and ValToCheckedIndices convert between the checks and the mask. The grid
' gets the mask back as a decimal string.
Imports System.ComponentModel
Imports System.Windows.Forms.Design
Imports C1.Win.C1FlexGrid

Public Class CBitListBox
   Inherits System.Windows.Forms.CheckedListBox
   Implements C1.Win.IC1EmbeddedEditor

   ''' <summary>
   ''' One bit position for each bit of a Long.
   ''' </summary>
   Private Const MaxBits As Integer = 64

   Private components As System.ComponentModel.IContainer

   Private m_Editable As Boolean = True
   Private m_UpdateBounds As New CUpdateBounds
  ''' <summary>
  ''' Position i names bit i. Empty or Nothing entries have no list item, and their bit is left
  ''' clear when packing.
  ''' </summary>
  Private m_EntryArray(MaxBits - 1) As String

  Public Sub New()
    MyBase.New()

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
    CheckOnClick = True
  End Sub

#Region " C1EditorFormat "

	Public Function C1EditorFormat(ByVal value As Object, ByVal mask As String) As String Implements C1.Win.IC1EmbeddedEditor.C1EditorFormat
		Return String.Empty
	End Function

#End Region

#Region " C1EditorGetStyle "

  Public Function C1EditorGetStyle() As System.Drawing.Design.UITypeEditorEditStyle Implements C1.Win.IC1EmbeddedEditor.C1EditorGetStyle

    Return System.Drawing.Design.UITypeEditorEditStyle.None

  End Function

#End Region

#Region " C1EditorGetValue "

    Public Function C1EditorGetValue() As Object Implements C1.Win.IC1EmbeddedEditor.C1EditorGetValue
      ' The grid receives the packed mask as decimal text. For example, checks on bits 0 and 2
      ' give "5".
      Return CheckedIndicesToVal().ToString()
    End Function

#End Region

#Region " C1EditorInitialize "

    Public Sub C1EditorInitialize(ByVal value As Object, ByVal editorAttributes As IDictionary) Implements C1.Win.IC1EmbeddedEditor.C1EditorInitialize
        ' Only an ArrayList of list indices is accepted. Any other value leaves the current checks
        ' unchanged.
        If Not value Is Nothing AndAlso value.GetType().Equals(GetType(ArrayList)) Then
            CheckedIndicesUpdate(CType(value, ArrayList))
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
        If Not value Is Nothing AndAlso value.GetType().Equals(GetType(ArrayList)) Then
            CheckedIndicesUpdate(CType(value, ArrayList))
        End If

    End Sub

#End Region

#Region " C1EditorUpdateBounds "

	Public Sub C1EditorUpdateBounds(ByVal rc As System.Drawing.Rectangle) Implements C1.Win.IC1EmbeddedEditor.C1EditorUpdateBounds
		If Not Parent Is Nothing Then
            ' The type must be exactly C1FlexGrid. A subclass of it leaves the editor where it is.
            If Not Parent.GetType.Equals(GetType(C1FlexGrid)) Then
                Exit Sub
            End If
            Dim lGrid As C1FlexGrid = CType(Parent, C1FlexGrid)
            Bounds = m_UpdateBounds.GetUpdateBounds(lGrid, rc, False)

            ' Without a left-button press, this only makes sure some item is selected so the
            ' keyboard has a focus row.
            If MouseButtons <> MouseButtons.Left Then
                If SelectedIndex = -1 Then
                    SelectedIndex = 0
                End If
            Else
                ' When the editor opens because of a left click, the item under the cursor is
                ' toggled, so one click both opens the editor and changes that flag.
                Dim lPointClient As Point = Me.PointToClient(MousePosition)

                Dim li As Integer = GetItemAtPoint(lPointClient)
                If li > -1 Then
                    Dim lChecked As Boolean = GetItemChecked(li)
                    SetItemChecked(li, Not lChecked)
                    SelectedIndex = li
                End If
            End If
        End If
    End Sub

#End Region

    Public Function C1EditorValueIsValid() As Boolean Implements C1.Win.IC1EmbeddedEditor.C1EditorValueIsValid
        Return True
    End Function


    ''' <summary>
    ''' Scans each item's rectangle in order and returns the first hit, or -1 if the point is over
    ''' no item.
    ''' </summary>
    Private Overloads Function GetItemAtPoint(ByVal aPoint As Point) As Integer

		Dim i As Integer
        For i = 0 To Items.Count - 1
            Dim lRectangle As Rectangle = Me.GetItemRectangle(i)
            If lRectangle.Contains(aPoint) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Private Overloads Function GetItemAtPoint(ByVal x As Integer, ByVal y As Integer) As Integer

		Dim i As Integer
        For i = 0 To Items.Count - 1
            Dim lRectangle As Rectangle = Me.GetItemRectangle(i)
            If lRectangle.Contains(x, y) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Sub ItemsUpdate(ByVal aEntryArray() As String)
        ' Returns early when the names match position by position, with empty slots matching empty
        ' slots, so the list is not rebuilt and the current checks survive.
        If Not m_EntryArray Is Nothing AndAlso Not aEntryArray Is Nothing AndAlso m_EntryArray.Length = aEntryArray.Length Then
            Dim lEqual As Boolean = True
			Dim i As Integer
            For i = 0 To m_EntryArray.Length - 1
                If m_EntryArray(i) <> String.Empty Then
                    If m_EntryArray(i).Equals(aEntryArray(i)) = False Then
                        lEqual = False
                        Exit For
                    End If
                Else
                    If aEntryArray(i) <> String.Empty Then
                        lEqual = False
                        Exit For
                    End If
                End If
            Next
            If lEqual Then
                Return
            End If
        End If

        Items.Clear()
        If m_EntryArray.Length <> MaxBits Then
            m_EntryArray = New String(MaxBits - 1) {}
        End If
        ' A shorter or equal array is stored as a copy of the caller's array. A longer one
        ' is truncated to 64 names.
        If aEntryArray.Length <= m_EntryArray.Length Then
            m_EntryArray = CType(aEntryArray.Clone(), String())
        Else
            Array.Copy(aEntryArray, m_EntryArray, m_EntryArray.Length)
        End If

		Dim j As Integer
        For j = 0 To m_EntryArray.Length - 1
            If m_EntryArray(j) <> String.Empty Then
                Items.Add(m_EntryArray(j))
            End If
        Next
    End Sub

    Public Sub CheckedIndicesUpdate(ByVal aCheckedIndices As ArrayList)
		Dim i As Integer
		' Clears every check first, so the argument replaces the state instead of adding to it.
		For i = 0 To Items.Count - 1
			SetItemChecked(i, False)
		Next

        Dim j As Integer
        For j = 0 To aCheckedIndices.Count - 1
            ' Elements that are not Integer are skipped. Each index counts list items, not bit
            ' positions.
            If aCheckedIndices(j).GetType().Equals(GetType(Integer)) Then
                SetItemChecked(CInt(aCheckedIndices(j)), True)
            End If
        Next
    End Sub

	Public Function CheckedIndicesToVal() As Long
        Dim lListIndex As Integer = 0
		Dim i As Integer
        ' Walks bit positions while lListIndex walks only named items. With names "A", "", "C" and
        ' both items checked, the bits set are 0 and 2, giving 5.
        For i = 0 To m_EntryArray.Length - 1
            If m_EntryArray(i) <> String.Empty Then
                If GetItemChecked(lListIndex) Then
                    If i < MaxBits - 1 Then
                        CheckedIndicesToVal += 1L << i
                    ElseIf i = MaxBits - 1 Then
                        ' Bit 63 is the sign bit, so setting it makes the result negative.
                        CheckedIndicesToVal += &H8000000000000000
                    End If
                End If
                lListIndex += 1
            End If
        Next
    End Function

    Public Sub ValToCheckedIndices(ByVal aValue As Long)
        ' The sign bit is kept aside and cleared before shifting. On a negative value the right
        ' shift would copy the sign bit in from the left, and Mod 2 would give -1.
        Dim lValueSignBit As Boolean = ((aValue And &H8000000000000000) = &H8000000000000000)
        If lValueSignBit Then
            aValue = aValue And &H7FFFFFFFFFFFFFFF
        End If

        Dim lListIndex As Integer = 0
		Dim i As Integer
        For i = 0 To m_EntryArray.Length - 1
            If m_EntryArray(i) <> String.Empty Then
                If i < MaxBits - 1 Then
                    SetItemChecked(lListIndex, aValue Mod 2 = 1)
                ElseIf i = MaxBits - 1 Then
                    SetItemChecked(lListIndex, lValueSignBit)
                End If
                lListIndex += 1
            End If

            ' Shifts on every position, named or not, so bit i lines up with entry i.
            aValue >>= 1
        Next
    End Sub

    Public Function GetMinWidth() As Integer
        ' Extra pixels added to the widest text, leaving room beside the item text.
        Dim lHorizontalSpace As Integer = 20

        Dim lWidth As Single = 0
        Dim lMaxWidth As Single = 0

        Dim g As Graphics = CreateGraphics()

		Dim i As Integer
        For i = 0 To Items.Count - 1
            Dim Size As SizeF = g.MeasureString(Items(i).ToString(), Me.Font)
            lWidth = CType(Size.Width, Single)
            If lWidth > lMaxWidth Then
                lMaxWidth = lWidth
            End If
        Next
        g.Dispose()
        Return CInt(lMaxWidth + lHorizontalSpace)
    End Function

    Public Function DrawToImage(ByVal aImageWidth As Integer) As Image
        Dim lBorderStyle As System.Windows.Forms.BorderStyle = BorderStyle
        Dim lVisible As Boolean = Visible
        Dim lLeft As Integer = Left
        Dim lSelectedItem As Object = SelectedItem

        ' Moves the control off to the left by the image width, so it can be resized and captured
        ' without showing up at its usual place.
        Dim lLocation As Point = PointToScreen(Me.Location)
        lLocation.X = -lLocation.X - aImageWidth
        Left = PointToClient(lLocation).X

        SelectedItem = Nothing
        Visible = True
        BorderStyle = Windows.Forms.BorderStyle.None
        ' Resizes to the preferred height so every item fits in the snapshot.
        Dim lHeight As Integer = PreferredHeight
        Size = New Size(aImageWidth, lHeight)
        Dim lImage As Image = CWinApi.TakeSnapshot(Handle, Width, Height)

        ' Restores the saved border, visibility, position and selection. The size set for the
        ' capture stays as it is.
        BorderStyle = lBorderStyle
        Visible = lVisible
        Left = lLeft
        SelectedItem = lSelectedItem
        Return lImage
    End Function


    Public Property IsEditable() As Boolean
        Get
            Return m_Editable
        End Get
        Set(ByVal Value As Boolean)
            ' Changes only the check box style and the background colour. The shown code does not
            ' block checking.
            If m_Editable <> Value Then
                m_Editable = Value
                If Not m_Editable Then
                    ThreeDCheckBoxes = False
                    BackColor = SystemColors.Control
                Else
                    ThreeDCheckBoxes = True
                    BackColor = SystemColors.Window
                End If
            End If
        End Set
    End Property

    Private Sub CBitListBox_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.HandleCreated
        ' Runs every time a native handle is created, so a recreated handle gets the same setting.
        CWinApi.SetNoVisualStyles(Handle)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Dim msg As Int32 = m.Msg
        Select Case msg
            ' Answering the erase-background message without calling the base skips the default
            ' background erase before painting.
            Case &H14 ' WM_ERASEBKGND
                m.Result = System.IntPtr.Zero
            Case Else
                MyBase.WndProc(m)
        End Select
    End Sub

End Class
