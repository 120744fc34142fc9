' Event handlers and drawing helpers keep a parameter grid's editing, layout, tooltips and context
' menu in step with the host control and with user input. Control events (Load, Layout, Font,
' BackColor, GotFocus, Disposed) advance the lifecycle in m_State, resize columns and refresh
' dependent components, while grid events allow selection and editing of value cells in rows below
' the title rows and pass edited values to the row's parameter. An external control frame shown in
' a value cell is repositioned on scroll and re-margined around column autosize and resize, using
' m_CellExternControlRow. Mouse handlers build the right-click menu and per-row tooltips from
' GridUserData and parameter help, recording the row in m_MouseRow. The owner-draw helpers map
' cell alignment to a StringFormat, then draw text with ellipsis trimming and report whether it
' was cut.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports C1.Win.C1FlexGrid

Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.Global.Versions


Partial Public Class CSimpleParametersView
    Inherits UserControl
    Implements IGUIDataControl

#Region "Implementation declarations"

#End Region ' Implementation declarations

    ''' <summary>
    ''' Updates the state dependent node item states with or without cyclic grid row refresh
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateNodeItemStates(ByVal aCyclicUpdate As Boolean)

        Dim aTitleRows As Integer
        Dim aRows As RowCollection
        Dim aEditorGridBounds As EditorGridBounds

        ' Without node items there are no parameter rows to refresh, so the call returns before
        ' m_CyclicRefreshActive is touched.
        If m_NodeItems Is Nothing Then
            Exit Sub
        End If

        aRows = gridParamView.Rows
        aTitleRows = Me.GetTitleRows(aRows)
        aEditorGridBounds = Me.GetEditorGridBounds(gridParamView)

        'Parameter (or command?Action) could be changed by the node or via cyclically response
        'Do not cancel changed values by overwriting values

        m_CyclicRefreshActive = aCyclicUpdate
        ' The cyclic flag is stored before UpdateGridRows runs, so it reflects this call for the
        ' whole row update; OnlyStates limits the pass to state-dependent content.
        UpdateGridRows(aTitleRows - 1, aRows, UpdateMode.OnlyStates, aCyclicUpdate)

    End Sub

    ''' <summary>
    ''' Changes state if a the action flag is set when a parameter was changed succesfully
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateParameterActionDone()
        ' -1 means no row has a pending action, the same marker AfterEdit uses for
        ' m_RowOfSetChangedParameter.
        m_RowOfParameterAction = -1
    End Sub

    ''' <summary>
    ''' Language: German, English, Russian,...
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetLanguage()

        Dim aEditorVisible As Boolean
        Dim aTitleRows As Integer
        Dim aRows As RowCollection

        aRows = gridParamView.Rows
        aTitleRows = GetTitleRows(aRows)

        ' Grid header texts are switched before the node item check, so they change language even
        ' when no parameters are loaded.
        SetParameterGridTexts(gridParamView)

        If m_NodeItems Is Nothing Then
            Exit Sub
        End If

        aEditorVisible = (gridParamView.Editor IsNot Nothing)

        ' An open editor is finished first so the language pass does not rewrite cells under an
        ' active editor; editing is reopened on the same row below.
        If aEditorVisible Then gridParamView.FinishEditing()

        'Parameter is changed by the node or via cyclically response
        'Do not cancel changed values by overwriting values
        UpdateGridRows(aTitleRows - 1, aRows, UpdateMode.OnlyLanguage, False)

        If aEditorVisible Then
            ' Get the current selected row and begin editing
            SelectEditableParameter(gridParamView, gridParamView.Row, True)

        End If

    End Sub

    ''' <summary>
    ''' Returns FinishEditing's result only when an editor is open; with no editor the function
    ''' returns the Boolean default False. Passing aCancel True discards the pending edit instead of
    ''' committing it.
    ''' </summary>
    Public Function ValidateParameters(ByVal aCancel As Boolean) As Boolean

        If gridParamView.Editor IsNot Nothing Then
            ValidateParameters = gridParamView.FinishEditing(aCancel)
        End If

    End Function

    ''' <summary>
    ''' Sets vertical and horizontal alignment from the cell alignment on the passed instance and
    ''' returns it. For example RightBottom gives LineAlignment Far and Alignment Far; the General
    ''' values set only LineAlignment and leave Alignment as it was.
    ''' </summary>
    Private Function GetStringFormatAlignment(ByVal aCellTextAlign As TextAlignEnum, ByVal aStringFormat As StringFormat) As StringFormat

        Select Case aCellTextAlign
            Case TextAlignEnum.LeftTop, TextAlignEnum.CenterTop, TextAlignEnum.RightTop, TextAlignEnum.GeneralTop
                aStringFormat.LineAlignment = StringAlignment.Near
            Case TextAlignEnum.LeftCenter, TextAlignEnum.CenterCenter, TextAlignEnum.RightCenter, TextAlignEnum.GeneralCenter
                aStringFormat.LineAlignment = StringAlignment.Center
            Case TextAlignEnum.LeftBottom, TextAlignEnum.CenterBottom, TextAlignEnum.RightBottom, TextAlignEnum.GeneralBottom
                aStringFormat.LineAlignment = StringAlignment.Far
        End Select

        Select Case aCellTextAlign
            Case TextAlignEnum.LeftTop, TextAlignEnum.LeftCenter, TextAlignEnum.LeftBottom
                aStringFormat.Alignment = StringAlignment.Near
            Case TextAlignEnum.CenterTop, TextAlignEnum.CenterCenter, TextAlignEnum.CenterBottom
                aStringFormat.Alignment = StringAlignment.Center
            Case TextAlignEnum.RightTop, TextAlignEnum.RightCenter, TextAlignEnum.RightBottom
                aStringFormat.Alignment = StringAlignment.Far
        End Select

        Return aStringFormat

    End Function

    ''' <summary>
    ''' Measures the text as one line with ellipsis trimming and returns True when its width exceeds
    ''' the rectangle's width. For example 120 px of text in a 100 px rectangle gives True. It also
    ''' writes Trimming and NoWrap into the caller's StringFormat, and the height is not compared.
    ''' </summary>
    Private Function MeasureStringTrimming(ByVal aGraphics As Graphics, ByVal aText As String, ByVal aTextFont As Font, _
        ByVal aTextRect As Rectangle, ByVal aTextFormat As StringFormat) As Boolean

        Dim aTextOrigin As PointF
        Dim aCellDrawingSize As SizeF
        Dim aStringSize As SizeF

        aTextOrigin = New PointF(aTextRect.X, aTextRect.Y)
        aCellDrawingSize = New SizeF(aTextRect.Width, aTextRect.Height)

        aTextFormat.Trimming = StringTrimming.EllipsisCharacter
        aTextFormat.FormatFlags = StringFormatFlags.NoWrap

        aStringSize = aGraphics.MeasureString(aText, aTextFont, aTextOrigin, aTextFormat)

        ' If we need to show it ellipsed
        MeasureStringTrimming = (aStringSize.Width > aCellDrawingSize.Width)

    End Function

    ''' <summary>
    ''' Measuring first also sets ellipsis trimming and no-wrap on aTextFormat, so the following
    ''' DrawString call draws one ellipsed line; the return value is the measured trimmed flag.
    ''' </summary>
    Private Function DrawStringTrimming(ByVal aGraphics As Graphics, ByVal aText As String, ByVal aTextFont As Font, _
        ByVal aTextForeColor As Color, ByVal aTextBackColor As Color, ByVal aClearWithTextBackColor As Boolean, _
        ByVal aTextRect As Rectangle, ByVal aTextFormat As StringFormat) As Boolean

        Dim aTextBrush As New SolidBrush(aTextForeColor)
        Dim aTextRectF As RectangleF
        Dim aTextOrigin As PointF
        Dim aCellDrawingSize As SizeF

        aTextOrigin = New PointF(aTextRect.X, aTextRect.Y)
        aCellDrawingSize = New SizeF(aTextRect.Width, aTextRect.Height)

        aTextRectF = New RectangleF(aTextOrigin, aCellDrawingSize)

        ' Is string bigger than cell?
        DrawStringTrimming = MeasureStringTrimming(aGraphics, aText, aTextFont, aTextRect, aTextFormat)
        ' Erase actual cell drawing

        If aClearWithTextBackColor Then aGraphics.Clear(aTextBackColor)

        ' Draw the string
        aGraphics.DrawString(aText, aTextFont, aTextBrush, aTextRectF, aTextFormat)
        ' The brush is created for each call, so it is released here after the single draw.
        aTextBrush.Dispose()

    End Function

    Private Sub CSimpleParametersView_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Layout handling waits for this state, so layouts raised before Load are ignored.
        m_State = LifeState.Loaded

    End Sub
    Private Sub CSimpleParametersView_Layout(ByVal sender As Object, ByVal e As System.Windows.Forms.LayoutEventArgs) Handles Me.Layout

        ' Relies on LifeState values being ordered so that any stage before Loaded compares lower.
        If m_State < LifeState.Loaded Then Exit Sub

        If m_State = LifeState.Loaded Then m_State = LifeState.FirstLayoutAfterLoaded

        ' do autoresize if necessary
        If m_AutoResizeGrid = AutoResizeGrid.None Then Exit Sub

        ' VB And binds tighter than Or, so this reads (first layout after load And OnceAfterShown)
        ' Or Always Or parent dock changed; a dock change resizes columns even in OnceAfterShown
        ' mode.
        If m_State = LifeState.FirstLayoutAfterLoaded And m_AutoResizeGrid = AutoResizeGrid.OnceAfterShown _
            Or m_AutoResizeGrid = AutoResizeGrid.Always Or m_ParentDock <> Me.Parent.Dock Then

            'Readback not needed
            SetColumnsWidth(gridParamView)

        End If

    End Sub

    ''' <summary>
    ''' Grid background and cell borders take the control's back color, so borders blend into the
    ''' background.
    ''' </summary>
    Private Sub CSimpleParametersView_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.BackColorChanged

        gridParamView.BackColor = BackColor
        CellBorderColor = BackColor

    End Sub

    Private Sub CSimpleParametersView_FontChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.FontChanged

        ' Fonts and heights are updated before m_ComboButtonImage is re-read from CComboBox1, so
        ' the cached image reflects the updated combo box.
        UpdateComponentsFont()
        UpdateComponentsHeight()
        m_ComboButtonImage = CComboBox1.GetButtonImage

    End Sub

    ''' <summary>
    ''' Causes after the initialization by the navigation manager to set the correct cell and begin to edit.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">An System.EventArgs that contains the event data.</param>
    ''' <remarks></remarks>
    Private Sub CSimpleParametersView_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus

        Dim aFirstEditableRow As Integer
        Dim aCurrentRow As Integer

        ' The row is clamped so focus never starts below this row: current row 7 with editable row
        ' 3 selects row 3, while current row 2 stays at 2.
        aFirstEditableRow = SearchFirstOrLastEditableParameter(gridParamView, False)
        aCurrentRow = gridParamView.Row

        If aCurrentRow > aFirstEditableRow Then
            aCurrentRow = aFirstEditableRow
        End If

        SelectEditableParameter(gridParamView, aCurrentRow, True)

    End Sub

    Private Sub CSimpleParametersView_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

        ' After tracing, references to node items, originator, navigation node and image list are
        ' dropped so they are no longer held by the disposed control.
        TraceLine("", System.Reflection.MethodBase.GetCurrentMethod, ITracer.RTSeverity.Info)

        m_NodeItems = Nothing
        m_Originator = Nothing
        m_NavigationNode = Nothing
        m_ValueImageList = Nothing

    End Sub

    Private Sub gridParamView_AfterEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles gridParamView.AfterEdit

        'This event is called when the editing has finished (inline and outside editing)

        Dim aEditText As String
        Dim aParameter As IGUIParameter
        Dim aEditData As Object

        ' Only value cells push changes; edits in other columns skip straight to the reset below.
        If IsValueColumn(gridParamView, e.Col) Then

            aParameter = GetParameterOfRow(gridParamView, e.Row)
            If aParameter Is Nothing Then
                Exit Sub
            End If

            Select Case aParameter.Style
                ' The grid data is handed to SetChangedParameterValue only when it is a String
                ' that differs from the parameter's Value. For example, a value "10" edited to
                ' "10" sends nothing, while "12" is sent.
                Case ParameterStyle.Numerical, ParameterStyle.Structured, ParameterStyle.Time
                    aEditData = gridParamView.GetData(e.Row, e.Col)
                    If Not aEditData Is Nothing Then
                        If aEditData.GetType.Equals(GetType(System.String)) Then
                            aEditText = CType(aEditData, String)
                            If Not aParameter.Value.Equals(aEditText) Then
                                SetChangedParameterValue(aParameter, aEditText)
                            End If
                        End If
                    End If

                ' Enumerated edits need nothing here because the value is set when the value
                ' content changes.
                Case ParameterStyle.Enumerated
                    'Is changed when the value content is changed 

                Case ParameterStyle.BitEnumerated
                    'Is changed when any bit is changed
                    SetChangedParameterValue(aParameter, BitListBox1.CheckedIndicesToVal.ToString)
                    ' The bit mask from the checked items is pushed as a string, then the cell
                    ' image is redrawn to match the checked bits.
                    SetCellBitListImage(BitListBox1, gridParamView, e.Row, e.Col)

            End Select

        End If

        ' The changed-parameter row marker is cleared once any edit finishes.
        If m_RowOfSetChangedParameter <> -1 Then
            m_RowOfSetChangedParameter = -1
        End If

    End Sub

    ''' <summary>
    ''' Border columns may be narrowed freely; any other column dragged below m_ColumnMinWidth snaps
    ''' back and the resize is cancelled. For example, with a minimum of 40 a drag to 25 restores
    ''' 40.
    ''' </summary>
    Private Sub gridParamView_AfterResizeColumn(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles gridParamView.AfterResizeColumn

        ' Check for Border beeing resized and for minimum width not undercut
        If e.Col <> gridParamView.Cols.Item(CColumn.BorderLeft).Index _
            AndAlso e.Col <> gridParamView.Cols.Item(CColumn.BorderRight).Index _
            AndAlso gridParamView.Cols(e.Col).Width < m_ColumnMinWidth Then

            gridParamView.Cols(e.Col).Width = m_ColumnMinWidth : e.Cancel = True : Exit Sub

        End If

        ' The accepted width is recorded only after the minimum check has passed.
        GetResizedColumnWidth(gridParamView, e.Col, gridParamView.Cols(e.Col).Width)

        ' With the external control shown, editing is restarted. A value-column resize also
        ' restores the 2 px margins that BeforeAutosizeColumn set to 0, then redraws the control
        ' image.
        If IsVisibleAnyExternControlRow() Then

            StartEditing(gridParamView)

            If e.Col = gridParamView.Cols.Item(CColumn.Value).Index Then
                Dim aCellStyle As CellStyle = gridParamView.GetCellRange(m_CellExternControlRow.Index, gridParamView.Cols.Item(CColumn.Value).Index).StyleNew
                'This cell style must have been instatiated due to an cell.StyleNew called!
                aCellStyle.Margins.Left = 2
                aCellStyle.Margins.Right = 2
                'Is repainted due to a SetData/OwnerDrawCell
                SetCellExternControlImage(CExternControlFrame1, gridParamView, m_CellExternControlRow.Index, gridParamView.Cols.Item(CColumn.Value).Index, False)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Moves the external control frame to the cell's new rectangle after a scroll, so it stays
    ''' over its value cell.
    ''' </summary>
    Private Sub gridParamView_AfterScroll(ByVal sender As System.Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles gridParamView.AfterScroll

        If IsVisibleAnyExternControlRow() Then
            Dim aExternControlRowIndex As Integer = m_CellExternControlRow.Index
            Dim aExternControlColumnIndex As Integer = gridParamView.Cols.Item(CColumn.Value).Index
            Dim aCellRect As Rectangle = gridParamView.GetCellRect(aExternControlRowIndex, aExternControlColumnIndex)

            CExternControlFrame1.C1EditorUpdateBounds(aCellRect)
        End If

    End Sub

    ''' <summary>
    ''' Cell editor will start after this procedure, if e.Cancel = True if is set to false.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">An System.EventArgs that contains the event data.</param>
    ''' <remarks></remarks>
    Private Sub gridParamView_BeforeEdit(ByVal sender As System.Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles gridParamView.BeforeEdit

        Dim aIsEditable As Boolean

        If IsValueColumn(gridParamView, e.Col) AndAlso IsRowEditable(gridParamView, e.Row) Then
            aIsEditable = True
        End If

        ' Editing is cancelled unless both checks passed: a value column and a row IsRowEditable
        ' accepts.
        e.Cancel = Not aIsEditable

    End Sub

    ''' <summary>
    ''' Clears the value cell margins and redraws the external control image before autosizing;
    ''' AfterResizeColumn puts the 2 px margins back afterwards.
    ''' </summary>
    Private Sub gridParamView_BeforeAutosizeColumn(ByVal sender As System.Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles gridParamView.BeforeAutosizeColumn

        'To delete the text over the whole button
        If IsVisibleAnyExternControlRow() AndAlso e.Col = gridParamView.Cols.Item(CColumn.Value).Index Then
            Dim aCellStyle As CellStyle = gridParamView.GetCellRange(m_CellExternControlRow.Index, gridParamView.Cols.Item(CColumn.Value).Index).StyleNew
            'This cell style must have been instatiated due to an cell.StyleNew called!
            aCellStyle.Margins.Left = 0
            aCellStyle.Margins.Right = 0
            SetCellExternControlImage(CExternControlFrame1, gridParamView, m_CellExternControlRow.Index, gridParamView.Cols.Item(CColumn.Value).Index, True)
        End If

    End Sub

    Private Sub gridParamView_BeforeRowColChange(ByVal sender As System.Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles gridParamView.BeforeRowColChange

        Dim aCellRange As CellRange = e.NewRange

        If aCellRange.IsSingleCell Then

            ' Single-cell moves are allowed only into value columns at or below the title row
            ' count; with 2 title rows, row 1 is rejected and row 2 allowed. Multi-cell ranges are
            ' never cancelled here.
            If Not (IsValueColumn(gridParamView, e.NewRange.LeftCol) And e.NewRange.TopRow >= GetTitleRows(gridParamView.Rows)) Then
                e.Cancel = True
            End If
        End If

    End Sub

    Private Sub gridParamView_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridParamView.Disposed

        TraceLine("gridParamView.Editor = " & TypeName(gridParamView.Editor), System.Reflection.MethodBase.GetCurrentMethod, ITracer.RTSeverity.Info)

    End Sub

    ''' <summary>
    ''' Begin editing inline with a flickering cursor
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <remarks></remarks>
    Private Sub gridParamView_EnterCell(ByVal sender As Object, ByVal e As EventArgs) Handles gridParamView.EnterCell

        ' Entering any cell tries to start editing; StartEditing is reached also from mouse down
        ' and column resize.
        StartEditing(gridParamView)

    End Sub

    Private Sub gridParamView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles gridParamView.MouseDown

        Dim aMouseRow As Integer
        Dim aMouseCol As Integer

        ' The context menu items are cleared on every mouse down, whatever the button, before any
        ' new menu is built.
        aMouseRow = gridParamView.MouseRow
        aMouseCol = gridParamView.MouseCol

        'Set the rightclick action menu; remove extensions and set the new base menu
        ContextMenu.MenuItems.Clear()

        'Determine if the mouse is poped up on the valueCellButton
        If e.Button = MouseButtons.Left AndAlso aMouseRow >= GetTitleRows(gridParamView.Rows) _
            AndAlso IsValueColumn(gridParamView, aMouseCol) Then

            ' A left click on a value cell in a data row starts editing there first, so the editor
            ' checked below belongs to that cell.
            StartEditing(gridParamView, aMouseRow, aMouseCol)

            'Determine if the mouse was popedup on the valueCellButton on the eigendrwon cell
            If gridParamView.Editor IsNot Nothing Then
                If Object.ReferenceEquals(gridParamView.Editor, CButton1) Then
                    CButton1.PerfomMouseDown(e)
                ElseIf Object.ReferenceEquals(gridParamView.Editor, CButton2) Then
                    ' CButton2 gets the mouse down only when the pointer is over its button area
                    ' inside the cell; CButton1 gets it anywhere in the cell.
                    If CButton2.IsMouseOverCellButton(gridParamView.GetCellRect(aMouseRow, aMouseCol), e) Then
                        CButton2.PerfomMouseDown(e)
                    End If
                End If
            End If

        End If

        ' Right-click menus are not built outside grid rows, on rows with no element value, or on
        ' separator rows.
        If e.Button <> MouseButtons.Right Then Exit Sub
        If gridParamView.MouseRow < 0 Then Exit Sub
        If gridParamView.Item(gridParamView.MouseRow, CColumn.Element) Is Nothing Then Exit Sub
        If gridParamView.Item(gridParamView.MouseRow, CColumn.Element).Equals(RowType.Separator) Then Exit Sub

        Dim aMouseY As Integer

        Dim aMouseRowRange As Row = gridParamView.Rows(aMouseRow)
        Dim aLeftColumn As Column = gridParamView.Cols(CColumn.BorderLeft)
        Dim aRightColumn As Column = gridParamView.Cols(CColumn.BorderRight)

        ' The mouse Y is adjusted by the grid's scroll offset before it is compared with the row's
        ' Top.
        aMouseY = e.Y - gridParamView.ScrollPosition.Y

        ' The pointer must lie between the border columns, in a data row, and vertically inside
        ' the row minus its bottom border. For example, Top 40, Height 20 and border 1 accept Y 41
        ' to 58.
        If gridParamView.MouseCol > aLeftColumn.Index And gridParamView.MouseCol < aRightColumn.Index _
            And gridParamView.MouseRow >= GetTitleRows(gridParamView.Rows) _
            And aMouseY > aMouseRowRange.Top And aMouseY < aMouseRowRange.Top + aMouseRowRange.Height - aMouseRowRange.StyleDisplay.Border.Width Then

            Me.BuildContextMenu(aMouseRowRange)
            ' The row is stored in m_MouseRow before the menu opens.
            m_MouseRow = gridParamView.MouseRow
            ContextMenu.Show(gridParamView, New Point(e.X, e.Y))

        End If

    End Sub

    Private Sub gridParamView_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles gridParamView.MouseMove

        Dim aRowStatusIsIcon As Boolean
        Dim aStateText As String
        Dim aMouseY As Integer
        Dim aColumnKey As String
        Dim aUserData As GridUserData
        Dim aRowAction As IGUIParameter
        Dim aToolTipWidth As Integer
        Dim aRes As Integer
        Dim aFormWidth As Integer

        ' Outside any cell the tooltip is cleared and m_MouseRow set to -1, so no row stays
        ' recorded.
        If gridParamView.MouseRow < 0 Or gridParamView.MouseCol < 0 Then
            Me.ToolTip1.SetToolTip(gridParamView, "")
            m_MouseRow = -1
            Exit Sub
        Else
            m_MouseRow = gridParamView.MouseRow
        End If

        Dim aMouseRowRange As Row = gridParamView.Rows(m_MouseRow)
        Dim aMouseColumnRange As Column = gridParamView.Cols(gridParamView.MouseCol)

        ' A row with no element value is traced as a warning and the tooltip is left unchanged.
        If gridParamView.Item(aMouseRowRange.Index, CColumn.Element) Is Nothing Then
            Me.TraceLine("mouseRow=" & aMouseRowRange.Index.ToString & "does not exist; to many grid lines", System.Reflection.MethodBase.GetCurrentMethod, ITracer.RTSeverity.Warning)
            Exit Sub 'Must only occur on debuging event
        End If

        Dim aLeftColumn As Column = gridParamView.Cols.Item(CColumn.BorderLeft)
        Dim aRightColumn As Column = gridParamView.Cols.Item(CColumn.BorderRight)
        aMouseY = e.Y - gridParamView.ScrollPosition.Y

        'Set statusicontooltip first or the command or paramterHelp

        If aMouseColumnRange.Index > aLeftColumn.Index AndAlso aMouseColumnRange.Index < aRightColumn.Index _
            AndAlso aMouseRowRange.Index >= GetTitleRows(gridParamView.Rows) _
            AndAlso aMouseY > aMouseRowRange.Top _
            AndAlso aMouseY < aMouseRowRange.Top + aMouseRowRange.Height - aMouseRowRange.StyleDisplay.Border.Width Then
            'Mouse is above row and column configuration, that the tooltiptext had to be shown

            aStateText = ""
            ' Over the state icon or icon column the status icon tooltip is used, and help text is
            ' the fallback.
            aRowStatusIsIcon = aMouseColumnRange.Name = CColumn.StateIcon Or aMouseColumnRange.Name = CColumn.Icon

            ' aUserData is newly declared, so a fresh GridUserData is created on each move and
            ' filled by GetGridUserData.
            If aUserData Is Nothing Then
                aUserData = New GridUserData
            End If

            If GetGridUserData(aMouseRowRange, aUserData) Then

                If aRowStatusIsIcon Then
                    aStateText = aUserData.StatusIconToolTip
                End If

                If aStateText = "" Then

                    ' Context menu values are reset so help from a previously hovered row does not
                    ' carry over.
                    Me.ResetContextMenueValues()

                    ' Initialize context menu values if action is present and save values
                    aRowAction = GetParameterOfRowOrButtonRow(gridParamView, aMouseRowRange.Index)
                    If Not aRowAction Is Nothing Then
                        m_ContextMenuValues.Help = aRowAction.Help
                    End If
                    ' Set context menu values in case of status or help text is present
                    ' Check if Help or ToolTipText is present
                    aStateText = CombineHelpToolTipText(m_ContextMenuValues.Help, aUserData.ToolTipText)

                    aColumnKey = aMouseColumnRange.Index.ToString
                    ' A tooltip entry keyed by the column index as a string is put first, on its
                    ' own line, above the combined help text.
                    If aUserData.ToolTipTextEx.ContainsKey(aColumnKey) Then
                        'Make a empty line
                        aStateText = aUserData.ToolTipTextEx(aColumnKey).ToString & Environment.NewLine & aStateText
                    End If
                End If
            End If

            ' The tooltip is rewritten only when its text changes. Clearing it first avoids
            ' blinking, and the width is half the control width but at least 250: 400 px gives 250
            ' and 800 px gives 400. AutoPopDelay keeps it up for 15 seconds.
            If Not (Me.ToolTip1.GetToolTip(gridParamView) = aStateText) Then
                Me.ToolTip1.SetToolTip(gridParamView, "") 'Otherwise the system is confused and blink
                Me.ToolTip1.SetToolTip(gridParamView, aStateText)
                aFormWidth = Me.Bounds.Width \ 2
                If aFormWidth < 250 Then aFormWidth = 250
                aRes = CWinApi.SetTooltipMaxWidth(Me.ToolTip1, aFormWidth)
                Me.ToolTip1.AutoPopDelay = 15000
            End If

        Else
            ' Outside the allowed area, such as title rows, border columns or a row's bottom
            ' border, the tooltip is cleared.
            Me.ToolTip1.SetToolTip(gridParamView, "")
        End If

    End Sub

#Region "Owner draw methods for CButton2-Control"

    ''' <summary>
    ''' The text rectangle is inset by 2 px on every side, so a 100x20 cell at 0,0 gives 2,2,96,16.
    ''' </summary>
    Private Sub OwnerDrawCellButtonText(ByVal aCellDrawingText As String, ByVal aCellDrawingRect As Rectangle, _
        ByVal aCellIsEditable As Boolean, ByVal aCellEventArgs As C1.Win.C1FlexGrid.OwnerDrawCellEventArgs)

        Dim aGraphics As Graphics = aCellEventArgs.Graphics
        ' Calculate text rect
        Dim aCellDrawingTextRect As Rectangle = New Rectangle(aCellDrawingRect.X + 2, aCellDrawingRect.Y + 2, aCellDrawingRect.Width - 4, aCellDrawingRect.Height - 4)

        Dim aCellStringFormat As New StringFormat
        aCellStringFormat = GetStringFormatAlignment(aCellEventArgs.Style.TextAlign, aCellStringFormat)

        If Not aCellIsEditable Then

            ' A read-only cell is drawn twice: a light copy shifted 1 px right and down, then a
            ' dark copy at the inset position, which gives an embossed disabled look.
            Dim aIsTrimmed As Boolean = DrawStringTrimming(aGraphics, aCellDrawingText, Me.Font, _
                SystemColors.ControlLightLight, SystemColors.Control, False, New Rectangle(aCellDrawingTextRect.X + 1, aCellDrawingTextRect.Y + 1, aCellDrawingTextRect.Width, aCellDrawingTextRect.Height), aCellStringFormat)
            aIsTrimmed = DrawStringTrimming(aGraphics, aCellDrawingText, Me.Font, _
                SystemColors.ControlDark, SystemColors.Control, False, aCellDrawingTextRect, aCellStringFormat)

        Else
            ' An editable cell is drawn once in WindowText, shifted 1 px like the light pass of
            ' the read-only case.
            Dim aIsTrimmed As Boolean = DrawStringTrimming(aGraphics, aCellDrawingText, Me.Font, _
                SystemColors.WindowText, SystemColors.Control, False, New Rectangle(aCellDrawingTextRect.X + 1, aCellDrawingTextRect.Y + 1, aCellDrawingTextRect.Width, aCellDrawingTextRect.Height), aCellStringFormat)
        End If

        ' The StringFormat was created for this call and is disposed once both drawing paths are
        ' done.
        aCellStringFormat.Dispose()

    End Sub

#End Region ' Owner draw methods for CButton2-Control

End Class
