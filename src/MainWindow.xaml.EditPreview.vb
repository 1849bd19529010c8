' Loads an existing .inc font into _editFont, shows its glyphs as a clickable 6x grid, lets the
' user repaint a glyph in PixelEditorWindow, and writes the font back with the same packers the
' batch uses. RefreshEditPreview has to run after every change. It recomputes the BDF cell limits
' (_editBdf*) and the grid geometry (_editCols, _editCellW, _editCellH, _editGridPixel*). The
' click handler reads that geometry to turn a mouse position into a glyph index. Edits go straight
' into _editFont's glyph lists and don't touch the main preview's override dictionary.
' _editFont.Format decides between the SND and BDF paths throughout.
Imports System.IO
Imports System.Windows
Imports System.Windows.Input

Partial Public Class MainWindow
    ''' <summary>
    ''' ShowDialog returns a nullable Boolean, so "&lt;&gt; True" treats both Cancel and Nothing as
    ''' no file chosen.
    ''' </summary>
    Private Sub btnOpenIncFile_Click(sender As Object, e As Windows.RoutedEventArgs)
        Dim dlg As New Microsoft.Win32.OpenFileDialog()
        dlg.Filter = "Positron .inc font files (*.inc)|*.inc|All files (*.*)|*.*"
        dlg.Title = "Open font .inc file"
        If dlg.ShowDialog() <> True Then Return

        Try
            ' Any exception from IncFontLoader or from drawing the preview goes to the Catch,
            ' which resets the tab.
            _editFont = IncFontLoader.LoadIncFile(dlg.FileName)
            Dim glyphCount As Integer = If(_editFont.Format = "SND",
                                           _editFont.SndGlyphs.Count, _editFont.BdfGlyphs.Count)
            ' The start codepoint is shown in decimal and in hex, for example "32 (0x20)".
            lblEditInfo.Text = $"{dlg.FileName}{Environment.NewLine}" &
                               $"{_editFont.Format} | Slot F{_editFont.Slot} | " &
                               $"{_editFont.Width}x{_editFont.Height} | {glyphCount} glyphs | " &
                               $"start codepoint {_editFont.StartCodepoint} (0x{_editFont.StartCodepoint:X2})"
            btnSaveIncFile.IsEnabled = True
            btnSaveIncFileAs.IsEnabled = True
            RefreshEditPreview()
        Catch ex As Exception
            ' Clearing _editFont and disabling both Save buttons means a failed load can't lead to
            ' saving a previously loaded font.
            _editFont = Nothing
            btnSaveIncFile.IsEnabled = False
            btnSaveIncFileAs.IsEnabled = False
            imgEditPreview.Source = Nothing
            lblEditInfo.Text = "No file loaded."
            GlassMessageDialog.ShowMessage(Me, "Couldn't load that file: " & ex.Message,
                                           "Load failed", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub btnSaveIncFile_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Overwrites the file the font was loaded from
        If _editFont IsNot Nothing Then SaveEditedFont(_editFont.SourcePath)
    End Sub

    Private Sub btnSaveIncFileAs_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Save As from the loaded *and* edited content
        If _editFont Is Nothing Then Return
        ' The default name is the loaded file's name. The dialog decides the starting folder.
        Dim dlg As New Microsoft.Win32.SaveFileDialog()
        dlg.Filter = "Positron .inc font files (*.inc)|*.inc|All files (*.*)|*.*"
        dlg.Title = "Save font .inc file as"
        dlg.FileName = Path.GetFileName(_editFont.SourcePath)
        If dlg.ShowDialog() <> True Then Return
        SaveEditedFont(dlg.FileName)
    End Sub

    ''' <summary>
    ''' Packs _editFont and writes it to filePath. Errors from packing or writing are shown in a
    ''' dialog and leave SourcePath unchanged.
    ''' </summary>
    Private Sub SaveEditedFont(ByVal filePath As String)
        Try
            ' Same packing as the batch - for a single loaded font here
            Dim incText As String
            If _editFont.Format = "BDF" Then
                ' BdfIncPacker.BuildIncFile takes a font name, and here it is guessed from the
                ' current SourcePath.
                Dim fontName As String = IncFontLoader.GuessFontNameFromFileName(_editFont.SourcePath)
                incText = BdfIncPacker.BuildIncFile(_editFont.Slot, _editFont.Width, _editFont.Height,
                                                    fontName, _editFont.BdfGlyphs)
            Else
                incText = SndPacker.BuildIncFile(_editFont.Slot, _editFont.Width, _editFont.Height,
                                                 _editFont.StartCodepoint, _editFont.SndGlyphs)
            End If
            File.WriteAllText(filePath, incText)
            ' Updated only after a successful write, so later Saves overwrite the new file and the
            ' next BDF save guesses the font name from it.
            _editFont.SourcePath = filePath
            GlassMessageDialog.ShowMessage(Me, "Saved:" & Environment.NewLine & filePath, "Done",
                                           MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            GlassMessageDialog.ShowMessage(Me, "Save failed: " & ex.Message, "Error",
                                           MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Redraws the edit grid. For BDF fonts it first derives a common cell from all glyph boxes.
    ''' For example, glyphs with (offsetX -1, width 5) and (offsetX 0, width 7) give min offset -1,
    ''' max right edge 7 and maxBBW 8. A glyph with offsetY 2 and height 8 reaches an ascent of 10,
    ''' and offsetY -3 gives a descent of 3.
    ''' </summary>
    Private Sub RefreshEditPreview()
        If _editFont Is Nothing Then Return
        Dim bmp As Drawing.Bitmap
        If _editFont.Format = "SND" Then
            bmp = BuildEditSndGridBitmap(_editFont.SndGlyphs)
        Else
            ' Proportional glyphs: measure a common cell from all glyph bounding boxes
            Dim maxRight As Integer = _editFont.BdfGlyphs.Max(Function(m) m.BBOffsetX + m.BBW)
            _editBdfMinOffsetX = _editFont.BdfGlyphs.Min(Function(m) m.BBOffsetX)
            _editBdfMaxBBW = maxRight - _editBdfMinOffsetX
            _editBdfMaxAscent = _editFont.BdfGlyphs.Max(Function(m) m.BBOffsetY + m.BBH)
            ' Descent is clamped at 0, so a font whose glyphs all sit above the baseline adds no
            ' extra rows.
            _editBdfMaxDescent = Math.Max(0, -_editFont.BdfGlyphs.Min(Function(m) m.BBOffsetY))
            bmp = BuildEditBdfGridBitmap(_editFont.BdfGlyphs)
        End If
        ' The bitmap size is stored so that clicks can be scaled back to bitmap pixels. The bitmap
        ' is then disposed because the image source no longer needs it.
        imgEditPreview.Source = ToImageSource(bmp)
        _editGridPixelWidth = bmp.Width
        _editGridPixelHeight = bmp.Height
        imgEditPreview.Width = bmp.Width
        imgEditPreview.Height = bmp.Height
        bmp.Dispose()
    End Sub

    ''' <summary>
    ''' Uses the main preview's layout: 6x scale with a 6-pixel margin on each side. For example, an
    ''' 8x16 glyph gets a 60x108 cell. Every cell takes its size from glyphs(0), so the list needs
    ''' at least one glyph.
    ''' </summary>
    Private Function BuildEditSndGridBitmap(ByVal glyphs As List(Of RenderedGlyph)) As Drawing.Bitmap
        Dim cellW As Integer = glyphs(0).Width * 6 + 12
        Dim cellH As Integer = glyphs(0).Height * 6 + 12
        Dim cols As Integer = ComputeGridColumns(glyphs.Count, cellW, cellH)
        Dim rows As Integer = CInt(Math.Ceiling(glyphs.Count / cols))
        _editCols = cols
        _editCellW = cellW
        _editCellH = cellH

        ' Not wrapped in Using because the bitmap is returned. RefreshEditPreview disposes it.
        Dim bmp As New Drawing.Bitmap(cols * cellW, rows * cellH)
        Using g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
            g.Clear(Drawing.Color.FromArgb(255, 18, 12, 12))
            Using pen As New Drawing.Pen(Drawing.Color.FromArgb(255, 60, 40, 40))
                For i = 0 To glyphs.Count - 1
                    Dim gph = glyphs(i)
                    Dim c = i Mod cols
                    Dim r = i \ cols
                    Dim ox = c * cellW
                    Dim oy = r * cellH
                    g.DrawRectangle(pen, ox, oy, cellW - 1, cellH - 1)
                    Using cell As Drawing.Bitmap = GlyphRenderer.ToPreviewBitmap(gph, 6, Drawing.Color.White,
                                                                               Drawing.Color.FromArgb(40, 20, 20))
                        g.DrawImage(cell, ox + 6, oy + 6)
                    End Using
                Next
            End Using
        End Using
        Return bmp
    End Function

    Private Function BuildEditBdfGridBitmap(ByVal metrics As List(Of BdfIncPacker.BdfGlyphMetrics)) As Drawing.Bitmap
        ' Same layout as the BDF preview grid, without tracking
        Dim cellH As Integer = Math.Max(1, _editBdfMaxAscent + _editBdfMaxDescent)
        ' Padding is one eighth of the cell height, at least 1. With ascent 12 and descent 4, pad
        ' is 2, so a cell is (maxBBW + 2) * 6 wide and (16 + 2) * 6 = 108 tall.
        Dim pad As Integer = Math.Max(1, cellH \ 8)
        Dim combinedHeight As Integer = _editBdfMaxAscent + _editBdfMaxDescent
        Dim cellW As Integer = (_editBdfMaxBBW + pad) * 6
        cellH = (combinedHeight + pad) * 6
        Dim cols As Integer = ComputeGridColumns(metrics.Count, cellW, cellH)
        Dim rows As Integer = CInt(Math.Ceiling(metrics.Count / cols))
        _editCols = cols
        _editCellW = cellW
        _editCellH = cellH

        Dim bmp As New Drawing.Bitmap(cols * cellW, rows * cellH)
        Using g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
            g.Clear(Drawing.Color.FromArgb(255, 18, 12, 12))
            Using pen As New Drawing.Pen(Drawing.Color.FromArgb(255, 60, 40, 40))
                ' Outlines cover every slot in the grid, including empty cells after the last
                ' glyph.
                For i = 0 To cols * rows - 1
                    Dim r = i \ cols
                    Dim c = i Mod cols
                    g.DrawRectangle(pen, c * cellW, r * cellH, cellW - 1, cellH - 1)
                Next
            End Using
            Using brush As New Drawing.SolidBrush(Drawing.Color.White)
                For i = 0 To metrics.Count - 1
                    Dim r = i \ cols
                    Dim c = i Mod cols
                    Dim m = metrics(i)
                    ' The baseline sits half the padding plus the maximum ascent below the top of
                    ' the cell, in 6x units. With pad 2 and ascent 12, that is (1 + 12) * 6 = 78
                    ' px.
                    Dim baseY As Integer = r * cellH + (pad \ 2 + _editBdfMaxAscent) * 6
                    Dim originX As Integer = c * cellW + (pad \ 2) * 6
                    ' Bitmap rows are packed most significant bit first and rounded up to whole
                    ' bytes. With BBW 10 there are 2 bytes per row, and x = 9 is bit 6 of the
                    ' second byte.
                    Dim bytesPerRow As Integer = CInt(Math.Ceiling(m.BBW / 8.0))
                    For y = 0 To m.BBH - 1
                        For x = 0 To m.BBW - 1
                            Dim bytePos = y * bytesPerRow + (x \ 8)
                            Dim bitPos = 7 - (x Mod 8)
                            ' The bytePos check skips bits beyond the end of a short Bytes array
                            ' instead of throwing.
                            If bytePos < m.Bytes.Length AndAlso ((m.Bytes(bytePos) >> (bitPos And 7)) And 1) = 1 Then
                                ' Each glyph is shifted by its bearing minus the smallest bearing,
                                ' so the glyph with the leftmost bearing starts right after the
                                ' cell's left padding.
                                Dim px As Integer = originX + (m.BBOffsetX - _editBdfMinOffsetX + x) * 6
                                ' The top of the bitmap is BBOffsetY + BBH above the baseline, and
                                ' each later row y is one pixel lower.
                                Dim py As Integer = baseY - (m.BBOffsetY + m.BBH - y) * 6
                                g.FillRectangle(brush, px, py, 6, 6)
                            End If
                        Next
                    Next
                Next
            End Using
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Turns a click into a glyph index using the geometry stored by the grid builders. All the
    ''' guards return early before any glyph is loaded or laid out.
    ''' </summary>
    Private Sub imgEditPreview_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If _editFont Is Nothing OrElse _editCellW <= 0 OrElse _editCellH <= 0 OrElse _editCols <= 0 OrElse
           imgEditPreview.ActualWidth <= 0 OrElse imgEditPreview.ActualHeight <= 0 OrElse
           _editGridPixelWidth <= 0 OrElse _editGridPixelHeight <= 0 Then Return

        Dim pos As Point = e.GetPosition(imgEditPreview)
        ' The image may be displayed at a different size than the bitmap. If a 780-px grid shows
        ' 390 px wide, scaleX is 2.
        Dim scaleX As Double = _editGridPixelWidth / imgEditPreview.ActualWidth
        Dim scaleY As Double = _editGridPixelHeight / imgEditPreview.ActualHeight
        Dim col As Integer = CInt(Math.Floor(pos.X * scaleX / _editCellW))
        Dim row As Integer = CInt(Math.Floor(pos.Y * scaleY / _editCellH))
        ' Row-major index. Clicks on empty trailing cells, or outside the glyph count, are
        ' rejected by the bounds checks below.
        Dim idx As Integer = row * _editCols + col

        If _editFont.Format = "SND" Then
            If idx < 0 OrElse idx >= _editFont.SndGlyphs.Count Then Return
            Dim glyph = _editFont.SndGlyphs(idx)
            Dim dlg As New PixelEditorWindow(glyph.Width, glyph.Height, glyph.Ink,
                                            glyph.Codepoint) With {.Owner = Me}
            If dlg.ShowDialog() = True Then
                ' The edited ink replaces the glyph in _editFont, and IsBlank is recomputed
                ' because the editor may have cleared or added every pixel.
                glyph.Ink = dlg.EditedInk
                glyph.IsBlank = Not GridHasInk(dlg.EditedInk)
                RefreshEditPreview()
            End If
        Else
            If idx < 0 OrElse idx >= _editFont.BdfGlyphs.Count Then Return
            Dim metric = _editFont.BdfGlyphs(idx)
            ' The BDF glyph is edited on the same uniform cell the grid uses, so its position
            ' matches what the user clicked.
            Dim cellW As Integer = _editBdfMaxBBW
            Dim cellH As Integer = _editBdfMaxAscent + _editBdfMaxDescent
            Dim ink As Boolean(,) = ExpandBdfMetricToCellGrid(metric, cellW, cellH, _editBdfMaxAscent,
                                                              _editBdfMinOffsetX)
            Dim dlg As New PixelEditorWindow(cellW, cellH, ink, metric.Codepoint) With {.Owner = Me}
            If dlg.ShowDialog() = True Then
                ' The edited cell is trimmed back to a tight bitmap that keeps the glyph's
                ' original advance (DWidthX). The new metric replaces the old one in the list.
                _editFont.BdfGlyphs(idx) = TrimBdfCellGridToMetrics(metric.Codepoint, dlg.EditedInk,
                                                                    _editBdfMaxAscent,
                                                                    _editBdfMinOffsetX, metric.DWidthX)
                RefreshEditPreview()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the grid as (row, column), the same layout PixelEditorWindow returns in EditedInk.
    ''' </summary>
    Private Function GridHasInk(ByVal grid As Boolean(,)) As Boolean
        For y = 0 To grid.GetLength(0) - 1
            For x = 0 To grid.GetLength(1) - 1
                If grid(y, x) Then Return True
            Next
        Next
        Return False
    End Function
End Class
