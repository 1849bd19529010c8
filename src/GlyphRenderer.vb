' Renders one character of a GDI+ font family into a Boolean ink grid indexed (row, column), and
' turns such grids into preview images. RenderGlyph draws the character centred on a white canvas
' that is eight times the glyph area's size, times three per side. It finds the box of pixels
' darker than the threshold, shrinks either that box or the middle third of the canvas into a
' target-sized bitmap, and thresholds the result into the grid. ComputeAutoCenterScale is run
' first to produce the optional autoCenterScale cap, and ApplyWeightAdjust can thicken or thin a
' finished grid. The preview functions blow each grid cell up to a square of pixels, and
' ToBitmapSource hands the result to WPF.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Windows.Media.Imaging


''' <summary>
''' Renders font glyphs into ink grids and preview bitmaps.
''' </summary>
Public Module GlyphRenderer

    ''' <summary>
    ''' The glyph is drawn this many times larger than its cell, so the later downscale averages
    ''' many canvas pixels per grid cell.
    ''' </summary>
    Private Const OVERSAMPLE As Integer = 8       ' render at 8x scale in the temp canvas
    ''' <summary>
    ''' Each side of the canvas is three times the oversampled cell, which leaves room for ink that
    ''' extends past the nominal cell before it is cropped.
    ''' </summary>
    Private Const CANVAS_MULT As Integer = 3     ' canvas 3x logical cell in oversampled pixels

    ' AutoCenterScale calibrates the font size so that a typical capital glyph
    ' reaches the same physical pixel height as a full-cell capital.
    ' Returns effH divided by the ink height of the first reference glyph that draws any ink.
    Public Function ComputeAutoCenterScale(family As FontFamily, style As FontStyle, effH As Integer, threshold As Integer) As Double
        ' Uses the same font size and canvas proportions as RenderGlyph with glyphH = effH, so ink
        ' heights from the two methods are comparable. For example, effH = 16 gives a 128 px font
        ' on a 384 x 384 canvas.
        Dim canvasH As Integer = Math.Max(1, effH) * OVERSAMPLE * CANVAS_MULT
        Dim canvasW As Integer = canvasH
        Dim fontSize As Single = Math.Max(1, effH) * OVERSAMPLE

        ' The reference glyphs are tried in order, and the first one that leaves any ink decides
        ' the scale; fonts lacking a glyph simply fall through to the next.
        Dim refGlyphs As String() = {"H", "M", "8", "A"}
        Using bmp As New Bitmap(canvasW, canvasH, PixelFormat.Format32bppArgb)
            For Each ch As String In refGlyphs
                Dim ink As Rectangle
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.White)
                    g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
                    g.SmoothingMode = SmoothingMode.HighQuality
                    Using f As New Font(family, fontSize, style, GraphicsUnit.Pixel)
                        Dim ms As SizeF = g.MeasureString(ch, f)
                        Dim ox As Single = (canvasW - ms.Width) / 2
                        Dim oy As Single = (canvasH - ms.Height) / 2
                        Using br As New SolidBrush(Color.Black)
                            g.DrawString(ch, f, br, ox, oy)
                        End Using
                    End Using
                End Using
                ' The bitmap is reused for each reference glyph, so it is cleared to white before
                ' each draw; otherwise ink from the previous glyph would enlarge the box.
                ink = FindInkBoundingBox(bmp, threshold)
                If ink.Height > 0 Then
                    ' Gives the factor that maps this glyph's oversampled ink height onto effH
                    ' target pixels. For example, effH = 16 and an ink height of 92 gives about
                    ' 0.174.
                    Return effH / ink.Height
                End If
            Next
        End Using
        ' When none of the references draws ink, this falls back to undoing the oversampling
        ' alone.
        Return 1.0 / OVERSAMPLE
    End Function

    ' Renders a single codepoint into a targetH x targetW ink grid and returns
    ' it as a RenderedGlyph.
    Public Function RenderGlyph(family As FontFamily, style As FontStyle,
                                codepoint As Integer, targetW As Integer, targetH As Integer,
                                threshold As Integer,
                                autoCenter As Boolean,
                                Optional autoCenterScale As Double = 0,
                                Optional padLeft As Integer = 0, Optional padRight As Integer = 0,
                                Optional padTop As Integer = 0, Optional padBottom As Integer = 0) As RenderedGlyph

        ' The Ink array is allocated as (row, column); a blank result returns it still all False.
        Dim rg As New RenderedGlyph With {
            .Codepoint = codepoint,
            .Width = targetW,
            .Height = targetH,
            .Ink = New Boolean(targetH - 1, targetW - 1) {}
        }

        ' -- Step 1: canvas area after removing padding ---------------------
        Dim glyphW As Integer = Math.Max(1, targetW - padLeft - padRight)
        ' Padding larger than the target is clamped so the glyph area keeps at least one pixel.
        Dim glyphH As Integer = Math.Max(1, targetH - padTop - padBottom)
        ' Clamping the offsets keeps the glyph area inside the target. For example, targetW = 8,
        ' padLeft = 6 and padRight = 4 give glyphW = 1 and glyphOffX = Min(6, 7) = 6.
        Dim glyphOffX As Integer = Math.Min(padLeft, targetW - glyphW)
        Dim glyphOffY As Integer = Math.Min(padTop, targetH - glyphH)

        ' -- Step 2: render glyph on a generously oversampled canvas --------
        Dim s As String = Char.ConvertFromUtf32(codepoint)
        Dim oversampledW As Integer = glyphW * OVERSAMPLE
        Dim oversampledH As Integer = glyphH * OVERSAMPLE
        Dim canvasH As Integer = oversampledH * CANVAS_MULT
        Dim canvasW As Integer = oversampledW * CANVAS_MULT
        ' The pixel font size equals the oversampled glyph height. For example, glyphH = 16 gives
        ' a 128 px font on a 384 px tall canvas.
        Dim fontSize As Single = oversampledH

        Using bmp As New Bitmap(canvasW, canvasH, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
                g.SmoothingMode = SmoothingMode.HighQuality
                Using f As New Font(family, fontSize, style, GraphicsUnit.Pixel)
                    Dim ms As SizeF = g.MeasureString(s, f)
                    ' This centres the measured layout box, not the ink, so a glyph keeps its
                    ' normal position within its line box.
                    Dim drawX As Single = (canvasW - ms.Width) / 2
                    Dim drawY As Single = (canvasH - ms.Height) / 2
                    Using br As New SolidBrush(Color.Black)
                        g.DrawString(s, f, br, drawX, drawY)
                    End Using
                End Using
            End Using

            ' -- Step 3: find ink bounding box ------------------------------
            Dim bbox As Rectangle = FindInkBoundingBox(bmp, threshold)
            ' A character that draws nothing darker than the threshold, such as a space, gives an
            ' empty box and is returned as blank.
            If bbox.Width <= 0 OrElse bbox.Height <= 0 Then
                rg.IsBlank = True
                Return rg
            End If

            ' -- Step 4: extract, optionally auto-center, scale -------------
            If autoCenter Then
                ' Cropping to the ink box throws away the glyph's own position, so the glyph ends
                ' up centred on both axes in the glyph area.
                Using cropped As New Bitmap(bbox.Width, bbox.Height)
                    Using gc As Graphics = Graphics.FromImage(cropped)
                        gc.DrawImage(bmp, New Rectangle(0, 0, bbox.Width, bbox.Height),
                                     bbox, GraphicsUnit.Pixel)
                    End Using
                    ' This is the largest scale at which the ink box still fits the glyph area.
                    ' For example, a 60 x 92 box in an 8 x 16 area gives Min(0.133, 0.174) =
                    ' 0.133.
                    Dim fitScale As Double = Math.Min(glyphW / bbox.Width, glyphH / bbox.Height)
                    ' A positive autoCenterScale caps the fit scale, so small glyphs keep their
                    ' size relative to capitals instead of being blown up; zero or a negative
                    ' value uses the fit scale alone.
                    Dim scale As Double =
                        If(autoCenterScale > 0, Math.Min(autoCenterScale, fitScale), fitScale)
                    ' CInt rounds to the nearest integer, and the minimum of one pixel keeps very
                    ' thin ink from disappearing entirely.
                    Dim scaledW As Integer = Math.Max(1, CInt(bbox.Width * scale))
                    Dim scaledH As Integer = Math.Max(1, CInt(bbox.Height * scale))
                    Using final As New Bitmap(targetW, targetH)
                        Using gf As Graphics = Graphics.FromImage(final)
                            gf.Clear(Color.White)
                            gf.InterpolationMode = InterpolationMode.HighQualityBicubic
                            gf.PixelOffsetMode = PixelOffsetMode.HighQuality
                            ' Center within the glyph canvas area, then apply the
                            ' padding offset once.
                            Dim drawX As Integer = glyphOffX + (glyphW - scaledW) \ 2
                            ' Integer division sends any odd leftover pixel to the right or
                            ' bottom. For example, glyphW = 8 and scaledW = 7 give an offset of 0.
                            Dim drawY As Integer = glyphOffY + (glyphH - scaledH) \ 2
                            gf.DrawImage(cropped, New Rectangle(drawX, drawY, scaledW, scaledH))
                        End Using
                        ' The final bitmap is exactly targetW x targetH, so every cell of rg.Ink
                        ' is overwritten, including the padding cells, which stay white and
                        ' therefore False.
                        FillInkGrid(final, threshold, rg.Ink)
                    End Using
                End Using
            Else
                ' Takes the centred glyph-sized region of the canvas and scales it
                ' down into the glyph area.
                Dim cropX As Integer = Math.Max(0, (canvasW - oversampledW) \ 2)
                Dim cropY As Integer = Math.Max(0, (canvasH - oversampledH) \ 2)

                Using final As New Bitmap(targetW, targetH)
                    Using gf As Graphics = Graphics.FromImage(final)
                        gf.Clear(Color.White)
                        gf.InterpolationMode = InterpolationMode.HighQualityBicubic
                        ' The 8x reduction happens in this single bicubic draw into the padded
                        ' glyph area.
                        gf.DrawImage(bmp,
                                     New Rectangle(glyphOffX, glyphOffY, glyphW, glyphH),
                                     New Rectangle(cropX, cropY, oversampledW, oversampledH),
                                     GraphicsUnit.Pixel)
                    End Using
                    FillInkGrid(final, threshold, rg.Ink)
                End Using
            End If
        End Using

        Return rg
    End Function

    ' Dilates (positive weightAdjust) or erodes (negative) the Ink array in
    ' one-pixel passes; |weightAdjust| = 50 gives the maximum of three passes.
    Public Sub ApplyWeightAdjust(ink As Boolean(,), weightAdjust As Integer)
        Dim h As Integer = ink.GetLength(0)
        Dim w As Integer = ink.GetLength(1)
        ' The pass count is scaled so that 50 maps to three passes, with CInt rounding. For
        ' example, 8 gives 0.48, which rounds to 0 passes; 10 gives 1 pass; 25 gives 1.5, which
        ' rounds to 2 passes; anything from 50 up gives 3 passes.
        Dim passes As Integer = Math.Min(3, CInt(Math.Abs(weightAdjust) / 50.0 * 3))
        If passes <= 0 Then Return

        For pass As Integer = 1 To passes
            ' Reading from a snapshot limits each pass to exactly one pixel of growth or loss.
            ' Without it, changes made earlier in the scan would cascade rightward and downward.
            Dim tmp(,) As Boolean = CType(ink.Clone(), Boolean(,))
            If weightAdjust > 0 Then
                ' Dilation: copy ink into any background cell that has an ink
                ' cardinal neighbour — reads from tmp, writes to ink.
                For y As Integer = 0 To h - 1
                    For x As Integer = 0 To w - 1
                        If Not tmp(y, x) Then
                            ' The AndAlso checks keep neighbour reads inside the grid; cells
                            ' outside the grid count as background.
                            Dim hasInk As Boolean = (x > 0 AndAlso tmp(y, x - 1)) OrElse
                                                    (x < w - 1 AndAlso tmp(y, x + 1)) OrElse
                                                    (y > 0 AndAlso tmp(y - 1, x)) OrElse
                                                    (y < h - 1 AndAlso tmp(y + 1, x))
                            If hasInk Then ink(y, x) = True
                        End If
                    Next
                Next
            Else
                ' Erosion: remove any ink cell whose four cardinal neighbours
                ' are not all ink.
                For y As Integer = 0 To h - 1
                    For x As Integer = 0 To w - 1
                        If tmp(y, x) Then
                            ' A missing neighbour counts as non-ink, so ink touching the grid edge
                            ' is always removed by erosion.
                            Dim allInk As Boolean = (x > 0 AndAlso tmp(y, x - 1)) AndAlso
                                                    (x < w - 1 AndAlso tmp(y, x + 1)) AndAlso
                                                    (y > 0 AndAlso tmp(y - 1, x)) AndAlso
                                                    (y < h - 1 AndAlso tmp(y + 1, x))
                            If Not allInk Then ink(y, x) = False
                        End If
                    Next
                Next
            End If
        Next
    End Sub

    Private Function FindInkBoundingBox(bmp As Bitmap, threshold As Integer) As Rectangle
        ' These are sentinel values; maxX stays -1 when no pixel passes the threshold.
        Dim minX As Integer = bmp.Width, minY As Integer = bmp.Height
        Dim maxX As Integer = -1, maxY As Integer = -1
        ' Locking as Format32bppArgb gives four bytes per pixel, in blue, green, red, alpha order
        ' in memory.
        Dim bd As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Try
            Dim stride As Integer = bd.Stride
            Dim pixels(stride * bmp.Height - 1) As Byte
            ' The whole locked buffer, including any row padding, is copied once so the scan runs
            ' on a managed array.
            Marshal.Copy(bd.Scan0, pixels, 0, pixels.Length)
            For y As Integer = 0 To bmp.Height - 1
                Dim rowOff As Integer = y * stride
                For x As Integer = 0 To bmp.Width - 1
                    Dim off As Integer = rowOff + x * 4
                    Dim b As Byte = pixels(off) : Dim gv As Byte = pixels(off + 1)
                    ' This weighted luminance ignores alpha, so only pixels darker than the
                    ' threshold count as ink.
                    Dim lum As Integer = CInt(pixels(off + 2) * 0.3 + gv * 0.59 + b * 0.11)
                    If lum < threshold Then
                        If x < minX Then minX = x
                        If x > maxX Then maxX = x
                        If y < minY Then minY = y
                        If y > maxY Then maxY = y
                    End If
                Next
            Next
        Finally
            bmp.UnlockBits(bd)
        End Try
        If maxX < 0 Then Return Rectangle.Empty
        ' The right and bottom edges are exclusive. For example, ink in columns 10 to 19 gives a
        ' width of 10.
        Return Rectangle.FromLTRB(minX, minY, maxX + 1, maxY + 1)
    End Function

    ' Thresholds the bitmap directly into an existing ink grid.
    Private Sub FillInkGrid(bmp As Bitmap, threshold As Integer, ink As Boolean(,))
        Dim bd As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Try
            Dim stride As Integer = bd.Stride
            Dim pixels(stride * bmp.Height - 1) As Byte
            Marshal.Copy(bd.Scan0, pixels, 0, pixels.Length)
            For y As Integer = 0 To bmp.Height - 1
                Dim rowOff As Integer = y * stride
                For x As Integer = 0 To bmp.Width - 1
                    Dim off As Integer = rowOff + x * 4
                    Dim b As Byte = pixels(off) : Dim gv As Byte = pixels(off + 1)
                    Dim lum As Integer = CInt(pixels(off + 2) * 0.3 + gv * 0.59 + b * 0.11)
                    ' Every pixel is assigned, so the grid must be at least as large as the bitmap
                    ' in both dimensions.
                    ink(y, x) = (lum < threshold)
                Next
            Next
        Finally
            bmp.UnlockBits(bd)
        End Try
    End Sub

    ' =========================================================================
    '  PREVIEW BITMAP GENERATION
    ' =========================================================================

    ' Converts a RenderedGlyph into a Bitmap at the given pixel scale.
    ' When inkColor and bgColor are both fully opaque a direct pixel write is
    ' used (ToOpaquePreviewBitmap); otherwise GDI FillRectangle is used so that
    ' alpha-blended colours composite correctly.
    Public Function ToPreviewBitmap(rg As RenderedGlyph, pixelScale As Integer, inkColor As Color, bgColor As Color) As Bitmap
        ' A scale of zero or less would produce a bitmap with no pixels, so it is rejected up
        ' front.
        If pixelScale < 1 Then Throw New ArgumentOutOfRangeException(NameOf(pixelScale))
        If inkColor.A = 255 AndAlso bgColor.A = 255 Then
            Return ToOpaquePreviewBitmap(rg, pixelScale, inkColor, bgColor)
        End If
        ' GDI path: supports semi-transparent colours.
        Dim img As New Bitmap(rg.Width * pixelScale, rg.Height * pixelScale)
        Using g As Graphics = Graphics.FromImage(img)
            g.Clear(bgColor)
            Using brush As New SolidBrush(inkColor)
                For row As Integer = 0 To rg.Height - 1
                    For col As Integer = 0 To rg.Width - 1
                        If rg.Ink(row, col) Then
                            ' FillRectangle blends the ink colour over the already cleared
                            ' background, which is what lets translucent colours combine.
                            g.FillRectangle(brush, col * pixelScale, row * pixelScale, pixelScale, pixelScale)
                        End If
                    Next
                Next
            End Using
        End Using
        Return img
    End Function

    ' Fast path: writes a 32-bit ARGB bitmap by copy-row technique.  Best when colours
    ' are fully opaque; for semi-transparent colours use ToPreviewBitmap which
    ' falls back to the GDI path automatically.
    Private Function ToOpaquePreviewBitmap(rg As RenderedGlyph, scale As Integer, inkColor As Color, bgColor As Color) As Bitmap
        Dim img As New Bitmap(rg.Width * scale, rg.Height * scale, PixelFormat.Format32bppArgb)
        Try
            Dim bd As BitmapData = img.LockBits(
                New Rectangle(0, 0, img.Width, img.Height),
                ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            Try
                ' One output row is built per source row and then copied scale times. For example,
                ' width 8 at scale 4 gives a 32-entry buffer written to 4 image rows.
                Dim rowBuf(img.Width - 1) As Integer
                Dim inkArgb As Integer = inkColor.ToArgb()
                Dim bgArgb As Integer = bgColor.ToArgb()
                For srcRow As Integer = 0 To rg.Height - 1
                    For col As Integer = 0 To rg.Width - 1
                        Dim argb As Integer = If(rg.Ink(srcRow, col), inkArgb, bgArgb)
                        For px As Integer = 0 To scale - 1
                            rowBuf(col * scale + px) = argb
                        Next
                    Next
                    For dupY As Integer = 0 To scale - 1
                        ' The destination address steps by bd.Stride, while the copy length is the
                        ' packed pixel count of the row.
                        Marshal.Copy(rowBuf, 0, IntPtr.Add(bd.Scan0, (srcRow * scale + dupY) * bd.Stride), rowBuf.Length)
                    Next
                Next
            Finally
                img.UnlockBits(bd)
            End Try
            Return img
        Catch
            img.Dispose()
            Throw
        End Try
    End Function

    ' Converts a GDI+ Bitmap to a WPF BitmapSource for display in a WPF Image control.
    Public Function ToBitmapSource(bmp As Bitmap) As BitmapSource
        Dim rect As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bd As BitmapData = bmp.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Try
            ' The WPF buffer is tightly packed, so rows are copied one at a time to remove any
            ' difference from bd.Stride.
            Dim stride As Integer = bmp.Width * 4
            Dim pixels(stride * bmp.Height - 1) As Byte
            For row As Integer = 0 To bmp.Height - 1
                Marshal.Copy(IntPtr.Add(bd.Scan0, row * bd.Stride), pixels, row * stride, stride)
            Next
            Dim src As BitmapSource = BitmapSource.Create(
                bmp.Width, bmp.Height, bmp.HorizontalResolution, bmp.VerticalResolution,
                System.Windows.Media.PixelFormats.Bgra32, Nothing, pixels, stride)
            ' Freezing makes the source read-only and usable from threads other than the one that
            ' created it; the GDI+ bitmap stays owned by the caller.
            src.Freeze()
            Return src
        Finally
            bmp.UnlockBits(bd)
        End Try
    End Function

End Module
