Imports System.Collections
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports MIDETRA.DTM.GUI.Interface
Imports Xunit

''' <summary>
''' xUnit tests of the GUI interface helpers: message texts, colour and font parsing from
''' configuration strings, icon table copying, and the tooltip set by label trimming.
''' </summary>
Public Class GUIInterfaceTests

    <Fact>
    Public Sub MessagesFormatTableAndKeyForBothCasesAndFollowLanguageText()
        ' Every call site passes the table as {0} and the key as {1}.
        Assert.Equal("Warning key not supported in XML Configuration (DTMCommon): table=Params, key=Width", _
                     String.Format(CGUIMessages.Item(CGUIMessages.Keys.TableHasNoColumn), "Params", "Width"))
        Assert.Equal("Error evaluating entry of XML Configuration (DTMCommon): table=GUITable, key=Font", _
                     String.Format(CGUIMessages.Item(CGUIMessages.Keys.InvalidConfigInTable), "GUITable", "Font"))

        ' A language text replaces the message for every key of that case.
        Dim sOld As String = CGUIMessages.Item(CGUIMessages.Keys.ErrEvaluateEntry)
        ' The Finally restores the old text, so later tests see the default message even when an
        ' assertion here fails.
        Try
            ' The text is set through ErrEvaluateEntry but read back through UnknownConfiguration,
            ' so this passes only if both keys resolve to the same message entry.
            CGUIMessages.SetLanguageText(CGUIMessages.Keys.ErrEvaluateEntry, "Fehler: Tabelle={0}, Schlüssel={1}")
            Assert.Equal("Fehler: Tabelle=CFG, Schlüssel=Line1", _
                         String.Format(CGUIMessages.Item(CGUIMessages.Keys.UnknownConfiguration), "CFG", "Line1"))
        Finally
            CGUIMessages.SetLanguageText(CGUIMessages.Keys.ErrEvaluateEntry, sOld)
        End Try
    End Sub

    <Fact>
    Public Sub ColorFromConfigurationReadsNamesHtmlAndComponents()
        Assert.Equal(Color.Red.ToArgb(), CGUIHelpers.ColorFromConfiguration(" Red ").ToArgb())
        ' Worked example: "#0080FF" splits into red 0x00=0, green 0x80=128 and blue 0xFF=255.
        Assert.Equal(Color.FromArgb(0, 128, 255).ToArgb(), CGUIHelpers.ColorFromConfiguration("#0080FF").ToArgb())
        ' Parts may mix hex with a 0x prefix and decimal: 0xFF=255, 0 and 0x10=16 give red, green
        ' and blue.
        Assert.Equal(Color.FromArgb(255, 0, 16).ToArgb(), CGUIHelpers.ColorFromConfiguration("0xFF,0,0x10").ToArgb())
        ' With four parts the first is alpha, so this is half-transparent red (alpha 128, red
        ' 255).
        Assert.Equal(Color.FromArgb(128, 255, 0, 0).ToArgb(), CGUIHelpers.ColorFromConfiguration("128,255,0,0").ToArgb())
        ' A part outside 0 to 255, or two or five parts, give no colour.
        Assert.True(CGUIHelpers.ColorFromConfiguration("256,0,0").IsEmpty)
        Assert.True(CGUIHelpers.ColorFromConfiguration("1,2").IsEmpty)
        Assert.True(CGUIHelpers.ColorFromConfiguration("1,2,3,4,5").IsEmpty)
    End Sub

    <Fact>
    Public Sub FontFromConfigurationNeedsNameAndNumericSize()
        Dim oFont As Font = CGUIHelpers.FontFromConfiguration("Arial,9")
        Assert.Equal(9.0F, oFont.SizeInPoints)
        ' A third part or a non-numeric size gives Nothing instead of an exception.
        Assert.Null(CGUIHelpers.FontFromConfiguration("Arial,8,25"))
        Assert.Null(CGUIHelpers.FontFromConfiguration("Arial,big"))
    End Sub

    <Fact>
    Public Sub CopyHashTableLoadsIconsAndClearsTheOldTable()
        ' A fresh GUID name in the temp folder keeps repeated or parallel runs from sharing one
        ' icon file.
        Dim sIcon As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".ico")
        Using oBitmap As New Bitmap(16, 16)
            ' GetHicon turns the blank bitmap into an icon handle, so a real .ico file exists for
            ' CopyHashTable to load.
            Using oIcon As Icon = Icon.FromHandle(oBitmap.GetHicon())
                Using oStream As New FileStream(sIcon, FileMode.Create)
                    oIcon.Save(oStream)
                End Using
            End Using
        End Using
        Dim oSource As New Hashtable
        oSource.Add("ok", sIcon)
        ' This path does not exist, and the asserts show it maps to Nothing while the copy still
        ' completes.
        oSource.Add("missing", Path.Combine(Path.GetTempPath(), "no-such-icon.ico"))
        Dim oOld As New Hashtable
        oOld.Add("stale", Nothing)
        ' oTarget starts as the same table as oOld. One table cannot hold both 0 and 2 entries, so
        ' the asserts show the helper empties the old table and points oTarget at a new one.
        Dim oTarget As Hashtable = oOld

        CGUIHelpers.CopyHashTable(oSource, oTarget)

        Assert.Equal(0, oOld.Count)
        Assert.Equal(2, oTarget.Count)
        ' A loaded entry holds an Icon object, not the file path.
        Assert.IsType(Of Icon)(oTarget("ok"))
        Assert.Null(oTarget("missing"))
    End Sub

    <Fact>
    Public Sub LabelTrimmingPutsFullTextIntoTooltipOnlyWhenCut()
        Using oBitmap As New Bitmap(200, 40), oGraphics As Graphics = Graphics.FromImage(oBitmap), _
              oLabel As New Label(), oToolTip As New ToolTip()
            oLabel.Font = New Font(FontFamily.GenericSansSerif, 9.0F)
            oLabel.Size = New Size(40, 20)
            oLabel.Text = "A label text far wider than forty pixels"
            ' The paint arguments draw on an offscreen bitmap, so the text can be measured without
            ' showing the label on a form.
            Dim e As New PaintEventArgs(oGraphics, oLabel.ClientRectangle)

            CGUITrimming.ShowLabelStringTrimming(e, oLabel, oToolTip, "Help")
            ' At 40 pixels the text is cut, so the tooltip holds the full text, a line break and
            ' then the extra text.
            Assert.Equal(oLabel.Text & Environment.NewLine & "Help", oToolTip.GetToolTip(oLabel))

            ' A blank extra text leaves the full label text alone in the tooltip.
            CGUITrimming.ShowLabelStringTrimming(e, oLabel, oToolTip, " ")
            Assert.Equal(oLabel.Text, oToolTip.GetToolTip(oLabel))

            oLabel.Size = New Size(200, 20)
            oLabel.Text = "Short"
            CGUITrimming.ShowLabelStringTrimming(e, oLabel, oToolTip, "Help")
            ' When the text fits, only the extra text remains in the tooltip.
            Assert.Equal("Help", oToolTip.GetToolTip(oLabel))
        End Using
    End Sub

End Class
