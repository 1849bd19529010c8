' Rasterizes single glyphs into 1-bit-per-pixel rows, either through GDI's GetGlyphOutline on an
' HFONT or by drawing with GDI+ and thresholding the pixels. Each result is a GdiGlyphResult with
' box size, bearing offsets and advance. CreateHFont makes the HFONT that MeasureGlyph and
' GetFontAscent select into a scratch device context; the caller keeps it and frees it with
' DeleteHFont. Both rasterizers pack rows top-down with the most significant bit first, and both
' give OffsetY as the bottom of the box relative to the baseline, so callers can treat either
' output the same way.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Runtime.InteropServices

''' <summary>
''' Render glyphs the way GDI text would render them: CreateFontIndirect +
''' GetGlyphOutline, with a GDI+ rasterizer as an alternative.
''' </summary>
Public Module GdiGlyphMetrics

    ''' <summary>
    ''' Format codes passed as uFormat: the plain monochrome bitmap or the 8-bit gray bitmap, whose
    ''' levels run 0 to 64.
    ''' </summary>
    Private Const GGO_BITMAP As UInteger = 1
    Private Const GGO_GRAY8_BITMAP As UInteger = 6
    Private Const GGO_UNHINTED As UInteger = &H100
    ''' <summary>
    ''' GetGlyphOutlineW signals failure by returning a value with all bits set, which is compared
    ''' here as an unsigned value.
    ''' </summary>
    Private Const GDI_ERROR As UInteger = &HFFFFFFFFUI

    ''' <summary>
    ''' A 16.16 fixed-point number; MeasureGlyph sets only the integer part, so a value of 1 means
    ''' exactly 1.0.
    ''' </summary>
    Private Structure FIXED
        Public fract As Short  ' unsigned in the real struct
        Public value As Short
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure GLYPHMETRICS
        Public gmBlackBoxX As UInteger
        Public gmBlackBoxY As UInteger
        ''' <summary>
        ''' Top-left corner of the black box relative to the pen on the baseline, with Y counting
        ''' upward; MeasureGlyph turns it into OffsetX and OffsetY.
        ''' </summary>
        Public gmptGlyphOrigin As POINT
        Public gmCellIncX As Short
        Public gmCellIncY As Short
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure POINT : Public X As Integer : Public Y As Integer : End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure MAT2 : Public eM11 As FIXED : Public eM12 As FIXED : Public eM21 As FIXED : Public eM22 As FIXED : End Structure

    Private Structure TEXTMETRIC
        Public tmHeight As Integer : Public tmAscent As Integer : Public tmDescent As Integer
        Public tmInternalLeading As Integer : Public tmExternalLeading As Integer
        Public tmAveCharWidth As Integer : Public tmMaxCharWidth As Integer
        Public tmWeight As Integer : Public tmOverhang As Integer
        Public tmDigitizedAspectX As Integer : Public tmDigitizedAspectY As Integer
        Public tmFirstChar As UShort : Public tmLastChar As UShort
        Public tmDefaultChar As UShort : Public tmBreakChar As UShort
        Public tmItalic As Byte : Public tmUnderlined As Byte : Public tmStruckOut As Byte
        Public tmPitchAndFamily As Byte : Public tmCharSet As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure LOGFONT
        Public lfHeight As Integer : Public lfWidth As Integer
        Public lfEscapement As Integer : Public lfOrientation As Integer
        Public lfWeight As Integer
        Public lfItalic As Byte : Public lfUnderline As Byte : Public lfStrikeOut As Byte
        Public lfCharSet As Byte : Public lfOutPrecision As Byte : Public lfClipPrecision As Byte
        Public lfQuality As Byte : Public lfPitchAndFamily As Byte
        ''' <summary>
        ''' The marshaller writes the face name into a fixed inline buffer of 32 characters,
        ''' matching the layout of LOGFONTW.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Public lfFaceName As String
    End Structure

    <DllImport("gdi32.dll", CharSet:=CharSet.Unicode)>
    Private Function GetGlyphOutlineW(hdc As IntPtr, uChar As UInteger, uFormat As UInteger,
                                      ByRef lpgm As GLYPHMETRICS, cbBuffer As UInteger,
                                      lpvBuffer As Byte(), ByRef lpmat2 As MAT2) As UInteger
    End Function

    <DllImport("gdi32.dll", CharSet:=CharSet.Unicode)>
    Private Function GetTextMetricsW(hdc As IntPtr, ByRef lptm As TEXTMETRIC) As Boolean
    End Function

    <DllImport("gdi32.dll", CharSet:=CharSet.Unicode)>
    Private Function CreateFontIndirectW(ByRef lplf As LOGFONT) As IntPtr
    End Function

    <DllImport("gdi32.dll")> Private Function SelectObject(hdc As IntPtr, hgdiobj As IntPtr) As IntPtr : End Function
    <DllImport("gdi32.dll")> Private Function DeleteObject(hObject As IntPtr) As Boolean : End Function

    ''' <summary>Create an HFONT via a LOGFONT with an explicit negative lfHeight.</summary>
    Public Function CreateHFont(familyName As String, pixelHeight As Integer, weight As Integer, italic As Boolean) As IntPtr
        Dim lf As New LOGFONT()
        ' A zero or negative request is first raised to 1, so lfHeight is at most -1; for example,
        ' 0 gives -1.
        lf.lfHeight = -Math.Max(1, pixelHeight)   ' negative => character height
        lf.lfWidth = 0
        ' Weight is clamped to 100..900, so 0 becomes 100 and 1000 becomes 900.
        lf.lfWeight = Math.Max(100, Math.Min(900, weight))
        lf.lfItalic = CByte(If(italic, 1, 0))
        lf.lfCharSet = 1                           ' DEFAULT_CHARSET
        lf.lfOutPrecision = 0                      ' OUT_DEFAULT_PRECIS
        lf.lfClipPrecision = 0                     ' CLIP_DEFAULT_PRECIS
        lf.lfQuality = 0                           ' DEFAULT_QUALITY
        lf.lfPitchAndFamily = 0
        lf.lfFaceName = familyName
        ' The returned handle belongs to the caller and must be freed with DeleteHFont; it is zero
        ' if GDI could not create the font.
        Return CreateFontIndirectW(lf)
    End Function

    ''' <summary>Release an HFONT made by CreateHFont.</summary>
    Public Sub DeleteHFont(hFont As IntPtr)
        DeleteObject(hFont)
    End Sub

    ''' <summary>True GDI ascent of an HFONT (tmAscent from GetTextMetrics).</summary>
    Public Function GetFontAscent(hFont As IntPtr) As Integer
        ' A 1x1 bitmap supplies a throwaway device context, used only to query the font.
        Using bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp)
            Dim hdc As IntPtr = g.GetHdc()
            ' SelectObject returns the previously selected object, and the Finally block puts it
            ' back before the DC is released, so the caller's HFONT does not stay selected in a
            ' context that GDI+ then frees.
            Dim hOld As IntPtr = SelectObject(hdc, hFont)
            Try
                Dim tm As New TEXTMETRIC()
                ' If the call fails, tm keeps its zeroed fields and the method returns 0.
                GetTextMetricsW(hdc, tm)
                Return tm.tmAscent
            Finally
                SelectObject(hdc, hOld)
                g.ReleaseHdc(hdc)
            End Try
        End Using
    End Function

    ''' <summary>Result of rasterizing one glyph.</summary>
    Public Class GdiGlyphResult
        ''' <summary>
        ''' Size of the inked box in pixels; it is at least 1 in each direction, even for blank
        ''' glyphs.
        ''' </summary>
        Public Property BBW As Integer
        Public Property BBH As Integer
        Public Property OffsetX As Integer        ' left-bearing offset from pen position
        Public Property OffsetY As Integer        ' bottom of bbox relative to baseline
        Public Property AdvanceX As Integer
        ''' <summary>
        ''' One byte array per box row, top row first, each Ceiling(BBW / 8) bytes long, with bit 7
        ''' of byte 0 as the leftmost pixel.
        ''' </summary>
        Public Property RowBytesTopDown As List(Of Byte())
    End Class

    ''' <summary>
    ''' Rasterize a glyph with GDI+ (antialiased, grid-fitted text) and return 1bpp
    ''' MSB-first rows cropped to the inked bounding box.
    ''' </summary>
    Public Function MeasureGlyphGdiPlus(family As FontFamily, style As FontStyle,
                                pixelHeight As Integer, codepoint As Integer) As GdiGlyphResult
        ' Codepoints above U+FFFF become a surrogate pair; an invalid codepoint makes
        ' ConvertFromUtf32 throw.
        Dim str As String = Char.ConvertFromUtf32(codepoint)

        ' The canvas leaves a margin m on every side and three pixel heights of room between, so
        ' overhangs and deep descenders are not clipped; for example, pixelHeight 16 gives m 16
        ' and an 80x80 canvas, and pixelHeight 2 gives m 4 and a 14x14 canvas.
        Dim m As Integer = Math.Max(4, pixelHeight)
        Dim extent As Integer = pixelHeight * 3 + m * 2

        ' Compute the font's actual cell ascent (to baseline) using FontFamily APIs.
        Dim em As Integer = family.GetEmHeight(style)        ' design units per em
        Dim cellAscent As Integer = family.GetCellAscent(style) ' design units from baseline to cell top
        ' Cell ascent is scaled from design units to pixels to find how far the baseline lies
        ' below the drawing origin; for example, em 2048, cell ascent 1700 and pixelHeight 16 give
        ' 13.28, which CInt rounds to 13.
        Dim sAscent As Integer = CInt((pixelHeight * cellAscent) / Math.Max(1, em))

        Dim originX As Integer = m
        Dim originY As Integer = m

        Dim res As New GdiGlyphResult() With {.RowBytesTopDown = New List(Of Byte())()}

        Using bmp As New Bitmap(extent, extent, PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                ' A white background with black text lets the luminance test below treat dark
                ' pixels as ink.
                g.Clear(Color.White)
                g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
                g.SmoothingMode = SmoothingMode.HighQuality

                Using f As New Font(family, Math.Max(1, pixelHeight), style, GraphicsUnit.Pixel)
                    Using b As New SolidBrush(Color.Black)
                        ' GenericTypographic drops the extra padding DrawString normally adds, so
                        ' the pen position sits at originX.
                        g.DrawString(str, f, b, originX, originY, StringFormat.GenericTypographic)
                    End Using
                    ' A lone space is all trailing space, which the typographic format leaves out of
                    ' the measure unless MeasureTrailingSpaces is set.
                    Using measureFormat As StringFormat = CType(StringFormat.GenericTypographic.Clone(), StringFormat)
                        measureFormat.FormatFlags = measureFormat.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
                        Dim sz As SizeF = g.MeasureString(str, f, Integer.MaxValue, measureFormat)
                        ' CInt rounds the measured width, so 7.6 becomes 8, and any negative
                        ' result is held at 0.
                        res.AdvanceX = Math.Max(0, CInt(sz.Width))
                    End Using
                End Using
            End Using

            ' Lock bits for direct pixel access (faster than GetPixel loops)
            Dim srcData As BitmapData = bmp.LockBits(
                New Rectangle(0, 0, extent, extent),
                ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)

            Dim srcMinX As Integer = extent
            Dim srcMaxX As Integer = -1
            Dim srcMinY As Integer = extent
            Dim srcMaxY As Integer = -1
            ' ink records which canvas pixels passed the threshold, so the crop loop can run after
            ' UnlockBits without reading the bitmap again.
            Dim ink(extent - 1, extent - 1) As Boolean

            ' Scan the render for ink pixels
            Try
                Dim stride As Integer = srcData.Stride
                Dim scan(stride * extent - 1) As Byte
                ' The whole locked buffer is copied at once, and rows are addressed by Stride,
                ' which can be wider than extent * 4.
                Marshal.Copy(srcData.Scan0, scan, 0, scan.Length)
                For y As Integer = 0 To extent - 1
                    Dim row As Integer = y * stride
                    For x As Integer = 0 To extent - 1
                        Dim idx As Integer = row + x * 4
                        ' Each pixel is stored as blue, green, red, alpha in memory, so idx + 2 is
                        ' red; a weighted gray below 128 counts as ink, which drops the lighter
                        ' antialiased edge pixels.
                        Dim lum As Integer = CInt(scan(idx + 2) * 0.3 + scan(idx + 1) * 0.59 + scan(idx) * 0.11)
                        If lum < 128 Then
                            ink(y, x) = True
                            If x < srcMinX Then srcMinX = x
                            If x > srcMaxX Then srcMaxX = x
                            If y < srcMinY Then srcMinY = y
                            If y > srcMaxY Then srcMaxY = y
                        End If
                    Next
                Next
            Finally
                bmp.UnlockBits(srcData)
            End Try

            ' srcMaxX stays -1 only when no pixel passed the test, as for a space; the advance
            ' measured above is kept, so the blank still moves the pen.
            If srcMaxX < 0 Then
                ' Empty glyph
                res.BBW = 1 : res.BBH = 1 : res.OffsetX = 0 : res.OffsetY = 0
                res.RowBytesTopDown.Add(New Byte(0) {})
                Return res
            End If

            res.BBW = srcMaxX - srcMinX + 1
            res.BBH = srcMaxY - srcMinY + 1
            ' For example, drawing at originX 16 with the first ink in column 17 gives OffsetX 1.
            res.OffsetX = srcMinX - originX
            ' The baseline lies above row originY + sAscent, so a glyph sitting on it ends on the
            ' row before, e.g. 16 + 13 - 1 - 28 = 0, and 16 + 13 - 1 - 31 = -3 for three rows
            ' below the baseline.
            res.OffsetY = originY + sAscent - 1 - srcMaxY

            ' For example, BBW 10 gives 2 bytes per row, with the last 6 bits left zero.
            Dim bytesPerRow As Integer = CInt(Math.Ceiling(res.BBW / 8.0))

            ' Crop to the ink bounding box, packed 1bpp MSB-first
            For j As Integer = srcMinY To srcMaxY
                Dim row(Math.Max(0, bytesPerRow - 1)) As Byte
                For i As Integer = srcMinX To srcMaxX
                    If ink(j, i) Then
                        ' Column 10 inside the box lands in byte 1 at bit 5, which is mask &H20.
                        Dim idx As Integer = (i - srcMinX) \ 8
                        Dim bit As Integer = 7 - ((i - srcMinX) Mod 8)
                        row(idx) = CByte(row(idx) Or CByte(1 << bit))
                    End If
                Next
                res.RowBytesTopDown.Add(row)
            Next
        End Using

        Return res
    End Function

    ''' <summary>
    ''' Rasterize a glyph as GDI text renders it and return 1bpp MSB-first rows.
    ''' </summary>
    Public Function MeasureGlyph(hFont As IntPtr, codepoint As Integer, Optional useGrayBitmap As Boolean = False) As GdiGlyphResult
        ' An identity matrix: only eM11 and eM22 are 1, so the outline is neither scaled nor
        ' rotated.
        Dim mat As New MAT2()
        mat.eM11 = New FIXED() With {.value = 1} : mat.eM22 = New FIXED() With {.value = 1}
        Dim fmt As UInteger = If(useGrayBitmap, GGO_GRAY8_BITMAP, GGO_BITMAP)

        Using bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp)
            Dim hdc As IntPtr = g.GetHdc()
            Dim hOld As IntPtr = SelectObject(hdc, hFont)
            Try
                Dim gm As New GLYPHMETRICS()
                ' The first call, with a zero-size buffer, only fills gm and returns the byte
                ' count the bitmap needs.
                Dim needed As UInteger = GetGlyphOutlineW(hdc, CUInt(codepoint), fmt, gm, 0, Nothing, mat)
                Dim res As New GdiGlyphResult() With {
                    .BBW = Math.Max(1, CInt(gm.gmBlackBoxX)), .BBH = Math.Max(1, CInt(gm.gmBlackBoxY)),
                    .AdvanceX = gm.gmCellIncX, .RowBytesTopDown = New List(Of Byte())()}
                res.OffsetX = gm.gmptGlyphOrigin.X
                ' Origin Y is the top of the box above the baseline, so subtracting the height
                ' gives its bottom; for example, origin Y 10 with BBH 13 gives -3.
                res.OffsetY = gm.gmptGlyphOrigin.Y - res.BBH
                Dim rowStride As Integer = CInt(Math.Ceiling(res.BBW / 8.0))

                ' A blank glyph such as a space reports 0 bytes, and a failure returns GDI_ERROR;
                ' either way the result keeps the metrics and gets BBH zeroed rows of the usual
                ' width.
                If needed = GDI_ERROR OrElse needed = 0UI Then
                    For r As Integer = 0 To res.BBH - 1
                        res.RowBytesTopDown.Add(New Byte(Math.Max(0, rowStride - 1)) {})
                    Next
                    Return res
                End If

                Dim buf(CInt(needed) - 1) As Byte
                GetGlyphOutlineW(hdc, CUInt(codepoint), fmt, gm, needed, buf, mat)

                If useGrayBitmap Then
                    ' Gray rows hold one byte per pixel, padded to a multiple of 4; for example,
                    ' BBW 10 uses 12 bytes per row.
                    Dim grayStride As Integer = CInt(Math.Ceiling(res.BBW / 4.0)) * 4
                    For r As Integer = 0 To res.BBH - 1
                        Dim row(Math.Max(0, rowStride - 1)) As Byte
                        Dim srcRow As Integer = r * grayStride
                        For c As Integer = 0 To res.BBW - 1
                            Dim idx As Integer = srcRow + c
                            ' Indices past the end of the buffer read as 0, so a short buffer
                            ' gives blank pixels instead of an exception.
                            Dim level As Integer = If(idx < buf.Length, buf(idx), 0)
                            ' Levels run from 0 to 64, so 32 or more means at least half coverage.
                            If level >= 32 Then row(c \ 8) = CByte(row(c \ 8) Or CByte(1 << (7 - (c Mod 8))))
                        Next
                        res.RowBytesTopDown.Add(row)
                    Next
                Else
                    ' Monochrome rows are padded to 4-byte boundaries and are already packed MSB
                    ' first; for example, BBW 10 has 4 source bytes per row, and only the first 2
                    ' are copied.
                    Dim monoStride As Integer = CInt(Math.Ceiling(res.BBW / 32.0)) * 4
                    For r As Integer = 0 To res.BBH - 1
                        Dim row(Math.Max(0, rowStride - 1)) As Byte
                        Dim srcRow As Integer = r * monoStride
                        For b As Integer = 0 To rowStride - 1
                            If srcRow + b < buf.Length Then row(b) = buf(srcRow + b)
                        Next
                        res.RowBytesTopDown.Add(row)
                    Next
                End If
                Return res
            Finally
                SelectObject(hdc, hOld)
                g.ReleaseHdc(hdc)
            End Try
        End Using
    End Function
End Module
