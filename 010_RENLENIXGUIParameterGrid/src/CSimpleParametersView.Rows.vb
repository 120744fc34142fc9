' Fills and refreshes a parameter grid from a list of node items, one grid row per separator or
' parameter. A parameter with an external control, an action or an execute command gets an extra
' row directly below it. SetNodeItems rebuilds the grid from the title rows down. UpdateNodeItems
' rewrites the existing rows in place and then trims the leftover ones. Both walk the items
' through UpdateGridRows, which hands each row to SetSeparator, SetParameter, SetButton or
' SetExternControl. The update mode decides which of structure, texts and state icons each setter
' rewrites. Shared state includes the navigation node, the user level, the row of the last
' submitted edit and the open external-control row.
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.GUI.Interface
Imports C1.Win.C1FlexGrid

Partial Public Class CSimpleParametersView
    Inherits System.Windows.Forms.UserControl
    Implements MIDETRA.DTM.GUI.Interface.IGUIDataControl

#Region "Member-Variable"

    'Collection der Parameter Separator und Set Parameter in einem NodeItem

    'Originator beim Setzen eines neuen Parameterwertes

    'Navigationsknoten zum aktuellen Tree-Element

#End Region

#Region "Methods"

    Private Sub SetParameterValue(ByVal aParameter As IGUIParameter, _
                                  ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, _
                                  ByVal aRow As Integer, _
                                  ByVal aPreferredRowHeight As Integer)

        ' The value column is found by its name, so the code keeps working if the columns are
        ' reordered.
        Dim lColValue As Integer = gridParamView.Cols.Item(CColumn.Value).Index
        Dim lCellStyle As C1.Win.C1FlexGrid.CellStyle
        Dim lParameterValue As String

        ' StyleNew gives this one cell its own style, so the settings below affect only this row's
        ' value cell and not the whole column.
        lCellStyle = aGrid.GetCellRange(aRow, lColValue).StyleNew
        lCellStyle.Margins.Left = 2

        lParameterValue = aParameter.Value
        Select Case aParameter.Style
            ' A plain value is shown as text. An empty ComboList removes any drop-down left over
            ' from an earlier style of this row, and the row height follows the inline text box.
            Case MIDETRA.DTM.GUI.Interface.ParameterStyle.Value
                lCellStyle.ComboList = ""
                lCellStyle.BackColor = System.Drawing.SystemColors.Window
                Me.SetTextAlignByValue(lCellStyle, lParameterValue)
                aGrid(aRow, lColValue) = lParameterValue
                aGrid.Rows.Item(aRow).Height = CTextBox1.Height + Me.CellBorderWidth

            ' Lists and structures keep their ComboList, which is not cleared here. The drop-down
            ' image is drawn at the right edge only when an image is loaded and the row is
            ' editable, so a read-only row shows no button.
            Case MIDETRA.DTM.GUI.Interface.ParameterStyle.ValueList, MIDETRA.DTM.GUI.Interface.ParameterStyle.ValueStructure
                lCellStyle.BackColor = System.Drawing.SystemColors.Window
                Me.SetTextAlignByValue(lCellStyle, lParameterValue)
                lCellStyle.ImageAlign = C1.Win.C1FlexGrid.ImageAlignEnum.RightCenter
                ' Wenn ein Bild existiert, dann anzeigen
                If Not m_ComboButtonImage Is Nothing AndAlso Me.IsRowEditable(aGrid, aRow) Then
                    aGrid.SetCellImage(aRow, lColValue, m_ComboButtonImage)
                Else
                    aGrid.SetCellImage(aRow, lColValue, Nothing)
                End If
                aGrid(aRow, lColValue) = lParameterValue
                aGrid.Rows.Item(aRow).Height = CComboBox1.Height + Me.CellBorderWidth

            ' A bit list is shown only as an image built by UpdateCellBitList. The row grows to
            ' the image height plus the border and 4 pixels of padding. With no image, the row
            ' keeps its current height.
            Case MIDETRA.DTM.GUI.Interface.ParameterStyle.BitList
                lCellStyle.ComboList = ""
                lCellStyle.BackColor = System.Drawing.SystemColors.Window
                lCellStyle.ImageAlign = C1.Win.C1FlexGrid.ImageAlignEnum.LeftCenter
                lCellStyle.Display = C1.Win.C1FlexGrid.DisplayEnum.ImageOnly

                Dim lImage As Image
                lImage = Me.UpdateCellBitList(aParameter, aGrid, aRow, lColValue)

                If Not lImage Is Nothing Then
                    aGrid.Rows.Item(aRow).Height = lImage.Height + Me.CellBorderWidth + 4
                End If

            ' A heading shows the parameter label rather than its value, centred on the control
            ' background color like a button face.
            Case MIDETRA.DTM.GUI.Interface.ParameterStyle.Heading
                lCellStyle.ComboList = ""
                lCellStyle.BackColor = System.Drawing.SystemColors.Control
                lCellStyle.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.CenterCenter

                aGrid(aRow, lColValue) = aParameter.Label
                aGrid.Rows.Item(aRow).Height = CButton1.Height + Me.CellBorderWidth

            ' The button's state follows the visibility of the next row, which UpdateGridRows
            ' always reserves for the external control. An open control shows as expanded and a
            ' hidden one as collapsed.
            Case MIDETRA.DTM.GUI.Interface.ParameterStyle.ExternControl
                lCellStyle.ComboList = ""
                lCellStyle.BackColor = System.Drawing.SystemColors.Control
                lCellStyle.ImageAlign = C1.Win.C1FlexGrid.ImageAlignEnum.RightCenter
                lCellStyle.Display = C1.Win.C1FlexGrid.DisplayEnum.Stack
                lCellStyle.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.LeftCenter
                ' Aufklappen und schliessen der Rows bei Button Umschaltung

                Me.SetButtonExternControl(Me.IsVisibleExternControlRow(aGrid, aRow + 1), aRow, lColValue)
                aGrid.Rows.Item(aRow).Height = Me.CButton2.Height + Me.CellBorderWidth

            ' Other styles get plain text and the caller's preferred height, with no
            ' style-specific sizing.
            Case Else
                lCellStyle.ComboList = ""
                lCellStyle.BackColor = System.Drawing.SystemColors.Window
                aGrid(aRow, lColValue) = lParameterValue
                aGrid.Rows.Item(aRow).Height = aPreferredRowHeight
        End Select

    End Sub

    ''' <summary>
    ''' Gives separator rows a bold heading look in every content column. Border, element, index and
    ''' name columns are left untouched.
    ''' </summary>
    Private Sub SetSeparatorStyle(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aGridRow As C1.Win.C1FlexGrid.Row)

        For Each lColumn As C1.Win.C1FlexGrid.Column In aGrid.Cols
            Select Case lColumn.Name
                ' These columns are skipped on purpose; the empty Case keeps their styles
                ' unchanged.
                Case CColumn.BorderLeft, CColumn.BorderRight, CColumn.Element, CColumn.Index, CColumn.Name
                Case Else
                    Dim lCellRange As C1.Win.C1FlexGrid.CellRange
                    Dim lStyle As C1.Win.C1FlexGrid.CellStyle

                    lCellRange = aGrid.GetCellRange(aGridRow.Index, lColumn.Index)
                    lStyle = lCellRange.StyleNew

                    lStyle.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.LeftCenter
                    ' A new Tahoma font is built that keeps the current size and adds bold to the
                    ' existing style flags.
                    lStyle.Font = New Font("Tahoma", lStyle.Font.Size, lStyle.Font.Style Or FontStyle.Bold)

                    lStyle.Display = C1.Win.C1FlexGrid.DisplayEnum.TextOnly
            End Select
        Next
    End Sub

    ''' <summary>
    ''' The value cell of an external-control row gets Display None and the control's own
    ''' background, so the grid itself draws neither text nor image there.
    ''' </summary>
    Private Sub SetExternControlStyle(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aGridRow As C1.Win.C1FlexGrid.Row)
        ' Hintergrundfarbe setzen

        Dim lCellStyle As C1.Win.C1FlexGrid.CellStyle
        Dim lColIndex As Integer

        lColIndex = aGrid.Cols.Item(CColumn.Value).Index

        lCellStyle = aGrid.GetCellRange(aGridRow.Index, lColIndex).StyleNew
        lCellStyle.Display = C1.Win.C1FlexGrid.DisplayEnum.None
        lCellStyle.ImageSpacing = 0
        lCellStyle.BackColor = Me.BackColor
    End Sub

    ''' <summary>
    ''' Gives the value cell of an execute/action row a button-like look: control background with
    ''' centred text.
    ''' </summary>
    Private Sub SetButtonStyle(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aGridRow As C1.Win.C1FlexGrid.Row)
        ' Hintergrundfarbe setzen

        Dim lCellStyle As C1.Win.C1FlexGrid.CellStyle
        Dim lColIndex As Integer

        lColIndex = aGrid.Cols.Item(CColumn.Value).Index

        lCellStyle = aGrid.GetCellRange(aGridRow.Index, lColIndex).StyleNew
        lCellStyle.BackColor = System.Drawing.SystemColors.Control
        lCellStyle.TextAlign = C1.Win.C1FlexGrid.TextAlignEnum.CenterCenter
    End Sub

