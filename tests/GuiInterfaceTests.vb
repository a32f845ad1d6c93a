Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Checks the static GUI helpers, the message texts, label trimming and the image components
''' against fixed inputs. One test rewrites a CGUIMessages text and puts it back, and others show
''' forms, so the assembly-wide setting above runs the tests one after another and no test sees that
''' shared state midway.
''' </summary>
Public Class GuiInterfaceTests

    <Fact>
    Public Sub ColorFromConfiguration_ParsesNamesHtmlAndParts()
        ' Spaces around a colour name are trimmed, so " Red " still gives Color.Red.
        Assert.Equal(Color.Red, CGUIHelpers.ColorFromConfiguration(" Red "))
        Assert.Equal(Color.FromArgb(255, 0, 128), CGUIHelpers.ColorFromConfiguration("#FF0080"))
        ' Parts may be written in hex with a 0x prefix, and three parts give an opaque colour:
        ' 0xFF is 255, 0x10 is 16 and 0 is 0.
        Assert.Equal(Color.FromArgb(255, 16, 0), CGUIHelpers.ColorFromConfiguration("0xFF,0x10,0"))
        ' With four parts the first is read as alpha, so 128,255,0,0 is half-transparent red.
        Assert.Equal(Color.FromArgb(128, 255, 0, 0), CGUIHelpers.ColorFromConfiguration("128,255,0,0"))
        ' A part that is not a number counts as 0, so "x,5,6" gives (0,5,6). A part above 255
        ' instead makes the whole text fail, as the next loop shows.
        Assert.Equal(Color.FromArgb(0, 5, 6), CGUIHelpers.ColorFromConfiguration("x,5,6"))
        ' Each of these gives Color.Empty: too few or too many parts, a part over 255, a bad hex
        ' digit and an unknown name. The input is passed as the assertion message, so a failure
        ' names the text that broke it.
        For Each lBad As String In New String() {"1,2", "1,2,3,4,5", "1,256,3", "#GG0000", "NoSuchColour"}
            Assert.True(CGUIHelpers.ColorFromConfiguration(lBad).IsEmpty, lBad)
        Next
    End Sub

    <Fact>
    Public Sub FontFromConfiguration_ParsesOrGivesNothing()
        Dim lFont As Font = CGUIHelpers.FontFromConfiguration("Arial, 9pt")
        Assert.Equal(9.0F, lFont.SizeInPoints)
        ' A size that cannot be parsed gives Nothing rather than an exception.
        Assert.Null(CGUIHelpers.FontFromConfiguration("Arial, nine"))
    End Sub

    <Fact>
    Public Sub ConfiguredIconsAndImages_LoadFromFilesOrGiveNothing()
        ' A fresh folder named by a GUID in "N" format keeps runs apart. It is deleted with all
        ' its content at the end of the test.
        Dim lDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(lDir)
        Dim lFile As String = Path.Combine(lDir, "a.ico")
        Using lStream As New FileStream(lFile, FileMode.Create)
            ' A real .ico file is written from a blank 16x16 bitmap, so the path loaders below
            ' have a file to read.
            CGUIHelpers.ConvertToIcon(New Bitmap(16, 16)).Save(lStream)
        End Using

        ' A relative path is joined to the base folder and normalised, so lDir/sub/../a.ico turns
        ' into the file written above.
        Assert.Equal(lFile, CGUIHelpers.GetAbsolutePath(Path.Combine("sub", "..", "a.ico"), lDir))
        Assert.Equal("/abs/x.ico", CGUIHelpers.GetAbsolutePath("/abs/x.ico", lDir))
        ' A missing base folder or a missing path gives String.Empty rather than a path.
        Assert.Equal(String.Empty, CGUIHelpers.GetAbsolutePath("a.ico", Nothing))
        Assert.Equal(String.Empty, CGUIHelpers.GetAbsolutePath(Nothing, lDir))

        ' All three path loaders keep the 16x16 size of the written file.
        Assert.Equal(New Size(16, 16), CGUIHelpers.GetIconByPath(lFile).Size)
        Assert.Equal(New Size(16, 16), CGUIHelpers.GetSizedIconByPath(lFile).Size)
        Assert.Equal(New Size(16, 16), CGUIHelpers.GetSizedIconImageByPath(lFile).Size)
        Assert.NotNull(CGUIHelpers.GetConfiguredImage("a.ico", lDir))
        Assert.NotNull(CGUIHelpers.GetConfiguredIcon("a.ico", lDir))
        ' A file that does not exist, or an empty path, gives Nothing rather than an exception.
        Assert.Null(CGUIHelpers.GetIconByPath(Path.Combine(lDir, "none.ico")))
        Assert.Null(CGUIHelpers.GetSizedIconByPath(""))
        Assert.Null(CGUIHelpers.GetSizedIconImageByPath(Path.Combine(lDir, "none.ico")))
        Assert.Null(CGUIHelpers.GetConfiguredIcon("none.ico", lDir))

        ' lOld and lTarget start as the same table. lOld ending up empty shows that the old
        ' entries are removed from the table that was passed in.
        Dim lOld As New Hashtable From {{"old", 1}}
        Dim lTarget As Hashtable = lOld
        CGUIHelpers.CopyHashTable(New Hashtable From {{"a", lFile}, {"b", Path.Combine(lDir, "none.ico")}}, lTarget)
        Assert.Empty(lOld)
        ' Each path value is loaded as an Icon. A path that does not load keeps its key, with
        ' Nothing as its value.
        Assert.IsType(Of Icon)(lTarget("a"))
        Assert.True(lTarget.ContainsKey("b"))
        Assert.Null(lTarget("b"))
        Directory.Delete(lDir, True)
    End Sub

    <Fact>
    Public Sub SizedIconImageAndConvertToIcon_KeepTheSizes()
        ' ConvertToIcon keeps the bitmap's 32x32 size.
        Dim lIcon As Icon = CGUIHelpers.ConvertToIcon(New Bitmap(32, 32))
        Assert.Equal(New Size(32, 32), lIcon.Size)
        Assert.Equal(New Size(32, 32), CGUIHelpers.GetSizedIconImage(lIcon, New Size(32, 32)).Size)
        Assert.Null(CGUIHelpers.ConvertToIcon(Nothing))
    End Sub

    <Fact>
    Public Sub DrawingAndTheme_ResumeRepaintsAndMissingThemeFails()
        Using lForm As New Form With {.ShowInTaskbar = False}
            Dim lPainted As Integer = 0
            AddHandler lForm.Paint, Sub(s, e) lPainted += 1
            lForm.Show()
            ' DoEvents lets the first paint run. The counter is then reset, so only the repaint
            ' caused by ResumeDrawing is counted.
            Application.DoEvents()
            lPainted = 0
            CGUIHelpers.SuspendDrawing(lForm)
            CGUIHelpers.ResumeDrawing(lForm)
            ' The paint is counted with no DoEvents in between, so ResumeDrawing repaints the form
            ' before it returns.
            Assert.True(lPainted > 0)
            ' On a plain form the test expects SetNoWindowTheme to report False and no theme
            ' handle to be found.
            Assert.False(CGUIHelpers.SetNoWindowTheme(lForm.Handle))
            Assert.Equal(IntPtr.Zero, CGUIHelpers.GetWindowThemeByHandle(lForm.Handle))
        End Using
    End Sub

    <Fact>
    Public Sub GuiMessages_ReplaceTheirText()
        ' The texts are read through the shared Item, so the original is kept here and written
        ' back at the end for later tests.
        Dim lOriginal As String = CGUIMessages.Item(CGUIMessages.Keys.WarnKeyNotFound)
        Assert.Contains("key={1}", lOriginal)
        ' A replacement text may put the placeholders {0} and {1} in another order.
        CGUIMessages.SetLanguageText(CGUIMessages.Keys.WarnKeyNotFound, "Schlüssel {1} fehlt in {0}")
        Assert.Equal("Schlüssel {1} fehlt in {0}", CGUIMessages.Item(CGUIMessages.Keys.WarnKeyNotFound))
        Assert.Contains("Error", CGUIMessages.Item(CGUIMessages.Keys.ErrEvaluateEntry))
        CGUIMessages.SetLanguageText(CGUIMessages.Keys.WarnKeyNotFound, lOriginal)
    End Sub

    <Fact>
    Public Sub LabelTrimming_SetsTheFullTextAsToolTipWhenTrimmed()
        ' AutoSize is off and the size is fixed at 60x20, so the long text cannot fit.
        Dim lLabel As New Label With {.AutoSize = False, .Size = New Size(60, 20), .Text = "A text much too long for sixty pixels"}
        Dim lToolTip As New ToolTip
        Using lBitmap As New Bitmap(60, 20), lGraphics As Graphics = Graphics.FromImage(lBitmap)
            Dim lSize As SizeF = CGUITrimming.ReqiuredMeasuredSize(lGraphics, lLabel)
            Assert.True(lSize.Width > 60)
            ' When the text is trimmed, the tooltip is the full label text, a newline, and then
            ' the extra text.
            CGUITrimming.ShowLabelStringTrimming(New PaintEventArgs(lGraphics, lLabel.ClientRectangle), lLabel, lToolTip, "more")
            Assert.Equal(lLabel.Text & Environment.NewLine & "more", lToolTip.GetToolTip(lLabel))
            ' This overload takes the size measured above. With empty extra text the tooltip is
            ' the label text alone.
            CGUITrimming.ShowLabelStringTrimming(New PaintEventArgs(lGraphics, lLabel.ClientRectangle), lLabel, lSize, lToolTip, "")
            Assert.Equal(lLabel.Text, lToolTip.GetToolTip(lLabel))
            Assert.True(CGUITrimming.ShowLabelStringTrimming(New PaintEventArgs(lGraphics, lLabel.ClientRectangle), lLabel, lSize))

            ' When the text fits, the tooltip is the extra text alone, and the Boolean overload
            ' gives False.
            lLabel.Text = "Short"
            CGUITrimming.ShowLabelStringTrimming(New PaintEventArgs(lGraphics, lLabel.ClientRectangle), lLabel, lToolTip, "more")
            Assert.Equal("more", lToolTip.GetToolTip(lLabel))
            Assert.False(CGUITrimming.ShowLabelStringTrimming(New PaintEventArgs(lGraphics, lLabel.ClientRectangle), lLabel, _
                                                              CGUITrimming.ReqiuredMeasuredSize(lGraphics, lLabel)))
        End Using
    End Sub

    <Fact>
    Public Sub LabelExtended_PaintsTrimmedAndRaisesTrimmingChangedOnce()
        Using lForm As New Form With {.ShowInTaskbar = False}
            Dim lLabel As New LabelExtended With {.AutoSize = False, .Size = New Size(60, 20), .Text = "Short"}
            Dim lChanges As Integer = 0
            AddHandler lLabel.TrimmingChanged, Sub(s, e) lChanges += 1
            lForm.Controls.Add(lLabel)
            lForm.Show()
            ' Refresh paints at once, and the trimming state is worked out during that paint.
            lLabel.Refresh()
            Assert.False(lLabel.IsTrimmming)
            Assert.Equal(0, lChanges)

            lLabel.Text = "A text much too long for sixty pixels"
            ' Two repaints with the same long text raise TrimmingChanged only once, on the change
            ' from untrimmed to trimmed.
            lLabel.Refresh()
            lLabel.Refresh()
            Assert.True(lLabel.IsTrimmming)
            Assert.Equal(1, lChanges)
        End Using
    End Sub

    <Fact>
    Public Sub Components_GiveAndReplaceTheirImages()
        Dim lComponents As New CComponents
        Assert.Equal(28, lComponents.ImageGUIControls.Images.Count)
        ' Every tree node state has a 16x16 image.
        For Each lState As GroupTreeNodeStates In [Enum].GetValues(GetType(GroupTreeNodeStates))
            Assert.Equal(New Size(16, 16), lComponents.GetTreeNodeImage(lState).Size)
        Next
        Dim lStates As Dictionary(Of ParameterState, Image) = lComponents.GetStatusImageList()
        Dim lSources As Dictionary(Of ParameterSource, Image) = lComponents.GetSourceImageList()
        ' There is one image for each member of each enum, and none of them is Nothing.
        Assert.Equal([Enum].GetValues(GetType(ParameterState)).Length, lStates.Count)
        Assert.Equal([Enum].GetValues(GetType(ParameterSource)).Length, lSources.Count)
        Assert.All(lStates.Values, Sub(aImage) Assert.NotNull(aImage))
        Assert.All(lSources.Values, Sub(aImage) Assert.NotNull(aImage))

        ' A red pixel at (1,1) marks the replacement image, so it can be told apart from the
        ' built-in images.
        Dim lRed As New Bitmap(16, 16)
        lRed.SetPixel(1, 1, Color.Red)
        Assert.True(lComponents.ReplaceStatusImage(ParameterState.Failed, lRed))
        Assert.Equal(Color.Red.ToArgb(), CType(lComponents.GetStatusImage(ParameterState.Failed), Bitmap).GetPixel(1, 1).ToArgb())
        ' The replacement changes only the Failed entry; the Valid image keeps a different pixel.
        Assert.NotEqual(Color.Red.ToArgb(), CType(lComponents.GetStatusImage(ParameterState.Valid), Bitmap).GetPixel(1, 1).ToArgb())
        Assert.True(lComponents.ReplaceSourceImage(ParameterSource.Proposal, lRed))
        Assert.Equal(Color.Red.ToArgb(), CType(lComponents.GetSourceImage(ParameterSource.Proposal), Bitmap).GetPixel(1, 1).ToArgb())
        ' For these members the test expects the replace call to refuse and give False.
        Assert.False(lComponents.ReplaceStatusImage(ParameterState.Modified, lRed))
        Assert.False(lComponents.ReplaceSourceImage(ParameterSource.Consistency, lRed))
    End Sub

End Class
