Imports C1.Win.C1FlexGrid

Partial Public Class CSimpleParametersView

    ''' <summary>
    ''' The room a cell leaves for its content: the cell rectangle without the cell border, and
    ''' without the sunken 3D frame on each side when the content is drawn inside one.
    ''' </summary>
    Private Function GetCellSize(ByVal aGrid As C1.Win.C1FlexGrid.C1FlexGrid, _
                                 ByVal aRow As Integer, _
                                 ByVal aCol As Integer, _
                                 ByVal aWith3DBorder As Boolean) As System.Drawing.Size

        Dim lCellRect As Rectangle = CUpdateBounds.GetCellRectWithoutBorder(aGrid.GetCellRect(aRow, aCol), _
                                                                           aGrid.GetCellStyleDisplay(aRow, aCol).Border)
        If aWith3DBorder Then
            lCellRect.Inflate(-SystemInformation.Border3DSize.Width, -SystemInformation.Border3DSize.Height)
        End If

        Return New System.Drawing.Size(Math.Max(lCellRect.Width, 0), Math.Max(lCellRect.Height, 0))

    End Function

End Class