#Region "Grid"
    ''' <summary>
    ''' Counts the header rows that are not parameter rows, fixed plus frozen. Example: 1 fixed and
    ''' 1 frozen row give 2, so the first node item lands in row 2. A null collection counts as 0.
    ''' </summary>
    Private Function GetTitleRows(ByVal aGridRows As C1.Win.C1FlexGrid.RowCollection) As Integer
        If Not aGridRows Is Nothing Then
            Return aGridRows.Frozen + aGridRows.Fixed
        Else
            Return 0
        End If
    End Function
#End Region

#Region "Grid Row Set Updates"
    ''' <summary>
    ''' Stores the tooltip and editability for a row in its UserData. An existing GridUserData
    ''' object on the row is reused; otherwise a new one is created. Either way it ends with a
    ''' fresh, empty ToolTipTextEx table.
    ''' </summary>
    Private Sub SetRowUserData(ByVal aParameter As IGUIParameter, ByVal aRow As C1.Win.C1FlexGrid.Row)
        Dim lNewGridUserData As Object = Nothing
        Dim lGridUserData As GridUserData

        If lNewGridUserData Is Nothing Then
            lNewGridUserData = New GridUserData
        End If

        lGridUserData = CType(lNewGridUserData, GridUserData)
        If Not CType(aRow, C1.Win.C1FlexGrid.RowCol).UserData Is Nothing Then
            lGridUserData = CType(CType(aRow, C1.Win.C1FlexGrid.RowCol).UserData, GridUserData)
            lGridUserData.ToolTipTextEx.Clear()
        End If

        lGridUserData.ToolTipText = aParameter.ToolTipText(m_NavigationNode)
        lGridUserData.ToolTipTextEx = New System.Collections.Hashtable

        ' The row type is read from the Element column, so callers must write that column before
        ' this call, as SetParameter and SetButton do in UpdateMode.All.
        Select Case CType(aRow.Item(CColumn.Element), RowType)
            Case RowType.Parameter

                lGridUserData.IsEditable = Me.IsRowEditable(Me.gridParamView, aRow.Index)

            Case RowType.Button

                ' A button row always sits directly under its parameter row, so it takes the
                ' editability of the row above.
                lGridUserData.IsEditable = Me.IsRowEditable(Me.gridParamView, aRow.Index - 1)

            ' Separator and external-control rows are never editable.
            Case RowType.Separator, RowType.Control

                lGridUserData.IsEditable = False

        End Select

        ' UserData is written back even when the object was reused, so a newly created object is
        ' attached on the first call.
        CType(aRow, C1.Win.C1FlexGrid.RowCol).UserData = lGridUserData

    End Sub

    ' Sichtbar erhöhte oder normal markierte Zeilen rücksetzen
    Private Sub SetShowInvisibleRow(ByVal aGridRow As C1.Win.C1FlexGrid.Row, ByVal aShowInvisibleParameter As Boolean)

        ' A hidden row is shown in italics when the member flag for showing invisible parameters
        ' is set; the argument passed in is not consulted. A visible row that is still italic is
        ' reset to the control's font style, which undoes an earlier italic reveal.
        If Not CType(aGridRow, C1.Win.C1FlexGrid.RowCol).Visible Then
            If m_ShowInvisibleParameter Then
                CType(aGridRow, C1.Win.C1FlexGrid.RowCol).Visible = True
                CType(aGridRow, C1.Win.C1FlexGrid.RowCol).StyleNew.Font = New System.Drawing.Font(CType(CType(aGridRow, C1.Win.C1FlexGrid.RowCol).StyleNew.Font, System.Drawing.Font), System.Drawing.FontStyle.Italic)
            End If
        ElseIf CType(aGridRow, C1.Win.C1FlexGrid.RowCol).StyleDisplay.Font.Italic Then
            CType(aGridRow, C1.Win.C1FlexGrid.RowCol).StyleNew.Font = New System.Drawing.Font(CType(CType(aGridRow, C1.Win.C1FlexGrid.RowCol).StyleNew.Font, System.Drawing.Font), Me.Font.Style)
        End If

    End Sub

    ' Separator setzen
    Private Sub SetSeparator( _
            ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, _
            ByVal aRowIndex As Integer, _
            ByVal aNodeItem As IGUINodeItem, _
            ByVal aSeparator As IGUISeparator, _
            ByVal aSeparatorListIndex As Integer, _
            ByVal aRowHeight As Integer, _
            ByVal aUpdateMode As UpdateMode)

        ' Null grid, missing row collection or an out-of-range index end the call silently.
        If Not aGrid Is Nothing Then
            If aGrid.Rows Is Nothing Then
                Exit Sub
            End If
            ' Gridrow index test
            If aRowIndex < 0 Or aRowIndex >= aGrid.Rows.Count Then
                Exit Sub
            End If

            Dim lGridRow As C1.Win.C1FlexGrid.Row = aGrid.Rows(aRowIndex)

            If Not aSeparator Is Nothing Then
                ' Only a full update writes the row type, name, list index, style, height and
                ' visibility. A state-only update leaves separator rows untouched.
                If aUpdateMode = UpdateMode.All Then
                    lGridRow.Item(CColumn.Element) = RowType.Separator
                    lGridRow.Item(CColumn.Name) = aSeparator.Name
                    lGridRow.Item(CColumn.Index) = aSeparatorListIndex

                    Me.SetSeparatorStyle(gridParamView, lGridRow)
                    lGridRow.Height = aRowHeight

                    ' Visibility berücksichtigen
                    CType(lGridRow, C1.Win.C1FlexGrid.RowCol).Visible = aNodeItem.IsVisible(m_UserLevel)
                    Me.SetShowInvisibleRow(lGridRow, m_ShowInvisibleParameter)
                End If

                ' The label is rewritten on full and language updates and then merged across the
                ' row, so the separator text can span the columns.
                If aUpdateMode = UpdateMode.All Or aUpdateMode = UpdateMode.OnlyLanguage Then
                    lGridRow.Item(CColumn.Label) = aSeparator.Label
                    MergeCellToRow(aGrid, lGridRow, CColumn.Label)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets up the row under an external-control parameter. It is only changed on a full update.
    ''' </summary>
    Private Sub SetExternControl( _
            ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, _
            ByVal aRowIndex As Integer, _
            ByVal aParameter As IGUIParameter, _
            ByVal aNodeItemIndex As Integer, _
            ByVal aUpdateMode As UpdateMode)

        If Not aGrid Is Nothing Then
            If aGrid.Rows Is Nothing Then
                Exit Sub
            End If
            ' Gridrow index test
            If aRowIndex < 0 Or aRowIndex >= aGrid.Rows.Count Then
                Exit Sub
            End If

            Dim lGridRow As C1.Win.C1FlexGrid.Row = aGrid.Rows(aRowIndex)

            If aUpdateMode = UpdateMode.All Then
                lGridRow.Item(CColumn.Element) = RowType.Control
                lGridRow.Item(CColumn.Name) = aParameter.Name
                lGridRow.Item(CColumn.Index) = aNodeItemIndex

                Me.SetExternControlStyle(aGrid, lGridRow)

                ' Visibility berücksichtigen
                Dim lVisible As Boolean = False

                ' The row is visible only if it is the currently open external-control row and the
                ' node item on the row above, its parameter, is visible for the user level. All
                ' other control rows stay hidden, which keeps at most this one open.
                If Not Me.m_CellExternControlRow Is Nothing Then
                    If Me.m_CellExternControlRow.Index = aRowIndex Then
                        Dim lPreviousNodeItem As IGUINodeItem = GetNodeItemOfRow(aGrid, Me.m_CellExternControlRow.Index - 1)

                        If Not lPreviousNodeItem Is Nothing Then
                            lVisible = lPreviousNodeItem.IsVisible(m_UserLevel)
                        End If
                    End If
                End If

                ' From here on the row's visibility is the value just computed.
                CType(lGridRow, C1.Win.C1FlexGrid.RowCol).Visible = lVisible

                ' Kontrolle schließen, wenn Zeile unsichtbar
                If Not CType(lGridRow, C1.Win.C1FlexGrid.RowCol).Visible AndAlso Not Me.m_CellExternControlRow Is Nothing AndAlso Me.m_CellExternControlRow.Index = aRowIndex AndAlso Me.IsVisibleAnyExternControlRow() Then
                    ' The open control row that ends up hidden closes its control.
                    Me.CloseExternControl()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the execute/action row that UpdateGridRows places under a parameter. The update mode
    ''' selects which parts are rewritten: identity, style and visibility on All, texts on All or
    ''' OnlyLanguage, and state icons on All or OnlyStates.
    ''' </summary>
    Private Sub SetButton( _
            ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, _
            ByVal aRowIndex As Integer, _
            ByVal aNodeItem As IGUINodeItem, _
            ByVal aParameter As IGUIParameter, _
            ByVal aParameterListIndex As Integer, _
            ByVal aIsAction As Boolean, _
            ByVal aRowHeight As Integer, _
            ByVal aUpdateMode As UpdateMode)

        If Not aGrid Is Nothing Then
            If aGrid.Rows Is Nothing Then
                Exit Sub
            End If
            ' Gridrow index test
            If aRowIndex < 0 Or aRowIndex >= aGrid.Rows.Count Then
                Exit Sub
            End If

            Dim lGridRow As C1.Win.C1FlexGrid.Row = aGrid.Rows(aRowIndex)

            ' With a null parameter the row keeps whatever it held before.
            If Not aParameter Is Nothing Then
                If aUpdateMode = UpdateMode.All Then
                    ' The Element column is written before SetRowUserData below, which reads it to
                    ' find the row type.
                    lGridRow.Item(CColumn.Element) = RowType.Button
                    lGridRow.Item(CColumn.Name) = aParameter.Name
                    lGridRow.Item(CColumn.Index) = aParameterListIndex
                End If

                If aUpdateMode = UpdateMode.All Or _
                   aUpdateMode = UpdateMode.OnlyLanguage Then
                    Me.SetRowUserData(aParameter, lGridRow)
                End If

                If aUpdateMode = UpdateMode.All Then
                    Me.SetButtonStyle(aGrid, lGridRow)
                    lGridRow.Height = aRowHeight
                End If

                If aUpdateMode = UpdateMode.All Or _
                    aUpdateMode = UpdateMode.OnlyLanguage Then
                    ' The button caption comes from the language texts: the action text for
                    ' actions, otherwise the execute text.
                    If aIsAction Then
                        lGridRow.Item(CColumn.Value) = m_LanguageTexts.ParBtnAction
                    Else
                        lGridRow.Item(CColumn.Value) = m_LanguageTexts.ParBtnExecute
                    End If
                End If

                If aUpdateMode = UpdateMode.All Then
                    ' Visibility berücksichtigen
                    CType(lGridRow, C1.Win.C1FlexGrid.RowCol).Visible = aNodeItem.IsVisible(m_UserLevel)
                    Me.SetShowInvisibleRow(lGridRow, m_ShowInvisibleParameter)
                End If

                ' Enabled berücksichtigen (Access-Level)
                If aNodeItem.IsLocked(m_UserLevel) Then

                    If aUpdateMode = UpdateMode.All Or _
                       aUpdateMode = UpdateMode.OnlyLanguage Then
                        lGridRow.Item(CColumn.Label) = aParameter.Label
                        lGridRow.Item(CColumn.Unit) = aParameter.Unit
                    End If

                    Dim lState As MIDETRA.DTM.GUI.Interface.ParameterState

                    ' The state is read once and used for both the tooltip and the icon.
                    lState = aParameter.State

                    If aUpdateMode = UpdateMode.All Or _
                       aUpdateMode = UpdateMode.OnlyStates Or _
                       aUpdateMode = UpdateMode.OnlyLanguage Then
                        ' The status tooltip also changes with the language, so it is refreshed on
                        ' state and language updates alike.
                        Me.SetParameterStatusIconToolTip(aParameter, lState, gridParamView, aRowIndex)
                    End If

                    If aUpdateMode = UpdateMode.All Or _
                       aUpdateMode = UpdateMode.OnlyStates Then
                        Me.SetParameterStatusIcon(lState, gridParamView, aRowIndex)
                    End If

                    If aUpdateMode = UpdateMode.All Then
                        Me.SetParameterValueIcon(aParameter, gridParamView, aRowIndex)
                        Me.SetParameterIcon(aParameter, gridParamView, aRowIndex)
                    End If
                End If
            End If
        End If

    End Sub

    ' Parameter setzen
    Private Sub SetParameter( _
            ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, _
            ByVal aRowIndex As Integer, _
            ByVal aNodeItem As IGUINodeItem, _
            ByVal aParameter As IGUIParameter, _
            ByVal aParameterListIndex As Integer, _
            ByVal aPreferredRowHeight As Integer, _
            ByVal aUpdateMode As UpdateMode, _
            ByVal aCyclicRefreshUpdate As Boolean)

        ' Same guards as the other row setters: null grid, no rows or an index outside 0..Count-1
        ' leave the grid unchanged.
        If Not aGrid Is Nothing Then
            If aGrid.Rows Is Nothing Then
                Exit Sub
            End If
            ' Gridrow index test
            If aRowIndex < 0 Or aRowIndex >= aGrid.Rows.Count Then
                Exit Sub
            End If

            Dim lGridRow As C1.Win.C1FlexGrid.Row = aGrid.Rows(aRowIndex)

            ' A missing parameter shows an error text with the node item name in the label column
            ' at text-box height, so the broken entry stays visible in the grid.
            If aParameter Is Nothing Then
                lGridRow.Item(CColumn.Label) = "#ERROR: Tree Table, Item ID: " & aNodeItem.Name & "#"
                aGrid.Rows.Item(aRowIndex).Height = CTextBox1.Height + Me.CellBorderWidth
            Else
                Dim lParameterState As MIDETRA.DTM.GUI.Interface.ParameterState

                If aUpdateMode = UpdateMode.All Then
                    lGridRow.Item(CColumn.Element) = RowType.Parameter
                    lGridRow.Item(CColumn.Name) = aParameter.Name
                    lGridRow.Item(CColumn.Index) = aParameterListIndex

                    ' AndAlso binds tighter than OrElse. The row is shown when the node item is
                    ' visible and the parameter is either neither executable nor an action, or not
                    ' locked. Example: an action on a locked item is hidden here, and only its
                    ' button row shows it.
                    CType(lGridRow, C1.Win.C1FlexGrid.RowCol).Visible = (Not aParameter.IsExecutable AndAlso Not aParameter.IsAction OrElse Not aNodeItem.IsLocked(Me.m_UserLevel)) AndAlso aNodeItem.IsVisible(Me.m_UserLevel)
                End If

                If aUpdateMode = UpdateMode.All Or _
                        aUpdateMode = UpdateMode.OnlyLanguage Then

                    ' On a full update the Element column was written just above. SetRowUserData
                    ' depends on that, so this order must stay.
                    Me.SetRowUserData(aParameter, lGridRow)

                    Me.SetParameterLabel(aParameter, gridParamView, aRowIndex)

                    ' The value cell and row height are set on language updates too, because
                    ' headings display the label text.
                    Me.SetParameterValue(aParameter, gridParamView, aRowIndex, aPreferredRowHeight)
                    lGridRow.Item(CColumn.Unit) = aParameter.Unit
                End If

                ' The state is read on every update mode, but it is only used for the modes
                ' checked below.
                lParameterState = aParameter.State

                If aUpdateMode = UpdateMode.All Or _
                   aUpdateMode = UpdateMode.OnlyStates Or _
                   aUpdateMode = UpdateMode.OnlyLanguage Then
                    Me.SetParameterStatusIconToolTip(aParameter, lParameterState, gridParamView, aRowIndex)
                End If

                If aUpdateMode = UpdateMode.All Or _
                    aUpdateMode = UpdateMode.OnlyStates Then
                    Me.SetParameterStatusIcon(lParameterState, gridParamView, aRowIndex)
                    ' The source icon is refreshed with the state icon. The cyclic flag tells it
                    ' whether the call comes from a periodic refresh.
                    Me.SetParameterSourceIcon(aParameter, aNodeItem, gridParamView, aRowIndex, aCyclicRefreshUpdate)
                End If

                ' Zelle erzeugen 
                If aUpdateMode = UpdateMode.All Then
                    Me.SetParameterValueIcon(aParameter, gridParamView, aRowIndex)
                    Me.SetParameterIcon(aParameter, gridParamView, aRowIndex)

                    ' Ausgeblendete Parameter anzeigen
                    Me.SetShowInvisibleRow(lGridRow, m_ShowInvisibleParameter)

                End If
            End If
        End If

    End Sub

#End Region
    ''' <summary>
    ''' Records the grid row being edited before the value is handed on. UpdateGridRows then
    ''' refreshes that row even though the editor is open, and afterwards resets the marker to -1.
    ''' Errors from the originator are traced and shown as a message, not rethrown.
    ''' </summary>
    Private Sub SetChangedParameterValue(ByVal aParameter As IGUIParameter, ByVal aValue As String)
        Me.m_RowOfSetChangedParameter = gridParamView.Row
        Try
            Me.m_Originator.EditParameter(aParameter, aValue)
        Catch ex As Exception
            TraceException(ex, Reflection.MethodBase.GetCurrentMethod())
            Message(ex.Message, Reflection.MethodBase.GetCurrentMethod())
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Draws the external control frame into an image and sets it as the cell image. The size is
    ''' either the frame's initial size or the current cell size, and the cell-size query is told
    ''' whether the frame has a 3D border. The image always goes to gridParamView, whatever grid is
    ''' passed.
    ''' </summary>
    Private Function SetCellExternControlImage(ByVal aExternControlFrame As CExternControlFrame, _
                                               ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, _
                                               ByVal aRow As Integer, _
                                               ByVal aCol As Integer, _
                                               ByVal aInitialSize As Boolean) As System.Drawing.Image

        Dim lBackgroundImage As System.Drawing.Image
        Dim lExternControlSize As System.Drawing.Size

        If aInitialSize Then
            lExternControlSize = aExternControlFrame.ExternControlInitialSize
        Else
            lExternControlSize = Me.GetCellSize(aGrid, aRow, aCol, aExternControlFrame.BorderStyle = BorderStyle.Fixed3D)
        End If
        lBackgroundImage = aExternControlFrame.DrawToImage(lExternControlSize)
        gridParamView.SetCellImage(aRow, aCol, lBackgroundImage)

        Return lBackgroundImage

    End Function

