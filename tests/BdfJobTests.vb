''' <summary>
''' J4, J5 and J10 for BDF with the GDI+ engine, the one that runs off Windows.
''' </summary>
Public Class BdfJobTests

    ''' <summary>
    ''' Measures three glyphs, packs them, writes the text to a temp file and loads it back, then
    ''' checks that every packed field comes back equal.
    ''' </summary>
    <Fact>
    Public Sub MeasuredGlyphsArePackedAndLoadBackUnchanged()
        Dim family As New FontFamily("DejaVu Sans")
        ' Order matters: index 0 is 'A', index 1 is 'g' with its descender, and index 2 is the
        ' space, and the asserts below pick them out by index.
        Dim codepoints As Integer() = {AscW("A"c), AscW("g"c), AscW(" "c)}
        Dim metrics As New List(Of BdfIncPacker.BdfGlyphMetrics)
        Dim spaceAdvance As Integer
        For Each cp In codepoints
            Dim measured = GdiGlyphMetrics.MeasureGlyphGdiPlus(family, FontStyle.Regular, 21, cp)
            ' The raw advance is kept here because the packed space must still carry it, even
            ' though the space has no ink.
            If cp = 32 Then spaceAdvance = measured.AdvanceX
            metrics.Add(BdfIncPacker.BuildGlyphMetrics(cp, measured))
        Next

        ' A glyph with no ink is still packed as a 1×1 box holding one zero byte, and its advance
        ' width is left unchanged.
        Dim space = metrics(2)
        Assert.Equal(1, space.BBW)
        Assert.Equal(1, space.BBH)
        Assert.Equal(New Byte() {0}, space.Bytes)
        Assert.True(spaceAdvance > 0)
        Assert.Equal(spaceAdvance, CInt(space.DWidthX))
        Assert.True(metrics(1).BBOffsetY < 0, "the descender of 'g' reaches below the baseline")

        Dim text As String = BdfIncPacker.BuildIncFile(0, 8, 21, "DejaVu Sans", metrics)
        ' Cuts the text from the offset declaration up to the first blank line, so only the offset
        ' table is counted.
        Dim offsets = text.Substring(text.IndexOf("Dim BitmapOffset0")).Split({vbCrLf & vbCrLf}, StringSplitOptions.None)(0)
        ' The table holds one offset per glyph plus a closing end offset, so 3 glyphs give 4 '$'
        ' values; Split returns one more piece than there are separators.
        Assert.Equal(metrics.Count + 1, offsets.Split("$"c).Length - 1)

        Dim fileName As String = BdfIncPacker.BuildFileName(0, 8, 21, "DejaVu Sans", FontStyle.Regular)
        Dim loaded As LoadedFont = IncFontLoader.LoadIncFile(WriteToTempFolder(fileName, text))

        Assert.Equal("BDF", loaded.Format)
        Assert.Equal(0, loaded.Slot)
        ' The file is expected to start at 'A', the first packed glyph.
        Assert.Equal(AscW("A"c), loaded.StartCodepoint)
        Assert.Equal(metrics.Count, loaded.BdfGlyphs.Count)
        For i = 0 To metrics.Count - 1
            Dim want = metrics(i)
            Dim got = loaded.BdfGlyphs(i)
            Assert.Equal(want.BBW, got.BBW)
            Assert.Equal(want.BBH, got.BBH)
            Assert.Equal(want.BBOffsetX, got.BBOffsetX)
            Assert.Equal(want.BBOffsetY, got.BBOffsetY)
            Assert.Equal(want.DWidthX, got.DWidthX)
            Assert.Equal(want.DWidthY, got.DWidthY)
            Assert.Equal(want.Bytes, got.Bytes)
        Next
    End Sub

    <Fact>
    Public Sub MetricsThatOverflowTheirByteAreRejected()
        ' A width of 256 is one past the 0–255 range of a byte, so packing must refuse it rather
        ' than wrap.
        Dim wide As New GdiGlyphMetrics.GdiGlyphResult With {.BBW = 256, .BBH = 1,
            .RowBytesTopDown = New List(Of Byte())}
        Assert.Throws(Of ArgumentException)(Function() BdfIncPacker.BuildGlyphMetrics(65, wide))
        ' An advance of 128 is one past 127, the top of a signed byte, so it is refused as well.
        Dim farAdvance As New GdiGlyphMetrics.GdiGlyphResult With {.BBW = 1, .BBH = 1, .AdvanceX = 128,
            .RowBytesTopDown = New List(Of Byte())}
        Assert.Throws(Of ArgumentException)(Function() BdfIncPacker.BuildGlyphMetrics(65, farAdvance))
    End Sub

    <Fact>
    Public Sub BitmapMayFillButNotPassTheFlash16OffsetLimit()
        ' Builds a glyph whose bitmap is byteCount zero bytes, so that only the total size of the
        ' bitmap changes between the cases.
        Dim glyph = Function(byteCount As Integer) New BdfIncPacker.BdfGlyphMetrics With {
            .Codepoint = 65, .BBW = 8, .BBH = 1, .CharLabel = "A", .Bytes = New Byte(byteCount - 1) {}}
        Dim full As New List(Of BdfIncPacker.BdfGlyphMetrics) From {glyph(65000), glyph(535)}
        ' 65000 + 535 = 65535 bytes, so the end offset is exactly $FFFF, the largest Flash16
        ' value.
        Assert.Contains("$FFFF", BdfIncPacker.BuildIncFile(0, 8, 16, "Full", full))

        Dim over As New List(Of BdfIncPacker.BdfGlyphMetrics) From {glyph(65000), glyph(536)}
        ' 65000 + 536 = 65536, one past $FFFF, so the end offset no longer fits and the whole file
        ' is refused.
        Assert.Throws(Of ArgumentException)(Function() BdfIncPacker.BuildIncFile(0, 8, 16, "Over", over))
    End Sub

    <Fact>
    Public Sub SavingReadsTheFontNameBackFromEitherGeneratedFileName()
        ' Both packers drop the space from the family name, and the loader must recover that name
        ' whatever style suffix follows it.
        Dim bdfName As String = BdfIncPacker.BuildFileName(0, 8, 21, "DejaVu Sans", FontStyle.Bold)
        Assert.Equal("DejaVuSans", IncFontLoader.GuessFontNameFromFileName(bdfName))
        Dim sndName As String = SndPacker.BuildFileName(3, 8, 16, "DejaVu Sans", FontStyle.Bold Or FontStyle.Italic)
        Assert.Equal("DejaVuSans", IncFontLoader.GuessFontNameFromFileName(sndName))
        ' A plain name with a folder and the .inc extension yields just the file stem.
        Assert.Equal("my_font", IncFontLoader.GuessFontNameFromFileName("/fonts/my_font.inc"))
    End Sub
End Class
