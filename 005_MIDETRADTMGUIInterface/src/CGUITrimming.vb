' Paints a Label's text itself when it does not fit, clipped with an ellipsis, and sets a tooltip
' that carries the full text. ShowLabelStringTrimming builds a StringFormat from the label's
' alignment, measures the text unwrapped, and passes both to ShowLabelStringTrimmingIntern. That
' method lets ShowStringTrimming paint into the PaintEventArgs graphics and then sets the tooltip
' from the result. The public ReqiuredMeasuredSize overloads let a caller measure once and pass
' the size to the second ShowLabelStringTrimming overload.
Imports System.Drawing
Imports System.Windows.Forms

Public Class CGUITrimming

    ''' <summary>
    ''' Measuring from a point origin gives no layout width, so the result is the full single-line
    ''' width of the text. That width is later compared with the box to decide whether the text
    ''' overflows.
    ''' </summary>
    Private Shared Function ReqiuredMeasuredSize(ByVal aGraphics As Graphics, ByVal aText As String, _
                                         ByVal aTextFont As Font, ByVal aTextRect As Rectangle, _
                                         ByVal aTextFormat As StringFormat) As SizeF

        Dim nTextPosition As PointF = New PointF(aTextRect.X, aTextRect.Y)

        ReqiuredMeasuredSize = aGraphics.MeasureString(aText, aTextFont, nTextPosition, aTextFormat)

    End Function

    ''' <summary>
    ''' The function's own name serves as a local flag meaning "an image was laid out"; the value
    ''' actually returned is bDrawWithEllipsis. The caller's StringFormat is disposed here, so it
    ''' must not be reused after the call.
    ''' </summary>
    Private Shared Function ShowStringTrimming(ByVal e As PaintEventArgs, ByVal aText As String, _
                                         ByVal aTextFont As Font, ByVal aTextForeColor As Color, ByVal aTextBackColor As Color, _
                                         ByVal aTextRect As Rectangle, _
                                         ByVal aTextFormat As StringFormat, ByVal aTextMeasuredSize As SizeF, _
                                         ByVal aImage As Image, _
                                         Optional ByVal aImageAlignment As ContentAlignment = ContentAlignment.MiddleLeft) As Boolean

        Dim bDrawWithEllipsis As Boolean

        Dim nBrush As SolidBrush = New SolidBrush(aTextForeColor)

        Dim nTextPosition As PointF = New PointF(aTextRect.X, aTextRect.Y)
        Dim nTextBoxSize As SizeF = New SizeF(aTextRect.Width, aTextRect.Height)
        Dim nTextRect As RectangleF = New RectangleF(nTextPosition, nTextBoxSize)

        Dim nImagePosition As PointF = New PointF(0, 0)

        ' The image is laid out only when the rectangle is wider than the image. Otherwise it is
        ' ignored and the text keeps the full width.
        If Not aImage Is Nothing Then
            If aTextRect.Width > aImage.Width Then

                Dim nImageSize As SizeF = New SizeF(aImage.Width, aImage.Height)

                ' Example: a rectangle 100 wide with an image 16 wide leaves a text box 84 wide.
                nTextBoxSize.Width -= nImageSize.Width

                ' Centers the image vertically: a height of 20 with an image 16 high gives Y = 2.
                nImagePosition.Y = (nTextBoxSize.Height - nImageSize.Height) / 2

                ' MiddleRight puts the image at X = 84, after the text. Every other alignment
                ' leaves the image at X = 0 and shifts the text right by the image width.
                If aImageAlignment = ContentAlignment.MiddleRight Then
                    nImagePosition.X = nTextBoxSize.Width
                Else
                    nTextPosition = New PointF(nTextRect.X + nImageSize.Width, aTextRect.Y)
                End If

                nTextRect = New RectangleF(nTextPosition, nTextBoxSize)

                ShowStringTrimming = True

            End If
        End If

        ' Paints only on overflow or when an image is present; otherwise e.Graphics is left
        ' untouched. Clear wipes the whole surface with the back color before the text is redrawn.
        If aTextMeasuredSize.Width > nTextBoxSize.Width Or ShowStringTrimming Then
            e.Graphics.Clear(aTextBackColor)
            e.Graphics.DrawString(aText, aTextFont, nBrush, nTextRect, aTextFormat)

            If ShowStringTrimming Then
                e.Graphics.DrawImage(aImage, nImagePosition)
            End If

            ' With an image but no overflow, the result is False, so no full-text tooltip is
            ' added.
            bDrawWithEllipsis = (aTextMeasuredSize.Width > nTextBoxSize.Width)
        End If

        nBrush.Dispose()
        nBrush = Nothing

        ' Setting the parameter to Nothing only clears the local ByVal copy; Dispose is what
        ' affects the caller's object.
        aTextFormat.Dispose()
        aTextFormat = Nothing

        Return bDrawWithEllipsis

    End Function

    ''' <summary>
    ''' On overflow, the tooltip is the full label text, followed on a new line by aToolTipText when
    ''' that is not blank. Otherwise the tooltip is aToolTipText alone. aToolTipText must not be
    ''' Nothing, because Trim is called on it.
    ''' </summary>
    Private Shared Sub ShowLabelStringTrimmingIntern(ByVal e As PaintEventArgs, ByVal aLabel As Label, _
                                                     ByVal aLabelStringFormat As StringFormat, _
                                                     ByVal aRequiredTextSize As SizeF, _
                                                     ByVal aToolTip As ToolTip, ByVal aToolTipText As String)

        'Try to draw text with trimming
        Dim bDrawWithEllipsis As Boolean = ShowStringTrimming(e, aLabel.Text, aLabel.Font, aLabel.ForeColor, aLabel.BackColor, aLabel.ClientRectangle, _
                                                              aLabelStringFormat, aRequiredTextSize, _
                                                              aLabel.Image, aLabel.ImageAlign)

        If bDrawWithEllipsis Then
            Dim nText As String = aLabel.Text
            'Draw text ... width ellipsis: Created tooltip text
            If Not aToolTipText.Trim.Equals(String.Empty) Then
                nText = nText & System.Environment.NewLine & aToolTipText
            End If
            aToolTip.SetToolTip(aLabel, nText)
        Else
            aToolTip.SetToolTip(aLabel, aToolTipText)
        End If

    End Sub

    ''' <summary>
    ''' Adjusts and returns the same StringFormat it receives. Middle alignments center vertically,
    ''' while Top and Bottom alignments keep the format's existing LineAlignment. EllipsisCharacter
    ''' together with NoWrap makes DrawString cut the single line with an ellipsis at the box edge.
    ''' </summary>
    Private Shared Function GetStringFormatAlignment(ByVal aLabel As Label, ByVal aStringFormat As StringFormat) As StringFormat
        'Convert ContentAlignment to StringFormat alignment
        Dim nStringFormat As StringFormat = aStringFormat

        Select Case aLabel.TextAlign
            Case ContentAlignment.MiddleCenter, ContentAlignment.MiddleLeft, ContentAlignment.MiddleRight
                nStringFormat.LineAlignment = StringAlignment.Center

        End Select

        Select Case aLabel.TextAlign
            Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
                nStringFormat.Alignment = StringAlignment.Near

            Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
                nStringFormat.Alignment = StringAlignment.Center

            Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
                nStringFormat.Alignment = StringAlignment.Far

        End Select

        nStringFormat.Trimming = StringTrimming.EllipsisCharacter
        nStringFormat.FormatFlags = StringFormatFlags.NoWrap

        Return nStringFormat

    End Function

    ''' <summary>
    ''' A TextBox has only horizontal alignment, so its vertical alignment is always centered.
    ''' </summary>
    Private Shared Function GetStringFormatAlignment(ByVal aText As TextBox, ByVal aStringFormat As StringFormat) As StringFormat
        'Convert ContentAlignment to StringFormat alignment
        Dim nStringFormat As StringFormat = aStringFormat

        nStringFormat.LineAlignment = StringAlignment.Center

        Select Case aText.TextAlign
            Case HorizontalAlignment.Left
                nStringFormat.Alignment = StringAlignment.Near

            Case HorizontalAlignment.Center
                nStringFormat.Alignment = StringAlignment.Center

            Case HorizontalAlignment.Right
                nStringFormat.Alignment = StringAlignment.Far

        End Select

        nStringFormat.Trimming = StringTrimming.EllipsisCharacter
        nStringFormat.FormatFlags = StringFormatFlags.NoWrap

        Return nStringFormat

    End Function

    ''' <summary>
    ''' The temporary format is disposed here after measuring, because it does not pass through
    ''' ShowStringTrimming.
    ''' </summary>
    Public Shared Function ReqiuredMeasuredSize(ByVal aGraphics As Graphics, ByVal aLabel As Label) As SizeF

        Dim nLabelStringFormat As StringFormat = GetStringFormatAlignment(aLabel, New StringFormat())

        ReqiuredMeasuredSize = ReqiuredMeasuredSize(aGraphics, aLabel.Text, aLabel.Font, aLabel.ClientRectangle, nLabelStringFormat)
        nLabelStringFormat.Dispose()

    End Function

    Public Shared Function ReqiuredMeasuredSize(ByVal aGraphics As Graphics, ByVal aText As TextBox) As SizeF

        Dim nTextBoxStringFormat As StringFormat = GetStringFormatAlignment(aText, New StringFormat())

        ReqiuredMeasuredSize = ReqiuredMeasuredSize(aGraphics, aText.Text, aText.Font, aText.ClientRectangle, nTextBoxStringFormat)
        nTextBoxStringFormat.Dispose()

    End Function

    Public Shared Sub ShowLabelStringTrimming(ByVal e As PaintEventArgs, ByVal aLabel As Label, _
                                              ByVal aToolTip As ToolTip, _
                                              ByVal aToolTipText As String)

        ' This format is disposed inside ShowStringTrimming, not here.
        Dim nLabelStringFormat As StringFormat = GetStringFormatAlignment(aLabel, New StringFormat())

        'Get measured size of text (this size needs to be computed every time to check if trimming is necessary
        Dim nRequiredTextSize As SizeF = ReqiuredMeasuredSize(e.Graphics, aLabel.Text, aLabel.Font, _
                                                              aLabel.ClientRectangle, nLabelStringFormat)

        ShowLabelStringTrimmingIntern(e, aLabel, nLabelStringFormat, nRequiredTextSize, aToolTip, aToolTipText)

    End Sub

    ''' <summary>
    ''' The given size must match the label's current text and font, because the overflow decision
    ''' rests on it.
    ''' </summary>
    Public Shared Sub ShowLabelStringTrimming(ByVal e As PaintEventArgs, ByVal aLabel As Label, _
                                        ByVal aRequiredTextSize As SizeF, _
                                        ByVal aToolTip As ToolTip, _
                                        ByVal aToolTipText As String)

        Dim nLabelStringFormat As StringFormat = GetStringFormatAlignment(aLabel, New StringFormat())

        ShowLabelStringTrimmingIntern(e, aLabel, nLabelStringFormat, aRequiredTextSize, aToolTip, aToolTipText)

    End Sub

End Class