#Region "Update Grid"

    ''' <summary>
    ''' Moves to the next row and grows the collection when that row does not exist yet. Example:
    ''' Count 5 and index 4 become index 5 and Count 6. Rows are added, never removed, here.
    ''' </summary>
    Private Function IncreaseGridRowIndex(ByVal aRowIndex As Integer, _
                                          ByVal aGridRows As C1.Win.C1FlexGrid.RowCollection) As Integer

        aRowIndex = aRowIndex + 1
        If aRowIndex >= aGridRows.Count Then
            aGridRows.Count = aRowIndex + 1
        End If

        Return aRowIndex
    End Function

    ''' <summary>
    ''' Writes every node item into consecutive rows, starting one row after aStartRow, and returns
    ''' the index of the last row written. That is aStartRow itself if nothing was written or the
    ''' list is null. A parameter uses one row, plus a second row for an external control, an action
    ''' or an execute command, checked in that order.
    ''' </summary>
    Private Function UpdateGridRows(ByVal aStartRow As Integer, _
                                    ByVal aGridRows As C1.Win.C1FlexGrid.RowCollection, _
                                    ByVal aUpdateMode As UpdateMode, _
                                    ByVal aCyclicRefreshUpdate As Boolean) As Integer

        Dim lRowIndex As Integer = aStartRow
        Dim lIndex As Integer

        If m_NodeItems Is Nothing Then
            Return lRowIndex
        End If

        For lIndex = 0 To m_NodeItems.Count - 1
            Dim lNodeItem As IGUINodeItem
            ' Item lesen
            lNodeItem = CType(m_NodeItems(lIndex), IGUINodeItem)

            If Not lNodeItem Is Nothing Then
                ' Ist das Item ein Seperator
                If lNodeItem.IsSeparator Then
                    Dim lSeparator As IGUISeparator
                    lSeparator = lNodeItem.GetSeparator

                    If Not lSeparator Is Nothing Then
                        lRowIndex = Me.IncreaseGridRowIndex(lRowIndex, aGridRows)

                        ' Separator Zeile des Grids setzen
                        SetSeparator(gridParamView, lRowIndex, lNodeItem, lSeparator, lIndex, Me.PreferredCellHeight, aUpdateMode)
                    End If
                ElseIf lNodeItem.IsParameter Then
                    Dim lParameter As IGUIParameter
                    lParameter = lNodeItem.GetParameter

                    If Not lParameter Is Nothing Then
                        lRowIndex = Me.IncreaseGridRowIndex(lRowIndex, aGridRows)

                        ' Checks whether the row about to be written is the one open in the editor
                        ' and is not the row whose value was just submitted through
                        ' SetChangedParameterValue.
                        Dim lIsEditor As Boolean = Not Me.gridParamView.Editor Is Nothing
                        Dim lIsEditRow As Boolean = lIsEditor And Me.gridParamView.Row = lRowIndex And Not (Me.m_RowOfSetChangedParameter = lRowIndex)
                        Dim lEditorValueChanged As Boolean = lIsEditRow

                        If lEditorValueChanged Then
                            Dim lC1Editor As C1.Win.IC1EmbeddedEditor
                            Dim lNewValue, lOldValue As Object

                            lC1Editor = CType(Me.gridParamView.Editor, C1.Win.IC1EmbeddedEditor)
                            lNewValue = lC1Editor.C1EditorGetValue
                            lOldValue = Me.gridParamView.Item(lRowIndex, CColumn.Value)

                            ' If the user has not changed the editor value, the editor is loaded
                            ' with the new parameter value and the row is refreshed. If the value
                            ' differs, the whole row is skipped so that typed input is not
                            ' overwritten.
                            If lOldValue.Equals(lNewValue) Then
                                lEditorValueChanged = False
                                lC1Editor.C1EditorSetValue(lParameter.Value)
                            End If
                        End If

                        If Not lEditorValueChanged Then
                            ' Parameter Zeile des Grids setzen
                            SetParameter(gridParamView, lRowIndex, lNodeItem, lParameter, lIndex, Me.PreferredCellHeight, aUpdateMode, aCyclicRefreshUpdate)

                            ' Once the submitted row has been refreshed, the marker is cleared, so
                            ' later updates treat that row like any other.
                            If Me.m_RowOfSetChangedParameter = lRowIndex Then
                                Me.m_RowOfSetChangedParameter = -1
                            End If
                        End If

                        ' Even when the parameter row itself was skipped, its follow-up row is
                        ' still reserved. This keeps the row numbering of all following items
                        ' stable.
                        If lParameter.Style = MIDETRA.DTM.GUI.Interface.ParameterStyle.ExternControl Then
                            lRowIndex = Me.IncreaseGridRowIndex(lRowIndex, aGridRows)

                            SetExternControl(gridParamView, lRowIndex, lParameter, lIndex, aUpdateMode)

                        ElseIf lParameter.IsAction Then
                            lRowIndex = Me.IncreaseGridRowIndex(lRowIndex, aGridRows)

                            SetButton(gridParamView, lRowIndex, lNodeItem, lParameter, lIndex, True, Me.PreferredCellHeight, aUpdateMode)
                        ElseIf lParameter.IsExecutable Then
                            lRowIndex = Me.IncreaseGridRowIndex(lRowIndex, aGridRows)

                            SetButton(gridParamView, lRowIndex, lNodeItem, lParameter, lIndex, False, Me.PreferredCellHeight, aUpdateMode)
                        End If
                    End If

                End If
            End If
        Next lIndex

        Return lRowIndex
    End Function

    ''' <summary>
    ''' Records the editor's cell and its pixel rectangle at column left, row top, column width and
    ''' row height. The fields are only filled while an editor is open.
    ''' </summary>
    Private Function GetEditorGridBounds(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid) As EditorGridBounds
        Dim lEditorGridBounds As EditorGridBounds

        If Not gridParamView.Editor Is Nothing Then

            lEditorGridBounds.Row = aGrid.Row
            lEditorGridBounds.Col = aGrid.Col

            Dim lGridColumn As C1.Win.C1FlexGrid.Column = aGrid.Cols.Item(aGrid.Col)
            Dim lGridRow As C1.Win.C1FlexGrid.Row = aGrid.Rows.Item(aGrid.Row)

            Dim lBounds As System.Drawing.Rectangle

            lBounds = New System.Drawing.Rectangle( _
                            lGridColumn.Left, _
                            lGridRow.Top, _
                            lGridColumn.Width, _
                            lGridRow.Height)

            lEditorGridBounds.Bounds = lBounds
        End If

        Return lEditorGridBounds
    End Function

    ''' <summary>
    ''' After a rebuild, rows above the editor may have changed height or visibility. If the saved
    ''' cell still exists, the editor is moved to the row's new top. If the row or column no longer
    ''' exists, a debugger break is triggered when one is attached, and then editing is finished.
    ''' </summary>
    Private Sub AdjustEditorGridBounds(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, _
                                       ByVal aEditorGridBounds As EditorGridBounds)

        If Not aGrid.Editor Is Nothing Then

            If aEditorGridBounds.Row < aGrid.Rows.Count AndAlso _
                    aEditorGridBounds.Col < aGrid.Cols.Count Then

                If aEditorGridBounds.Bounds.Top <> aGrid.Rows(aEditorGridBounds.Row).Top Then
                    gridParamView.Editor.Top = aGrid.Rows(aEditorGridBounds.Row).Top
                End If
            Else
                If Debugger.IsAttached Then
                    Debugger.Break()
                End If
                gridParamView.FinishEditing()
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Joins help and tooltip with a line break when both are non-empty, and returns the one that
    ''' is set when only one is. Example: "Limits" and Nothing give "Limits". If neither is set the
    ''' result is a single tab character, never an empty string.
    ''' </summary>
    Private Function CombineHelpToolTipText(ByVal aHelp As String, ByVal aToolTipText As String) As String
        If Not aHelp Is Nothing AndAlso Not String.Empty.Equals(aHelp) Then
            If Not aToolTipText Is Nothing AndAlso Not String.Empty.Equals(aToolTipText) Then
                Return aHelp & System.Environment.NewLine & aToolTipText
            Else
                Return aHelp
            End If
        Else
            If Not aToolTipText Is Nothing AndAlso Not String.Empty.Equals(aToolTipText) Then
                Return aToolTipText
            Else
                Return ControlChars.Tab
            End If
        End If
    End Function

