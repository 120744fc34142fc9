' Support routines for a parameter grid control built on a C1FlexGrid: they tear down its child
' editors and images, forward trace and warning output to m_Originator, classify grid rows by the
' RowType stored in the Element column, and decide which cells the user may edit. IsRowEditable is
' the central rule; SearchEditableParameterRow, SelectEditableParameter, SelectNextControl and
' UpdateTabStop all build on it to move the cursor and open editors. The rules read shared state
' such as m_GUILocked, m_UserLevel, m_CommunicationSet, m_RowOfParameterAction and
' m_CellExternControlRow, so a change to any of them changes navigation and tab behaviour.
' SetParameterGridTexts calls m_Originator without a null check, so it needs the originator set
' first, while the trace helpers quietly skip when it is missing.
Imports System.ComponentModel

Imports System.Reflection

Imports C1.Win.C1FlexGrid

Partial Public Class CSimpleParametersView
    Inherits UserControl

#Region "Properties"

#End Region

#Region "Methods concerning the control itself"


    ''' <summary>
    ''' Releases every child editor, image and helper component, then empties the grid and the
    ''' Controls collection. Each field is set to Nothing after disposal and each step checks for
    ''' Nothing or IsDisposed first, so a second call passes over what is already gone. Layout is
    ''' suspended for the whole teardown so that removing controls does not trigger a layout pass
    ''' each time.
    ''' </summary>
    Private Sub DisposeMyObjects()
        Me.SuspendLayout()

        ' Image lists are only cleared, not disposed, before their references are dropped.
        If Not (m_StatusImageList Is Nothing) Then
            m_StatusImageList.Clear()
        End If
        m_StatusImageList = Nothing
        If Not (m_SourceImageList Is Nothing) Then
            m_SourceImageList.Clear()
        End If
        m_SourceImageList = Nothing

        If Not (m_ComboButtonImage Is Nothing) Then
            m_ComboButtonImage.Dispose()
        End If
        m_ComboButtonImage = Nothing
        If Not (m_ButtonExternControlImage Is Nothing) Then
            m_ButtonExternControlImage.Dispose()
        End If
        m_ButtonExternControlImage = Nothing

        If Not CheckBox1 Is Nothing AndAlso Not CheckBox1.IsDisposed Then
            CheckBox1.Dispose()
        End If
        CheckBox1 = Nothing
        If Not BitListBox1 Is Nothing AndAlso Not BitListBox1.IsDisposed Then
            BitListBox1.Dispose()
        End If
        BitListBox1 = Nothing
        If Not CComboBox1 Is Nothing AndAlso Not CComboBox1.IsDisposed Then
            CComboBox1.Dispose()
        End If
        CComboBox1 = Nothing
        If Not BitListBoxTemp Is Nothing AndAlso Not BitListBoxTemp.IsDisposed Then
            BitListBoxTemp.Dispose()
        End If
        BitListBoxTemp = Nothing

        If Not ToolTip1 Is Nothing Then
            ToolTip1.Dispose()
        End If
        ToolTip1 = Nothing
        If Not HelpProvider1 Is Nothing Then
            HelpProvider1.Dispose()
        End If
        HelpProvider1 = Nothing

        If Not Me.ContextMenu1 Is Nothing Then
            Me.ContextMenu1.Dispose()
        End If
        Me.ContextMenu1 = Nothing

        If Not CTextBox1 Is Nothing AndAlso Not CTextBox1.IsDisposed Then
            CTextBox1.Dispose()
        End If
        CTextBox1 = Nothing

        If Not CButton1 Is Nothing AndAlso Not CButton1.IsDisposed Then
            CButton1.Dispose()
        End If
        CButton1 = Nothing

        If Not CExternControlFrame1 Is Nothing AndAlso Not CExternControlFrame1.IsDisposed Then
            CExternControlFrame1.Dispose()
        End If
        CExternControlFrame1 = Nothing
        If Not CButton2 Is Nothing AndAlso Not CButton2.IsDisposed Then
            CButton2.Dispose()
        End If
        CButton2 = Nothing

        ' The menu items are cleared before the menu itself is disposed.
        If Not (Me.ContextMenu Is Nothing) Then
            If Not (Me.ContextMenu.MenuItems Is Nothing) Then
                Me.ContextMenu.MenuItems.Clear()
            End If
            Me.ContextMenu.Dispose()
        End If
        Me.ContextMenu = Nothing

        If Not gridParamView Is Nothing Then
            ' Any open cell editor is ended before rows and columns are removed, so the edit
            ' finishes while its row still exists.
            Me.gridParamView.FinishEditing()
            If Me.gridParamView.Rows.Count > 0 Then
                Me.gridParamView.Rows.Count = 0
            End If
            If Me.gridParamView.Cols.Count > 0 Then
                Me.gridParamView.Cols.Count = 0
            End If
            Me.gridParamView.Styles.Clear()
            Me.gridParamView.Clear()
            If Not Me.gridParamView.IsDisposed Then
                Me.gridParamView.Dispose()
            End If
            gridParamView = Nothing
        End If

        If (Controls.Count > 0) Then
            Controls.Clear()
        End If
        Me.ResumeLayout(False)
        ' Forces a full garbage collection once all references above have been released.
        GC.Collect()
    End Sub


    ''' <summary>
    ''' Sends a trace line through m_Originator; with no originator the message is dropped without
    ''' error.
    ''' </summary>
    Private Sub TraceLine(ByVal aMessage As String, ByVal aMethod As MethodBase, Optional ByVal aSeverity As MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity = MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Info)

        If Not (m_Originator Is Nothing) Then
            m_Originator.Trace(aMessage, aMethod, aSeverity)
        End If

    End Sub


    ''' <summary>
    ''' Reports an exception through m_Originator; does nothing when no originator is set.
    ''' </summary>
    Private Sub TraceException(ByVal aEx As Exception, ByVal aMethod As MethodBase)

        If Not (m_Originator Is Nothing) Then
            m_Originator.Exception(aEx, aMethod)
        End If

    End Sub


    ''' <summary>
    ''' Shows a warning message box through m_Originator with a single OK button. A failure while
    ''' showing it is traced instead of being thrown to the caller.
    ''' </summary>
    Private Sub Message(ByVal aMessage As String, ByVal aMethod As MethodBase)

        If Not (m_Originator Is Nothing) Then
            Try
                m_Originator.Message(aMethod, aMessage, Nothing, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, Nothing, Nothing)
            Catch ex As Exception
                TraceException(ex, MethodBase.GetCurrentMethod)
            End Try
        End If

    End Sub

