''' <summary>
''' The GlyphRenderer rules that J3 and J4 rest on.
''' </summary>
Public Class GlyphRendererTests

    ''' <summary>
    ''' For Each over a two-dimensional array visits every cell, so this counts all inked cells
    ''' whatever the array's shape.
    ''' </summary>
    Private Shared Function InkCount(ink As Boolean(,)) As Integer
        Dim count As Integer = 0
        For Each cell In ink
            If cell Then count += 1
        Next
        Return count
    End Function

    <Fact>
    Public Sub WeightGrowsOrThinsInkOnlyForALargeEnoughValue()
        Dim dot(6, 6) As Boolean
        dot(3, 3) = True
        ' A weight of 9 grows the single dot by one cell in each of the four directions, which
        ' gives a plus shape of 5 cells.
        GlyphRenderer.ApplyWeightAdjust(dot, 9)
        Assert.Equal(5, InkCount(dot))
        Assert.True(dot(2, 3) AndAlso dot(4, 3) AndAlso dot(3, 2) AndAlso dot(3, 4))

        Dim block(4, 4) As Boolean
        For y = 1 To 3
            For x = 1 To 3
                block(y, x) = True
            Next
        Next
        ' Works on a copy so that the original block is still there for the thinning check below.
        Dim untouched = CType(block.Clone(), Boolean(,))
        ' A weight of 8 is below the size that changes anything, so the 3×3 block keeps all 9 of
        ' its cells.
        GlyphRenderer.ApplyWeightAdjust(untouched, 8)
        Assert.Equal(9, InkCount(untouched))

        ' A weight of -9 erodes the block down to its centre cell at (2, 2).
        GlyphRenderer.ApplyWeightAdjust(block, -9)
        Assert.Equal(1, InkCount(block))
        Assert.True(block(2, 2))
    End Sub

    <Fact>
    Public Sub PaddingStaysBlankAndThresholdZeroGivesABlankGlyph()
        Dim family As New FontFamily("DejaVu Sans")
        ' Both placement modes must respect the padding.
        For Each autoCenter In {True, False}
            Dim rg = GlyphRenderer.RenderGlyph(family, FontStyle.Regular, AscW("H"c), 10, 16, 128, autoCenter, 0,
                                               padLeft:=2, padRight:=1, padTop:=3, padBottom:=2)
            Assert.False(rg.IsBlank)
            Dim insideInk As Integer = 0
            For y = 0 To 15
                For x = 0 To 9
                    ' With width 10 and height 16, padLeft 2 blanks columns 0–1, padRight 1 blanks
                    ' column 9, padTop 3 blanks rows 0–2 and padBottom 2 blanks rows 14–15.
                    If x < 2 OrElse x > 8 OrElse y < 3 OrElse y > 13 Then
                        Assert.False(rg.Ink(y, x), $"padding cell ({y}, {x}) holds ink, autoCenter {autoCenter}")
                    ElseIf rg.Ink(y, x) Then
                        insideInk += 1
                    End If
                Next
            Next
            Assert.True(insideInk > 0)
        Next

        ' A threshold of 0, in place of 128, must leave no cell inked and mark the glyph as blank.
        Dim blank = GlyphRenderer.RenderGlyph(family, FontStyle.Regular, AscW("H"c), 8, 16, 0, True)
        Assert.True(blank.IsBlank)
        Assert.Equal(0, InkCount(blank.Ink))
    End Sub

    <Fact>
    Public Sub PreviewPaintsInkAndBackgroundCellsAtTheScale()
        Dim ink(1, 1) As Boolean
        ink(0, 0) = True
        ink(1, 1) = True
        Dim rg As New RenderedGlyph With {.Codepoint = 65, .Width = 2, .Height = 2, .Ink = ink}
        Dim inkColor As Color = Color.White
        ' The second background is half transparent, so the exact ARGB comparison also checks that
        ' its alpha is kept.
        For Each bgColor In {Color.FromArgb(255, 40, 20, 20), Color.FromArgb(128, 0, 0, 0)}
            Using bmp = GlyphRenderer.ToPreviewBitmap(rg, 3, inkColor, bgColor)
                Assert.Equal(6, bmp.Width)
                Assert.Equal(6, bmp.Height)
                For y = 0 To 5
                    For x = 0 To 5
                        ' With scale 3, pixel (x, y) belongs to cell (y \ 3, x \ 3); for example,
                        ' pixel (4, 1) maps to cell (0, 1), which is background.
                        Dim expected As Color = If(ink(y \ 3, x \ 3), inkColor, bgColor)
                        Assert.Equal(expected.ToArgb(), bmp.GetPixel(x, y).ToArgb())
                    Next
                Next
            End Using
        Next
        ' A scale of 0 is refused with an argument-range error.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() GlyphRenderer.ToPreviewBitmap(rg, 0, inkColor, Color.Black))
    End Sub
End Class