#Region "Public Methods"

    ''' <summary>
    ''' Rebuilds the grid for a new item list. Null is stored and ends the call, which leaves the
    ''' current rows in place. Otherwise every row below the title rows is dropped before the items
    ''' are written.
    ''' </summary>
    Public Sub SetNodeItems(ByVal aNodeItems As System.Collections.ArrayList)
        Dim lTitlerows As Integer

        m_NodeItems = aNodeItems
        If m_NodeItems Is Nothing Then
            Exit Sub
        End If

        'Zeilenanzahl ermitteln
        Dim lRowCollection As C1.Win.C1FlexGrid.RowCollection = gridParamView.Rows

        lTitlerows = Me.GetTitleRows(lRowCollection)
        lRowCollection.Count = lTitlerows

        ' Index 1 must exist, so this needs at least two title rows.
        lRowCollection(1).Height = PreferredCellHeight

        ' Starts one row before the first free row, because UpdateGridRows increments before each
        ' write.
        Me.UpdateGridRows(lTitlerows - 1, lRowCollection, UpdateMode.All, False)

        ' Control correct anzeigen
        Dim lRequiredControlHeight As Integer

        ' The control grows to fit the last row plus its dock padding. It never shrinks here.
        lRequiredControlHeight = lRowCollection(lRowCollection.Count - 1).Bottom + Me.DockPadding.Top + Me.DockPadding.Bottom
        If lRequiredControlHeight > Me.Height Then
            Me.Height = lRequiredControlHeight
        End If

        gridParamView.ScrollBars = ScrollBars.Both
        Me.UpdateTabStop()
    End Sub

    ''' <summary>
    ''' Refreshes the current item list in place. Unlike SetNodeItems it keeps the existing rows, so
    ''' an open editor survives. Its position is saved before the rewrite and corrected afterwards.
    ''' </summary>
    Public Sub UpdateNodeItems()
        Dim lTitlerows As Integer

        If m_NodeItems Is Nothing Then
            Exit Sub
        End If

        Dim lRowCollection As C1.Win.C1FlexGrid.RowCollection = gridParamView.Rows

        lTitlerows = Me.GetTitleRows(lRowCollection)

        Dim lGridBounds As EditorGridBounds = Me.GetEditorGridBounds(gridParamView)
        Dim lRowIndex As Integer = Me.UpdateGridRows(lTitlerows - 1, lRowCollection, UpdateMode.All, False)

        ' RowCollection auf die richtige Länge anpassen
        If lRowIndex + 1 < lRowCollection.Count Then
            lRowCollection.RemoveRange(lRowIndex + 1, lRowCollection.Count - (lRowIndex + 1))

        End If

        Me.AdjustEditorGridBounds(gridParamView, lGridBounds)

        Me.UpdateTabStop()

        ' While an external control row is open, the hosted control gets a value update as well,
        ' so it matches the refreshed grid.
        If IsVisibleAnyExternControlRow() Then
            Dim lExternGUIDataControl As IGUIDataControl = Me.CExternControlFrame1.ExternGUIControl

            lExternGUIDataControl.UpdateData(UpdateDataAction.ValueUpdate)
        End If
    End Sub
#End Region

#End Region

End Class