#End Region

#Region "Check if grids, columns, rows have certain attributes or behaviors"


    ''' <summary>
    ''' True only when aCol is a valid index into aGrid.Cols and that column is named CColumn.Value.
    ''' A negative index, an index past the last column or a missing grid gives False, not an
    ''' exception.
    ''' </summary>
    Private Function IsValueColumn(ByVal aGrid As C1FlexGrid, ByVal aCol As Integer) As Boolean

        If aCol < 0 Then Return False
        If aGrid Is Nothing Then Return False
        If aCol >= aGrid.Cols.Count Then Return False

        Return aGrid.Cols(aCol).Name.Equals(CColumn.Value)

    End Function

    ''' <summary>
    ''' Same bounds checks as IsValueColumn, but compares the column name with any given
    ''' aColumnType.
    ''' </summary>
    Private Function IsSpecifiedColumn(ByVal aGrid As C1FlexGrid, ByVal aCol As Integer, _
            ByVal aColumnType As String) As Boolean

        If aCol < 0 Then Return False
        If aGrid Is Nothing Then Return False
        If aCol >= aGrid.Cols.Count Then Return False

        Return aGrid.Cols(aCol).Name.Equals(aColumnType)

    End Function

    ''' <summary>
    ''' Treats the extern control row as shown only while its Index lies inside the grid's current
    ''' row range; a Nothing row or an out-of-range index counts as not shown.
    ''' </summary>
    Private Function IsVisibleAnyExternControlRow() As Boolean

        If m_CellExternControlRow Is Nothing Then Return False
        If m_CellExternControlRow.Index < 0 Then Return False
        If m_CellExternControlRow.Index >= gridParamView.Rows.Count Then Return False

        Return True

    End Function

    ''' <summary>
    ''' A row qualifies only if its Element cell holds RowType.Control and the grid row itself is
    ''' visible.
    ''' </summary>
    Private Function IsVisibleExternControlRow(ByVal aGrid As C1FlexGrid, ByVal aRow As Integer) As Boolean

        If Not IsExternControlRow(aGrid, aRow) Then Return False

        Return aGrid.Rows(aRow).Visible

    End Function

    ''' <summary>
    ''' Out-of-range rows and rows with an empty Element cell give False, so callers may pass any
    ''' index.
    ''' </summary>
    Private Function IsExternControlRow(ByVal aGrid As C1FlexGrid, ByVal aRow As Integer) As Boolean

        If aGrid Is Nothing Then Return False

        If aRow < 0 Then Return False
        If aRow >= aGrid.Rows.Count Then Return False

        If aGrid(aRow, CColumn.Element) Is Nothing Then Return False
        Return aGrid(aRow, CColumn.Element).Equals(RowType.Control)

    End Function

    ''' <summary>
    ''' Same checks as IsExternControlRow, but matches RowType.Button.
    ''' </summary>
    Private Function IsButtonRow(ByVal aGrid As C1FlexGrid, ByVal aRow As Integer) As Boolean

        If aGrid Is Nothing Then Return False

        If aRow < 0 Then Return False
        If aRow >= aGrid.Rows.Count Then Return False

        If aGrid(aRow, CColumn.Element) Is Nothing Then Return False
        Return aGrid(aRow, CColumn.Element).Equals(RowType.Button)

    End Function

    ''' <summary>
    ''' Decides whether a row may take the cursor and an editor. Title rows, a locked GUI and hidden
    ''' rows are always refused. While an extern control row is shown, only that row and the row
    ''' directly above it qualify: with the control row at index 7, rows 6 and 7 give True and every
    ''' other row False. Otherwise the RowType in the Element column decides; Parameter and Button
    ''' rows also depend on m_UserLevel.
    ''' </summary>
    Private Function IsRowEditable(ByVal aGrid As C1FlexGrid, ByVal aRowIndex As Integer) As Boolean
        If aGrid Is Nothing Then Return False

        ' GetTitleRows gives the number of header rows at the top; any index below it is a title
        ' row.
        If aRowIndex < GetTitleRows(aGrid.Rows) Then Return False

        If m_GUILocked Then Return False

        If Not aGrid.Rows(aRowIndex).Visible Then Return False

        If IsVisibleAnyExternControlRow() Then
            If (m_CellExternControlRow.Index - 1 <= aRowIndex) And (aRowIndex <= m_CellExternControlRow.Index) Then Return True
            Return False
        End If

        Dim l_ColElement As Column = aGrid.Cols(CColumn.Element)

        If l_ColElement(aRowIndex) Is Nothing Then Return False

        ' Guards the DirectCast below: an Element cell holding anything other than a RowType makes
        ' the row non-editable instead of throwing.
        If Not l_ColElement(aRowIndex).GetType.Equals(New CSimpleParametersView.RowType().GetType()) Then Return False

        Dim l_RowType As RowType = DirectCast(l_ColElement(aRowIndex), RowType)
        Select Case l_RowType
            Case RowType.Separator
                Return False

            Case RowType.Parameter
                ' A parameter row is editable only when a node item is attached to the row and
                ' that item allows editing at the current user level.
                Dim l_GUIParameterClass As MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem = Me.GetNodeItemOfRow(aGrid, aRowIndex)
                If l_GUIParameterClass Is Nothing Then Return False
                If Not l_GUIParameterClass.IsEditable(m_UserLevel) Then Return False

                Return True

            Case RowType.Control
                'End Runtime-Definition
                Return True

            Case RowType.Button
                'Control-Button
                If Not m_CommunicationSet Then Return False
                ' A button row acts on the parameter in the row directly above it, so that row's
                ' node item is fetched.
                Dim l_CommandRowParameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem = Me.GetNodeItemOfRow(aGrid, aRowIndex - 1)

                ' While m_RowOfParameterAction holds a row index (zero or more), every button row
                ' is refused.
                If m_RowOfParameterAction > -1 Then Return False

                If l_CommandRowParameter Is Nothing Then Return False
                ' The button also needs the parameter above to be executable at the current user
                ' level.
                If Not l_CommandRowParameter.IsExecutable(m_UserLevel) Then Return False

                Return True

            Case Else
                Return False
        End Select

    End Function

#End Region

#Region "Procedures for selection of editable parameters"


    ''' <summary>
    ''' Opens the grid editor at the current cursor cell, but only when no editor is open yet, the
    ''' cursor is in the value column and IsRowEditable accepts the row.
    ''' </summary>
    Private Sub StartEditing(ByVal aGrid As C1FlexGrid)

        If Not (aGrid.Editor Is Nothing) Then Exit Sub

        If Me.IsValueColumn(aGrid, aGrid.Col) Then
            If Me.IsRowEditable(aGrid, aGrid.Row) Then
                aGrid.StartEditing()
            End If
        End If

    End Sub


    ''' <summary>
    ''' Same checks as the parameterless overload, but for an explicit cell rather than the cursor
    ''' position.
    ''' </summary>
    Private Sub StartEditing(ByVal aGrid As C1FlexGrid, ByVal row As Integer, ByVal col As Integer)

        If Not (aGrid.Editor Is Nothing) Then Exit Sub

        If Me.IsValueColumn(aGrid, col) Then
            If Me.IsRowEditable(aGrid, row) Then
                aGrid.StartEditing(row, col)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Loads language-dependent texts for menus, state messages, buttons and column headers from
    ''' m_Originator. Each result is looked up by the position of its key in keyWords, so the code
    ''' relies on the returned array being in the same order as keyWords. When no array comes back,
    ''' a trace line is written and every text stays as it was.
    ''' </summary>
    Private Sub SetParameterGridTexts(ByVal aGrid As C1FlexGrid)

        Dim keyWords As String() = {"ParCntMnHelp", "ParCntMnDefault", "ParCntMnPersistent", "ParCntMnRange", _
                "ParCntMnMin", "ParCntMnMax", "ParStateChanged", "ParStateInsecure", "ParStateInvalidErr", _
                "ParStateRangeErr", "ParStateComErr", "ParStateDeviceErr", "ParStateConfValidationErr", _
            "ParStateDevAnyErr", "ParStateInvSelectErr", _
                "ParBtnOpen", "ParBtnClose", "ParBtnAction", "ParBtnExecute", "ParGrdHdrLabel", "ParGrdHdrStatusIcon", _
                "ParGrdHdrSourceIcon", "ParGrdHdrValueIcon", "ParGrdHdrParameterIcon", "ParGrdHdrValue", "ParGrdHdrUnit"}
        Dim textList As String()

        'Get Language dependent texts from GUIOriginator
        textList = m_Originator.GetDictionaryTexts("STRING", keyWords)

        If textList Is Nothing Then
            TraceLine("Could not read language dependent texts", MethodBase.GetCurrentMethod)
            Exit Sub
        End If

        m_LanguageTexts.ParCntMnDefault = textList(Array.IndexOf(keyWords, "ParCntMnDefault"))
        m_LanguageTexts.ParCntMnPersistent = textList(Array.IndexOf(keyWords, "ParCntMnPersistent"))
        m_LanguageTexts.ParCntMnHelp = textList(Array.IndexOf(keyWords, "ParCntMnHelp"))
        m_LanguageTexts.ParCntMnMax = textList(Array.IndexOf(keyWords, "ParCntMnMax"))
        m_LanguageTexts.ParCntMnMin = textList(Array.IndexOf(keyWords, "ParCntMnMin"))
        m_LanguageTexts.ParCntMnRange = textList(Array.IndexOf(keyWords, "ParCntMnRange"))
        m_LanguageTexts.ParStateChanged = textList(Array.IndexOf(keyWords, "ParStateChanged"))
        m_LanguageTexts.ParStateInsecure = textList(Array.IndexOf(keyWords, "ParStateInsecure"))
        m_LanguageTexts.ParStateInvalidErr = textList(Array.IndexOf(keyWords, "ParStateInvalidErr"))
        m_LanguageTexts.ParStateRangeErr = textList(Array.IndexOf(keyWords, "ParStateRangeErr"))
        m_LanguageTexts.ParStateComErr = textList(Array.IndexOf(keyWords, "ParStateComErr"))
        m_LanguageTexts.ParStateDeviceErr = textList(Array.IndexOf(keyWords, "ParStateDeviceErr"))
        m_LanguageTexts.ParStateConfValidationErr = textList(Array.IndexOf(keyWords, "ParStateConfValidationErr"))
        m_LanguageTexts.ParStateDevAnyErr = textList(Array.IndexOf(keyWords, "ParStateDevAnyErr"))
        m_LanguageTexts.ParStateInvSelectErr = textList(Array.IndexOf(keyWords, "ParStateInvSelectErr"))
        m_LanguageTexts.ParBtnOpen = textList(Array.IndexOf(keyWords, "ParBtnOpen"))
        m_LanguageTexts.ParBtnClose = textList(Array.IndexOf(keyWords, "ParBtnClose"))
        m_LanguageTexts.ParBtnAction = textList(Array.IndexOf(keyWords, "ParBtnAction"))
        m_LanguageTexts.ParBtnExecute = textList(Array.IndexOf(keyWords, "ParBtnExecute"))

        SetColumnHeaderCaption(aGrid.Cols(CColumn.Label), _
            textList(Array.IndexOf(keyWords, "ParGrdHdrLabel")), aGrid)
        ' The Icon and StateIcon columns both take the ParGrdHdrStatusIcon caption.
        SetColumnHeaderCaption(aGrid.Cols(CColumn.Icon), _
            textList(Array.IndexOf(keyWords, "ParGrdHdrStatusIcon")), aGrid)
        SetColumnHeaderCaption(aGrid.Cols(CColumn.StateIcon), _
            textList(Array.IndexOf(keyWords, "ParGrdHdrStatusIcon")), aGrid)
        SetColumnHeaderCaption(aGrid.Cols(CColumn.SourceIcon), _
            textList(Array.IndexOf(keyWords, "ParGrdHdrSourceIcon")), aGrid)
        SetColumnHeaderCaption(aGrid.Cols(CColumn.ValueIcon), _
            textList(Array.IndexOf(keyWords, "ParGrdHdrValueIcon")), aGrid)
        SetColumnHeaderCaption(aGrid.Cols(CColumn.ParameterIcon), _
            textList(Array.IndexOf(keyWords, "ParGrdHdrParameterIcon")), aGrid)
        SetColumnHeaderCaption(aGrid.Cols(CColumn.Value), _
            textList(Array.IndexOf(keyWords, "ParGrdHdrValue")), aGrid)
        SetColumnHeaderCaption(aGrid.Cols(CColumn.Unit), _
            textList(Array.IndexOf(keyWords, "ParGrdHdrUnit")), aGrid)

    End Sub

    ''' <summary>
    ''' Copies the control's font onto the grid and every embedded editor so they match the
    ''' control's text size.
    ''' </summary>
    Private Sub UpdateComponentsFont()
        gridParamView.Font = Me.Font

        Me.CTextBox1.Font = Me.Font
        Me.CComboBox1.Font = Me.Font
        Me.CButton1.Font = Me.Font
        Me.CButton2.Font = Me.Font
        Me.CheckBox1.Font = Me.Font
        Me.BitListBox1.Font = Me.Font
        Me.BitListBoxTemp.Font = Me.Font

    End Sub

    ''' <summary>
    ''' Sizes the combo box and text box to their preferred heights, then uses the text box height
    ''' as PreferredEditorHeight and applies it to both buttons so all inline editors share one
    ''' height.
    ''' </summary>
    Private Sub UpdateComponentsHeight()
        Dim l_Handle As IntPtr
        ' Reading Handle creates the native window when it does not exist yet, so the combo box
        ' has one before its preferred height is read; the value in l_Handle is never used.
        If Not CComboBox1.IsHandleCreated Then l_Handle = CComboBox1.Handle
        Me.CComboBox1.Height = Me.CComboBox1.PreferredHeight

        If Not CTextBox1.IsHandleCreated Then l_Handle = CTextBox1.Handle
        Me.CTextBox1.Height = CTextBox1.PreferredHeight
        Me.PreferredEditorHeight = CTextBox1.Height

        Me.CButton1.Height = Me.PreferredEditorHeight
        Me.CButton2.Height = Me.PreferredEditorHeight

    End Sub


    ''' <summary>
    ''' Walks rows from aRow in one direction, down by +1 or up by -1, and returns the first row
    ''' IsRowEditable accepts. The start row is checked first. Example: starting at 3 going down
    ''' with rows 3 and 4 refused and 5 accepted returns 5. Leaving the grid at either end without a
    ''' match returns -1, and a start index outside the grid returns -1 at once.
    ''' </summary>
    Private Function SearchEditableParameterRow(ByVal aGrid As C1FlexGrid, ByVal aRow As Integer, _
            ByVal aSearchDown As Boolean) As Integer

        Dim l_Row As Integer = aRow
        Dim step_ As Integer = 1
        If Not aSearchDown Then step_ = -1

        While (l_Row >= 0) And (l_Row < aGrid.Rows.Count)
            If IsRowEditable(aGrid, l_Row) Then Return l_Row

            'Try the next row
            l_Row += step_
        End While

        'No success
        Return -1

    End Function


    ''' <summary>
    ''' Finds the first editable row by searching down from row 0, or the last by searching up from
    ''' the final row; -1 means no row in the grid is editable.
    ''' </summary>
    Private Function SearchFirstOrLastEditableParameter(ByVal aGrid As C1FlexGrid, _
            ByVal aSearchFirst As Boolean) As Integer
        Dim l_Row As Integer
        Dim l_Result As Integer
        l_Result = -1

        'Default-value for search for the first editable of all editable parameters:
        l_Row = 0

        If Not aSearchFirst Then
            'Search for the last editable of all editable parameters 
            l_Row = aGrid.Rows.Count - 1
        End If

        l_Row = SearchEditableParameterRow(aGrid, l_Row, aSearchFirst)
        If l_Row >= 0 Then l_Result = l_Row

        'No success
        Return l_Result

    End Function


    ''' <summary>
    ''' Moves the cursor to the value column of the nearest editable row from aRow in the search
    ''' direction and opens its editor. Returns False when there is no grid, no columns or no
    ''' editable row found. Otherwise it returns True, even when the cursor was already there with
    ''' an editor open, so nothing needed doing.
    ''' </summary>
    Private Function SelectEditableParameter(ByVal aGrid As C1FlexGrid, ByVal aRow As Integer, _
            ByVal aSearchDown As Boolean) As Boolean

        If aGrid Is Nothing Then
            Return False
        End If

        If aGrid.Cols Is Nothing Then
            Return False
        End If

        If aGrid.Cols.Count <= 0 Then
            Return False
        End If

        Dim l_StartEditor As Boolean
        Dim l_SelectGridCell As Boolean
        Dim column As Integer = aGrid.Cols(CColumn.Value).Index
        Dim l_Row As Integer = SearchEditableParameterRow(aGrid, aRow, aSearchDown)

        If (l_Row <= -1) Or (l_Row >= aGrid.Rows.Count) Then
            Return False
        End If

        ' An editor is started only when none is open, and the cell is selected only when the
        ' cursor is not already on it, so repeated calls do not reselect or restart editing.
        l_StartEditor = (aGrid.Editor Is Nothing)
        l_SelectGridCell = Not ((l_Row = aGrid.Row) And (column = aGrid.Col))

        If l_SelectGridCell Or l_StartEditor Then
            Dim l_CGUIParameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter = Me.GetParameterOfRow(gridParamView, l_Row)
            If l_CGUIParameter IsNot Nothing Then
                ' For combo parameters the combo box is switched to Simple while the cell is
                ' selected and the editor opened, then set back to DropDownList, which keeps its
                ' list closed during the move.
                If l_CGUIParameter.Style = MIDETRA.DTM.GUI.Interface.ParameterStyle.COMBO Then
                    'Set combobox as closed
                    CComboBox1.DropDownStyle = ComboBoxStyle.Simple
                    If l_SelectGridCell Then aGrid.Select(l_Row, column)
                    If l_StartEditor Then Me.StartEditing(aGrid)
                    'Reopen combobox
                    CComboBox1.DropDownStyle = ComboBoxStyle.DropDownList
                Else
                    If l_SelectGridCell Then aGrid.Select(l_Row, column)
                    If l_StartEditor Then Me.StartEditing(aGrid)
                End If
            ElseIf Me.IsVisibleExternControlRow(aGrid, l_Row) Or Me.IsButtonRow(aGrid, l_Row) Then
                If l_SelectGridCell Then aGrid.Select(l_Row, column)
                If l_StartEditor Then Me.StartEditing(aGrid)
            End If
        End If

        SelectEditableParameter = True

    End Function


    ''' <summary>
    ''' Starts the search one row past aRow in the chosen direction, so the current row is skipped:
    ''' from row 4 searching up, the search begins at row 3.
    ''' </summary>
    Private Function SelectNextEditableParameter(ByVal aGrid As C1FlexGrid, _
            ByVal aRow As Integer, ByVal aSearchDown As Boolean) As Boolean

        Dim l_Row As Integer = aRow

        If aSearchDown Then
            l_Row += 1
        Else
            l_Row -= 1
        End If

        SelectNextEditableParameter = Me.SelectEditableParameter(gridParamView, l_Row, aSearchDown)

    End Function


    ''' <summary>
    ''' Handles keyboard navigation: first tries the next editable parameter inside the grid, and
    ''' only when none is left in that direction moves focus on in the parent of m_Originator.
    ''' </summary>
    Private Function SelectNextControl(ByVal aForward As Boolean) As Boolean

        If Me.SelectNextEditableParameter(gridParamView, gridParamView.Row, aForward) Then Return True

        Dim o As Object = Me.m_Originator
        'Try to select next control in parent window
        'control is of type control
        If (o.GetType.IsSubclassOf(GetType(Control))) Then
            Dim ctrl As Control = CType(Me.m_Originator, Control)
            If Not (ctrl.Parent Is Nothing) Then
                If (ctrl.Parent.SelectNextControl(ctrl, aForward, True, False, True)) Then

                    Return True

                End If
            End If
        End If

        SelectNextControl = False
    End Function


    ''' <summary>
    ''' The control accepts Tab focus only while at least one row is editable, found by searching
    ''' down from the top row.
    ''' </summary>
    Private Sub UpdateTabStop()

        TabStop = (SearchFirstOrLastEditableParameter(gridParamView, True) > -1)

    End Sub


    ''' <summary>
    ''' Keeps the row's tooltip table in step with how a cell's text fits when it is drawn. The text
    ''' area is the cell rectangle inset by 2 pixels on each side, minus the width of any cell
    ''' image: a 100 x 20 cell with a 16-pixel image gives an 80 x 16 area. If MeasureStringTrimming
    ''' returns True, the full text is stored under the column index as key; otherwise any stored
    ''' entry for that column is removed. Empty cells and rows without GridUserData are left alone.
    ''' </summary>
    Private Sub UpdateCellToolTips(ByVal aGrid As C1FlexGrid, ByVal aRow As Integer, ByVal aCol As Integer, ByVal aCellStyle As C1.Win.C1FlexGrid.CellStyle, ByVal aRect As System.Drawing.Rectangle, ByVal aGraphics As System.Drawing.Graphics)
        Dim l_GridRow As C1.Win.C1FlexGrid.Row = gridParamView.Rows(aRow)
        Dim l_GridUserData As New GridUserData

        If gridParamView(aRow, aCol) Is Nothing Then Exit Sub

        If GetGridUserData(l_GridRow, l_GridUserData) Then
            Dim l_ToolTipTextEx As Hashtable = l_GridUserData.ToolTipTextEx
            Dim l_Img As Image = gridParamView.GetCellImage(aRow, aCol)
            Dim l_ImgWidth As Integer = 0
            If Not l_Img Is Nothing Then
                l_ImgWidth = gridParamView.GetCellImage(aRow, aCol).Width
            End If
            Dim l_Rect As New Rectangle(aRect.X + 2, aRect.Y + 2, aRect.Width - 4 - l_ImgWidth, aRect.Height - 4)
            Dim l_StrFormat As New StringFormat
            l_StrFormat = GetStringFormatAlignment(aCellStyle.TextAlign, l_StrFormat)

            Dim l_CellText As String = gridParamView(aRow, aCol).ToString()
            Dim l_CellTextKey As String = aCol.ToString()
            If MeasureStringTrimming(aGraphics, l_CellText, aCellStyle.Font, l_Rect, l_StrFormat) Then
                If (l_ToolTipTextEx.Contains(l_CellTextKey)) Then
                    ' The stored text is rewritten only when it differs from the current cell
                    ' text.
                    If (Not l_ToolTipTextEx(l_CellTextKey).ToString = l_CellText) Then
                        l_ToolTipTextEx(l_CellTextKey) = l_CellText
                    End If
                Else
                    l_ToolTipTextEx.Add(l_CellTextKey, l_CellText)
                End If
            Else
                If l_ToolTipTextEx.Contains(l_CellTextKey) Then
                    l_ToolTipTextEx.Remove(l_CellTextKey)
                End If
            End If
            l_StrFormat.Dispose()

        Else
            Exit Sub
        End If

    End Sub


    ''' <summary>
    ''' Hands back the row's UserData through aGridUserData when it is exactly of type GridUserData.
    ''' The result tells whether aGridUserData was filled; on False it is left unchanged.
    ''' </summary>
    Private Function GetGridUserData(ByVal aGridRow As C1.Win.C1FlexGrid.Row, ByRef aGridUserData As GridUserData) As Boolean

        If Not aGridRow Is Nothing Then
            If Not aGridRow.UserData Is Nothing Then
                If aGridRow.UserData.GetType.Equals(GetType(CSimpleParametersView.GridUserData)) Then
                    aGridUserData = CType(aGridRow.UserData, CSimpleParametersView.GridUserData)
                    Return True
                End If
            End If
        End If

        Return False

    End Function


    ''' <summary>
    ''' Maps each grid image alignment to the matching ContentAlignment; any member without its own
    ''' case falls back to MiddleCenter.
    ''' </summary>
    Private Function ImageAlignToContentAlignment(ByVal aImageAlign As C1.Win.C1FlexGrid.ImageAlignEnum) As System.Drawing.ContentAlignment

        Select Case aImageAlign
            Case C1.Win.C1FlexGrid.ImageAlignEnum.LeftBottom
                Return ContentAlignment.BottomLeft
            Case C1.Win.C1FlexGrid.ImageAlignEnum.LeftCenter
                Return ContentAlignment.MiddleLeft
            Case C1.Win.C1FlexGrid.ImageAlignEnum.LeftTop
                Return ContentAlignment.TopLeft
            Case C1.Win.C1FlexGrid.ImageAlignEnum.RightBottom
                Return ContentAlignment.BottomRight
            Case C1.Win.C1FlexGrid.ImageAlignEnum.RightCenter
                Return ContentAlignment.MiddleRight
            Case C1.Win.C1FlexGrid.ImageAlignEnum.RightTop
                Return ContentAlignment.TopRight
            Case C1.Win.C1FlexGrid.ImageAlignEnum.CenterBottom
                Return ContentAlignment.BottomCenter
            Case C1.Win.C1FlexGrid.ImageAlignEnum.CenterCenter
                Return ContentAlignment.MiddleCenter
            Case C1.Win.C1FlexGrid.ImageAlignEnum.CenterTop
                Return ContentAlignment.TopCenter
            Case Else
                Return ContentAlignment.MiddleCenter
        End Select

    End Function


    ''' <summary>
    ''' Maps a grid text alignment to ContentAlignment. The General alignments depend on the
    ''' content: numeric text is placed right and other text left, so GeneralCenter gives
    ''' MiddleRight for a number and MiddleLeft for a word.
    ''' </summary>
    Private Function TextAlignToContentAlignment(ByVal aTextAlign As C1.Win.C1FlexGrid.TextAlignEnum, ByVal aNumericText As Boolean) As System.Drawing.ContentAlignment

        Select Case aTextAlign
            Case C1.Win.C1FlexGrid.TextAlignEnum.LeftBottom
                Return ContentAlignment.BottomLeft
            Case C1.Win.C1FlexGrid.TextAlignEnum.LeftCenter
                Return ContentAlignment.MiddleLeft
            Case C1.Win.C1FlexGrid.TextAlignEnum.LeftTop
                Return ContentAlignment.TopLeft
            Case C1.Win.C1FlexGrid.TextAlignEnum.RightBottom
                Return ContentAlignment.BottomRight
            Case C1.Win.C1FlexGrid.TextAlignEnum.RightCenter
                Return ContentAlignment.MiddleRight
            Case C1.Win.C1FlexGrid.TextAlignEnum.RightTop
                Return ContentAlignment.TopRight
            Case C1.Win.C1FlexGrid.TextAlignEnum.CenterBottom
                Return ContentAlignment.BottomCenter
            Case C1.Win.C1FlexGrid.TextAlignEnum.CenterCenter
                Return ContentAlignment.MiddleCenter
            Case C1.Win.C1FlexGrid.TextAlignEnum.CenterTop
                Return ContentAlignment.TopCenter
            Case C1.Win.C1FlexGrid.TextAlignEnum.GeneralBottom
                If aNumericText Then
                    Return ContentAlignment.BottomRight
                Else
                    Return ContentAlignment.BottomLeft
                End If
            Case C1.Win.C1FlexGrid.TextAlignEnum.GeneralCenter
                If aNumericText Then
                    Return ContentAlignment.MiddleRight
                Else
                    Return ContentAlignment.MiddleLeft
                End If
            Case C1.Win.C1FlexGrid.TextAlignEnum.GeneralTop
                If aNumericText Then
                    Return ContentAlignment.TopRight
                Else
                    Return ContentAlignment.TopLeft
                End If
        End Select

    End Function

#End Region

End Class
