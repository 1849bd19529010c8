' Handles the preview, generate and batch actions of the main window, including the queue that
' "Make Set" fills from many fonts at once. Each action starts from a BatchJob, which
' ValidateRangeAndGetJob builds or btnMakeSet_Click assembles directly. The job is rendered
' through ComputeBdfMetrics for BDF or RenderJobGlyphs for SND. GenerateFilesForJob then writes
' its files into the folder that EnsureOutputFolder prepares. _batch is the shared queue, and
' lstBatch shows it as text that RefreshBatchList rebuilds after every change. RunJobs sets
' _batchRendering while it works, so the render methods leave manual pixel edits out of batch
' output.
Imports System.IO
Imports System.Windows
Imports System.Windows.Input

Partial Public Class MainWindow
    ''' <summary>
    ''' Renders the current settings once into the preview and writes nothing to disk. Invalid input
    ''' shows a warning and returns before the cursor changes. The debounce timer is stopped first
    ''' so that a pending auto-redraw doesn't render the same job again a moment later.
    ''' </summary>
    Private Sub btnRenderPreview_Click(sender As Object, e As Windows.RoutedEventArgs)
        _debounceTimer.Stop()
        Dim err As String = Nothing
        Dim job = ValidateRangeAndGetJob(err)
        If job Is Nothing Then GlassMessageDialog.ShowMessage(Me, err, "Fix input", MessageBoxButton.OK,
                                                               MessageBoxImage.Warning) : Return
        ' The Finally block puts the cursor back even when rendering throws.
        Cursor = Cursors.Wait
        Try
            ' ShowBdfPreview sets _lastGlyphs to Nothing, and the SND branch stores the glyph
            ' list. The preview click handler uses which one is set to decide how a click maps to
            ' a glyph.
            If job.Format = "BDF" Then
                Dim metrics = ComputeBdfMetrics(job)
                ShowBdfPreview(metrics, job.Height, job.TrackingAdjust)
            Else
                Dim glyphs = RenderJobGlyphs(job)
                _lastGlyphs = glyphs
                ShowGlyphGrid(glyphs)
            End If
        Catch ex As Exception
            GlassMessageDialog.ShowMessage(Me, "Render failed: " & ex.Message, "Error", MessageBoxButton.OK,
                                           MessageBoxImage.Error)
        Finally
            Cursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes the resolved absolute path back into txtOutputFolder, so the Path.Combine calls in
    ''' GenerateFilesForJob and the logs use the same folder that was created. For example, "out"
    ''' becomes AppContext.BaseDirectory plus "out". Directory.CreateDirectory also creates any
    ''' missing parent folders.
    ''' </summary>
    Private Sub EnsureOutputFolder()
        ' A relative output folder is resolved against the application folder
        If Not Path.IsPathRooted(txtOutputFolder.Text) Then txtOutputFolder.Text = Path.Combine(AppContext.BaseDirectory,
                                                                                                Me.txtOutputFolder.Text)
        If Not Directory.Exists(txtOutputFolder.Text) Then Directory.CreateDirectory(Me.txtOutputFolder.Text)
    End Sub

    ''' <summary>
    ''' incPath and bmpPath are ByRef outputs so that callers can report or log the paths actually
    ''' written. The BDF path ignores the glyphs argument, which callers pass as Nothing, and takes
    ''' its metrics from ComputeBdfMetrics instead. The .png always takes the .inc name with its
    ''' extension replaced.
    ''' </summary>
    Private Sub GenerateFilesForJob(ByVal job As BatchJob, ByVal glyphs As List(Of RenderedGlyph), ByRef incPath As String,
                                    ByRef bmpPath As String)
        ' Writes the .inc font file and a .png picture of its glyphs to the output folder
        Dim incContent As String
        Dim incFile As String
        If job.Format = "BDF" Then
            ' Besides returning the metrics, ComputeBdfMetrics stores the common cell limits
            ' (_lastBdfMaxBBW, ascent, descent, min offset) that BuildBdfPreviewBitmap reads. It
            ' therefore has to run before the bitmap is built.
            Dim bdfMetrics As List(Of BdfIncPacker.BdfGlyphMetrics) = ComputeBdfMetrics(job)

            incContent = BdfIncPacker.BuildIncFile(job.Slot, job.Width, job.Height, job.FontName, bdfMetrics)
            incFile = BdfIncPacker.BuildFileName(job.Slot, job.Width, job.Height, job.FontName, job.Style)
            incPath = Path.Combine(txtOutputFolder.Text, incFile)
            File.WriteAllText(incPath, incContent)

            bmpPath = Path.Combine(Me.txtOutputFolder.Text, Path.GetFileNameWithoutExtension(incFile) & ".png")
            ' BuildBdfPreviewBitmap also overwrites _lastCols, _lastCellW and _lastCellH, the
            ' geometry the main preview's click handler uses. The Using block disposes the bitmap
            ' once it is saved.
            Using bmp As Drawing.Bitmap = BuildBdfPreviewBitmap(bdfMetrics, job.Height, job.TrackingAdjust)
                bmp.Save(bmpPath, Drawing.Imaging.ImageFormat.Png)
            End Using
        Else
            ' The SND packer needs the rendered glyph list, so this branch requires glyphs to be
            ' non-Nothing.
            incContent = SndPacker.BuildIncFile(job.Slot, job.Width, job.Height, job.StartCodepoint, glyphs)
            incFile = SndPacker.BuildFileName(job.Slot, job.Width, job.Height, job.FontName, job.Style)
            incPath = Path.Combine(Me.txtOutputFolder.Text, incFile)
            File.WriteAllText(incPath, incContent)

            bmpPath = Path.Combine(Me.txtOutputFolder.Text, Path.GetFileNameWithoutExtension(incFile) & ".png")
            SaveGlyphGridBmp(glyphs, bmpPath)
        End If
    End Sub

    ''' <summary>
    ''' Saves the glyphs as a black-and-white sheet at 6x scale, with a 2-pixel black border around
    ''' each glyph. Every cell takes its size from glyphs(0), so the list needs at least one glyph.
    ''' For 8x12 glyphs a cell is 52x76 pixels.
    ''' </summary>
    Private Sub SaveGlyphGridBmp(ByVal glyphs As List(Of RenderedGlyph), ByVal filePath As String)
        Dim cellW As Integer = glyphs(0).Width * 6 + 4
        Dim cellH As Integer = glyphs(0).Height * 6 + 4
        ' ComputeGridColumns keeps the sheet roughly square. For 95 glyphs in 52x76 cells it gives
        ' round(sqrt(95*76/52)) = 12 columns, and Ceiling(95/12) = 8 rows, so the last row is
        ' partly empty.
        Dim cols As Integer = ComputeGridColumns(glyphs.Count, cellW, cellH)
        Dim rows As Integer = CInt(Math.Ceiling(glyphs.Count / cols))

        Using bmp As New Drawing.Bitmap(cols * cellW, rows * cellH)
            Using g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
                g.Clear(Drawing.Color.Black)
                For i = 0 To glyphs.Count - 1
                    Dim gph = glyphs(i)
                    ' Glyphs fill the sheet row by row: index i sits in column i Mod cols and row
                    ' i \ cols.
                    Dim c = i Mod cols
                    Dim r = i \ cols
                    Using cell As Drawing.Bitmap = GlyphRenderer.ToPreviewBitmap(gph, 6, Drawing.Color.White,
                                                                                 Drawing.Color.Black)
                        ' The +2 offset centres the 6x glyph inside its cell, which leaves a
                        ' 4-pixel gap between neighbouring glyphs.
                        g.DrawImage(cell, c * cellW + 2, r * cellH + 2)
                    End Using
                Next
            End Using
            bmp.Save(filePath, Drawing.Imaging.ImageFormat.Png)
        End Using
    End Sub

    ''' <summary>
    ''' Renders the current settings, refreshes the preview, then writes the .inc and .png files.
    ''' _batchRendering is False here, so manual pixel edits are included in the output. A failure
    ''' at any step (creating the folder, rendering or writing) shows one error dialog.
    ''' </summary>
    Private Sub btnGenerate_Click(sender As Object, e As Windows.RoutedEventArgs)
        _debounceTimer.Stop()
        Dim err As String = Nothing
        Dim job = ValidateRangeAndGetJob(err)
        If job Is Nothing Then GlassMessageDialog.ShowMessage(Me, err, "Fix input", MessageBoxButton.OK,
                                                               MessageBoxImage.Warning) : Return
        Cursor = Cursors.Wait
        Try
            EnsureOutputFolder()
            ' RENDER + PREVIEW
            Dim glyphs As List(Of RenderedGlyph) = Nothing
            ' glyphs stays Nothing for BDF, because GenerateFilesForJob takes its BDF data from
            ' ComputeBdfMetrics.
            If job.Format = "BDF" Then
                Dim bdfMetrics = ComputeBdfMetrics(job)
                ShowBdfPreview(bdfMetrics, job.Height, job.TrackingAdjust)
            Else
                glyphs = RenderJobGlyphs(job)
                _lastGlyphs = glyphs
                ShowGlyphGrid(glyphs)
            End If
            ' GENERATE, then tell the user which files were written
            Dim incPath As String = Nothing
            Dim bmpPath As String = Nothing
            ' The dialog lists the paths that GenerateFilesForJob returned through its ByRef
            ' arguments.
            GenerateFilesForJob(job, glyphs, incPath, bmpPath)
            GlassMessageDialog.ShowMessage(Me, $"Generated:{Environment.NewLine}{incPath}{Environment.NewLine}{bmpPath}",
                                           "Done", MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            GlassMessageDialog.ShowMessage(Me, "Generation failed: " & ex.Message, "Error", MessageBoxButton.OK,
                                           MessageBoxImage.Error)
        Finally
            Cursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' The dialog opens at the last folder chosen in either browse dialog, but only if that folder
    ''' still exists. Cancelling leaves both the text box and _lastDialogFolder unchanged.
    ''' </summary>
    Private Sub btnBrowseOutput_Click(sender As Object, e As Windows.RoutedEventArgs)
        Using browseDialog As New Windows.Forms.FolderBrowserDialog
            If IO.Directory.Exists(_lastDialogFolder) Then browseDialog.SelectedPath = _lastDialogFolder
            Dim response As System.Windows.Forms.DialogResult = browseDialog.ShowDialog()
            If response = Windows.Forms.DialogResult.OK Then
                txtOutputFolder.Text = browseDialog.SelectedPath
                _lastDialogFolder = browseDialog.SelectedPath
            End If
        End Using
    End Sub

    Private Sub btnAddToBatch_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' If the current settings are valid, the job gets added on to the end of the batch
        Dim err As String = Nothing

        Dim job = ValidateRangeAndGetJob(err)
        If job Is Nothing Then GlassMessageDialog.ShowMessage(Me, err, "Fix input", MessageBoxButton.OK,
                                                               MessageBoxImage.Warning) : Return
        ' The job is a new object filled with the settings as they are now. Later changes in the
        ' UI don't alter queued jobs.
        _batch.Add(job)
        RefreshBatchList()
    End Sub

    ''' <summary>
    ''' Assigning a freshly built list makes lstBatch show each job's current ToString. List
    ''' positions match _batch indices, and btnRemoveJob_Click relies on that.
    ''' </summary>
    Private Sub RefreshBatchList()
        lstBatch.ItemsSource = Nothing
        lstBatch.ItemsSource = _batch.Select(Function(j) j.ToString()).ToList()
    End Sub

    Private Sub btnRemoveJob_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' SelectedIndex is -1 when nothing is selected, so the click does nothing in that case.
        If lstBatch.SelectedIndex >= 0 Then
            _batch.RemoveAt(lstBatch.SelectedIndex)
            RefreshBatchList()
        End If
    End Sub

    Private Sub btnClearBatch_Click(sender As Object, e As Windows.RoutedEventArgs)
        _batch.Clear()
        RefreshBatchList()
    End Sub

    Private Sub btnSetFontsAll_Click(sender As Object, e As Windows.RoutedEventArgs)
        lstSetFonts.SelectAll()
    End Sub

    Private Sub btnSetFontsNone_Click(sender As Object, e As Windows.RoutedEventArgs)
        lstSetFonts.UnselectAll()
    End Sub

    ''' <summary>
    ''' Creates one job per selected font, and all of them share the current settings. Slots count
    ''' up from the start of the slot range and wrap back past its end. Every check happens before
    ''' anything is queued, so a set is added completely or not at all.
    ''' </summary>
    Private Sub btnMakeSet_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' Validate the user input
        Dim selected As List(Of String) = lstSetFonts.SelectedItems.Cast(Of String).ToList()
        If selected.Count = 0 Then
            GlassMessageDialog.ShowMessage(Me, "Select at least one font in the list.", "Nothing selected",
                                           MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Dim slotStart As Integer
        Dim slotEnd As Integer
        If Not Integer.TryParse(txtSlotRangeStart.Text, slotStart) OrElse Not Integer.TryParse(txtSlotRangeEnd.Text,
                                                                                               slotEnd) Then
            GlassMessageDialog.ShowMessage(Me, "Slot range must be numbers.", "Fix slot range", MessageBoxButton.OK,
                                           MessageBoxImage.Warning)
            Return
        End If
        ' Together with the next check, this enforces 0 <= start <= end <= 255.
        If slotStart < 0 OrElse slotEnd > 255 Then
            GlassMessageDialog.ShowMessage(Me, "Slot range must stay within 0..255.", "Fix slot range",
                                           MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        If slotEnd < slotStart Then
            GlassMessageDialog.ShowMessage(Me, "Slot range end must be >= start.", "Fix slot range",
                                           MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        ' Inclusive count. For example, slots 10 to 12 give 3 slots.
        Dim slotCount As Integer = slotEnd - slotStart + 1

        ' Shows the warning if user selects more fonts than slots available
        If selected.Count > slotCount Then
            ' The user is asked to confirm only when the fonts outnumber the slots; answering No
            ' or closing the dialog cancels the set.
            Dim fontResponse = GlassMessageDialog.ShowMessage(Me,
               $"You have {selected.Count} fonts selected but only " &
               $"{slotCount} slots (F{slotStart}-F{slotEnd}) available.{Environment.NewLine}{Environment.NewLine}" &
               $"All selected fonts will be added to the Batch queue. After F{slotEnd}, slot numbering " &
               $"will wrap back to F{slotStart} and repeat. Output filenames will be checked for collisions " &
               $"before any jobs are added.{Environment.NewLine}{Environment.NewLine}Continue?", "Reuse slot range",
                                                                MessageBoxButton.YesNo, MessageBoxImage.Warning)
            If fontResponse <> MessageBoxResult.Yes Then Return
        End If

        ' Read the shared settings for every job of the set
        Dim startCp As Integer, endCp As Integer
        ' Only the order of the codepoints is checked here. The BMP and 2000-glyph limits are
        ' enforced later, by ValidateRenderJob at render time.
        If Not Integer.TryParse(txtStartCp.Text.Trim(), startCp) OrElse
           Not Integer.TryParse(txtEndCp.Text.Trim(), endCp) OrElse endCp < startCp Then
            GlassMessageDialog.ShowMessage(Me, "Fix the Start/End codepoint range on the Font & Preview tab first.",
                                           "Fix input", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        Dim glyphWidth As Integer, glyphHeight As Integer
        If Not Integer.TryParse(txtWidth.Text, glyphWidth) OrElse Not Integer.TryParse(txtHeight.Text, glyphHeight) Then
            GlassMessageDialog.ShowMessage(Me, "Fix the Width/Height on the Font & Preview tab first.",
                                           "Fix input", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        ' Matches ValidateRangeAndGetJob: in BDF mode the height box holds points. For example, 12
        ' pt becomes 16 px.
        If CurrentFormat() = "BDF" Then glyphHeight = PointsToPixels(glyphHeight)
        Dim padUp As Integer, padDown As Integer, padLeft As Integer, padRight As Integer
        ' TryParse writes 0 when it fails, so an empty or unreadable padding box counts as zero.
        Integer.TryParse(txtPadUp.Text, padUp) : Integer.TryParse(txtPadDown.Text, padDown)
        Integer.TryParse(txtPadLeft.Text, padLeft) : Integer.TryParse(txtPadRight.Text, padRight)
        Dim threshold As Integer = CInt(trkThreshold.Value)
        Dim autoCenter As Boolean = CBool(chkAutoCenter.IsChecked)
        Dim weightAdjust As Integer = CInt(trkWeight.Value)
        Dim trackingAdjust As Integer = CInt(trkTracking.Value)
        Dim useOldEngine As Boolean = CBool(radEngineOld.IsChecked)
        Dim jobStyle As Drawing.FontStyle = CurrentStyle()

        ' Build the queue of new jobs to add to batch
        Dim slot As Integer = slotStart
        ' Jobs are first collected in newJobs so that the collision check below can reject the
        ' whole set before _batch changes.
        Dim newJobs As New List(Of BatchJob)
        For Each fontName In selected
            ' The wrap is checked before each font. With slots 10 to 12 and five fonts, the slots
            ' come out as 10, 11, 12, 10, 11.
            If slot > slotEnd Then slot = slotStart ' Wrap the incremental slot counter
            ' A font that is no longer in the map is skipped, and it uses up no slot because slot
            ' only advances after a job is added.
            If Not _fontFamilyMap.ContainsKey(fontName) Then Continue For
            newJobs.Add(New BatchJob With {
                .FontName = fontName, .FontFamilyObj = _fontFamilyMap(fontName), .Style = jobStyle,
                .StartCodepoint = startCp, .EndCodepoint = endCp, .Width = glyphWidth, .Height = glyphHeight,
                .Threshold = threshold, .AutoCenter = autoCenter, .WeightAdjust = weightAdjust,
                .TrackingAdjust = trackingAdjust, .UseOldBdfEngine = useOldEngine,
                .PadLeft = padLeft, .PadRight = padRight, .PadTop = padUp,
                .PadBottom = padDown, .Slot = slot, .Format = CurrentFormat()
            })
            slot += 1
        Next

        ' CHECK FOR FILE ALREADY EXISTS
        ' This checks for both existing jobs in the batch as well as files that already exist
        Try
            ' File names are compared case-insensitively. The set starts with the .inc and .png
            ' names of jobs already in the queue.
            Dim seenFileNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each queuedJob In _batch
                ' JobFileName returns only the file name, without the folder, so duplicates are
                ' found even when queued jobs were made for a different output folder.
                Dim usedFileName As String = JobFileName(queuedJob)
                seenFileNames.Add(usedFileName)
                seenFileNames.Add(Path.ChangeExtension(usedFileName, ".png"))
            Next
            For Each newJob In newJobs
                Dim newFileName As String = JobFileName(newJob)
                ' Both names are checked because GenerateFilesForJob writes the .inc file and a
                ' .png with the same base name.
                Dim fileNames As String() = {newFileName, Path.ChangeExtension(newFileName, ".png")}
                For Each outputName In fileNames
                    ' A relative folder is resolved against the application folder, as EnsureOutputFolder does.
                    Dim outputPath As String = Path.Combine(AppContext.BaseDirectory, Me.txtOutputFolder.Text, outputName)
                    ' HashSet.Add returns False for a name that is already present, which catches
                    ' both queued names and names repeated within this set. If txtOutputFolder is
                    ' already absolute, Path.Combine drops AppContext.BaseDirectory.
                    If Not seenFileNames.Add(outputName) OrElse File.Exists(outputPath) OrElse Directory.Exists(outputPath) Then
                        GlassMessageDialog.ShowMessage(Me,
                        $"Output filename collision: {outputName}{Environment.NewLine}{Environment.NewLine}" &
                        "This name is already queued, repeated in this set, or exists in the output folder. " &
                        "No jobs from this set were added. Adjust the selection, slots or output folder and try again.",
                                                       "Filename collision", MessageBoxButton.OK, MessageBoxImage.Warning)
                        ' Returning here skips the AddRange below, so none of the new jobs are
                        ' queued.
                        Return
                    End If
                Next
            Next
        Catch ex As Exception
            ' An exception while building or checking paths aborts the whole set, in the same way
            ' as a collision.
            GlassMessageDialog.ShowMessage(Me, "Couldn't check output filenames: " & ex.Message, "Make Set",
                                           MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End Try

        ' Add the set of jobs to the end of the batch
        _batch.AddRange(newJobs)
        RefreshBatchList()
        AppendLog($"=== Make Set: added {newJobs.Count} job(s) to the Batch queue, slots F{slotStart}-F{slotEnd} " &
                  "(repeating as needed). Press Run Batch to generate. ===")
    End Sub

    ''' <summary>
    ''' Uses the same name builders as GenerateFilesForJob for each format, so the collision check
    ''' tests exactly the names that will be written.
    ''' </summary>
    Private Function JobFileName(ByVal job As BatchJob) As String
        ' The .inc file name a job will be written to
        Dim fileName As String
        If job.Format = "BDF" Then
            fileName = BdfIncPacker.BuildFileName(job.Slot, job.Width, job.Height, job.FontName, job.Style)
        Else
            fileName = SndPacker.BuildFileName(job.Slot, job.Width, job.Height, job.FontName, job.Style)
        End If
        Return fileName
    End Function

    ''' <summary>
    ''' An empty queue returns before the log is cleared. Otherwise every run starts with a fresh
    ''' log.
    ''' </summary>
    Private Sub btnRunBatch_Click(sender As Object, e As Windows.RoutedEventArgs)
        If _batch.Count = 0 Then
            GlassMessageDialog.ShowMessage(Me, "Batch queue is empty.", "Nothing to run", MessageBoxButton.OK,
                                           MessageBoxImage.Information)
            Return
        End If
        txtLog.Clear()
        AppendLog($"=== Run Batch: {_batch.Count} job(s) ===")
        ' RunJobs receives _batch itself and writes each job's Status on the queued objects.
        RunJobs(_batch)
    End Sub

    Private Sub AppendLog(ByVal line As String)
        ' ScrollToEnd keeps the newest line visible.
        txtLog.AppendText(line & Environment.NewLine)
        txtLog.ScrollToEnd()
    End Sub

    ''' <summary>
    ''' RunJobs starts this timer when it finishes. The timer interval is set where the timer is
    ''' declared.
    ''' </summary>
    Private Sub BatchProgressResetTimer_Tick(sender As Object, e As System.EventArgs) Handles _batchProgressResetTimer.Tick
        ' Clears the progress bar a few seconds after a batch run has finished
        _batchProgressResetTimer.Stop()
        ' Stops the timer so the reset happens once per batch run.
        prgBatch.Value = 0
        prgBatch.ToolTip = "Completed jobs / total jobs"
    End Sub

    ''' <summary>
    ''' Runs on the UI thread during the batch loop. The value and tooltip are set first, and the
    ''' Render-priority Invoke then lets the bar draw the new count before the next job starts.
    ''' </summary>
    Private Sub UpdateBatchProgress(ByVal completed As Integer, ByVal total As Integer)
        ' Update the bar and let it repaint while the batch keeps the UI thread busy
        prgBatch.Value = completed
        prgBatch.ToolTip = $"{completed} / {total} jobs completed"
        prgBatch.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Render, New Action(Sub() prgBatch.UpdateLayout()))
    End Sub

    ''' <summary>
    ''' Works through the jobs on the UI thread. While it runs, _batchRendering keeps manual glyph
    ''' edits out of the files.
    ''' </summary>
    Private Sub RunJobs(ByVal jobs As List(Of BatchJob))
        ' Open the job queue and render the jobs in order
        _batchProgressResetTimer.Stop()
        ' The Max keeps Maximum at least 1, so an empty list still gives the progress bar a valid
        ' range.
        prgBatch.Maximum = Math.Max(1, jobs.Count)
        UpdateBatchProgress(0, jobs.Count)
        _batchRendering = True
        ' Stops any pending auto-redraw. The batch renders replace the shared render caches and
        ' the _lastBdf* cell limits.
        _debounceTimer.Stop()
        Cursor = Cursors.Wait
        Try
            Try
                ' If the folder can't be created, every job would fail, so the run stops here. The
                ' Return still goes through the outer Finally.
                EnsureOutputFolder()
            Catch ex As Exception
                AppendLog($"--- Output folder failed: {ex.Message} ---")
                GlassMessageDialog.ShowMessage(Me, "Couldn't create the output folder: " & ex.Message, "Run Batch",
                                               MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End Try
            Dim succeeded As Integer = 0
            Dim failed As Integer = 0

            ' Jobs are processed one at a time, in queue order; a failed job doesn't stop the rest
            For Each job In jobs
                Try
                    Dim glyphs As List(Of RenderedGlyph) = Nothing
                    ' BDF jobs pass Nothing as glyphs, because GenerateFilesForJob computes their
                    ' metrics itself.
                    If job.Format <> "BDF" Then glyphs = RenderJobGlyphs(job)
                    Dim incPath As String = Nothing, bmpPath As String = Nothing
                    GenerateFilesForJob(job, glyphs, incPath, bmpPath)
                    ' The log line uses the file name from the path that GenerateFilesForJob
                    ' returned.
                    job.Status = "OK" : succeeded += 1
                    AppendLog($"F{job.Slot} -> {Path.GetFileName(incPath)} -> {job.FontName} {job.StyleName()} -> OK")
                Catch ex As Exception
                    ' The exception message is stored on the job, and the loop continues with the
                    ' next job.
                    job.Status = "FAILED: " & ex.Message : failed += 1
                    AppendLog($"F{job.Slot} -> {job.FontName} {job.StyleName()} -> FAILED: {ex.Message}")
                End Try
                ' Failed jobs count toward progress too, so the bar reaches Maximum when the loop
                ' ends.
                UpdateBatchProgress(succeeded + failed, jobs.Count)
            Next
            ' Rebuilds the list text from the jobs after their Status values have changed.
            RefreshBatchList()
            AppendLog($"--- Done: {succeeded} succeeded, {failed} failed ---")
        Finally
            ' Runs on success, on failure and on the early Return. Clearing the flag and
            ' scheduling a redraw returns the preview to the current UI settings, which the batch
            ' renders replaced in the caches.
            _batchRendering = False
            ScheduleRedraw()
            Cursor = Nothing
            ' Starts the countdown that clears the bar a few seconds later.
            _batchProgressResetTimer.Start()
        End Try
    End Sub
End Class
