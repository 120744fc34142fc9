' Handles painting, in-cell editing and context-menu value changes for a C1FlexGrid of parameters.
' Each row is tied to an IGUIParameter through GetParameterOfRow, and that parameter's Style
' decides the colours and borders used to paint the row and which editor control is attached when
' editing starts. Edits from the text box, combo box and bit list, and values picked from the
' context menu, all pass through CheckNewValue. CheckNewValue compares the new value with the
' persistent value and the current value, then updates the status and source icons;
' SetChangedParameterValue then stores the value. m_ContextMenuValues holds the help text,
' default, persistent and range values that the menu handlers apply to the row given by
' GetRowOfContextMenu.
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting

Partial Public Class CSimpleParametersView
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

#End Region ' Windows Form Designer generated code

    ''' <summary>
    ''' Custom-paints every grid cell in a fixed order of cases, each ending its own drawing: header
    ''' row 1, then separator rows, then parameter value cells, then all other cells. The left and
    ''' right border columns are excluded from the header and separator cases, so they fall through
    ''' to the later branches.
    ''' </summary>
    Private Sub gridParamView_OwnerDrawCell(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.OwnerDrawCellEventArgs) Handles gridParamView.OwnerDrawCell
        Dim aColName As String = gridParamView.Cols(e.Col).Name
        ' Row index 1 is painted as a header, with an optional custom back colour and either a
        ' raised 3D border or a flat solid border drawn inside the cell's own border.
        If e.Row = 1 AndAlso aColName <> CColumn.BorderLeft AndAlso aColName <> CColumn.BorderRight Then
            e.Style.Border.Color = CellBorderColor
            If Not m_GridHeaderBackcolor.IsEmpty Then
                e.Style.BackColor = m_GridHeaderBackcolor
            End If
            e.DrawCell()
            Dim aBorderBounds As Rectangle = CUpdateBounds.GetCellRectWithoutBorder(e.Bounds, e.Style.Border)
            If m_3DView Then
                ControlPaint.DrawBorder3D(e.Graphics, aBorderBounds, Border3DStyle.RaisedInner)
            Else
                ControlPaint.DrawBorder(e.Graphics, aBorderBounds, e.Style.Border.Color, ButtonBorderStyle.Solid)
            End If
            Exit Sub
        End If
        ' Separator rows are identified by RowType.Separator stored in the Element column; the
        ' null check comes first because Equals cannot be called on an empty cell.
        If Not gridParamView(e.Row, CColumn.Element) Is Nothing AndAlso gridParamView(e.Row, CColumn.Element).Equals(RowType.Separator) AndAlso (aColName <> CColumn.BorderLeft And aColName <> CColumn.BorderRight) Then
            Dim aBorderDir As C1.Win.C1FlexGrid.BorderDirEnum = e.Style.Border.Direction

            ' The border direction is switched to Horizontal only for the background and content
            ' pass, and the saved direction is restored before the border-only pass.
            e.Style.Border.Direction = C1.Win.C1FlexGrid.BorderDirEnum.Horizontal

            If m_SeparatorBackcolor.IsEmpty Then
                ' Without an explicit separator colour, the shade is picked from the control's
                ' brightness. Above 0.85, a half-transparent black (alpha 255/2, which VB rounds
                ' to 128) is used with Window-coloured text; otherwise a half-transparent white is
                ' used with WindowText.
                If Me.BackColor.GetBrightness > 0.85 Then
                    e.Style.BackColor = Drawing.Color.FromArgb(Drawing.Color.Black.A / 2, Drawing.Color.Black)
                    e.Style.ForeColor = Drawing.SystemColors.Window
                Else
                    e.Style.BackColor = Drawing.Color.FromArgb(Drawing.Color.White.A / 2, Drawing.Color.White)
                    e.Style.ForeColor = Drawing.SystemColors.WindowText
                End If
            Else
                e.Style.BackColor = m_SeparatorBackcolor
            End If

            If Not m_SeparatorForecolor.IsEmpty Then
                e.Style.ForeColor = m_SeparatorForecolor
            End If

            e.Style.Border.Color = CellBorderColor
            ' Not on the flags value draws every part except the border; the border is then drawn
            ' alone after the original direction is put back.
            e.DrawCell(Not C1.Win.C1FlexGrid.DrawCellFlags.Border)
            e.Style.Border.Direction = aBorderDir
            e.DrawCell(C1.Win.C1FlexGrid.DrawCellFlags.Border)
            Exit Sub
        End If

        ' Only value columns below the fixed rows get parameter-specific painting; every other
        ' cell goes to the final Else branch.
        If IsValueColumn(gridParamView, e.Col) AndAlso e.Row >= gridParamView.Rows.Fixed Then
            Dim aBorderBounds As Rectangle = CUpdateBounds.GetCellRectWithoutBorder(e.Bounds, e.Style.Border)
            Dim Bounds As Rectangle = aBorderBounds
            Dim g As Drawing.Graphics = e.Graphics
            Dim aParameter As IGUIParameter = GetParameterOfRow(gridParamView, e.Row)
            If Not aParameter Is Nothing Then
                e.Style.Border.Color = CellBorderColor
                Select Case aParameter.Style
                    Case ParameterStyle.Text, _
                    ParameterStyle.ComboBox, _
                    ParameterStyle.BitList, _
                    ParameterStyle.SpinEdit
                        ' Editable rows look like input fields, using the Window background.
                        ' Read-only rows use Control colours and, for bit lists, a disabled
                        ' version of the cell image.
                        Dim aRowEditable As Boolean = IsRowEditable(gridParamView, e.Row)
                        If Not aRowEditable Then
                            e.Style.BackColor = Drawing.SystemColors.Control
                            e.Style.ForeColor = Drawing.SystemColors.ControlDarkDark
                            If aParameter.Style = ParameterStyle.BitList Then
                                e.Image = DisableCellBitListImage(e.Image, gridParamView, e.Row, e.Col)
                            End If
                        Else
                            e.Style.BackColor = Drawing.SystemColors.Window
                            e.Style.ForeColor = Drawing.SystemColors.ControlText
                        End If
                        e.DrawCell()
                        If aParameter.Style = ParameterStyle.ComboBox Then
                            ' The combo drop-down image is set only when it is not already the
                            ' cell image, so repeated paints do not keep resetting it. Read-only
                            ' rows, or a missing button image, remove any image from the cell.
                            If Not m_ComboButtonImage Is Nothing AndAlso aRowEditable Then
                                If e.Image Is m_ComboButtonImage Then
                                Else
                                    gridParamView.SetCellImage(e.Row, e.Col, m_ComboButtonImage)
                                End If
                            ElseIf Not e.Image Is Nothing Then
                                gridParamView.SetCellImage(e.Row, e.Col, Nothing)
                            End If
                        End If
                        ControlPaint.DrawBorder3D(g, Bounds, Border3DStyle.Sunken)
                        ' Tooltips are refreshed only for Text and ComboBox cells, using the
                        ' bounds inside the border.
                        If (aParameter.Style = ParameterStyle.Text) OrElse (aParameter.Style = ParameterStyle.ComboBox) Then
                            UpdateCellToolTips(gridParamView, e.Row, e.Col, e.Style, Bounds, e.Graphics)
                        End If
                    Case ParameterStyle.ButtonEdit, _
                    ParameterStyle.Button
                        e.Style.BackColor = Drawing.SystemColors.Control
                        Dim aText As String
                        ' For Button style, the text is blanked while the cell background is drawn
                        ' and then restored, so the text appears only once, drawn later by
                        ' OwnerDrawCellButtonText inside the smaller button bounds.
                        If aParameter.Style = ParameterStyle.Button Then
                            Bounds = CButton2.CalculateBounds(Bounds)
                            aText = e.Text
                            e.Text = ""
                            e.DrawCell()
                            e.Text = aText
                            ' The strip between the cell's inner bounds and the reduced button
                            ' bounds is filled with the control's BackColor, so the button sits
                            ' inside the cell.
                            Using aUpdate As New Region(aBorderBounds)
                                aUpdate.Exclude(Bounds)
                                Using aBrush As New SolidBrush(Me.BackColor)
                                    g.FillRegion(aBrush, aUpdate)
                                End Using
                            End Using
                        Else
                            ' ButtonEdit cells show the parameter Label as their text rather than
                            ' the cell text.
                            aText = aParameter.Label
                            e.DrawCell(C1.Win.C1FlexGrid.DrawCellFlags.Background Or C1.Win.C1FlexGrid.DrawCellFlags.Content)
                        End If
                        ControlPaint.DrawBorder3D(g, Bounds, Border3DStyle.Raised)
                        If Not e.Image Is Nothing Then
                            ' The text area is narrowed by the image width and floored at zero.
                            ' For example, 80 px bounds with a 16 px image leave 64 px; a 100 px
                            ' image leaves 0.
                            Dim aRight As Integer = Bounds.Width - e.Image.Width
                            If aRight < 0 Then
                                aRight = 0
                            End If
                            Bounds.Width = aRight
                        End If
                        Dim aRowEditable As Boolean = IsRowEditable(gridParamView, e.Row)
                        OwnerDrawCellButtonText(aText, Bounds, aRowEditable, e)
                    Case Else
                        e.Style.BackColor = Me.BackColor
                        e.Style.ForeColor = Drawing.SystemColors.ControlText
                        e.DrawCell()
                End Select
            ElseIf IsVisibleExternControlRow(gridParamView, e.Row) Then
                e.Style.Border.Color = CellBorderColor
                e.DrawCell()
                If CExternControlFrame1.BorderStyle = BorderStyle.Fixed3D Then
                    ControlPaint.DrawBorder3D(g, Bounds, Border3DStyle.Sunken)
                End If
            ElseIf IsButtonRow(gridParamView, e.Row) Then
                e.Style.BackColor = Drawing.SystemColors.Control
                e.Style.Border.Color = CellBorderColor
                e.DrawCell(C1.Win.C1FlexGrid.DrawCellFlags.Background Or C1.Win.C1FlexGrid.DrawCellFlags.Content)
                ControlPaint.DrawBorder3D(g, Bounds, Border3DStyle.Raised)
                Dim aIsCellEditable As Boolean = IsRowEditable(gridParamView, e.Row)
                OwnerDrawCellButtonText(e.Text, Bounds, aIsCellEditable, e)
            End If
        Else
            e.Style.BackColor = Me.BackColor
            e.Style.Border.Color = CellBorderColor
            e.Style.ForeColor = Drawing.SystemColors.ControlText
            e.DrawCell()
            ' Label and Unit columns get tooltips, typically for text that does not fit the
            ' column.
            If IsSpecifiedColumn(gridParamView, e.Col, CColumn.Label) Or IsSpecifiedColumn(gridParamView, e.Col, CColumn.Unit) Then
                Dim aBorderBounds As Rectangle = CUpdateBounds.GetCellRectWithoutBorder(e.Bounds, e.Style.Border)
                Dim Bounds As Rectangle = aBorderBounds
                UpdateCellToolTips(gridParamView, e.Row, e.Col, e.Style, Bounds, e.Graphics)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks and prepares the editor control for the cell about to be edited, based on the row's
    ''' parameter style or row type. The external DoPreEdit hook can veto the edit.
    ''' </summary>
    Private Sub gridParamView_StartEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles gridParamView.StartEdit
        Dim aParameter As IGUIParameter = GetParameterOfRow(gridParamView, e.Row)
        If Not aParameter Is Nothing Then
            ' If DoPreEdit returns False, the edit is cancelled and no editor is assigned.
            If Not m_Originator.DoPreEdit(aParameter) Then
                e.Cancel = True
                Exit Sub
            End If
            Select Case aParameter.Style
                Case ParameterStyle.Text
                    ' MaxLength is reset first so that a limit from a previously edited row does
                    ' not carry over. It is narrowed only for non-numeric parameters with a
                    ' positive TextLength.
                    CTextBox1.MaxLength = CTextBox1.DefaultMaxLength
                    ' Alignment follows the current value: a numeric value is right-aligned,
                    ' anything else left-aligned.
                    If IsNumeric(aParameter.Value) Then
                        CTextBox1.TextAlign = HorizontalAlignment.Right
                    Else
                        CTextBox1.TextAlign = HorizontalAlignment.Left
                    End If
                    If Not aParameter.IsNumeric Then
                        Dim aTextLen As Int32 = aParameter.TextLength
                        If aTextLen > 0 Then
                            CTextBox1.MaxLength = aTextLen
                        End If
                    End If
                    If aParameter.IsUpperCase Then
                        CTextBox1.CharacterCasing = CharacterCasing.Upper
                    Else
                        CTextBox1.CharacterCasing = CharacterCasing.Normal
                    End If
                    gridParamView.Editor = Me.CTextBox1
                    gridParamView.Editor.Font = gridParamView.Rows(e.Row).StyleDisplay.Font
                Case ParameterStyle.ComboBox, _
                ParameterStyle.SpinEdit
                    Dim aCOMBO As CComboBox = CComboBox1
                    gridParamView.Editor = aCOMBO
                    ' ValueList is a pipe-separated string; for example, "Low|Mid|High" becomes
                    ' three combo items. The list is rebuilt on every edit start, and the current
                    ' value is put into the combo text.
                    Dim aItems As String() = Split(aParameter.ValueList, "|")
                    aCOMBO.Items.Clear()
                    aCOMBO.Items.AddRange(aItems)
                    aCOMBO.Text = aParameter.Value
                    gridParamView.Editor.Font = gridParamView.Rows(e.Row).StyleDisplay.Font
                Case ParameterStyle.ButtonEdit
                    gridParamView.Editor = CButton1
                    gridParamView.Editor.Font = gridParamView.Rows(e.Row).StyleDisplay.Font
                Case ParameterStyle.Button
                    gridParamView.Editor = CButton2
                    ' The Button editor copies the cell's image and its image and text alignment,
                    ' so while editing it looks the same as the painted cell.
                    Dim aStyle As C1.Win.C1FlexGrid.CellStyle = gridParamView.GetCellStyleDisplay(e.Row, e.Col)
                    If Not aStyle Is Nothing Then
                        CButton2.ImageAlign = ImageAlignToContentAlignment(aStyle.ImageAlign)
                        CButton2.TextAlign = TextAlignToContentAlignment(aStyle.TextAlign, False)
                        CButton2.Image = gridParamView.GetCellImage(e.Row, e.Col)
                    End If
                    gridParamView.Editor.Font = gridParamView.Rows(e.Row).StyleDisplay.Font
                Case ParameterStyle.BitList
                    gridParamView.Editor = Me.BitListBox1
                    gridParamView.Editor.Font = gridParamView.Rows(e.Row).StyleDisplay.Font
                    UpdateBitList(BitListBox1, aParameter, gridParamView, e.Row, e.Col)
            End Select
        ElseIf gridParamView.Rows(e.Row).Item(CColumn.Element).Equals(RowType.Control) Then
            gridParamView.Editor = Me.CExternControlFrame1
            gridParamView.Editor.Font = gridParamView.Rows(e.Row).StyleDisplay.Font
        ElseIf IsButtonRow(gridParamView, e.Row) Then
            gridParamView.Editor = Me.CButton1
            gridParamView.Editor.Font = gridParamView.Rows(e.Row).StyleDisplay.Font
        End If
        ' Whatever editor was chosen is disabled while the GUI is locked, so the edit still starts
        ' but accepts no input.
        If Not gridParamView.Editor Is Nothing Then
            gridParamView.Editor.Enabled = Not m_GUILocked
        End If
    End Sub

    Private Sub gridParamView_ValidateEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.ValidateEditEventArgs) Handles gridParamView.ValidateEdit

    End Sub

    ''' <summary>
    ''' Returns every cached context-menu value to Nothing and the range count to zero; the
    ''' Menu*_Click handlers read these fields.
    ''' </summary>
    Private Sub ResetContextMenueValues()
        With m_ContextMenuValues
            .Help = Nothing
            .DefaultValue = Nothing
            .PersistentValue = Nothing
            .RangeCount = 0
            .RangeMaxValue = Nothing
            .RangeMinValue = Nothing
            .RangeMaxValues = Nothing
            .RangeMinValues = Nothing
        End With
    End Sub

    ''' <summary>
    ''' Shows the popup help below a row. With no editor open, it uses the row under the mouse and
    ''' the mouse X position; with an editor open, it uses the current row and the centre of the
    ''' Value column.
    ''' </summary>
    Private Sub ShowPopupHelp(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid)
        Dim aRow As C1.Win.C1FlexGrid.Row
        Dim aGriduserData As GridUserData
        Dim aPositionX As Integer
        If aGrid.Editor Is Nothing Then
            ' A negative m_MouseRow means the mouse is over no row, so nothing is shown.
            If m_MouseRow < 0 Then
                Exit Sub
            End If
            aRow = Me.gridParamView.Rows(m_MouseRow)
            aPositionX = Me.PointToClient(MousePosition).X
        Else
            aRow = Me.gridParamView.Rows(Me.gridParamView.Row)
            Dim aColumn As C1.Win.C1FlexGrid.Column = Me.gridParamView.Cols(CColumn.Value)
            aPositionX = aColumn.Left + aColumn.Width \ 2
        End If
        aGriduserData = New GridUserData
        ' Help appears only when the row carries GridUserData. Its text combines the cached
        ' context-menu help with the row's tooltip text.
        If GetGridUserData(aRow, aGriduserData) Then
            Dim Help As System.Windows.Forms.Help
            ' The point sits just below the row's bottom edge, shifted by the grid's vertical
            ' scroll position, and is then converted to screen coordinates for Help.ShowPopup.
            Dim aPositionList As New System.Drawing.Point(aPositionX, aRow.Top + aRow.Height + Me.gridParamView.ScrollPosition.Y)
            Dim aPositionScreen As System.Drawing.Point = PointToScreen(aPositionList)
            Help.ShowPopup(Me.gridParamView, CombineHelpToolTipText(m_ContextMenuValues.Help, aGriduserData.ToolTipText), aPositionScreen)
        End If
    End Sub

    Private Sub MenuHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Call ShowPopupHelp(gridParamView)
    End Sub

    ''' <summary>
    ''' Moves the grid cursor to the given cell, assigning Row, Col and the selection only when they
    ''' differ from the current ones.
    ''' </summary>
    Private Sub SetCurrentCell(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Int32, ByVal aCol As Int32)
        ' A button row is never made current; the cursor goes to the row just above it.
        If IsButtonRow(aGrid, aRow) Then
            aRow -= 1
        End If
        If aGrid.Row <> aRow Then
            aGrid.Row = aRow
        End If
        If aGrid.Col <> aCol Then
            aGrid.Col = aCol
        End If
        If Not aGrid.IsCellCursor(aRow, aCol) Then
            aGrid.Select(aRow, aCol)
        End If
    End Sub

    ''' <summary>
    ''' Applies a value chosen from the context menu to a row's value cell. Button-style parameters
    ''' and cells whose current data is not a String are left unchanged.
    ''' </summary>
    Private Sub SetValueByContextMenu(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Int32, ByVal aCol As Int32, ByVal aValue As String)
        Dim aParameter As IGUIParameter = GetParameterOfRow(aGrid, aRow)
        If Not aParameter Is Nothing AndAlso aParameter.Style <> ParameterStyle.Button Then
            Dim CellData As Object = aGrid.GetData(aRow, aCol)
            'Set cell data if new data type string
            If Not CellData Is Nothing AndAlso CellData.GetType.Equals(GetType(System.String)) Then
                ' The order matters: the cell is updated first, the row is re-selected so it
                ' repaints, CheckNewValue then compares against the parameter's still-unchanged
                ' Value, and only then is the value stored.
                aGrid.SetData(aRow, aCol, aValue)                                               'Show new data in cell
                SelectEditableParameter(aGrid, aRow, True)                                      'Trigger new visualization of cell
                CheckNewValue(aParameter, m_NavigationNode, aGrid, aRow, aValue)                'Check if value different from persistent value
                SetChangedParameterValue(aParameter, aValue)                                    'Save new data to parameter
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the row the context menu applies to: the current grid row while an editor is open,
    ''' otherwise the row under the mouse, which may be negative.
    ''' </summary>
    Private Function GetRowOfContextMenu() As Int32
        Dim aCurrentRow As Int32 = m_MouseRow
        If Not gridParamView.Editor Is Nothing Then
            aCurrentRow = gridParamView.Row
        End If
        Return aCurrentRow
    End Function

    Private Sub MenuDef_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim aCurrentRow As Int32 = GetRowOfContextMenu()
        If aCurrentRow < 0 Then
            Exit Sub
        End If
        SetValueByContextMenu(gridParamView, aCurrentRow, gridParamView.Cols(CColumn.Value).Index, m_ContextMenuValues.DefaultValue)
    End Sub

    Private Sub MenuPers_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim aCurrentRow As Int32 = GetRowOfContextMenu()
        If aCurrentRow < 0 Then
            Exit Sub
        End If
        SetValueByContextMenu(gridParamView, aCurrentRow, gridParamView.Cols(CColumn.Value).Index, m_ContextMenuValues.PersistentValue)
    End Sub

    Private Sub MenuMin_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'Get current grid row
        Dim aCurrentRow As Int32 = GetRowOfContextMenu()
        If aCurrentRow < 0 Then
            Exit Sub
        End If

        ' With a single range, index 0 is used. With several ranges, the range number is parsed
        ' from the text of the first item in the clicked item's parent menu; for example, "2"
        ' selects RangeMinValues(2).
        Dim aRangeNo As Int32 = 0
        If m_ContextMenuValues.RangeCount > 1 Then
            Dim aMenuItem As System.Windows.Forms.MenuItem = sender
            aRangeNo = CType(aMenuItem.Parent.MenuItems(0).Text, Int32)
        End If

        SetValueByContextMenu(gridParamView, aCurrentRow, gridParamView.Cols(CColumn.Value).Index, m_ContextMenuValues.RangeMinValues(aRangeNo))
    End Sub

    Private Sub MenuMax_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'Get current grid row
        Dim aCurrentRow As Int32 = GetRowOfContextMenu()
        If aCurrentRow < 0 Then
            Exit Sub
        End If

        ' Range selection works as in MenuMin_Click, but reads RangeMaxValues instead.
        Dim aRangeNo As Int32 = 0
        If m_ContextMenuValues.RangeCount > 1 Then
            Dim aMenuItem As System.Windows.Forms.MenuItem = sender
            aRangeNo = CType(aMenuItem.Parent.MenuItems(0).Text, Int32)
        End If

        SetValueByContextMenu(gridParamView, aCurrentRow, gridParamView.Cols(CColumn.Value).Index, m_ContextMenuValues.RangeMaxValues(aRangeNo))
    End Sub

    ''' <summary>
    ''' Selects the whole text whenever the editor gains focus, so typing replaces the old value.
    ''' </summary>
    Private Sub CTextBox1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles CTextBox1.GotFocus
        CTextBox1.SelectAll()
    End Sub

    ''' <summary>
    ''' Restores the status icon and its tooltip from the parameter's own State, and redraws the
    ''' source icon from its Source.
    ''' </summary>
    Private Sub SetParameterStateAndSource(ByVal aParameter As IGUIParameter, ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Int32)
        Dim aParamIconState As ParameterState = aParameter.State
        SetStatusIconCell(aGrid, aRow, aParamIconState)
        SetParameterStatusIconToolTip(aParameter, aParamIconState, aGrid, aRow)
        Dim aIsInitializedByGUI As Boolean = False
        SetSourceIconCell(aGrid, aRow, aParameter.Source, aIsInitializedByGUI, False)
    End Sub

    ''' <summary>
    ''' Sets the status icon to an explicit state and tooltip, and redraws the source icon; the
    ''' initialised-by-GUI flag is always False here.
    ''' </summary>
    Private Sub SetNewStateAndSource(ByVal aParameter As IGUIParameter, ByVal aParamIconState As ParameterState, ByVal aParamIconToolTip As String, ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Int32)
        SetStatusIconCell(aGrid, aRow, aParamIconState)
        SetStatusIconToolTip(aGrid, aRow, aParamIconToolTip)
        Dim aIsInitializedByGUI As Boolean = False
        SetSourceIconCell(aGrid, aRow, aParameter.Source, aIsInitializedByGUI, False)
    End Sub

    ''' <summary>
    ''' Validates a new value for Text and ComboBox parameters, then sets the status icon. Passive
    ''' means it matches the persistent value, Changed means it differs, and ConstraintViolated
    ''' means it is invalid. Other styles are ignored.
    ''' </summary>
    Private Sub CheckNewValue(ByVal aParameter As IGUIParameter, ByVal aNode As IGUINavigationNode, ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Int32, ByVal aNewValue As String)
        If aParameter Is Nothing Then
            Exit Sub
        End If
        Dim aParamIconToolTip As String
        Dim aParamIconState As ParameterState
        If aParameter.Style = ParameterStyle.Text Then
            ' Numeric parameters must pass IsNumeric and then the range check; text that is not a
            ' number is invalid without any range message.
            If aParameter.IsNumeric Then
                If IsNumeric(aNewValue) Then
                    If Not aParameter.IsOutOfRange(aNewValue) Then
                        ' If the new value equals both the persistent value and the current value
                        ' while the parameter is flagged ConstraintViolated, the icons are rebuilt
                        ' from the parameter itself and the Passive state is not forced.
                        If aNewValue.Equals(aParameter.PersistentValue(aNode)) Then
                            If aNewValue.Equals(aParameter.Value) AndAlso aParameter.State = ParameterState.ConstraintViolated Then
                                SetParameterStateAndSource(aParameter, aGrid, aRow)
                                Exit Sub
                            End If
                            aParamIconState = ParameterState.Passive
                            aParamIconToolTip = ""
                        Else
                            aParamIconState = ParameterState.Changed
                            aParamIconToolTip = m_LanguageTexts.ParStateChanged
                        End If
                    Else
                        aParamIconState = ParameterState.ConstraintViolated
                        ' An out-of-range value gets the general invalid message combined with the
                        ' specific range-violation text.
                        aParamIconToolTip = FormatStatusIconToolTip(m_LanguageTexts.ParStateInvalidErr, GetRangeViolationString(aParameter))
                    End If
                Else
                    aParamIconState = ParameterState.ConstraintViolated
                    aParamIconToolTip = m_LanguageTexts.ParStateInvalidErr
                End If
            Else
                Dim aLen As Int32 = aParameter.TextLength
                ' A TextLength of -1 or 0 means no length limit. With a limit of 8, a 9-character
                ' value is ConstraintViolated.
                If aLen = -1 OrElse aLen = 0 OrElse aNewValue.Length <= aLen Then
                    If Not aParameter.IsOutOfRange(aNewValue) Then
                        If aNewValue.Equals(aParameter.PersistentValue(aNode)) Then
                            If aNewValue.Equals(aParameter.Value) AndAlso aParameter.State = ParameterState.ConstraintViolated Then
                                SetParameterStateAndSource(aParameter, aGrid, aRow)
                                Exit Sub
                            End If
                            aParamIconState = ParameterState.Passive
                            aParamIconToolTip = ""
                        Else
                            aParamIconState = ParameterState.Changed
                            aParamIconToolTip = m_LanguageTexts.ParStateChanged
                        End If
                        ' For valid non-numeric text, the value cell's alignment is updated from
                        ' the parameter's current Value through a cell style taken with StyleNew.
                        Dim aStyle As C1.Win.C1FlexGrid.CellStyle = aGrid.GetCellRange(aRow, aGrid.Cols(CColumn.Value).Index).StyleNew
                        SetTextAlignByValue(aStyle, aParameter.Value)
                    Else
                        aParamIconState = ParameterState.ConstraintViolated
                        aParamIconToolTip = FormatStatusIconToolTip(m_LanguageTexts.ParStateInvalidErr, GetRangeViolationString(aParameter))
                    End If
                Else
                    aParamIconState = ParameterState.ConstraintViolated
                    aParamIconToolTip = m_LanguageTexts.ParStateInvalidErr
                End If
            End If
            SetNewStateAndSource(aParameter, aParamIconState, aParamIconToolTip, aGrid, aRow)
        ElseIf aParameter.Style = ParameterStyle.ComboBox Then
            ' Combo values use only the range check. An invalid selection gets a
            ' selection-specific message rather than a range string.
            If Not aParameter.IsOutOfRange(aNewValue) Then
                If aNewValue.Equals(aParameter.PersistentValue(aNode)) Then
                    If aNewValue.Equals(aParameter.Value) AndAlso aParameter.State = ParameterState.ConstraintViolated Then
                        SetParameterStateAndSource(aParameter, aGrid, aRow)
                        Exit Sub
                    End If
                    aParamIconState = ParameterState.Passive
                    aParamIconToolTip = ""
                Else
                    aParamIconState = ParameterState.Changed
                    aParamIconToolTip = m_LanguageTexts.ParStateChanged
                End If
            Else
                aParamIconState = ParameterState.ConstraintViolated
                aParamIconToolTip = FormatStatusIconToolTip(m_LanguageTexts.ParStateInvalidErr, m_LanguageTexts.ParStateInvSelectErr)
            End If
            SetNewStateAndSource(aParameter, aParamIconState, aParamIconToolTip, aGrid, aRow)
        End If
    End Sub

    Private Sub CTextBox1_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CTextBox1.TextChanged
        ' Checks each keystroke only after the text box reports Initialzed, so text loaded into it
        ' when editing starts is not treated as user input.
        If CTextBox1.Initialzed Then
            Dim aParameter As IGUIParameter = GetParameterOfRow(gridParamView, gridParamView.Row)
            CheckNewValue(aParameter, m_NavigationNode, gridParamView, gridParamView.Row, CTextBox1.Text)
        End If
    End Sub

    Private Sub CComboBox1_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles CComboBox1.SelectionChangeCommitted
        Dim aRow As Int32 = gridParamView.Row
        Dim aParameter As IGUIParameter = GetParameterOfRow(gridParamView, aRow)
        If Not aParameter Is Nothing Then
            ' The chosen item text is compared with the stored value, and nothing happens if it is
            ' the same. CheckNewValue runs before SetChangedParameterValue so that it still sees
            ' the old Value.
            Dim aNewValue As String = CComboBox1.Items(CComboBox1.SelectedIndex).ToString
            If Not (aParameter.Value).Equals(aNewValue) Then
                CheckNewValue(aParameter, m_NavigationNode, gridParamView, gridParamView.Row, aNewValue)
                SetChangedParameterValue(aParameter, aNewValue)
            End If
        End If
    End Sub

    Private Sub CComboBox1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CComboBox1.MouseDown
        ' Menu items are cleared on every mouse press, and the menu is rebuilt for the current row
        ' only on a right click, so a left click leaves no stale entries.
        Me.ContextMenu.MenuItems.Clear()
        If e.Button <> System.Windows.Forms.MouseButtons.Right Then
            Exit Sub
        End If
        Dim aRow As C1.Win.C1FlexGrid.Row = gridParamView.Rows(gridParamView.Row)
        BuildContextMenu(aRow)
    End Sub

    Private Sub BitListBox1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BitListBox1.SelectedIndexChanged
        Dim aRow As Int32 = gridParamView.Row
        Dim aParameter As IGUIParameter = GetParameterOfRow(gridParamView, aRow)
        If Not aParameter Is Nothing Then
            ' The checked bits are combined into a single value through CheckedIndicesToVal, and
            ' its string form is treated like any other new value.
            Dim aNewValue As String = BitListBox1.CheckedIndicesToVal.ToString
            If Not (aParameter.Value).Equals(aNewValue) Then
                CheckNewValue(aParameter, m_NavigationNode, gridParamView, gridParamView.Row, aNewValue)
                SetChangedParameterValue(aParameter, aNewValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handled the same way as the combo box: menu items are cleared on every press, and the menu
    ''' is rebuilt for the current row on a right click.
    ''' </summary>
    Private Sub BitListBox1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles BitListBox1.MouseDown
        Me.ContextMenu.MenuItems.Clear()
        If e.Button <> System.Windows.Forms.MouseButtons.Right Then
            Exit Sub
        End If
        Dim aRow As C1.Win.C1FlexGrid.Row = gridParamView.Rows(gridParamView.Row)
        BuildContextMenu(aRow)
    End Sub

End Class
