Imports System.Xml

Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Global.Tracing
Imports C1.Win.C1FlexGrid

Partial Public Class CSimpleParametersView
    Inherits System.Windows.Forms.UserControl

#Region " Members Declarations "

#End Region

#Region " Operations (Set / Get) "
    ''' <summary>
    ''' Converts a stored column width string into a number using en-US rules. A string with a
    ''' percent sign gives a fraction, so "25%" gives 0.25, while "120" gives 120 pixels.
    ''' Nothing or an empty string gives 0. Text that still fails to parse throws from
    ''' Single.Parse.
    ''' </summary>
    Private Function GetColumnWidthValue(ByVal aString As String) As Single
        Dim retValue As Single
        Dim NumberStyle As System.Globalization.NumberStyles
        NumberStyle = System.Globalization.NumberStyles.AllowLeadingWhite Or _
                        System.Globalization.NumberStyles.AllowTrailingSign Or _
                        System.Globalization.NumberStyles.AllowThousands Or _
                        System.Globalization.NumberStyles.AllowLeadingSign Or _
                        System.Globalization.NumberStyles.AllowTrailingWhite Or _
                        System.Globalization.NumberStyles.AllowExponent Or _
                        System.Globalization.NumberStyles.AllowCurrencySymbol Or _
                        System.Globalization.NumberStyles.AllowParentheses Or _
                        System.Globalization.NumberStyles.AllowDecimalPoint
        Dim ciUS As System.Globalization.CultureInfo
        ciUS = New System.Globalization.CultureInfo("en-US")

        If (aString Is Nothing) Or (aString = "") Then
            Return 0
        End If

        Dim perc As String
        Dim position As Integer
        perc = System.Globalization.NumberFormatInfo.InvariantInfo.PercentSymbol
        position = aString.IndexOf(perc)
        If position >= 0 Then
            ' Every percent sign is removed, not only the first one. The trailing white space
            ' left behind by a "40.00 %" style string is allowed by NumberStyle.
            aString = aString.Replace(perc, "")
            retValue = System.Single.Parse(aString, NumberStyle, ciUS) / 100
        Else
            retValue = System.Single.Parse(aString, NumberStyle, ciUS)
        End If
        Return retValue
    End Function

    Private Sub SetColumnsWidth(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid)
        Dim sum As Integer
        Dim columnSize As Integer
        Dim colWidthStr As String
        Dim columnPercent() As Boolean
        Dim columnWidths() As Single
        Dim totColWidthValues As Single
        Dim perc As String

        totColWidthValues = 0
        perc = System.Globalization.NumberFormatInfo.InvariantInfo.PercentSymbol
        ' ReDim takes an upper bound, so each array has Cols.Count + 1 elements and the last
        ' one is never used.
        ReDim columnPercent(aGrid.Cols.Count)
        ReDim columnWidths(aGrid.Cols.Count)

        ' SetColumnsWidth is called twice per parameter change event
        ' The first time, as the result of an event posted by synchronization from TPLCOMManaged,
        '   for every internal property change in TPLCOMManaged, a frontend message is sent to the registered GUI components,
        '   and posted by the ProcessRequests method as a synchronized event.
        ' The second time in SimpleParameterGroup.OnLayout is called as the result of the column width being set in the previous
        '   call. OnLayout event seems to by called when the row visibility is changed or to scroll up or down.

        ' That's why the columns should be sized only once:
        ' Column resizing is only permitted from wm_show event (First Layout after loaded) to ShowView
        ' Only explicit column resizing by the user can happen after ShowView

        ' Column resizing is not allowed in the early life states
        If CInt(m_State) < 2 Then
            ' This compares the underlying value of LifeState, so the declared order of its
            ' members decides which states count as early.
            Return
        End If

        'Columns resizing not allowed at all
        If m_AutoResizeGrid = AutoResizeGrid.None Then
            Return
        End If

        ' A column resizing is only permitted
        '    from the first layout AfterLoaded to ShowView state
        '    else, only from an explicitly parent change (TabPage to ...);
        '          this usually happens while the form is visible in DesignMode state,
        '          when the user is changing the tree node (selects a new device function)
        If (((m_State = LifeState.FirstLayoutAfterLoaded) And (m_AutoResizeGrid = AutoResizeGrid.OnceAfterShown)) _
                Or (m_AutoResizeGrid = AutoResizeGrid.Always) _
                Or Not (m_ParentDock = Me.Parent.Dock)) Then

            ' Save the dock image of the parent in order to see the cause of layout
            ' the next time
            m_ParentDock = Me.Parent.Dock

            ' calculate the width in pixels of all the percentual colums
            With aGrid
                ' Fill the arrays with current
                For Col As Integer = 0 To .Cols.Count - 1
                    colWidthStr = GetColumnWidthString(aGrid, Col)
                    columnPercent(Col) = (colWidthStr.IndexOf(perc) >= 0)
                    columnWidths(Col) = GetColumnWidthValue(colWidthStr)
                    ' Calculates only the visible column widths that are not percent
                    If (Not columnPercent(Col)) And (.Cols(Col).Visible = True) Then
                        ' Hidden fixed columns are not subtracted, so they leave their space
                        ' to the percent columns.
                        totColWidthValues += columnWidths(Col)
                    End If
                Next Col

                ' The space left for percent columns is the client width minus the visible
                ' fixed widths. With a width of 600 and fixed columns of 100 and 50,
                ' columnSize is 450, and a "40%" column gets CInt(450 * 0.4) = 180 pixels.
                columnSize = CInt(Me.ClientSize.Width - totColWidthValues)
                sum = 0
                ' Set actual column width in pixels accordingly
                For Col As Integer = 0 To .Cols.Count - 1
                    If Not columnPercent(Col) Then
                        .Cols(Col).Width = CInt(columnWidths(Col))
                    Else
                        ' Percent columns get a width even when hidden. CInt rounds half to
                        ' even, so the widths can be off by one pixel from the exact share.
                        .Cols(Col).Width = CInt((columnSize * columnWidths(Col)))
                    End If
                    If .Cols(Col).Visible = True Then
                        sum += .Cols(Col).Width
                    End If
                Next Col

                ' The rounding and the fixed widths can make the visible total exceed the
                ' client width. Only the visible columns are counted in sum.
                If sum > Me.ClientSize.Width Then
                    ' the last column is the label => resize it
                    Dim overSize As Integer
                    overSize = sum - Me.ClientSize.Width
                    ' The label column is shrunk only if it can absorb the whole overshoot.
                    ' Otherwise all widths stay as computed and the grid scrolls horizontally.
                    If .Cols(CColumn.Label).Width > overSize Then
                        .Cols(CColumn.Label).Width -= overSize
                    End If
                End If
            End With

            ' After this, OnceAfterShown mode resizes again only when the parent's Dock
            ' changes.
            m_State = LifeState.ColumnsResized
        End If

    End Sub

    ''' <summary>
    ''' Turns a width the user dragged, in pixels, back into the stored width string. A percent
    ''' column stays a percent column, and a fixed column stays a plain pixel count.
    ''' </summary>
    Private Sub GetResizedColumnWidth(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aColumnIndex As Integer, ByVal aNewColumnWidth As Integer)

        Dim columnRemained As Integer
        Dim newcolumnWidthStr As String
        Dim columnPercent As Boolean
        Dim totColWidthValues As Single
        Dim perc As String

        totColWidthValues = 0
        Dim ciUS As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")

        perc = System.Globalization.NumberFormatInfo.InvariantInfo.PercentSymbol

        With aGrid
            columnPercent = (GetColumnWidthString(aGrid, aColumnIndex).IndexOf(perc) >= 0)

            If columnPercent Then
                For i As Integer = 0 To .Cols.Count - 1
                    Dim colWidthStr As String
                    colWidthStr = GetColumnWidthString(aGrid, i)
                    If (colWidthStr.IndexOf(perc) < 0) And (.Cols(i).Visible = True) Then
                        totColWidthValues += GetColumnWidthValue(colWidthStr)
                    End If
                Next i
                columnRemained = CInt(Me.ClientSize.Width - totColWidthValues)
                ' VB "/" gives a Double here, so a zero remainder yields Infinity instead of
                ' throwing. For example, 180 pixels of 450 remaining gives 0.4.
                Dim newWidth As Double = CDbl(aNewColumnWidth / columnRemained)
                ' "P" writes the fraction times 100 with two decimals and a percent sign.
                ' GetColumnWidthValue strips that sign again and divides by 100, so the value
                ' round-trips.
                newcolumnWidthStr = newWidth.ToString("P", ciUS)
                SetColumnWidthString(aGrid, aColumnIndex, newcolumnWidthStr)
            Else
                ' Fixed widths are stored as plain integers, with no percent sign.
                SetColumnWidthString(aGrid, aColumnIndex, aNewColumnWidth.ToString())
            End If

        End With
    End Sub

    ' Get the node item of a row by looking in the row's index column
    Private Function GetNodeItemOfRow(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer) As IGUINodeItem
        If m_NodeItems Is Nothing Then
            Return Nothing
        End If
        ' Title rows and indexes past the last row never map to a node item.
        If (aRow < GetTitleRows(aGrid.Rows)) OrElse (aRow >= aGrid.Rows.Count) Then
            Return Nothing
        End If
        If aGrid.Item(aRow, CColumn.Element) Is Nothing Then
            Return Nothing
        End If
        ' The stored marker must be the RowType value itself, since a boxed value of another
        ' type never equals it.
        If aGrid.Item(aRow, CColumn.Element).Equals(RowType.Parameter) Then
            If aGrid.Item(aRow, CColumn.Index) Is Nothing Then
                Return Nothing
            End If
            ' Only a boxed Int32 index is accepted. Any other numeric type in the index cell
            ' yields Nothing.
            If Not aGrid.Item(aRow, CColumn.Index).GetType.Equals(GetType(System.Int32)) Then
                Return Nothing
            End If
            Dim index As Integer
            index = CInt(aGrid.Item(aRow, CColumn.Index))
            If index >= m_NodeItems.Count Then
                Return Nothing
            End If
            Return CType(m_NodeItems.Item(index), IGUINodeItem)
        Else
            Return Nothing
        End If
    End Function

    Private Function GetParameterOfRow(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer) As IGUIParameter
        Dim aNodeItem As IGUINodeItem
        aNodeItem = GetNodeItemOfRow(aGrid, aRow)
        If aNodeItem Is Nothing Then
            Return Nothing
        End If
        If Not aNodeItem.IsParameter Then
            Return Nothing
        End If
        Return aNodeItem.GetParameter
    End Function

    Private Function GetParameterOfRowOrButtonRow(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer) As IGUIParameter
        ' A button row belongs to the parameter in the row directly above it.
        If IsButtonRow(aGrid, aRow) Then
            aRow -= 1
        End If
        Return GetParameterOfRow(aGrid, aRow)
    End Function

    Private Sub UpdateBitList(ByVal aBitList As CBitListBox, ByVal aParameter As IGUIParameter, ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer, ByVal aCol As Integer)
        ' Split the value list separated by "|"
        Dim lArr As String() = Split(aParameter.ValueList, "|")
        Dim lValues As Long = 0
        Dim lStartValues As Long = 0

        ' Sets appropriated read-only flag
        aBitList.IsEditable = IsRowEditable(aGrid, aRow)

        ' Updates BitList items according to the ValueList of the parameter
        aBitList.ItemsUpdate(lArr)

        ' Mark the initial values as unchecked
        Try
            ' If the parameter value is not a whole number, lValues stays 0. All bits then
            ' show cleared and "0" is written into the cell.
            lValues = Long.Parse(aParameter.Value)
        Catch ex As Exception
            ' Do nothing
        End Try
        Try
            If aGrid.Item(aRow, aCol) IsNot Nothing Then
                lStartValues = Long.Parse(aGrid.Item(aRow, aCol).ToString())
            End If
        Catch ex As Exception
            ' Do nothing
        End Try

        ' Check&Colorize the appropriate items of clsbBitListBox according to the value of the Long
        aBitList.ValToCheckedIndices(lValues)

        ' Update the cell in grid only at the end
        aGrid.Item(aRow, aCol) = lValues.ToString

    End Sub


    ' Apply the specified image attributes to the specified image 
    Private Function DrawImageAttributes(ByVal aImage As System.Drawing.Image, ByVal aImageAttributes As System.Drawing.Imaging.ImageAttributes) As System.Drawing.Image

        ' Specify a rectangle
        Dim rc As New System.Drawing.Rectangle(0, 0, aImage.Width, aImage.Height)

        ' Copy the image into a System.Drawing.Bitmap object
        Dim bm As New System.Drawing.Bitmap(aImage)

        ' Get a Graphics object for the image
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bm)

        ' Clear the image
        g.Clear(bm.GetPixel(0, 0))

        If aImageAttributes Is Nothing Then
            ' Draw the image unaltered with no ImageAttributes.
            g.DrawImage(aImage, 0, 0)
        Else
            ' Draw the image with the ImageAttributes.
            g.DrawImage(aImage, rc, 0, 0, aImage.Width, _
            aImage.Height, System.Drawing.GraphicsUnit.Pixel, aImageAttributes)
        End If

        g.Flush()
        g.Dispose()

        ' The result is a new bitmap, separate from aImage. The caller owns it.
        Return bm
    End Function

    ''' <summary>
    ''' Maps the window background color to the control color, so a bit-list image takes on the
    ''' greyed background of a disabled control. The same ImageAttributes object is changed and
    ''' returned.
    ''' </summary>
    Private Function GetImgAttOfRemapColorTable(ByVal imgAttr As System.Drawing.Imaging.ImageAttributes) As System.Drawing.Imaging.ImageAttributes

        Dim colorMap As New System.Drawing.Imaging.ColorMap()
        colorMap.OldColor = SystemColors.Window
        colorMap.NewColor = SystemColors.Control

        Dim remapTable As System.Drawing.Imaging.ColorMap() = {colorMap}

        imgAttr.SetRemapTable(remapTable, System.Drawing.Imaging.ColorAdjustType.Bitmap)

        Return imgAttr

    End Function

    ' Disable a Cell Bit List and get new Image
    ' This function should be called when the control is disabled 
    Private Function DisableCellBitListImage(ByVal aBitListImage As System.Drawing.Image, ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer, ByVal aCol As Integer) As System.Drawing.Image
        Dim disabledCeilBitListImage As System.Drawing.Image

        ' No image in gives no image out.
        If aBitListImage Is Nothing Then
            Return Nothing
        End If

        ' Create image attributes and remap the color table

        Dim imgAttr As New System.Drawing.Imaging.ImageAttributes

        imgAttr = GetImgAttOfRemapColorTable(imgAttr)

        disabledCeilBitListImage = DrawImageAttributes(aBitListImage, imgAttr)

        imgAttr.Dispose()

        Return disabledCeilBitListImage

    End Function


    ' Sets the current bitlist image in the specified cell
    Private Function SetCellBitListImage(ByVal aBitList As CBitListBox, ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer, ByVal aCol As Integer) As System.Drawing.Image

        Dim bitListImage As System.Drawing.Image = Nothing
        Dim minWidth As Integer

        Try
            minWidth = aBitList.GetMinWidth
            ' A negative minimum width means there is nothing to draw. The cell keeps its
            ' previous image.
            If minWidth < 0 Then
                Return Nothing
            End If

            bitListImage = aBitList.DrawToImage(minWidth)
        Catch ex As Exception
            ' Drawing failures are only traced. The cell keeps its previous image and the
            ' caller gets Nothing.
            TraceException(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try

        aGrid.SetCellImage(aRow, aCol, bitListImage)
        Return bitListImage

    End Function

    ' Updates the current bitlist image in the specified cell
    Private Function UpdateCellBitList(ByVal aParameter As IGUIParameter, ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer, ByVal aCol As Integer) As System.Drawing.Image
        ' Look if the CBitListBox (CellEditor) needs painting

        ' In case of: 
        ' -------------------------------------------------
        ' BitListBox1 IsNot Nothing: 
        '  => the BitListBox is created
        ' ( IsDisposed = False ):
        '  => the BitListBox is not disposed (when the form is closed),
        '    now it could be disposed (the form is closed)
        ' -------------------------------------------------

        ' The BitListBox is a Temporary Control in the Control Collecton of Parameter group
        ' Now the CellEditor has only one BitListBox, and it is used also when is drawn in the cell

        ' Verify the same Cell (Row, Col) & CellEditor BitListBox is visible
        ' Anytime (Row, Col) of the Cell are equal to the ones of CellEditor,
        ' the CellEditor is visible also if moved at the end of the grid

        If (BitListBox1 Is Nothing OrElse
                                    BitListBox1.IsDisposed) Then

            ' Without a live editor box there is nothing to draw with, so the cell is left as
            ' it is.
            Return Nothing
        ElseIf ((aGrid.Row = aRow) And (aGrid.Col = aCol) And
                    BitListBox1.Visible) Then

            ' If the current cell is being edited, only refresh the content of CellEditor BitListBox
            ' If the (Row, Col) of the updated Cell (grid cell, Label, or the Value), are equals of CellEditor,
            ' you should only refresh the bitlistbox content
            ' the BitListBox visibility and locations are not needed
            UpdateBitList(BitListBox1, aParameter, aGrid, aRow, aCol)
            ' The edited cell shows the live editor, so no cell image is produced for it.
            Return Nothing
        Else
            ' Other cells are rendered through BitListBoxTemp, so the editor's content is not
            ' disturbed. BitListBoxTemp must exist whenever BitListBox1 does.
            UpdateBitList(BitListBoxTemp, aParameter, aGrid, aRow, aCol)
            Return SetCellBitListImage(BitListBoxTemp, aGrid, aRow, aCol)
        End If
    End Function


#Region " Operation for State / Source Cells "

    ''' <summary>
    ''' The same state image goes into both the StateIcon and the Icon column. Each cell keeps
    ''' the state value itself, so the image is replaced only when the state changes.
    ''' </summary>
    Private Sub SetStatusIconCell(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer, ByVal aParamIconState As ParameterState)
        Dim value As Object
        Dim State As Object
        Dim lStateIconCol As Integer
        Dim lIconCol As Integer

        'Draw opposite source image column if necessary
        lStateIconCol = aGrid.Cols(CColumn.StateIcon).Index
        State = aGrid(aRow, lStateIconCol)
        If Not aParamIconState.Equals(State) Then
            Dim img As System.Drawing.Image
            ' Hashtable returns Nothing for a missing key, so an unmapped state clears the
            ' image.
            img = CType(m_StatusImageList.Item(aParamIconState), System.Drawing.Image)
            aGrid.SetCellImage(aRow, lStateIconCol, img)
            aGrid.Item(aRow, lStateIconCol) = aParamIconState
        End If

        'Draw opposite value icon state column if necessary
        lIconCol = aGrid.Cols(CColumn.Icon).Index
        value = aGrid(aRow, lIconCol)
        If Not aParamIconState.Equals(value) Then
            Dim img As System.Drawing.Image
            img = CType(m_StatusImageList.Item(aParamIconState), System.Drawing.Image)
            aGrid.SetCellImage(aRow, lIconCol, img)
            aGrid.Item(aRow, lIconCol) = aParamIconState
        End If
    End Sub

    ' Sets the status icon Tooltip that shows the parameter status information with details 
    Private Sub SetStatusIconToolTip(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer, ByVal aIconToolTip As String)
        Dim aUserData As New CSimpleParametersView.GridUserData

        ' The tooltip is stored only in rows that already carry GridUserData. Other rows get
        ' none.
        If GetGridUserData(aGrid.Rows(aRow), aUserData) Then
            ' Unchanged text is not written back to the row.
            If aUserData.StatusIconToolTip = aIconToolTip Then
                Return
            End If
            aUserData.StatusIconToolTip = aIconToolTip
            aGrid.Rows(aRow).UserData = aUserData
        End If
    End Sub

    ' Gets a GUIParameter Range Prepared for Display
    Private Function GetRangeString(ByVal aParameter As IGUIParameter) As String
        Dim retVal As String
        Dim minValues As String()
        Dim maxValues As String()
        retVal = ""
        ' With no ranges the result is empty. Min values {0, 5} and max values {10, 5} give
        ' "0..10, 5". Equal bounds show one value, and a max without a min shows "..10". Both
        ' arrays need at least RangeCount elements.
        For i As Integer = 0 To aParameter.RangeCount - 1
            If i > 0 Then
                retVal &= ", "
            End If
            minValues = aParameter.RangeMinValues
            If Not minValues(i) Is Nothing Then
                retVal &= minValues(i)
            End If
            maxValues = aParameter.RangeMaxValues
            If Not maxValues(i) Is Nothing Then
                If Not minValues(i) = maxValues(i) Then
                    retVal &= ".." & maxValues(i)
                End If
            End If
        Next
        Return retVal
    End Function


    Private Function GetRangeViolationString(ByVal aParameter As IGUIParameter) As String
        Return m_LanguageTexts.ParStateRangeErr & " " & GetRangeString(aParameter)
    End Function


    Private Function FormatStatusIconToolTip(ByVal aParamStateText As String, ByVal aDetailedText As String) As String
        Dim retValue As String
        ' aDetailedText must not be Nothing. "State" with "Detail" gives the two texts on
        ' separate lines.
        If aDetailedText.Length > 0 Then
            retValue = aParamStateText & System.Environment.NewLine & aDetailedText
        Else
            retValue = aParamStateText
        End If
        Return retValue
    End Function

    Private Sub SetParameterLabel(ByVal aParameter As IGUIParameter, ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer)

        Dim aRowItem As C1.Win.C1FlexGrid.Row = aGrid.Rows(aRow)

        Dim sLabel As String


        'Label
        Select Case aParameter.Style
            ' Separator rows get an empty label.
            Case Is = ParameterStyle.SEPARATOR
                sLabel = ""
                aRowItem.Item(CColumn.Label) = sLabel
            Case Else
                sLabel = aParameter.Label

                'append the optional shortName
                Dim sShortName As String
                sShortName = aParameter.ShortName
                ' ShortName must not be Nothing. A label "Speed" with short name "SPD" shows
                ' as "Speed [SPD]".
                If sShortName.Length > 0 Then
                    sLabel = sLabel & " [" & sShortName & "]"
                End If

                aRowItem.Item(CColumn.Label) = sLabel
        End Select

    End Sub

    ' Evaluates and displays the state icon
    Private Sub SetParameterStatusIcon(ByVal aParameterState As ParameterState, ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer)
        SetStatusIconCell(aGrid, aRow, aParameterState)
    End Sub

    ' Evaluates and displays the source icon
    Private Sub SetParameterSourceIcon(ByVal aParameter As IGUIParameter, ByVal aNodeItem As IGUINodeItem, ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer, ByVal aCyclicRefreshUpdate As Boolean)

        'get source icon
        If aNodeItem Is Nothing Then
            Return
        End If
        If aParameter Is Nothing Then
            Return
        End If

        ' get source of the parameter
        Dim lGUIParameterSource As ParameterSource

        lGUIParameterSource = aParameter.Source

        ' IsReadable is passed as an Object. GetDeviceSourceImage reacts only to a boxed
        ' Boolean True.
        SetSourceIconCell(aGrid, aRow, lGUIParameterSource, aNodeItem.IsReadable(m_UserLevel), aCyclicRefreshUpdate)

    End Sub

    ' Evaluates and displays the source icon
    ' nodeitem is readable ? 
    Private Sub SetSourceIconCell(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer, ByVal aParamSource As ParameterSource, Optional ByVal aNodeItemIsReadable As Object = Nothing, Optional ByVal aCyclicRefreshUpdate As Boolean = False)

        Dim lObjSource As Object
        Dim lSourceColIdx As Integer
        Dim lValueIconIdx As Integer
        Dim lObjValueIcon As Object

        lSourceColIdx = aGrid.Cols(CColumn.SourceIcon).Index
        lObjSource = aGrid.Item(aRow, lSourceColIdx)

        Dim lCurrentSourceImage As System.Drawing.Image
        lCurrentSourceImage = aGrid.GetCellImage(aRow, lSourceColIdx)
        ' A programmed source is redrawn on every call, not only on change, because its cyclic
        ' refresh icon alternates between calls.
        If aParamSource.Equals(ParameterSource.PROGRAMMED_SOURCE) Then
            lCurrentSourceImage = GetDeviceSourceImage(aGrid, aRow, lSourceColIdx, aNodeItemIsReadable, aCyclicRefreshUpdate, lCurrentSourceImage)
            aGrid.SetCellImage(aRow, lSourceColIdx, lCurrentSourceImage)
            aGrid.Item(aRow, lSourceColIdx) = aParamSource
        Else
            ' Other sources touch the cell only when the stored source value differs.
            If Not aParamSource.Equals(lObjSource) Then
                lCurrentSourceImage = CType(m_SourceImageList.Item(aParamSource), System.Drawing.Image)
                aGrid.SetCellImage(aRow, lSourceColIdx, lCurrentSourceImage)
                aGrid.Item(aRow, lSourceColIdx) = aParamSource
            End If
        End If

        ' see the value icon if source is not computed and value icon is undef or default
        If aParamSource = ParameterSource.COMPUTED_SOURCE Then
            Return
        End If

        ' get value icon index of the parameter
        lValueIconIdx = aGrid.Cols(CColumn.Icon).Index
        lObjValueIcon = aGrid.Item(aRow, lValueIconIdx)

        ' An active state, such as changed or invalid, keeps priority in the Icon column. Only
        ' an empty or DEFAULT cell takes the source image.
        If lObjValueIcon IsNot Nothing AndAlso
                    Not lObjValueIcon.Equals(ParameterState.DEFAULT) Then

            Return
        End If

        ' Paint the icon for default value
        If Not aParamSource.Equals(lObjValueIcon) Then
            aGrid.SetCellImage(aRow, lValueIconIdx, lCurrentSourceImage)
            aGrid.Item(aRow, lValueIconIdx) = aParamSource
        End If

    End Sub

    Private Function GetDeviceSourceImage(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer, ByVal aSourceIconColIdx As Integer, ByVal aNodeItemIsReadable As Object, ByVal aCyclicRefreshUpdate As Boolean, ByVal aCurrentCellImage As System.Drawing.Image) As System.Drawing.Image

        Dim lCurrentSourceImage As System.Drawing.Image

        If m_CyclicRefreshActive AndAlso m_DisplayCyclicRefreshIcon AndAlso
                    aNodeItemIsReadable IsNot Nothing AndAlso
                    GetType(System.Boolean).Equals(aNodeItemIsReadable.GetType) AndAlso
                    CBool(aNodeItemIsReadable) Then

            ' Between cyclic updates the current image is kept, so the icon does not alternate
            ' on unrelated refreshes.
            If Not aCyclicRefreshUpdate Then
                Return aCurrentCellImage
            End If

            ' put a rotated cyclic refresh symbol as source icon in the cell
            lCurrentSourceImage = New System.Drawing.Bitmap(CType(m_StatusImageList.Item(ParameterState.CHANGED_IN_CYCLIC_READING), System.Drawing.Image))

            Dim lObjRotated As Object
            lObjRotated = aGrid.GetUserData(aRow, aSourceIconColIdx)

            ' The image above is a copy, so rotating it leaves the shared list image
            ' untouched. The user data toggles between "Rotate" and Nothing, so successive
            ' cyclic updates alternate between 0 and 90 degrees.
            If lObjRotated Is Nothing Then
                aGrid.SetUserData(aRow, aSourceIconColIdx, "Rotate")
                lCurrentSourceImage.RotateFlip(RotateFlipType.Rotate90FlipNone)
            Else
                aGrid.SetUserData(aRow, aSourceIconColIdx, Nothing)
            End If
        Else
            ' put a "data filled" symbol as source icon in the cell
            lCurrentSourceImage = CType(m_SourceImageList.Item(ParameterSource.PROGRAMMED_SOURCE), System.Drawing.Image)
        End If

        Return lCurrentSourceImage

    End Function


    ''' <summary>
    ''' The cell value holds the icon index as a string. An index equal to the current one does
    ''' nothing.
    ''' </summary>
    Private Sub SetIconCell(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer, ByVal columnName As String, ByVal aIconIndex As Integer)
        Dim col As Integer
        Dim value As String
        Dim image As System.Drawing.Icon

        col = aGrid.Cols(columnName).Index

        value = aIconIndex.ToString

        If Not value.Equals(aGrid.Item(aRow, col)) Then
            ' An index of -1 clears the icon.
            If aIconIndex = -1 Then
                aGrid.SetCellImage(aRow, col, Nothing)
                aGrid.Item(aRow, col) = value
                Return
            End If
            ' m_ValueImageList is keyed by the index string, not by the integer.
            If Not m_ValueImageList.ContainsKey(value) Then
                TraceLine("Could not get value icon with index = " & value, System.Reflection.MethodBase.GetCurrentMethod, ITracer.RTSeverity.Warning)
                ' The cell value is left unchanged, so the next call tries again.
                Return
            End If
            If CType(m_ValueImageList.Item(value), Object).GetType.Equals(GetType(System.Drawing.Icon)) = False Then
                TraceLine("Could not get value icon of type  = System.Drawing.Icon", System.Reflection.MethodBase.GetCurrentMethod, ITracer.RTSeverity.Warning)
                Return
            End If
            image = CType(m_ValueImageList.Item(value), System.Drawing.Icon)
            ' ToBitmap creates a new bitmap on each change of icon.
            aGrid.SetCellImage(aRow, col, image.ToBitmap)
            aGrid.Item(aRow, col) = value


        End If
    End Sub

    Private Sub SetParameterValueIcon(ByVal aParameter As IGUIParameter, ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer)
        Dim iconIndex As Integer

        If aParameter Is Nothing Then
            Return
        End If
        iconIndex = aParameter.ValueIconIndex

        ' Indexes below -1 leave the cell as it is, while -1 clears it.
        If iconIndex < -1 Then
            Return
        End If

        ' Push-button rows never show a value icon.
        If aParameter.Style <> ParameterStyle.PB_BUTTON Then
            SetIconCell(aGrid, aRow, CColumn.ValueIcon, iconIndex)
        End If


    End Sub


    Private Sub SetParameterIcon(ByVal aParameter As IGUIParameter, ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer)
        Dim iconIndex As Integer

        If aParameter Is Nothing Then
            Return
        End If
        iconIndex = aParameter.ParameterIconIndex

        If iconIndex < -1 Then
            Return
        End If

        If aParameter.Style <> ParameterStyle.PB_BUTTON Then
            SetIconCell(aGrid, aRow, CColumn.ParameterIcon, iconIndex)
        End If
    End Sub


    Private Sub SetParameterStatusIconToolTip(ByVal aParameter As IGUIParameter, ByVal aParameterState As ParameterState, _
                                              ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, ByVal aRow As Integer)

        Dim iconToolTip As String = String.Empty
        ' Any state not listed keeps the empty tooltip. An empty text is still stored, which
        ' clears an earlier tooltip.
        Select Case aParameterState
            Case ParameterState.DEFAULT
                iconToolTip = ""
            Case ParameterState.CHANGED_MANUALLY
                iconToolTip = m_LanguageTexts.ParStateChanged
            Case ParameterState.INVALID_VALUE

                iconToolTip = m_LanguageTexts.ParStateInvalidErr
                ' Only the first matching cause is reported, in this order: command,
                ' communication, device, range, then any remaining error text.
                If aParameter.IsCommandError Then
                    iconToolTip = m_LanguageTexts.ParStateConfValidationErr
                    iconToolTip = FormatStatusIconToolTip(iconToolTip, aParameter.StateErrorText)
                ElseIf aParameter.IsCommunicationError Then
                    iconToolTip = m_LanguageTexts.ParStateComErr
                    iconToolTip = FormatStatusIconToolTip(iconToolTip, aParameter.StateErrorText)
                ElseIf aParameter.IsDeviceError Then
                    iconToolTip = m_LanguageTexts.ParStateDeviceErr
                    If aParameter.StateErrorText.Length > 0 Then
                        iconToolTip = FormatStatusIconToolTip(iconToolTip, aParameter.StateErrorText)
                    Else
                        iconToolTip = FormatStatusIconToolTip(iconToolTip, m_LanguageTexts.ParStateDevAnyErr)
                    End If
                ElseIf aParameter.IsOutOfRange Then
                    ' For radio buttons, out of range means an invalid selection, not a
                    ' numeric range.
                    If aParameter.Style = ParameterStyle.RADIOBUTTON Then
                        iconToolTip = FormatStatusIconToolTip(iconToolTip, m_LanguageTexts.ParStateInvSelectErr)
                    Else
                        iconToolTip = FormatStatusIconToolTip(iconToolTip, GetRangeViolationString(aParameter))
                    End If
                ElseIf aParameter.StateErrorText.Length > 0 Then
                    iconToolTip = FormatStatusIconToolTip(iconToolTip, aParameter.StateErrorText)
                End If

            Case ParameterState.INSECURE
                iconToolTip = m_LanguageTexts.ParStateInsecure
            Case ParameterState.CHANGED_IN_CYCLIC_READING
                iconToolTip = ""
        End Select

        SetStatusIconToolTip(aGrid, aRow, iconToolTip)

    End Sub

    ''' <summary>
    ''' XmlConvert writes NaN and the infinities as "NaN", "INF" and "-INF". These are counted
    ''' as numeric so they align like numbers. Everything else goes to Information.IsNumeric,
    ''' which uses the current culture.
    ''' </summary>
    Private Function IsNumeric(ByVal aValue As String) As Boolean
        If (aValue = XmlConvert.ToString(System.Single.NaN)) _
                    Or (aValue = XmlConvert.ToString(System.Single.PositiveInfinity)) _
                    Or (aValue = XmlConvert.ToString(System.Single.NegativeInfinity)) Then
            Return True
        End If
        Return Information.IsNumeric(aValue)
    End Function

    Private Sub SetTextAlignByValue(ByVal aCellStyle As C1.Win.C1FlexGrid.CellStyle, ByVal aValue As String)
        If IsNumeric(aValue) Then
            aCellStyle.TextAlign = TextAlignEnum.RightCenter
        Else
            aCellStyle.TextAlign = TextAlignEnum.LeftCenter
        End If
    End Sub

#End Region

#End Region

End Class
