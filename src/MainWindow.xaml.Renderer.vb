Partial Public Class MainWindow
    ' Render caches. Each is keyed by every render-affecting setting plus the font family
    ' object, so changing the style, size, range or font forces a fresh render.
    Private _sndCacheKey As String
    ''' <summary>
    ''' Compared by reference, so a family from a reloaded collection misses the cache even under
    ''' the same name.
    ''' </summary>
    Private _sndCacheFamily As Drawing.FontFamily
    Private _sndCache() As RenderedGlyph

    ''' <summary>
    ''' BDF metrics after weight and tracking, before manual overrides.
    ''' </summary>
    Private _bdfCacheKey As String
    Private _bdfCacheFamily As Drawing.FontFamily
    Private _bdfCache As List(Of BdfIncPacker.BdfGlyphMetrics)

    ' Unadjusted BDF source glyphs, cached apart from the weight and tracking settings
    Private _bdfSourceKey As String
    Private _bdfSourceFamily As Drawing.FontFamily
    Private _bdfSourceCache As List(Of GdiGlyphMetrics.GdiGlyphResult)

    ' TRUE while a batch is being rendered. Manual glyph edits are not applied then.
    Private _batchRendering As Boolean

#Region "GDI rendering helpers"
    Private Function ApplyWeightToGdiGlyph(ByVal gm As GdiGlyphMetrics.GdiGlyphResult, ByVal weightAdjust As Integer) _
                               As GdiGlyphMetrics.GdiGlyphResult
        ' Thickens or thins a measured glyph by the weight adjustment, then re-measures
        ' its ink bounding box and repacks the rows.
        If weightAdjust = 0 OrElse gm.RowBytesTopDown.Count = 0 Then Return gm

        ' Expand each row's packed bits into a bool(,) with a 3-pixel margin around the glyph.
        Dim oldBBW As Integer = gm.BBW
        Dim oldBBH As Integer = gm.BBH
        ' Three pixels of margin on every side give the weight adjustment room to grow ink outward
        ' without clipping; ApplyWeightAdjust makes at most three passes.
        Dim paddedW As Integer = oldBBW + 6
        Dim paddedH As Integer = oldBBH + 6
        Dim bitmap(0 To paddedH - 1, 0 To paddedW - 1) As Boolean
        For ry = 0 To oldBBH - 1
            Dim byteSrc = gm.RowBytesTopDown(ry)
            For rx = 0 To oldBBW - 1
                Dim bytePos As Integer = rx \ 8
                Dim bitPos As Integer = 7 - (rx Mod 8)
                ' Rows are packed MSB first: bit 7 of byte 0 is the leftmost pixel. Bytes missing
                ' from a short row read as blank.
                If bytePos < byteSrc.Length AndAlso (byteSrc(bytePos) >> (bitPos And 7) And 1) = 1 Then
                    bitmap(ry + 3, rx + 3) = True
                End If
            Next
        Next

        GlyphRenderer.ApplyWeightAdjust(bitmap, weightAdjust)

        ' Re-measure the bounding box from the adjusted ink.
        Dim newTop As Integer = paddedH, newBot As Integer = -1, newLeft As Integer = paddedW, newRight As Integer = -1
        For py = 0 To paddedH - 1
            For px = 0 To paddedW - 1
                If bitmap(py, px) Then
                    If py < newTop Then newTop = py
                    If py > newBot Then newBot = py
                    If px < newLeft Then newLeft = px
                    If px > newRight Then newRight = px
                End If
            Next
        Next

        Dim result As New GdiGlyphMetrics.GdiGlyphResult With {
                .AdvanceX = gm.AdvanceX, .RowBytesTopDown = New List(Of Byte())
            }

        If newRight < 0 Then
            ' The glyph vanished at this weight: emit a blank 1x1 bitmap.
            result.BBW = 1
            result.BBH = 1
            result.OffsetX = gm.OffsetX
            result.OffsetY = gm.OffsetY
            result.RowBytesTopDown.Add(New Byte() {&H0})
            Return result
        End If

        result.BBW = newRight - newLeft + 1
        result.BBH = newBot - newTop + 1
        ' Bearings follow how far the ink grew. Ink that now starts one column further left
        ' (newLeft = 2) gives OffsetX - 1.
        result.OffsetX = gm.OffsetX + newLeft - 3
        ' The old bottom row sits at oldBBH - 1 + 3 in the padded grid. With oldBBH 10 and OffsetY
        ' -2, ink grown one row down (newBot 13) gives -2 + 12 - 13 = -3.
        result.OffsetY = gm.OffsetY + oldBBH - 1 + 3 - newBot ' keep the ink at the same height relative to the baseline

        ' Repacked MSB first with Ceiling(BBW / 8) bytes per row; BBW 9 gives 2 bytes.
        Dim bytesPerRow As Integer = CInt(Math.Ceiling(result.BBW / 8))
        For py = newTop To newBot
            Dim rowBytes(Math.Max(0, bytesPerRow - 1)) As Byte
            For byteIdx = 0 To bytesPerRow - 1
                Dim byteVal As Byte = &H0
                For bit = 0 To 7
                    Dim k As Integer = newLeft + byteIdx * 8 + bit
                    If k <= newRight AndAlso bitmap(py, k) Then
                        byteVal = byteVal Or CByte(1 << (7 - bit))
                    End If
                Next
                rowBytes(byteIdx) = byteVal
            Next
            result.RowBytesTopDown.Add(rowBytes)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The slider's ±50 maps to at most a quarter of the pixel size. +50 at 21 px gives 5.25,
    ''' rounded to 5 extra pixels; -25 at 16 px gives -2.
    ''' </summary>
    Private Function ComputeTrackingPx(ByVal trackingAdjust As Integer, ByVal pixelSize As Integer) As Integer
        ' Converts the tracking slider into extra pixels of advance between glyphs
        Return CInt(Math.Round(trackingAdjust / 50.0 * Math.Max(1, pixelSize) * 0.25))
    End Function

    Private Function GetBdfSourceGlyphs(ByVal job As BatchJob) As List(Of GdiGlyphMetrics.GdiGlyphResult)
        ' Caches source glyph metrics separately from weight/tracking, so moving those sliders
        ' doesn't re-measure the font.
        Dim key As String = String.Join("|", CInt(job.Style), job.StartCodepoint, job.EndCodepoint, job.Height,
                                        job.UseOldBdfEngine)
        ' The key leaves out weight, tracking, threshold and padding, which don't change the
        ' measured source glyphs.
        If _bdfSourceCache IsNot Nothing AndAlso key = _bdfSourceKey AndAlso
           Object.ReferenceEquals(job.FontFamilyObj, _bdfSourceFamily) Then
            Return _bdfSourceCache
        End If

        Dim metrics As New List(Of GdiGlyphMetrics.GdiGlyphResult)(job.EndCodepoint - job.StartCodepoint + 1)
        If job.UseOldBdfEngine Then
            ' The GDI+ path is given the family object for every glyph. The GDI path below creates
            ' one font handle by family name and shares it across the range.
            For codepoint = job.StartCodepoint To job.EndCodepoint
                metrics.Add(GdiGlyphMetrics.MeasureGlyphGdiPlus(job.FontFamilyObj, job.Style, job.Height, codepoint))
            Next
        Else
            Dim isItalic As Boolean = CBool(job.Style And Drawing.FontStyle.Italic)
            ' GDI weights: 700 is bold, 400 is regular.
            Dim weight As Integer = If(CBool(job.Style And Drawing.FontStyle.Bold), 700, 400)
            ' Height is the pixel size produced by PointsToPixels.
            Dim hFont As IntPtr = GdiGlyphMetrics.CreateHFont(job.FontFamilyObj.Name, Math.Max(1, job.Height), weight, isItalic)
            If hFont = IntPtr.Zero Then
                Throw New InvalidOperationException("Unable to create the selected GDI font.")
            End If
            Try
                For codepoint = job.StartCodepoint To job.EndCodepoint
                    metrics.Add(GdiGlyphMetrics.MeasureGlyph(hFont, codepoint, False))
                Next
            Finally
                ' Finally releases the handle even when a measurement throws.
                GdiGlyphMetrics.DeleteHFont(hFont)
            End Try
        End If
        ' The cache is stored only after the whole range has been measured, so a failure leaves
        ' the previous entry in place.
        _bdfSourceCache = metrics
        _bdfSourceKey = key
        _bdfSourceFamily = job.FontFamilyObj
        Return metrics
    End Function
#End Region

#Region "BDF rendering"
    Private Function ComputeBdfMetrics(ByVal job As BatchJob) As List(Of BdfIncPacker.BdfGlyphMetrics)
        ' Builds the BDF glyph metrics for a job, reusing the cached result when the key and
        ' font object are unchanged, then records the common cell limits and applies manual edits.
        ValidateRenderJob(job)
        Dim metrics As New List(Of BdfIncPacker.BdfGlyphMetrics)
        ' Tracking is scaled from the pixel height, the same value the preview uses.
        Dim trackingPx As Integer = ComputeTrackingPx(job.TrackingAdjust, job.Height)
        Dim key As String = RenderKey(job)
        ' RECOMPUTE IF THE SETTINGS HAVE CHANGED
        If _bdfCache Is Nothing OrElse key <> _bdfCacheKey OrElse
           Not Object.ReferenceEquals(job.FontFamilyObj, _bdfCacheFamily) Then
            Dim sourceGlyphs As List(Of GdiGlyphMetrics.GdiGlyphResult) = GetBdfSourceGlyphs(job)
            For i = 0 To sourceGlyphs.Count - 1
                Dim raw = sourceGlyphs(i)
                ' Copy so tracking doesn't alter the cached source glyph
                Dim adjusted As New GdiGlyphMetrics.GdiGlyphResult With {.BBW = raw.BBW, .BBH = raw.BBH,
                                                                         .OffsetX = raw.OffsetX,
                                                                         .OffsetY = raw.OffsetY, .AdvanceX = Math.Max(0,
                                                                                                                      raw.AdvanceX + trackingPx),
                                                                                                                      .RowBytesTopDown = raw.RowBytesTopDown}
                ' ApplyWeightToGdiGlyph builds new row lists and never writes into the shared
                ' RowBytesTopDown, so the cached source rows stay intact. At weight 0 it returns
                ' its argument unchanged.
                adjusted = ApplyWeightToGdiGlyph(adjusted, job.WeightAdjust)
                metrics.Add(BdfIncPacker.BuildGlyphMetrics(job.StartCodepoint + i, adjusted))
            Next
            ' Cache a copy of the computed metrics
            _bdfCache = New List(Of BdfIncPacker.BdfGlyphMetrics)(metrics)
            _bdfCacheKey = key
            _bdfCacheFamily = job.FontFamilyObj
        Else
            ' Working on a copy means the override replacements below never reach _bdfCache.
            metrics = New List(Of BdfIncPacker.BdfGlyphMetrics)(_bdfCache)
        End If

        ' Sets the limits of the glyph cells so the grid can be properly constructed
        Dim maxBBRightEdge As Integer = metrics.Max(Function(m) m.BBOffsetX + m.BBW)
        ' Example: glyph A with offset -1 and width 6 ends at 5; glyph B with offset 2 and width 7
        ' ends at 9. The cell then starts at -1 and is 10 wide. Max and Min need at least one
        ' glyph, which validation guarantees.
        _lastBdfMinOffsetX = metrics.Min(Function(m) m.BBOffsetX)
        _lastBdfMaxBBW = maxBBRightEdge - _lastBdfMinOffsetX
        _lastBdfMaxAscent = metrics.Max(Function(m) m.BBOffsetY + m.BBH)
        ' Descent is how far the lowest glyph reaches below the baseline, and is never negative.
        _lastBdfMaxDescent = Math.Max(0, 0 - metrics.Min(Function(m) m.BBOffsetY))

        ' Manual glyph edits whose ink array matches the current cell size replace the
        ' rendered glyph
        If Not _batchRendering AndAlso _manualGlyphOverrides.Count > 0 Then
            ' This cell height must equal the editor's cell in OpenPixelEditorForGlyphBdf, or the
            ' override is skipped.
            Dim cellH As Integer = _lastBdfMaxAscent + _lastBdfMaxDescent
            For i = 0 To metrics.Count - 1
                Dim ov As Boolean(,) = Nothing
                If _manualGlyphOverrides.TryGetValue(metrics(i).Codepoint, ov) AndAlso
                   ov.GetLength(0) = cellH AndAlso ov.GetLength(1) = _lastBdfMaxBBW Then
                    ' The edited cell is trimmed back to its ink, and the glyph keeps its original
                    ' advance.
                    metrics(i) = TrimBdfCellGridToMetrics(metrics(i).Codepoint, ov, _lastBdfMaxAscent,
                                                          _lastBdfMinOffsetX, metrics(i).DWidthX)
                End If
            Next
        End If

        ' Kept for the click handler, which maps grid cells back to these entries.
        _lastBdfMetrics = metrics
        Return metrics
    End Function

    Private Function TrimBdfCellGridToMetrics(ByVal codepoint As Integer, ByVal grid As Boolean(,), ByVal maxAscent As Integer,
                                        ByVal minOffsetX As Integer, ByVal advanceX As SByte) As BdfIncPacker.BdfGlyphMetrics
        ' The pixel editor works on a full-size cell. This trims an edited cell back down to
        ' the ink bounding box and packs it into BDF glyph metrics.
        Dim gridHeight As Integer = grid.GetLength(0)
        Dim gridWidth As Integer = grid.GetLength(1)
        Dim topRow As Integer = gridHeight
        Dim bottomRow As Integer = -1
        Dim leftCol As Integer = gridWidth
        Dim rightCol As Integer = -1
        For y = 0 To gridHeight - 1
            For x = 0 To gridWidth - 1
                If grid(y, x) Then
                    If y < topRow Then topRow = y
                    If y > bottomRow Then bottomRow = y
                    If x < leftCol Then leftCol = x
                    If x > rightCol Then rightCol = x
                End If
            Next
        Next
        ' Control characters and 127 are labelled in hex instead of as the character itself.
        Dim metric As New BdfIncPacker.BdfGlyphMetrics With {
            .Codepoint = codepoint, .DWidthX = advanceX, .DWidthY = 0,
            .CharLabel = If(codepoint < 32 OrElse codepoint = 127, $"0x{codepoint:X2}", Char.ConvertFromUtf32(codepoint))
        }

        ' A completely empty glyph becomes a blank 1x1 bitmap that keeps its advance width
        If rightCol < 0 Then
            metric.BBW = 1 : metric.BBH = 1 : metric.BBOffsetX = 0 : metric.BBOffsetY = 0
            metric.Bytes = New Byte() {&H0}
            Return metric
        End If

        ' BDF stores dimensions and bearings in single bytes
        Dim inkWidth As Integer = rightCol - leftCol + 1
        Dim inkHeight As Integer = bottomRow - topRow + 1
        metric.BBW = inkWidth
        metric.BBH = inkHeight
        Dim offsetX As Integer = leftCol + minOffsetX
        ' With maxAscent 12, topRow 2 and inkHeight 9, the ink ends on row 10, so offsetY = 12 - 9
        ' - 2 = 1, one pixel above the baseline. ExpandBdfMetricToCellGrid reverses this.
        Dim offsetY As Integer = maxAscent - inkHeight - topRow
        If inkWidth > 255 OrElse inkHeight > 255 OrElse offsetX < -128 OrElse offsetX > 127 OrElse offsetY < -128 OrElse
           offsetY > 127 Then
            Throw New ArgumentException("Edited glyph exceeds the BDF format's byte-sized dimensions or signed bearings.")
        End If
        metric.BBOffsetX = CSByte(offsetX)
        metric.BBOffsetY = CSByte(offsetY)
        Dim bytesPerRow As Integer = CInt(Math.Ceiling(inkWidth / 8.0))
        ' Bytes are stored row by row, Ceiling(inkWidth / 8) per row: a 9x9 glyph takes 18 bytes.
        Dim bytes(0 To Math.Max(0, bytesPerRow * inkHeight - 1)) As Byte
        Dim byteIndex As Integer = 0
        For y = topRow To bottomRow
            For xByte = 0 To bytesPerRow - 1
                Dim value As Byte = 0
                For bit = 0 To 7
                    Dim sourceX As Integer = leftCol + xByte * 8 + bit
                    If sourceX <= rightCol AndAlso grid(y, sourceX) Then value = value Or CByte(1 << (7 - bit))
                Next
                bytes(byteIndex) = value
                byteIndex += 1
            Next
        Next
        metric.Bytes = bytes
        Return metric
    End Function

    Private Function ExpandBdfMetricToCellGrid(ByVal m As BdfIncPacker.BdfGlyphMetrics, ByVal cellW As Integer,
                                        ByVal cellH As Integer, ByVal maxAscent As Integer,
                                        ByVal minOffsetX As Integer) As Boolean(,)
        ' The reverse of TrimBdfCellGridToMetrics: unpacks a BDF glyph into a full-size cell
        ' aligned on the common baseline, so the pixel editor can work on it.
        Dim grid(0 To cellH - 1, 0 To cellW - 1) As Boolean
        Dim bytesPerRow As Integer = CInt(Math.Ceiling(m.BBW / 8.0))
        For y = 0 To m.BBH - 1
            For x = 0 To m.BBW - 1
                Dim byteIdx As Integer = y * bytesPerRow + (x \ 8)
                Dim bitPos As Integer = 7 - (x Mod 8)
                If byteIdx < m.Bytes.Length AndAlso ((m.Bytes(byteIdx) >> (bitPos And 7)) And 1) = 1 Then
                    ' gy places the glyph so its bottom row lands at its baseline offset. gx
                    ' shifts by the common left bearing so all glyphs share one origin.
                    Dim gy As Integer = maxAscent - m.BBOffsetY - m.BBH + y
                    Dim gx As Integer = m.BBOffsetX - minOffsetX + x
                    ' Pixels that fall outside the cell are dropped, not wrapped.
                    If gy >= 0 AndAlso gy < cellH AndAlso gx >= 0 AndAlso gx < cellW Then grid(gy, gx) = True
                End If
            Next
        Next
        Return grid
    End Function

    Private Sub OpenPixelEditorForGlyphBdf(ByVal glyphIndex As Integer)
        ' OPENS THE PIXEL EDITOR ON A BDF GLYPH. ANY CHANGES ARE RETURNED THROUGH EDITEDINK
        ' WHEN THE DIALOG CLOSES AND ARE KEPT AS A MANUAL OVERRIDE
        Dim metric = _lastBdfMetrics(glyphIndex)
        ' Editing happens on a uniform cell as wide as the widest glyph and as tall as the
        ' full ascent + descent.
        Dim cellW As Integer = _lastBdfMaxBBW
        Dim cellH As Integer = _lastBdfMaxAscent + _lastBdfMaxDescent
        Dim ink As Boolean(,)
        Dim override As Boolean(,) = Nothing
        ' A saved override is reused only while it still fits the current common cell.
        If _manualGlyphOverrides.TryGetValue(metric.Codepoint, override) AndAlso
           override.GetLength(0) = cellH AndAlso override.GetLength(1) = cellW Then
            ink = CType(override.Clone(), Boolean(,))
        Else
            ink = ExpandBdfMetricToCellGrid(metric, cellW, cellH, _lastBdfMaxAscent, _lastBdfMinOffsetX)
        End If

        Dim dlg As New PixelEditorWindow(cellW, cellH, ink, metric.Codepoint) With {.Owner = Me}
        If dlg.ShowDialog() = True Then
            ' Save the glyph in the manual glyph override collection and then
            ' re-render the glyph from that
            _manualGlyphOverrides(metric.Codepoint) = dlg.EditedInk
            AutoRedraw()
        End If
    End Sub

    ''' <summary>
    ''' Draws the preview grid at 6x. It reads the _lastBdf* cell limits, so it must follow
    ''' ComputeBdfMetrics for the same metrics. It also records the cell layout for click mapping.
    ''' </summary>
    Private Function BuildBdfPreviewBitmap(ByVal metrics As List(Of BdfIncPacker.BdfGlyphMetrics), ByVal pixelSize As Integer,
                                       ByVal trackingAdjust As Integer) As Drawing.Bitmap
        ' Padding is an eighth of the pixel size, at least 1 px.
        Dim cellPadding As Integer = Math.Max(1, pixelSize \ 8)

        ' Every glyph gets a cell of the same size: the widest glyph plus the full ascent
        ' and descent, with padding and the positive tracking on both sides
        Dim maxBBW As Integer = _lastBdfMaxBBW
        Dim maxAscent As Integer = _lastBdfMaxAscent
        Dim maxDescent As Integer = _lastBdfMaxDescent
        Dim combinedHeight As Integer = maxAscent + maxDescent
        ' Only positive tracking widens the cells. It is added on both sides, at 6x.
        Dim trackingPx As Integer = Math.Max(0, ComputeTrackingPx(trackingAdjust, pixelSize)) * 6
        ' Example: at 16 px with the widest glyph 10, height 20 and no tracking, padding is 2 and
        ' the cell is 72x132.
        Dim cellW As Integer = (maxBBW + cellPadding) * 6 + 2 * trackingPx
        Dim cellH As Integer = (combinedHeight + cellPadding) * 6

        Dim cols As Integer = ComputeGridColumns(metrics.Count, cellW, cellH)
        Dim rows As Integer = CInt(Math.Ceiling(metrics.Count / cols))
        _lastCols = cols
        _lastCellW = cellW
        _lastCellH = cellH

        Dim pageW As Integer = cols * cellW
        Dim pageH As Integer = rows * cellH
        Dim bmp As New Drawing.Bitmap(pageW, pageH)

        Using g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
            g.Clear(Drawing.Color.FromArgb(255, 18, 12, 12))

            ' Draw the cell grid outlines
            Using gridPen As New Drawing.Pen(Drawing.Color.FromArgb(255, 60, 40, 40))
                ' Outlines cover every cell of the last row, including empty ones.
                For i = 0 To cols * rows - 1
                    Dim r As Integer = i \ cols
                    Dim c As Integer = i Mod cols
                    g.DrawRectangle(gridPen, c * cellW, r * cellH, cellW - 1, cellH - 1)
                Next
            End Using

            ' Render the glyphs
            Using inkBrush As New Drawing.SolidBrush(Drawing.Color.White)
                For i = 0 To metrics.Count - 1
                    Dim r As Integer = i \ cols
                    Dim c As Integer = i Mod cols
                    Dim m = metrics(i)
                    ' The baseline sits half the padding plus the full ascent below the cell top.
                    Dim baselineY As Integer = r * cellH + (cellPadding \ 2 + maxAscent) * 6
                    Dim originX As Integer = c * cellW + (cellPadding \ 2) * 6 + trackingPx
                    Dim bytesPerRow As Integer = CInt(Math.Ceiling(m.BBW / 8.0))

                    For y = 0 To m.BBH - 1
                        For x = 0 To m.BBW - 1
                            Dim byteIdx As Integer = y * bytesPerRow + (x \ 8)
                            Dim bitPos As Integer = 7 - (x Mod 8)
                            If byteIdx < m.Bytes.Length AndAlso ((m.Bytes(byteIdx) >> (bitPos And 7)) And 1) = 1 Then
                                ' x shifts by the common left bearing, so glyphs line up as they
                                ' do in the editor cell.
                                Dim px As Integer = originX + (m.BBOffsetX - _lastBdfMinOffsetX + x) * 6
                                Dim py As Integer = baselineY - (m.BBOffsetY + m.BBH - y) * 6
                                g.FillRectangle(inkBrush, px, py, 6, 6)
                            End If
                        Next
                    Next
                Next
            End Using
        End Using

        ' Return the finished bitmap
        Return bmp
    End Function

    Private Function BuildBdfTftCanvasBitmap(ByVal metrics As List(Of BdfIncPacker.BdfGlyphMetrics),
                                         ByVal pixelSize As Integer) As Drawing.Bitmap
        ' Lays the glyphs out as running text at 1:1 scale. Each glyph advances by the larger
        ' of its DWidthX and its bounding box width, plus padding, so narrow glyphs sit
        ' closer to their neighbours.
        Dim cellPadding As Integer = Math.Max(1, pixelSize \ 8)
        ' Screen width comes from the text box, with the same fallback to 320 below 8 px as
        ' RenderTftViewport.
        Dim baseY As Integer, viewW As Integer
        If Not Integer.TryParse(Me.txtTftWidth.Text, viewW) OrElse viewW < 8 Then viewW = 320
        ' Lines are 1.4 times the pixel size apart, and the baseline sits a quarter of the pixel
        ' size above each line's bottom. At 16 px, lines are 22 apart and the first baseline is at
        ' y 18.
        Dim lineHeight As Integer = Math.Max(1, CInt(Math.Round(pixelSize * 1.4)))

        ' Lay the text out into lines, wrapping at the TFT screen width.
        Dim lines As New List(Of List(Of BdfIncPacker.BdfGlyphMetrics))
        Dim cur As New List(Of BdfIncPacker.BdfGlyphMetrics)
        Dim lineWidth As Integer = 0
        For Each gm As BdfIncPacker.BdfGlyphMetrics In metrics
            Dim advance As Integer = Math.Max(CInt(gm.DWidthX), gm.BBW) + cellPadding
            ' A glyph wider than the screen still goes onto an empty line, so every glyph is
            ' placed.
            If lineWidth + advance > viewW AndAlso cur.Count > 0 Then
                lines.Add(cur) : cur = New List(Of BdfIncPacker.BdfGlyphMetrics) : lineWidth = 0
            End If
            cur.Add(gm)
            lineWidth += advance
        Next
        If cur.Count > 0 Then lines.Add(cur)
        ' An empty list still yields one line, so the bitmap has a height.
        If lines.Count = 0 Then lines.Add(New List(Of BdfIncPacker.BdfGlyphMetrics))

        ' Make the bitmap
        Dim bmp As New Drawing.Bitmap(Math.Max(1, viewW), Math.Max(1, lines.Count * lineHeight))
        Using g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
            g.Clear(Drawing.Color.Black)
            Using brush As New Drawing.SolidBrush(Drawing.Color.White)
                For rowIdx = 0 To lines.Count - 1
                    baseY = (rowIdx + 1) * lineHeight - CInt(Math.Round(pixelSize * 0.25))
                    Dim pen As Integer = 0
                    For Each gm As BdfIncPacker.BdfGlyphMetrics In lines(rowIdx)
                        Dim bytesPerRow As Integer = CInt(Math.Ceiling(gm.BBW / 8.0))
                        For y = 0 To gm.BBH - 1
                            For x = 0 To gm.BBW - 1
                                Dim byteIdx As Integer = y * bytesPerRow + (x \ 8)
                                Dim bitPos As Integer = 7 - (x Mod 8)
                                If byteIdx < gm.Bytes.Length AndAlso ((gm.Bytes(byteIdx) >> (bitPos And 7)) And 1) = 1 Then
                                    Dim px As Integer = pen + gm.BBOffsetX + x
                                    Dim py As Integer = baseY - (gm.BBOffsetY + gm.BBH - y)
                                    ' Ink past the bitmap edges is clipped.
                                    If px >= 0 AndAlso px < bmp.Width AndAlso py >= 0 AndAlso py < bmp.Height Then
                                        g.FillRectangle(brush, px, py, 1, 1)
                                    End If
                                End If
                            Next
                        Next
                        pen += Math.Max(CInt(gm.DWidthX), gm.BBW) + cellPadding
                    Next
                Next
            End Using
        End Using
        Return bmp
    End Function

    Private Sub ShowBdfPreview(ByVal metrics As List(Of BdfIncPacker.BdfGlyphMetrics), ByVal pixelSize As Integer,
                               ByVal trackingAdjust As Integer)
        ' Clearing the glyph list routes preview clicks to the BDF editor and makes TFT panning
        ' use the fixed 8-px step.
        _lastGlyphs = Nothing
        Using bmp As Drawing.Bitmap = BuildBdfPreviewBitmap(metrics, pixelSize, trackingAdjust)
            imgPreview.Source = ToImageSource(bmp)
            _lastGridPixelWidth = bmp.Width
            _lastGridPixelHeight = bmp.Height
        End Using

        ' The TFT canvas shows the glyphs at 1:1 with their proportional advances
        If _tftCanvas IsNot Nothing Then _tftCanvas.Dispose()
        _tftCanvas = BuildBdfTftCanvasBitmap(metrics, pixelSize)
        _tftPanX = 0 : _tftPanY = 0
        If _tftMode Then RenderTftViewport()
        FitZoomToWindow()
    End Sub
#End Region

#Region "SND rendering"
    Private Function BuildGlyphGridBitmap(ByVal glyphs As List(Of RenderedGlyph)) As Drawing.Bitmap
        ' Preview grid at 6x scale with a cell outline around every glyph.
        Dim cellW As Integer = glyphs(0).Width * 6 + 12
        Dim cellH As Integer = glyphs(0).Height * 6 + 12
        Dim cols As Integer = ComputeGridColumns(glyphs.Count, cellW, cellH)
        Dim rows As Integer = CInt(Math.Ceiling(glyphs.Count / cols))

        ' Recorded for the click handler in imgPreview_MouseLeftButtonDown.
        _lastCols = cols
        _lastCellW = cellW
        _lastCellH = cellH

        Dim bmp As New Drawing.Bitmap(cols * cellW, rows * cellH)

        Using g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
            g.Clear(Drawing.Color.FromArgb(255, 18, 12, 12))
            Using pen As New Drawing.Pen(Drawing.Color.FromArgb(255, 60, 40, 40))

                ' Cell render section
                For i = 0 To glyphs.Count - 1
                    Dim gph = glyphs(i)
                    Dim c = i Mod cols
                    Dim r = i \ cols
                    Dim ox = c * cellW
                    Dim oy = r * cellH
                    g.DrawRectangle(pen, ox, oy, cellW - 1, cellH - 1)
                    Using cell As Drawing.Bitmap = GlyphRenderer.ToPreviewBitmap(gph, 6, Drawing.Color.White,
                                                                                 Drawing.Color.FromArgb(40, 20, 20))
                        ' The 6-px offset matches the margin included in the cell size.
                        g.DrawImage(cell, ox + 6, oy + 6)
                    End Using
                Next
            End Using

        End Using
        Return bmp
    End Function
#End Region
End Class
