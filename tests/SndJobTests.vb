''' <summary>
''' J3, J5 and J10 for SND: render as RenderJobGlyphs does, pack and write as GenerateFilesForJob
''' does, and load back as the Edit &amp; Save tab does.
''' </summary>
Public Class SndJobTests

    ''' <summary>
    ''' Checks both dimensions first so that the cell loop cannot index past either array, then
    ''' reports the first cell that differs.
    ''' </summary>
    Private Shared Sub AssertSameInk(expected As Boolean(,), actual As Boolean(,))
        Assert.Equal(expected.GetLength(0), actual.GetLength(0))
        Assert.Equal(expected.GetLength(1), actual.GetLength(1))
        For y = 0 To expected.GetLength(0) - 1
            For x = 0 To expected.GetLength(1) - 1
                Assert.True(expected(y, x) = actual(y, x), $"ink differs at row {y}, column {x}")
            Next
        Next
    End Sub

    <Fact>
    Public Sub RenderedGlyphsAreWrittenAndLoadBackUnchanged()
        Dim family As New FontFamily("DejaVu Sans")
        Dim style As FontStyle = FontStyle.Bold
        ' The scale is computed once for the family and style, then passed to every glyph so that
        ' they all share it.
        Dim autoScale As Double = GlyphRenderer.ComputeAutoCenterScale(family, style, 16, 128)
        Dim glyphs As New List(Of RenderedGlyph)
        For cp = AscW("A"c) To AscW("C"c)
            glyphs.Add(GlyphRenderer.RenderGlyph(family, style, cp, 8, 16, 128, True, autoScale))
        Next

        ' Slot 1, 8×16 cells and a start at 'A' must all be read back from the text alone.
        Dim text As String = SndPacker.BuildIncFile(1, 8, 16, AscW("A"c), glyphs)
        Dim fileName As String = SndPacker.BuildFileName(1, 8, 16, "My Font-2", style)
        ' The family name loses its space and hyphen, and the style name is appended after it.
        Assert.Equal("F1_SND_8x16_MyFont2_Bold.inc", fileName)
        Dim loaded As LoadedFont = IncFontLoader.LoadIncFile(WriteToTempFolder(fileName, text))

        Assert.Equal("SND", loaded.Format)
        Assert.Equal(1, loaded.Slot)
        Assert.Equal(8, loaded.Width)
        Assert.Equal(16, loaded.Height)
        Assert.Equal(AscW("A"c), loaded.StartCodepoint)
        Assert.Equal(3, loaded.SndGlyphs.Count)
        For i = 0 To 2
            Assert.False(glyphs(i).IsBlank)
            Assert.False(loaded.SndGlyphs(i).IsBlank)
            Assert.Equal(AscW("A"c) + i, loaded.SndGlyphs(i).Codepoint)
            AssertSameInk(glyphs(i).Ink, loaded.SndGlyphs(i).Ink)
        Next
    End Sub

    <Fact>
    Public Sub GlyphsWiderThan48PixelsGetOneLinePerRowAndLoadBack()
        ' A width of 56 pixels is 7 bytes per row, past the 48 pixels beyond which the test
        ' expects each row on its own line.
        Const width As Integer = 56
        Const height As Integer = 3
        Dim glyphs As New List(Of RenderedGlyph)
        For gi = 0 To 1
            Dim ink(height - 1, width - 1) As Boolean
            For y = 0 To height - 1
                For x = 0 To width - 1
                    ' The stripe pattern shifts with both the row and the glyph index, so swapped
                    ' rows, swapped glyphs or swapped bits would show up as differences.
                    ink(y, x) = (x + y + gi) Mod 3 = 0
                Next
            Next
            glyphs.Add(New RenderedGlyph With {.Codepoint = 48 + gi, .Width = width, .Height = height, .Ink = ink})
        Next

        Dim text As String = SndPacker.BuildIncFile(2, width, height, 48, glyphs)

        ' Data lines are those that start with 0x after leading spaces, and both line-ending
        ' styles are accepted.
        Dim dataLines = text.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).
            Where(Function(l) l.TrimStart().StartsWith("0x")).ToList()
        ' Two glyphs of three rows each give six data lines.
        Assert.Equal(glyphs.Count * height, dataLines.Count)
        For i = 0 To dataLines.Count - 1
            ' Drops any trailing ' comment so that its text is not counted as data.
            Dim data As String = dataLines(i).Split("'"c)(0)
            Assert.Equal(7, data.Split(","c).Count(Function(p) p.Trim().StartsWith("0x")))
            ' Every data line except the last one in the file ends with the ,_ continuation, and
            ' the last line ends the statement.
            Assert.Equal(i < dataLines.Count - 1, data.TrimEnd().EndsWith(",_"))
        Next

        Dim loaded As LoadedFont = IncFontLoader.LoadIncFile(WriteToTempFolder("wide.inc", text))
        Assert.Equal(2, loaded.SndGlyphs.Count)
        For i = 0 To 1
            AssertSameInk(glyphs(i).Ink, loaded.SndGlyphs(i).Ink)
        Next
    End Sub
End Class
