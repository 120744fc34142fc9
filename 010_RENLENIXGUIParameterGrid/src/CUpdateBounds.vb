Imports C1.Win.C1FlexGrid

Public Class CUpdateBounds

    Private m_InitializeRect As Rectangle
    Private m_FirstUpdateBounds As Boolean
    Private m_TitleBottom As Integer

    Private Function GetTitleBottom(ByVal fg As C1FlexGrid) As Integer
        ' The row index is Fixed + Frozen - 1, so Fixed = 1 and Frozen = 2
        ' give row 2. Without fixed and frozen rows the title bottom is 0.
        Dim nRowTitle As Integer = fg.Rows.Fixed - 1
        Dim nRowFrozen As Integer = fg.Rows.Frozen
        If nRowTitle + nRowFrozen < 0 Then
            Return 0
        End If
        Return fg.Rows(nRowTitle + nRowFrozen).Bottom
    End Function
    Public Sub InitializeBounds()
        m_FirstUpdateBounds = True
    End Sub

    ''' <summary>
    ''' Muss so programmiert sein, dass diese Methode aufgerufen wird
    ''' </summary>
    ''' <param name="aReduceHeightAtTop">Wenn True, Höhe der Control wird reduziert, sonst Höhe bleibt gleich und
    ''' Control unsichtbar gemacht</param>
    Public Function GetUpdateBounds(ByVal fg As C1FlexGrid, ByVal rc As Rectangle, Optional ByVal aReduceHeightAtTop As Boolean = False) As Rectangle
        Dim l_UpdateBounds As New Rectangle()
        If m_FirstUpdateBounds Then
            m_FirstUpdateBounds = False
            ' The title bottom is read once per edit, and later calls reuse it.
            m_TitleBottom = Me.GetTitleBottom(fg)

            Dim l_Style As CellStyle = fg.GetCellStyle(fg.Row, fg.Col)
            ' The size comes from the column width and row height minus the border, not from
            ' rc. It is kept for every later call until InitializeBounds runs.
            m_InitializeRect.Width = fg.Cols(fg.Col).Width
            m_InitializeRect.Height = fg.Rows(fg.Row).Height
            m_InitializeRect = CUpdateBounds.GetCellRectWithoutBorder(m_InitializeRect, l_Style.Border)
            ' Stores the position without scrolling so that later calls follow the scroll.
            ' With rc.Y = 100 and ScrollPosition.Y = -20, 120 is stored. At ScrollPosition.Y =
            ' -60 the editor then goes to Y = 60.
            m_InitializeRect.X = rc.X - fg.ScrollPosition.X
            m_InitializeRect.Y = rc.Y - fg.ScrollPosition.Y
            l_UpdateBounds.X = rc.X
            l_UpdateBounds.Y = rc.Y
            l_UpdateBounds.Height = m_InitializeRect.Height
        Else
            l_UpdateBounds.X = m_InitializeRect.X + fg.ScrollPosition.X
            l_UpdateBounds.Y = m_InitializeRect.Y + fg.ScrollPosition.Y
            l_UpdateBounds.Height = m_InitializeRect.Height
            If l_UpdateBounds.Y < m_TitleBottom Then
                If Not aReduceHeightAtTop Then
                    ' Moves the editor completely above the grid's client area instead of
                    ' drawing it over the title rows.
                    l_UpdateBounds.Y = -m_InitializeRect.Height
                Else

                    ' Cuts off the part that reaches above the title bottom. Height 20, Y = 30
                    ' and title bottom 40 give height 10.
                    l_UpdateBounds.Height = m_InitializeRect.Height + l_UpdateBounds.Y - m_TitleBottom
                    l_UpdateBounds.Y = rc.Y
                End If

            End If
        End If
        l_UpdateBounds.Width = m_InitializeRect.Width
        Return l_UpdateBounds
    End Function

    ''' <summary>
    ''' Liefert bei einem unpaddedclientrect in Abhängigkeit von CellBorderDirection das Rechteck ohne Rand zurück
    ''' </summary>
    ''' <param name="aCellRect"> Zelle</param>
    ''' <param name="aCellBorder">Rand</param>
    ''' <returns>Rechteck ohne Rand</returns>
    Public Shared Function GetCellRectWithoutBorder(ByVal aCellRect As Rectangle, ByVal aCellBorder As CellBorder) As Rectangle
        Dim l_CellRect As Rectangle = New Rectangle(aCellRect.Location, aCellRect.Size)

        ' Only Both trims width and height. Horizontal trims only the height, and every other
        ' direction trims only the width. Width 100 with border width 1 gives 99.
        Select Case aCellBorder.Direction
            Case BorderDirEnum.Both
                l_CellRect.Width = l_CellRect.Width - aCellBorder.Width
                l_CellRect.Height = l_CellRect.Height - aCellBorder.Width

            Case BorderDirEnum.Horizontal
                l_CellRect.Height = l_CellRect.Height - aCellBorder.Width

            Case Else
                l_CellRect.Width = l_CellRect.Width - aCellBorder.Width

        End Select

        Return l_CellRect
    End Function

End Class
