' Sets up the C1FlexGrid behind the parameter view and builds the right-click menu for a parameter
' row. InitFlexGridColumn rebuilds a fixed set of named columns and passes each one to
' SetFlexGridColumn. That method sets editing, visibility and header text, then hands the column's
' own style to SetFlexGridCellStyle, which calls SetFlexGridCellBorder, so every column shares
' CellBorderColor, CellBorderDirection and CellBorderWidth. Header captions are written into row
' 1, so two fixed rows must exist first, and InitFlexGridFixedHeaderRow makes sure they do. Column
' widths are kept as strings in one field per column name and are read or written by column index.
' BuildContextMenu stores the values it offers in m_ContextMenuValues next to the menu items it
' wires up.
Option Explicit On

#Region "Imports"

Imports C1.Win.C1FlexGrid

Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Navigation
Imports MIDETRA.DTM.GUI.Interface.Names
Imports MIDETRA.DTM.GUI.Interface.Remoting

Imports System.ComponentModel

#End Region

Partial Public Class CSimpleParametersView
    Inherits System.Windows.Forms.UserControl

#Region "Declarations"

#End Region


#Region "Method - FlexGrid"

    ''' <summary>
    ''' Appends items to ContextMenu.MenuItems for the row under the mouse. Nothing is added when
    ''' the row has no grid user data or no parameter. Default, persistent and range entries appear
    ''' only when the parameter supplies them. Items that would change the value stay visible but
    ''' are disabled when userData.IsEditable is False.
    ''' </summary>
    Private Sub BuildContextMenu(ByVal mouseRow As C1.Win.C1FlexGrid.Row)

        Dim userData As GridUserData
        If userData Is Nothing Then userData = New GridUserData
        ' GetGridUserData fills userData for this row, and a False result ends the build before
        ' any menu value is cached.
        If Not GetGridUserData(mouseRow, userData) Then
            Exit Sub
        End If

        Dim param As IGUIParameter
        ' The parameter is looked up in gridParamView by the row's index, not by the row object.
        param = GetParameterOfRowOrButtonRow(gridParamView, mouseRow.Index)
        If param Is Nothing Then Exit Sub

        ' Called before any m_ContextMenuValues field is assigned, so the values below are written
        ' after the reset.
        ResetContextMenueValues()

        ' Help is the one item added for every parameter that gets this far, and it shows F1 as
        ' its shortcut text.
        m_ContextMenuValues.Help = param.Help
        Dim MmiHelp As MenuItem
        MmiHelp = ContextMenu.MenuItems.Add(m_LanguageTexts.ParCntMnHelp)
        MmiHelp.Shortcut = Shortcut.F1
        MmiHelp.ShowShortcut = True
        AddHandler MmiHelp.Click, AddressOf MenuHelp_Click

        ' The caption is the localized label followed directly by the value, with no separator
        ' added here. A Nothing default adds no item.
        m_ContextMenuValues.DefaultValue = param.DefaultValue
        If Not (m_ContextMenuValues.DefaultValue Is Nothing) Then
            Dim MmiDefault As MenuItem
            MmiDefault = ContextMenu.MenuItems.Add(m_LanguageTexts.ParCntMnDefault & m_ContextMenuValues.DefaultValue)
            MmiDefault.Enabled = userData.IsEditable
            AddHandler MmiDefault.Click, AddressOf MenuDef_Click
        End If

        ' The persistent value is read for the current m_NavigationNode, so the same parameter can
        ' offer different values on different nodes.
        m_ContextMenuValues.PersistentValue = param.PersistentValue(m_NavigationNode)
        If Not (m_ContextMenuValues.PersistentValue Is Nothing) Then
            Dim PersistentValue As MenuItem
            PersistentValue = ContextMenu.MenuItems.Add(m_LanguageTexts.ParCntMnPersistent & m_ContextMenuValues.PersistentValue)
            PersistentValue.Enabled = userData.IsEditable
            AddHandler PersistentValue.Click, AddressOf MenuPers_Click
        End If

        ' A non-numeric combobox shows its allowed values as one disabled, information-only item
        ' built by GetRangeString, and an empty range string adds nothing. Hostname parameters get
        ' no range entries at all. Every other style takes the min/max route below.
        If (param.Style = ParameterStyle.Combobox) And (param.IsNumeric = False) Then
            Dim RangeString As String = ""
            RangeString = GetRangeString(param)
            If (RangeString <> "") Then
                Dim mmI As MenuItem
                mmI = ContextMenu.MenuItems.Add(m_LanguageTexts.ParCntMnRange & RangeString)
                mmI.Enabled = False
            End If

        ElseIf param.Style <> ParameterStyle.Hostname Then
            m_ContextMenuValues.RangeCount = param.RangeCount
            Dim i As Integer
            ' Adds one group of entries per range, and a RangeCount of 0 adds none. With more than
            ' one range, each range gets its own submenu captioned with the label plus its index,
            ' so a RangeCount of 2 gives submenus ending in 0 and 1. With exactly one range, the
            ' items go straight into the context menu.
            For i = 0 To m_ContextMenuValues.RangeCount - 1
                Dim SubMenu As MenuItem
                Dim Menu As System.Windows.Forms.Menu.MenuItemCollection
                If (m_ContextMenuValues.RangeCount > 1) Then
                    SubMenu = ContextMenu.MenuItems.Add(m_LanguageTexts.ParCntMnRange & i.ToString)
                    Menu = SubMenu.MenuItems
                    Dim SubSubMenu As MenuItem
                    ' The first child of each submenu is a hidden item whose text is the range
                    ' index. It sits ahead of the min/max items in that submenu's collection.
                    SubSubMenu = Menu.Add(i.ToString)
                    SubSubMenu.Visible = False
                Else
                    Menu = ContextMenu.MenuItems
                End If

                ' Both arrays are indexed by i up to RangeCount - 1, so each must hold at least
                ' RangeCount entries, and a Nothing entry means that bound is absent.
                m_ContextMenuValues.RangeMinValues = param.RangeMinValues
                m_ContextMenuValues.RangeMaxValues = param.RangeMaxValues

                Dim haveMin As Boolean = m_ContextMenuValues.RangeMinValues(i) IsNot Nothing
                Dim haveMax As Boolean = m_ContextMenuValues.RangeMaxValues(i) IsNot Nothing

                Dim haveMinAndMax As Boolean = False
                If haveMin And haveMax Then
                    ' When both bounds are present and compare equal with =, the range allows one
                    ' value. A single item captioned with that bare value, wired to MenuMin_Click,
                    ' replaces the separate Min and Max items; for example, min 5 and max 5 give
                    ' one item "5".
                    haveMinAndMax = m_ContextMenuValues.RangeMinValues(i) = m_ContextMenuValues.RangeMaxValues(i)
                    If haveMinAndMax Then
                        Dim mmI As MenuItem
                        mmI = Menu.Add(m_ContextMenuValues.RangeMinValues(i))
                        mmI.Enabled = userData.IsEditable
                        AddHandler mmI.Click, AddressOf MenuMin_Click
                    End If
                End If

                ' Otherwise each bound that is present adds its own item prefixed by its label, so
                ' a range with only a max shows just the Max item.
                If Not haveMinAndMax Then
                    If haveMin Then
                        Dim mmI As MenuItem
                        mmI = Menu.Add(m_LanguageTexts.ParCntMnMin & m_ContextMenuValues.RangeMinValues(i))
                        mmI.Enabled = userData.IsEditable
                        AddHandler mmI.Click, AddressOf MenuMin_Click
                    End If
                    If haveMax Then
                        Dim mmI As MenuItem
                        mmI = Menu.Add(m_LanguageTexts.ParCntMnMax & m_ContextMenuValues.RangeMaxValues(i))
                        mmI.Enabled = userData.IsEditable
                        AddHandler mmI.Click, AddressOf MenuMax_Click
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Guarantees at least two rows, both fixed. Row 0 is the thin top border strip and row 1 holds
    ''' the column captions. Larger counts that already exist are left unchanged.
    ''' </summary>
    Private Sub InitFlexGridFixedHeaderRow(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid)

        'remark: init fixed_header row
        If aGrid.Rows.Count <= 1 Then
            aGrid.Rows.Count = 2
        End If

        If aGrid.Rows.Fixed <= 1 Then
            aGrid.Rows.Fixed = 2
        End If

    End Sub

    ''' <summary>
    ''' Adjusts the grid's built-in styles in place. EmptyArea gets the control colour and no
    ''' border, Fixed gets flat horizontal borders, and Normal, Focus, Highlight and Editor share
    ''' the border colour, direction and width constants. Grid behaviour is then set: selection by
    ''' single cell, no focus rectangle, no highlight, owner drawing, and no sorting, dragging or
    ''' scrollbars.
    ''' </summary>
    Private Sub InitFlexGridStyles(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid)

        Dim GridBorderCellStyle As CellStyle
        GridBorderCellStyle = aGrid.Styles(CellStyleEnum.EmptyArea)

        '+.get
        GridBorderCellStyle = aGrid.Styles(CellStyleEnum.EmptyArea)
        GridBorderCellStyle.BackColor = SystemColors.Control

        Dim LabelCellStyle As CellStyle
        GridBorderCellStyle.Border.Style = BorderStyleEnum.None

        '+.get
        LabelCellStyle = aGrid.Styles(CellStyleEnum.Fixed)
        LabelCellStyle.BackColor = SystemColors.Control
        LabelCellStyle.Border.Color = CellBorderColor
        LabelCellStyle.Border.Style = BorderStyleEnum.Flat
        LabelCellStyle.Border.Direction = BorderDirEnum.Horizontal
        LabelCellStyle.Border.Width = CellBorderWidth

        Dim UnitCellStyle As CellStyle

        '+.get
        UnitCellStyle = aGrid.Styles(CellStyleEnum.Normal)
        UnitCellStyle.BackColor = SystemColors.Control
        UnitCellStyle.Border.Color = CellBorderColor
        UnitCellStyle.Border.Style = BorderStyleEnum.Flat
        UnitCellStyle.Border.Direction = CellBorderDirection
        UnitCellStyle.Border.Width = CellBorderWidth

        Dim bgCellStyle As CellStyle

        '+.get
        bgCellStyle = aGrid.Styles(CellStyleEnum.Focus)
        bgCellStyle.Border.Color = CellBorderColor
        bgCellStyle.Border.Style = BorderStyleEnum.Flat
        bgCellStyle.Border.Direction = CellBorderDirection
        bgCellStyle.Border.Width = CellBorderWidth

        Dim ValueCellStyle As CellStyle

        '+.get
        ValueCellStyle = aGrid.Styles(CellStyleEnum.Highlight)
        ValueCellStyle.BackColor = SystemColors.Window
        ValueCellStyle.ForeColor = SystemColors.WindowText
        ValueCellStyle.Border.Color = CellBorderColor
        ValueCellStyle.Border.Style = BorderStyleEnum.Flat
        ValueCellStyle.Border.Direction = CellBorderDirection
        ValueCellStyle.Border.Width = CellBorderWidth

        Dim ValueEditedCellStyle As CellStyle

        '+.get
        ValueEditedCellStyle = aGrid.Styles(CellStyleEnum.Editor)
        ValueEditedCellStyle.BackColor = SystemColors.Window
        ValueEditedCellStyle.Border.Color = CellBorderColor
        ValueEditedCellStyle.Border.Style = BorderStyleEnum.Flat
        ValueEditedCellStyle.Border.Direction = CellBorderDirection
        ValueEditedCellStyle.Border.Width = CellBorderWidth

        ' aGrid properties
        aGrid.SelectionMode = SelectionModeEnum.Cell
        aGrid.FocusRect = FocusRectEnum.None
        aGrid.HighLight = HighLightEnum.Never
        aGrid.DrawMode = C1.Win.C1FlexGrid.DrawModeEnum.OwnerDraw

        aGrid.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None

        aGrid.AllowDragging = AllowDraggingEnum.None
        aGrid.ScrollBars = System.Windows.Forms.ScrollBars.None
        ' The XP-themed outer border is applied only when visual styles are on, otherwise the
        ' grid's existing border style stays.
        If m_VisualStyles Then
            aGrid.BorderStyle = C1.Win.C1FlexGrid.Util.BaseControls.BorderStyleEnum.XpThemes
        End If

    End Sub

    ''' <summary>
    ''' Gives a column style the same flat border as every other column, taking colour, direction
    ''' and width from the shared constants. A Nothing border is left untouched.
    ''' </summary>
    Private Sub SetFlexGridCellBorder(ByVal aStyleId As Integer, ByVal aColumnName As String, ByVal aCellBorder As CellBorder)

        If aCellBorder Is Nothing Then
            Exit Sub
        End If

        aCellBorder.Style = BorderStyleEnum.Flat
        aCellBorder.Color = CellBorderColor
        aCellBorder.Direction = CellBorderDirection
        aCellBorder.Width = CellBorderWidth

    End Sub

    ''' <summary>
    ''' Every column style gets ellipsis trimming and a right margin of 2 before the per-column
    ''' choices are made. Only Value uses stacked display on the window background. Label alone
    ''' takes its alignment from LabelColumnAlign, and icon columns show images only. Any other
    ''' name, including the two border columns, displays nothing.
    ''' </summary>
    Private Sub SetFlexGridCellStyle(ByVal aStyleId As Integer, ByVal aColumnName As String, ByVal aCellStyle As CellStyle)

        If aCellStyle Is Nothing Then
            Exit Sub
        End If

        Dim StyleId As Integer
        StyleId = aStyleId
        aCellStyle.Trimming = StringTrimming.EllipsisCharacter
        aCellStyle.Margins.Right = 2

        Select Case aColumnName
            Case CColumn.Label
                aCellStyle.Display = DisplayEnum.TextOnly
                aCellStyle.BackColor = SystemColors.Control
                aCellStyle.TextAlign = Me.LabelColumnAlign
            Case CColumn.Value
                aCellStyle.Display = DisplayEnum.Stack
                aCellStyle.BackColor = SystemColors.Window
            Case CColumn.Unit
                aCellStyle.Display = DisplayEnum.TextOnly
                aCellStyle.BackColor = SystemColors.Control

            Case CColumn.Icon, CColumn.SourceIcon, CColumn.StateIcon
                aCellStyle.Display = DisplayEnum.ImageOnly
                aCellStyle.BackColor = SystemColors.Control

            Case CColumn.ValueIcon, CColumn.ParameterIcon
                aCellStyle.Display = DisplayEnum.ImageOnly
                aCellStyle.BackColor = SystemColors.Control

            Case CColumn.Name, CColumn.Element, CColumn.Index
                aCellStyle.Display = DisplayEnum.TextOnly
                aCellStyle.BackColor = SystemColors.Control
            Case Else 'CColumn.BorderLeft, CColumn.BorderRight
                aCellStyle.Display = DisplayEnum.None
                aCellStyle.BackColor = SystemColors.Control
        End Select

        ' The border is set last on the same style object, so all column styles end with identical
        ' borders whatever their column.
        SetFlexGridCellBorder(aStyleId, aColumnName, aCellStyle.Border)

    End Sub

    ''' <summary>
    ''' Writes the caption into the row-1 cell of the column, which is the caption row, and clears
    ''' the column's own Caption. Missing fixed rows are created first, so writing row 1 does not
    ''' fail on a grid with only one row.
    ''' </summary>
    Private Sub SetColumnHeaderCaption(ByVal aColumn As C1.Win.C1FlexGrid.Column, ByVal aCaption As String, _
                                       ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid)

        If aGrid.Rows.Count <= 1 Then
            InitFlexGridFixedHeaderRow(aGrid)
        End If

        aColumn.Caption = ""
        aColumn.Item(1) = aCaption

    End Sub

    ''' <summary>
    ''' Sets per-column behaviour by name. Value is the only editable column. Label, Value, Unit,
    ''' Icon and ValueIcon are the visible ones, and every other column, including unknown names, is
    ''' hidden. Border columns also cannot be resized. Name, Element and Index get placeholder
    ''' captions but stay hidden.
    ''' </summary>
    Private Sub SetFlexGridColumn(ByVal aStyleId As Integer, ByVal aColumn As C1.Win.C1FlexGrid.Column, _
                                  ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid)

        Dim aCellStyle As CellStyle = aColumn.StyleNew
        If aColumn Is Nothing Then
            Exit Sub
        End If

        Dim ColName As String = aColumn.Name
        Select Case ColName
            Case CColumn.Label
                aColumn.AllowEditing = False
                SetColumnHeaderCaption(aColumn, "", aGrid)
                aColumn.Visible = True

            Case CColumn.Value
                aColumn.AllowEditing = True
                SetColumnHeaderCaption(aColumn, "", aGrid)
                aColumn.Visible = True

            Case CColumn.Unit
                aColumn.AllowEditing = False
                SetColumnHeaderCaption(aColumn, "", aGrid)
                aColumn.Visible = True

            Case CColumn.Icon
                aColumn.AllowEditing = False
                SetColumnHeaderCaption(aColumn, "", aGrid)
                aColumn.Visible = True

            Case CColumn.SourceIcon
                aColumn.AllowEditing = False
                SetColumnHeaderCaption(aColumn, "", aGrid)
                aColumn.Visible = False

            Case CColumn.StateIcon
                aColumn.AllowEditing = False
                SetColumnHeaderCaption(aColumn, "", aGrid)
                aColumn.Visible = False

            Case CColumn.ValueIcon
                aColumn.AllowEditing = False
                SetColumnHeaderCaption(aColumn, "", aGrid)
                aColumn.Visible = True

            Case CColumn.ParameterIcon
                aColumn.AllowEditing = False
                SetColumnHeaderCaption(aColumn, "", aGrid)
                aColumn.Visible = False

            Case CColumn.BorderLeft, CColumn.BorderRight
                aColumn.AllowEditing = False
                aColumn.AllowResizing = False
                SetColumnHeaderCaption(aColumn, "", aGrid)
                aColumn.Visible = False

            Case CColumn.Name
                aColumn.AllowEditing = False
                SetColumnHeaderCaption(aColumn, "<ID>", aGrid)
                aColumn.Visible = False

            Case CColumn.Element
                aColumn.AllowEditing = False
                SetColumnHeaderCaption(aColumn, "<Element>", aGrid)
                aColumn.Visible = False

            Case CColumn.Index
                aColumn.AllowEditing = False
                SetColumnHeaderCaption(aColumn, "<Index>", aGrid)
                aColumn.Visible = False

            Case Else
                aColumn.AllowEditing = False
                SetColumnHeaderCaption(aColumn, "", aGrid)
                aColumn.Visible = False
        End Select
        ' StyleNew returns a style that belongs to this column, so the formatting applied next
        ' affects only this column.
        SetFlexGridCellStyle(aStyleId, ColName, aColumn.StyleNew)

    End Sub

    ''' <summary>
    ''' Rebuilds all columns from scratch by setting the count to 0 and then adding 13 named columns
    ''' in display order, left border to right border. Every later lookup goes by column name, so
    ''' this order sets only the on-screen position and the index that the width helpers map back to
    ''' names.
    ''' </summary>
    Private Sub InitFlexGridColumn(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid)

        aGrid.Cols.Count = 0

        ' Row 0 is configured just below, so at least two rows must exist before it is used.
        If aGrid.Rows.Count <= 1 Then
            InitFlexGridFixedHeaderRow(aGrid)
        End If

        ' Row - Zero - Height
        aGrid.Rows(0).AllowResizing = False
        aGrid.Rows(0).AllowEditing = False
        ' Row 0 becomes a fixed-height strip of m_GridBorderWidth that cannot be resized or
        ' edited, serving as the top border above the caption row.
        aGrid.Rows(0).Height = m_GridBorderWidth

        ' left Border
        aGrid.Cols.Add.Name = CColumn.BorderLeft

        ' Parameter-Icon
        aGrid.Cols.Add.Name = CColumn.ParameterIcon

        ' Label
        aGrid.Cols.Add.Name = CColumn.Label

        ' Source-Icon
        aGrid.Cols.Add.Name = CColumn.SourceIcon

        ' State-Icon
        aGrid.Cols.Add.Name = CColumn.StateIcon

        ' IconA
        aGrid.Cols.Add.Name = CColumn.Icon

        ' Value
        aGrid.Cols.Add.Name = CColumn.Value

        ' IconB
        aGrid.Cols.Add.Name = CColumn.ValueIcon

        ' Unit
        aGrid.Cols.Add.Name = CColumn.Unit

        ' Non-Visual-Fields
        aGrid.Cols.Add.Name = CColumn.Element
        aGrid.Cols.Add.Name = CColumn.Index
        aGrid.Cols.Add.Name = CColumn.Name

        ' right-Border
        aGrid.Cols.Add.Name = CColumn.BorderRight

        ' define columns style
        SetFlexGridColumn(0, aGrid.Cols(CColumn.BorderLeft), aGrid)
        SetFlexGridColumn(0, aGrid.Cols(CColumn.BorderRight), aGrid)
        SetFlexGridColumn(0, aGrid.Cols(CColumn.SourceIcon), aGrid)
        SetFlexGridColumn(0, aGrid.Cols(CColumn.StateIcon), aGrid)
        SetFlexGridColumn(0, aGrid.Cols(CColumn.Icon), aGrid)
        SetFlexGridColumn(0, aGrid.Cols(CColumn.ValueIcon), aGrid)
        SetFlexGridColumn(0, aGrid.Cols(CColumn.ParameterIcon), aGrid)
        SetFlexGridColumn(0, aGrid.Cols(CColumn.Unit), aGrid)
        SetFlexGridColumn(0, aGrid.Cols(CColumn.Label), aGrid)
        SetFlexGridColumn(0, aGrid.Cols(CColumn.Value), aGrid)
        SetFlexGridColumn(0, aGrid.Cols(CColumn.Name), aGrid)
        SetFlexGridColumn(0, aGrid.Cols(CColumn.Index), aGrid)
        SetFlexGridColumn(0, aGrid.Cols(CColumn.Element), aGrid)

        ' Allow merging
        aGrid.AllowMerging = AllowMergingEnum.Free
    End Sub


    ''' <summary>
    ''' Copies the named column's value into every other layout cell of the row so the cells merge
    ''' into one spanning cell. Element, Index, Name and both border columns are skipped so their
    ''' data and borders stay intact. For example, "Group" in Label fills the icon, value and unit
    ''' cells with "Group" and shows one merged cell. A Nothing value changes nothing.
    ''' </summary>
    Private Sub MergeCellToRow(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, _
                                ByVal aRow As C1.Win.C1FlexGrid.Row, _
                                ByVal aColumnName As String)

        'remark: check value of the given column exists
        If aRow.Item(aColumnName) Is Nothing Then
            Exit Sub
        End If

        aRow.AllowMerging = True
        Dim col As C1.Win.C1FlexGrid.Column
        For Each col In aGrid.Cols
            Select Case col.Name
                Case CColumn.Element, CColumn.Index, CColumn.Name, CColumn.BorderLeft, CColumn.BorderRight
                Case Else
                    ' The Equals test skips cells that already hold the value, so only differing
                    ' cells are written.
                    If col.Name <> aColumnName AndAlso Not CObj(aRow.Item(aColumnName)).Equals(aRow.Item(col.Index)) Then
                        aRow.Item(col.Index) = aRow.Item(aColumnName)
                    End If
            End Select
        Next

    End Sub


    ''' <summary>
    ''' Stores a width string in the field that belongs to the column's name. An index at or past
    ''' the column count is ignored, and so is any name not listed here.
    ''' </summary>
    Private Sub SetColumnWidthString(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aColumnIndex As Integer, ByVal aNewColumnWidth As String)

        If aColumnIndex >= aGrid.Cols.Count Then
            Exit Sub
        End If

        Dim ColName As String = aGrid.Cols(aColumnIndex).Name
        Select Case ColName
            Case CColumn.BorderLeft
                m_ColWidthBorderLeft = aNewColumnWidth
            Case CColumn.Label
                m_ColWidthLabel = aNewColumnWidth
            Case CColumn.Value
                m_ColWidthValue = aNewColumnWidth
            Case CColumn.Unit
                m_ColWidthUnit = aNewColumnWidth
            Case CColumn.Icon
                m_ColWidthIcon = aNewColumnWidth
            Case CColumn.SourceIcon
                m_ColWidthSourceIcon = aNewColumnWidth
            Case CColumn.StateIcon
                m_ColWidthStateIcon = aNewColumnWidth
            Case CColumn.ValueIcon
                m_ColWidthValueIcon = aNewColumnWidth
            Case CColumn.ParameterIcon
                m_ColWidthParameterIcon = aNewColumnWidth
            Case CColumn.Name
                m_ColWidthName = aNewColumnWidth
            Case CColumn.Index
                m_ColWidthIndex = aNewColumnWidth
            Case CColumn.Element
                m_ColWidthElement = aNewColumnWidth
            Case CColumn.BorderRight
                m_ColWidthBorderRight = aNewColumnWidth
        End Select
    End Sub

    ''' <summary>
    ''' Does the reverse of SetColumnWidthString. It returns "" for an index outside 0 to Cols.Count
    ''' - 1 and for an unlisted column name.
    ''' </summary>
    Private Function GetColumnWidthString(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aColumnIndex As Integer) As String

        Dim result As String = ""
        If aColumnIndex >= aGrid.Cols.Count Or aColumnIndex < 0 Then
            Return result
        End If

        Select Case aGrid.Cols(aColumnIndex).Name
            Case CColumn.BorderLeft
                result = m_ColWidthBorderLeft
            Case CColumn.Label
                result = m_ColWidthLabel
            Case CColumn.Value
                result = m_ColWidthValue
            Case CColumn.Unit
                result = m_ColWidthUnit
            Case CColumn.Icon
                result = m_ColWidthIcon
            Case CColumn.SourceIcon
                result = m_ColWidthSourceIcon
            Case CColumn.StateIcon
                result = m_ColWidthStateIcon
            Case CColumn.ValueIcon
                result = m_ColWidthValueIcon
            Case CColumn.ParameterIcon
                result = m_ColWidthParameterIcon
            Case CColumn.Name
                result = m_ColWidthName
            Case CColumn.Index
                result = m_ColWidthIndex
            Case CColumn.Element
                result = m_ColWidthElement
            Case CColumn.BorderRight
                result = m_ColWidthBorderRight
            Case Else
                result = ""
        End Select

        Return result
    End Function

#End Region

End Class
