Option Strict On
Option Explicit On

''' <summary>
''' The designer images of this part are not in the repository (their resource sets are empty).
''' Where the code takes images out of an image list or copies a designer image, blank images of
''' the list's size stand in for them, as many as the code indexes.
''' </summary>
Friend Module CBlankImages

    ''' <summary>
    ''' Fills the list up to aCount images with transparent images of its image size.
    ''' </summary>
    Friend Sub Supply(ByVal aImageList As System.Windows.Forms.ImageList, ByVal aCount As Integer)
        While aImageList.Images.Count < aCount
            aImageList.Images.Add(Blank(aImageList.ImageSize))
        End While
    End Sub

    ''' <summary>
    ''' A transparent image of the given size.
    ''' </summary>
    Friend Function Blank(ByVal aSize As System.Drawing.Size) As System.Drawing.Image
        Return New System.Drawing.Bitmap(aSize.Width, aSize.Height)
    End Function

End Module
