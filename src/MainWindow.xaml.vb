' Runs the main window: chooses the font source, turns the settings controls into a validated
' BatchJob, renders SND glyphs, and shows the preview as a 6x grid or a simulated TFT screen with
' zoom and pan. Nearly every setting change calls InvalidateManualOverrides and ScheduleRedraw.
' The 350 ms debounce timer then calls AutoRedraw, which validates, renders and shows the preview,
' and quietly skips input it can't use. Shared state includes _fontFamilyMap (rebuilt for each
' font source), the render caches, the _last* grid geometry that click mapping reads, and
' _manualGlyphOverrides keyed by codepoint. _uiReady keeps handlers that fire during
' InitializeComponent from acting too early.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class MainWindow
    Private _installedFonts As New Drawing.Text.InstalledFontCollection
    ''' <summary>
    ''' Replaced with a new collection each time RefreshFontSource loads a custom folder.
    ''' </summary>
    Private _privateFonts As Drawing.Text.PrivateFontCollection

    ' Map(family name → Drawing.FontFamily). When a custom font folder is in use, this
    ' contains the private fonts (with their PrivateFontCollection-backed FontFamily
    ' objects); otherwise it contains the installed system fonts.
    Private _fontFamilyMap As New Dictionary(Of String, Drawing.FontFamily)

    ' Batch queue — list of BatchJob describing the fonts to be generated
    Private _batch As New List(Of BatchJob)
    ''' <summary>
    ''' WithEvents so that BatchProgressResetTimer_Tick can attach with Handles. It fires 3 seconds
    ''' after RunJobs starts it.
    ''' </summary>
    Private WithEvents _batchProgressResetTimer As New Windows.Threading.DispatcherTimer() With {.Interval = TimeSpan.FromSeconds(3)}

    ' Info about the most recently rendered preview, used to map mouse clicks on the
    ' preview image back to a specific glyph cell
    Private _lastGlyphs As List(Of RenderedGlyph)
    ''' <summary>
    ''' Kept between 0.05 and 20 by every handler that changes it.
    ''' </summary>
    Private _zoomFactor As Double = 1.0
    ''' <summary>
    ''' The next five fields hold the pixel size and cell layout of the preview bitmap last shown,
    ''' as set by BuildGlyphGridBitmap or BuildBdfPreviewBitmap.
    ''' </summary>
    Private _lastGridPixelWidth As Integer
    Private _lastGridPixelHeight As Integer
    Private _lastCols As Integer
    Private _lastCellW As Integer
    Private _lastCellH As Integer
    ''' <summary>
    ''' Set by ComputeBdfMetrics and cleared by ShowGlyphGrid. Together with _lastGlyphs, it tells
    ''' the click handler which preview mode is showing.
    ''' </summary>
    Private _lastBdfMetrics As List(Of BdfIncPacker.BdfGlyphMetrics)
    ''' <summary>
    ''' The common BDF cell limits from the last ComputeBdfMetrics call. The preview bitmap and the
    ''' BDF pixel editor both size their cells from them.
    ''' </summary>
    Private _lastBdfMaxBBW As Integer
    Private _lastBdfMaxAscent As Integer
    Private _lastBdfMaxDescent As Integer
    Private _lastBdfMinOffsetX As Integer
    ' The .inc file currently loaded into the Edit & Save tab, or Nothing before any is loaded
    Private _editFont As LoadedFont
    ''' <summary>
    ''' The Edit &amp; Save tab's own copies of the grid geometry and cell limits, so that its
    ''' clicks don't depend on the main preview.
    ''' </summary>
    Private _editCols As Integer
    Private _editCellW As Integer
    Private _editCellH As Integer
    Private _editGridPixelWidth As Integer
    Private _editGridPixelHeight As Integer
    Private _editBdfMaxBBW As Integer
    Private _editBdfMaxAscent As Integer
    Private _editBdfMaxDescent As Integer
    Private _editBdfMinOffsetX As Integer

    ' User-edited glyphs from the pixel editor, keyed by codepoint
    Private _manualGlyphOverrides As New Dictionary(Of Integer, Boolean(,))

    Private _tftMode As Boolean = False
    ''' <summary>
    ''' Owned here. The old bitmap is disposed before each replacement.
    ''' </summary>
    Private _tftCanvas As Drawing.Bitmap
    Private _tftPanX As Integer = 0
    Private _tftPanY As Integer = 0
    ''' <summary>
    ''' The screen size plus 60 px of room for the pan buttons. The initial 380x300 matches the
    ''' default 320x240 screen.
    ''' </summary>
    Private _tftSceneNaturalWidth As Integer = 380
    Private _tftSceneNaturalHeight As Integer = 300
    ''' <summary>
    ''' True while code copies values between the range preset combo and the codepoint boxes, so
    ''' each side's change handler doesn't echo the change back.
    ''' </summary>
    Private _suppressRangeSync As Boolean = False

    ''' <summary>
    ''' A 350 ms debounce: a burst of setting changes leads to one render.
    ''' </summary>
    Private WithEvents _debounceTimer As New Windows.Threading.DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(350)}
    Private _lastDialogFolder As String = AppContext.BaseDirectory
    Private _uiReady As Boolean = False

    ' Extensions of font files picked up from a user-chosen font folder
    Private ReadOnly _fontExtensions As String() = {".ttf", ".otf", ".ttc"}

    ''' <summary>
    ''' InitializeComponent raises change events, and _uiReady stays False until it finishes so
    ''' those events are ignored. Presets are added before SyncPresetSelectionFromBoxes so the combo
    ''' has items to match.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        _uiReady = True

        ' Preview settings: keep the individual glyph sheet pixel-sharp
        Media.RenderOptions.SetBitmapScalingMode(imgPreview, Media.BitmapScalingMode.NearestNeighbor)
        ' Nearest-neighbour scaling keeps the glyph pixels as sharp squares when zoomed.
        Media.RenderOptions.SetBitmapScalingMode(imgTftScreen, Media.BitmapScalingMode.NearestNeighbor)
        Media.RenderOptions.SetEdgeMode(imgTftScreen, Media.EdgeMode.Aliased)
        Media.RenderOptions.SetBitmapScalingMode(imgEditPreview, Media.BitmapScalingMode.NearestNeighbor)

        ' Listen for mouse wheel turns anywhere in the window
        AddHandler PreviewMouseWheel, AddressOf Window_PreviewMouseWheel

        InitializeRangePresets()
        RefreshFontSource()
        SyncPresetSelectionFromBoxes()

        ' The output folder and first redraw wait for Loaded so that the preview host has real
        ' sizes for FitZoomToWindow.
        AddHandler Loaded, Sub()
                               Me.txtOutputFolder.Text = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SndFontOutput")
                               ScheduleRedraw()
                           End Sub

    End Sub

    Private Sub FontSource_Changed(sender As Object, e As RoutedEventArgs)
        If _uiReady Then
            ' The custom-folder panel is enabled only while the custom source is selected.
            pnlCustomFontFolder.IsEnabled = CBool(radFontsCustom.IsChecked = True)
            InvalidateManualOverrides()
            RefreshFontSource()
            ScheduleRedraw()
        End If
    End Sub

    Private Sub btnBrowseFontFolder_Click(sender As Object, e As RoutedEventArgs)
        Using browseFolderDialog As New Windows.Forms.FolderBrowserDialog
            If IO.Directory.Exists(_lastDialogFolder) Then browseFolderDialog.SelectedPath = _lastDialogFolder
            Dim response As Windows.Forms.DialogResult = browseFolderDialog.ShowDialog()

            If response = Windows.Forms.DialogResult.OK Then
                txtCustomFontFolder.Text = browseFolderDialog.SelectedPath
                _lastDialogFolder = browseFolderDialog.SelectedPath
                InvalidateManualOverrides()
                RefreshFontSource()
                ScheduleRedraw()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds _fontFamilyMap from the custom folder when that source is selected and the folder
    ''' exists. Otherwise it uses the installed fonts, so a missing folder falls back to system
    ''' fonts without a message. The caches are cleared first because they hold family objects from
    ''' the previous source.
    ''' </summary>
    Private Sub RefreshFontSource()
        Dim files As IEnumerable(Of String)

        ClearRenderCaches()

        ' REBUILD THE FAMILY-NAME → FONTFAMILY MAP FOR WHICHEVER SET IS ACTIVE.
        _fontFamilyMap = New Dictionary(Of String, Drawing.FontFamily)

        If radFontsCustom.IsChecked = True AndAlso IO.Directory.Exists(txtCustomFontFolder.Text) Then

            ' Private fonts have to be added one file at a time and the collection has to be
            ' kept alive, because its FontFamily objects depend on it.
            _privateFonts = New Drawing.Text.PrivateFontCollection()
            Try
                ' Only files directly inside the folder are considered. The extension is
                ' lower-cased, so ".TTF" matches too.
                files = Directory.GetFiles(txtCustomFontFolder.Text).Where(Function(f) _fontExtensions.Contains(Path.GetExtension(f).ToLowerInvariant)).ToList()
            Catch ex As Exception
                GlassMessageDialog.ShowMessage(Me, "Could not read the font folder:" & Environment.NewLine & ex.Message, "Font folder", MessageBoxButton.OK, MessageBoxImage.Warning)
                files = Enumerable.Empty(Of String)
            End Try
            For Each f As String In files
                Try
                    ' A file that fails to load is skipped silently, and the rest still load.
                    _privateFonts.AddFontFile(f)
                Catch

                End Try
            Next

            ' Index by the family name
            For Each fam As Drawing.FontFamily In _privateFonts.Families
                ' If two families share a name, the first one listed is kept.
                If Not _fontFamilyMap.ContainsKey(fam.Name) Then
                    _fontFamilyMap(fam.Name) = fam
                End If
            Next

        Else
            For Each fam As Drawing.FontFamily In _installedFonts.Families
                If Not _fontFamilyMap.ContainsKey(fam.Name) Then
                    _fontFamilyMap(fam.Name) = fam
                End If
            Next
        End If

        PopulateFontListsFromMap()
    End Sub

    Private Sub PopulateFontListsFromMap()
        ' The Nothing check covers calls made before the filter box exists. The filter is a
        ' case-insensitive substring match, and an empty filter matches every font.
        Dim filter As String = If(txtFontFilter Is Nothing, "", txtFontFilter.Text.Trim())
        Dim list As List(Of String)

        list = _fontFamilyMap.Keys.Where(Function(n) filter = "" OrElse n.IndexOf(filter, StringComparison.OrdinalIgnoreCase) >= 0) _
                                  .OrderBy(Function(n) n) _
                                  .ToList()

        lstFonts.ItemsSource = list

        ' The set list ignores the filter, so it is replaced only when the family names change and
        ' a filter keystroke keeps the fonts selected there.
        Dim setList As List(Of String) = _fontFamilyMap.Keys.OrderBy(Function(n) n).ToList()
        ' Comparing the sorted names avoids resetting ItemsSource, which would drop the user's
        ' selection in the set list.
        If lstSetFonts.ItemsSource Is Nothing OrElse Not setList.SequenceEqual(lstSetFonts.ItemsSource.Cast(Of String)()) Then lstSetFonts.ItemsSource = setList

        ' Selects the first match whenever the filter leaves any, so the sample and preview follow
        ' the filtered list.
        If list.Count > 0 Then lstFonts.SelectedIndex = 0
    End Sub

    Private Sub txtFontFilter_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _uiReady Then PopulateFontListsFromMap()
    End Sub

    ''' <summary>
    ''' Builds the WPF font family used for the sample text.
    ''' </summary>
    Private Function BuildWpfFontFamily(sysFamilyName As String) As Media.FontFamily
        ' Fonts from a custom folder are referenced by the folder's URI plus the family name.
        If radFontsCustom.IsChecked = True AndAlso IO.Directory.Exists(txtCustomFontFolder.Text) Then
            ' The trailing backslash makes the Uri a folder, so "./#Family" resolves to fonts
            ' inside that folder.
            Dim baseUri As New Uri(IO.Path.GetFullPath(txtCustomFontFolder.Text) & "\")
            Return New Media.FontFamily(baseUri, "./#" & sysFamilyName)
        End If
        Return New Media.FontFamily(sysFamilyName)
    End Function

    Private Sub UpdateSample()
        ' UPDATES THE SAMPLE LABEL IN THE FONTS TAB
        If lstFonts.SelectedItem IsNot Nothing Then
            Dim sysFamilyName As String = CType(lstFonts.SelectedItem, String)
            ' An invalid family makes the assignment throw, and the Catch then shows a placeholder
            ' text instead.
            Try
                lblSample.FontFamily = BuildWpfFontFamily(sysFamilyName)
                lblSample.FontWeight = If(chkBold.IsChecked = True, FontWeights.Bold, FontWeights.Normal)
                lblSample.FontStyle = If(chkItalic.IsChecked = True, FontStyles.Italic, FontStyles.Normal)
                lblSample.Text = "Sample: AaRr123"
            Catch
                lblSample.Text = "(cannot preview this font)"
            End Try
        End If
    End Sub

    Private Sub lstFonts_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _uiReady Then
            UpdateSample()
            InvalidateManualOverrides()
            ScheduleRedraw()
        End If
    End Sub

    Private Sub Format_Changed(sender As Object, e As RoutedEventArgs)
        ' Switches the settings panel between SND and BDF output. In SND mode Width and Height
        ' are the per-glyph cell size in pixels. In BDF mode Width is unused (glyphs are
        ' proportional) and Height is a point size. Options that don't apply to the current
        ' format are disabled or hidden.
        If _uiReady Then
            Dim bdfMode As Boolean = CBool(radFmtBdf.IsChecked = True)
            ' Width-based controls: the bitmap family doesn’t care about per-glyph width.
            txtWidth.IsEnabled = Not bdfMode
            lblWidth.Text = If(bdfMode, "Width (unused):", "Width (px):")
            ' In BDF mode the height is entered as a point size
            lblHeight.Text = If(bdfMode, "Point size (pt):", "Height (px):")
            ' Padding and auto-center + threshold scaling are SND-only concepts.
            pnlPadding.Visibility = If(bdfMode, Visibility.Collapsed, Visibility.Visible)
            pnlBdfEngine.Visibility = If(bdfMode, Visibility.Visible, Visibility.Collapsed)
            chkAutoCenter.IsEnabled = Not bdfMode
            trkThreshold.IsEnabled = Not bdfMode
            ' Stroke weight and tracking are BDF-only.
            trkWeight.IsEnabled = bdfMode
            trkTracking.IsEnabled = bdfMode
            ' Overrides are cleared because a cell edited for one format has a different shape in
            ' the other.
            InvalidateManualOverrides()
            ScheduleRedraw()
        End If
    End Sub

    Private Function CurrentFormat() As String
        ' Returns "BDF" when the BDF radio button is checked, otherwise "SND"
        If Not radFmtBdf.IsChecked.GetValueOrDefault() Then Return "SND"
        Return "BDF"
    End Function

    ''' <summary>
    ''' Converts points to pixels at 96 DPI: 12 pt gives 16 px, and 10 pt gives 13.33, which CInt
    ''' rounds to 13. The result is at least 1.
    ''' </summary>
    Private Function PointsToPixels(ByVal points As Integer) As Integer
        Return Math.Max(1, CInt(points * 96 / 72))
    End Function

    Private Sub Setting_Changed(sender As Object, e As RoutedEventArgs)
        If _uiReady Then
            UpdateSample()
            InvalidateManualOverrides()
            ScheduleRedraw()
        End If
    End Sub

    Private Sub Setting_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' SAME IDEA AS ABOVE, BUT FOR TEXT BOXES
        InvalidateManualOverrides()
        ScheduleRedraw()
    End Sub

    Private Sub trkThreshold_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        ' ValueChanged can fire while InitializeComponent is still running, before the label
        ' exists.
        If lblThresholdVal IsNot Nothing Then
            lblThresholdVal.Text = CInt(trkThreshold.Value).ToString()
        End If
        InvalidateManualOverrides()
        ScheduleRedraw()
    End Sub

    Private Sub trkWeight_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        If lblWeightVal IsNot Nothing Then
            lblWeightVal.Text = CInt(trkWeight.Value).ToString()
        End If
        InvalidateManualOverrides()
        ScheduleRedraw()
    End Sub

    Private Sub trkTracking_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        If lblTrackingVal IsNot Nothing Then
            lblTrackingVal.Text = CInt(trkTracking.Value).ToString()
        End If
        InvalidateManualOverrides()
        ScheduleRedraw()
    End Sub

    ''' <summary>
    ''' Combines the two check boxes into flags. With both checked, the result is Bold Or Italic.
    ''' </summary>
    Private Function CurrentStyle() As Drawing.FontStyle
        Dim s As Drawing.FontStyle = Drawing.FontStyle.Regular
        If chkBold.IsChecked = True Then s = s Or Drawing.FontStyle.Bold
        If chkItalic.IsChecked = True Then s = s Or Drawing.FontStyle.Italic
        Return s
    End Function

    Private Sub InitializeRangePresets()
        ' Each preset stores "start|end" in its Tag. SyncPresetSelectionFromBoxes parses that text
        ' back.
        Dim presets As New List(Of (Name As String, StartCp As Integer, EndCp As Integer)) From {
            ("Basic (32-126)", 32, 126),
            ("Full (32-255)", 32, 255),
            ("Digits (46-57)", 46, 57),
            ("Math (42-62)", 42, 62),
            ("Lower (97-122)", 97, 122),
            ("Upper (65-90)", 65, 90)
        }

        cmbRangePreset.Items.Clear()
        For Each p In presets
            cmbRangePreset.Items.Add(New ComboBoxItem With {
                .Content = p.Name,
                .Tag = $"{p.StartCp}|{p.EndCp}"
            })
        Next
        ' "Custom" has an empty Tag. It is selected when the boxes match no preset, and choosing
        ' it leaves the boxes unchanged.
        cmbRangePreset.Items.Add(New ComboBoxItem With {
            .Content = "Custom",
            .Tag = ""
        })
    End Sub

    Private Sub cmbRangePreset_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        If _uiReady AndAlso Not _suppressRangeSync Then
            Dim item = TryCast(cmbRangePreset.SelectedItem, ComboBoxItem)
            If item IsNot Nothing Then
                Dim tagValue As String = CType(item.Tag, String)
                If tagValue <> "" Then
                    Dim parts() As String = tagValue.Split("|"c)
                    ' Raising the flag stops RangeBox_TextChanged from syncing the combo back
                    ' while both boxes are being written.
                    _suppressRangeSync = True
                    txtStartCp.Text = parts(0)
                    txtEndCp.Text = parts(1)
                    _suppressRangeSync = False
                    ScheduleRedraw()
                End If
            End If
        End If
    End Sub

    Private Sub RangeBox_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        If _uiReady AndAlso Not _suppressRangeSync Then
            SyncPresetSelectionFromBoxes()
            InvalidateManualOverrides()
            ScheduleRedraw()
        End If
    End Sub

    ''' <summary>
    ''' Selects the preset whose range equals the boxes, for example 65 and 90 select "Upper", and
    ''' otherwise selects Custom. If either box doesn't parse, the combo is left as it is. The flag
    ''' stops cmbRangePreset_SelectionChanged from writing the boxes back.
    ''' </summary>
    Private Sub SyncPresetSelectionFromBoxes()
        Dim startCp, endCp As Integer
        If Integer.TryParse(txtStartCp.Text.Trim(), startCp) AndAlso Integer.TryParse(txtEndCp.Text.Trim(), endCp) Then
            _suppressRangeSync = True
            Dim matchedItem As ComboBoxItem = Nothing
            For Each item As ComboBoxItem In CType(cmbRangePreset.Items, IEnumerable)
                Dim tagStr As String = CType(item.Tag, String)
                If tagStr <> "" Then
                    Dim parts As String() = tagStr.Split("|"c)
                    If CInt(parts(0)) = startCp AndAlso CInt(parts(1)) = endCp Then
                        matchedItem = item
                        Exit For
                    End If
                End If
            Next
            If matchedItem IsNot Nothing Then
                cmbRangePreset.SelectedItem = matchedItem
            Else
                For Each item As ComboBoxItem In CType(cmbRangePreset.Items, IEnumerable)
                    If CStr(item.Tag) = "" Then
                        cmbRangePreset.SelectedItem = item
                        Exit For
                    End If
                Next
            End If
            _suppressRangeSync = False
        End If
    End Sub

    ''' <summary>
    ''' Checks are made in order, and the first failure sets the message.
    ''' </summary>
    Private Function ValidateRangeAndGetJob(ByRef errorMsg As String) As BatchJob
        ' BUILDS A BATCHJOB FROM THE CURRENT UI INPUT WITHOUT RENDERING - VALIDATES RANGE, DIMENSIONS
        ' AND SLOT, CLAMPS PADDING TO ZERO. RETURNS NOTHING WITH ERRORMSG SET IF ANYTHING IS INVALID.
        If lstFonts.SelectedItem Is Nothing Then errorMsg = "Select a font first." : Return Nothing
        Dim fontName As String = CType(lstFonts.SelectedItem, String)
        ' Guards against a font list that still shows a name the current map no longer has.
        If Not _fontFamilyMap.ContainsKey(fontName) Then errorMsg = "Selected font is no longer available." : Return Nothing

        Dim startCp, endCp, glyphWidth, glyphHeight, slot As Integer
        If Not Integer.TryParse(txtStartCp.Text.Trim(), startCp) OrElse
           Not Integer.TryParse(txtEndCp.Text.Trim(), endCp) Then
            errorMsg = "Start/End codepoint must be whole numbers (decimal)." : Return Nothing
        End If
        ' Rejects any range that overlaps 55296 to 57343, not only ranges inside it. For example,
        ' 55000 to 56000 fails.
        If (startCp < 0 OrElse endCp > 65535 OrElse (startCp <= &HDFFF AndAlso endCp >= &HD800)) Then
            errorMsg = "Use BMP codepoints 0..65535, excluding the surrogate range 55296..57343." : Return Nothing
        End If
        If endCp < startCp Then errorMsg = "End codepoint is before start codepoint." : Return Nothing
        ' The count is inclusive: 32 to 2031 is 2000 glyphs and passes, while 32 to 2032 fails.
        If (endCp - startCp + 1) > 2000 Then
            errorMsg = "That range is over 2000 glyphs - narrow it before rendering." : Return Nothing
        End If
        ' Width must be valid in BDF mode as well, even though BDF rendering doesn't use it.
        If Not Integer.TryParse(txtWidth.Text, glyphWidth) OrElse glyphWidth < 4 OrElse glyphWidth > 256 Then errorMsg = "Width must be a number between 4 and 256." : Return Nothing
        ' In BDF mode the user enters a point size, not a pixel height.
        If Not Integer.TryParse(txtHeight.Text, glyphHeight) OrElse glyphHeight < 4 OrElse glyphHeight > 256 Then
            errorMsg = If(CurrentFormat() = "BDF", "Point size must be a number between 4 and 256.",
                                                   "Height must be a number between 4 and 256.") : Return Nothing
        End If
        If CurrentFormat() = "BDF" Then
            ' Converted after the 4 to 256 check, so the largest BDF height is 341 px.
            ' ValidateRenderJob allows for that.
            glyphHeight = PointsToPixels(glyphHeight)
        End If
        If Not Integer.TryParse(txtSlot.Text, slot) OrElse slot < 0 OrElse slot > 255 Then
            errorMsg = "Slot must be a number between 0 and 255." : Return Nothing
        End If

        ' PADDING HAS A DEFAULT OF ZERO, EMPTY PADDING BOX = ZERO
        Dim padLeft, padRight, padTop, padBottom As Integer
        Integer.TryParse(txtPadUp.Text, padTop)
        Integer.TryParse(txtPadDown.Text, padBottom)
        Integer.TryParse(txtPadLeft.Text, padLeft)
        Integer.TryParse(txtPadRight.Text, padRight)
        ' Negative padding is raised to 0.
        padTop = Math.Max(0, padTop)
        padBottom = Math.Max(0, padBottom)
        padLeft = Math.Max(0, padLeft)
        padRight = Math.Max(0, padRight)

        Return New BatchJob With {.FontName = fontName, .FontFamilyObj = _fontFamilyMap(fontName),
                                      .Style = CurrentStyle(), .StartCodepoint = startCp, .EndCodepoint = endCp,
                                      .Width = glyphWidth, .Height = glyphHeight, .Threshold = CInt(trkThreshold.Value),
                                      .AutoCenter = CBool(chkAutoCenter.IsChecked),
                                      .WeightAdjust = CInt(trkWeight.Value),
                                      .TrackingAdjust = CInt(trkTracking.Value),
                                      .UseOldBdfEngine = CBool(radEngineOld.IsChecked),
                                      .PadLeft = padLeft, .PadRight = padRight, .PadTop = padTop, .PadBottom = padBottom,
                                      .Slot = slot, .Format = CurrentFormat()}
    End Function

    Private Sub ValidateRenderJob(ByVal job As BatchJob)
        ' Direct render/generate/batch calls can bypass ValidateRangeAndGetJob, so keep the
        ' same pixel limits here too because GDI bitmap allocation is the expensive failure.
        If job.StartCodepoint < 0 OrElse job.EndCodepoint > &HFFFF OrElse job.EndCodepoint < job.StartCodepoint OrElse
           (job.StartCodepoint <= &HDFFF AndAlso job.EndCodepoint >= &HD800) Then
            Throw New ArgumentException("Use BMP codepoints 0..65535, excluding 55296..57343.")
        End If
        If (job.EndCodepoint - job.StartCodepoint + 1) > 2000 Then
            Throw New ArgumentException("Use at most 2000 glyphs per job.")
        End If
        ' BDF Height is already in pixels here, so its upper limit is PointsToPixels(256) = 341.
        If job.Width < 4 OrElse job.Width > 256 OrElse job.Height < 4 OrElse job.Height > If(job.Format = "BDF", PointsToPixels(256), 256) Then
            Throw New ArgumentException("Font dimensions are outside the supported range.")
        End If
        If job.Slot < 0 OrElse job.Slot > 255 Then Throw New ArgumentException("Slot must be 0..255.")
        If job.PadLeft < 0 OrElse job.PadRight < 0 OrElse job.PadTop < 0 OrElse job.PadBottom < 0 Then
            Throw New ArgumentException("Padding cannot be negative.")
        End If
        If job.Format <> "BDF" Then
            ' CLng keeps the sum from overflowing with very large padding. For example, width 8
            ' with left and right padding of 4 each is rejected, while 4 and 3 leaves one column.
            ' BDF jobs skip this check because they don't use padding.
            If CLng(job.PadLeft) + job.PadRight >= job.Width OrElse CLng(job.PadTop) + job.PadBottom >= job.Height Then
                Throw New ArgumentException("Padding must leave at least one pixel of usable width and height.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The font family isn't part of the key. Callers compare it separately by object reference.
    ''' </summary>
    Private Function RenderKey(ByVal job As BatchJob) As String
        ' Includes every render-affecting setting, including custom padding, so that any
        ' change to them invalidates the cached render.
        Return String.Join("|", job.Format, CInt(job.Style), job.StartCodepoint, job.EndCodepoint, job.Width,
                           job.Height, job.Threshold, job.AutoCenter, job.PadLeft, job.PadRight, job.PadTop,
                           job.PadBottom, job.WeightAdjust, job.TrackingAdjust, job.UseOldBdfEngine)
    End Function

    ''' <summary>
    ''' Drops all three caches, so the next render of any kind starts from the font again.
    ''' </summary>
    Private Sub ClearRenderCaches()
        _sndCache = Nothing
        _sndCacheFamily = Nothing
        _sndCacheKey = Nothing
        _bdfCache = Nothing
        _bdfCacheFamily = Nothing
        _bdfCacheKey = Nothing
        _bdfSourceCache = Nothing
        _bdfSourceFamily = Nothing
        _bdfSourceKey = Nothing
    End Sub

    ''' <summary>
    ''' The cache is an array with one glyph per codepoint, reused while the key and family object
    ''' are unchanged.
    ''' </summary>
    Private Function RenderJobGlyphs(ByVal job As BatchJob) As List(Of RenderedGlyph)
        ' Renders the SND glyphs of a job (or reuses the cached render) and returns copies
        ' with any manual pixel edits applied.
        ValidateRenderJob(job)
        Dim count As Integer = job.EndCodepoint - job.StartCodepoint + 1
        Dim key As String = RenderKey(job)
        If _sndCache Is Nothing OrElse key <> _sndCacheKey OrElse Not Object.ReferenceEquals(job.FontFamilyObj, _sndCacheFamily) Then
            Dim computed(0 To count - 1) As RenderedGlyph
            ' The glyph area left after vertical padding, at least 1 px, is what auto-centre
            ' scaling measures against.
            Dim coreHeight As Integer = Math.Max(1, job.Height - job.PadTop - job.PadBottom)
            ' One scale is computed for the whole range and passed to every glyph. When
            ' auto-centre is off, 0.0 is passed.
            Dim autoScale As Double = If(job.AutoCenter, GlyphRenderer.ComputeAutoCenterScale(job.FontFamilyObj, job.Style,
                                                                                             coreHeight, job.Threshold), 0.0)
            ' Each iteration writes only its own array element. If any glyph throws, Parallel.For
            ' throws an AggregateException, and the cache fields below stay as they were.
            Parallel.For(0, count, Sub(i)
                                       Dim cp As Integer = job.StartCodepoint + i
                                       computed(i) = GlyphRenderer.RenderGlyph(job.FontFamilyObj, job.Style, cp,
                                                                               job.Width, job.Height, job.Threshold,
                                                                               job.AutoCenter, autoScale,
                                                                               job.PadLeft, job.PadRight, job.PadTop, job.PadBottom)
                                   End Sub)

            ' The cache is updated only after every glyph has rendered.
            _sndCache = computed
            _sndCacheKey = key
            _sndCacheFamily = job.FontFamilyObj
        End If

        ' The copies get cloned ink, so overrides applied below and later edits by callers never
        ' change the cached render.
        Dim renderList(0 To count - 1) As RenderedGlyph
        For i = 0 To count - 1
            Dim cached As RenderedGlyph = _sndCache(i)
            renderList(i) = New RenderedGlyph With {.Codepoint = cached.Codepoint, .Width = cached.Width,
                                                    .Height = cached.Height, .IsBlank = cached.IsBlank,
                                                    .Ink = CType(cached.Ink.Clone(), Boolean(,))}
        Next

        ' If the user has drawn manual edits for any of these codepoints, those
        ' override the rendered ink (but not during batch rendering).
        If Not _batchRendering AndAlso _manualGlyphOverrides.Count > 0 Then
            For i = 0 To count - 1
                Dim cp As Integer = job.StartCodepoint + i
                Dim ov As Boolean(,) = Nothing
                ' An override is used only if its size equals the job's Height by Width. An edit
                ' made at another cell size is ignored rather than cropped.
                If _manualGlyphOverrides.TryGetValue(cp, ov) AndAlso
                   ov.GetLength(0) = job.Height AndAlso ov.GetLength(1) = job.Width Then
                    renderList(i).Ink = CType(ov.Clone(), Boolean(,))
                    renderList(i).IsBlank = Not GlyphHasAnyInk(ov)
                End If
            Next
        End If

        Return renderList.ToList
    End Function

    ''' <summary>
    ''' Reads the ink as (row, column), the layout RenderedGlyph uses. The result is False for an
    ''' empty grid.
    ''' </summary>
    Private Function GlyphHasAnyInk(ByVal ink As Boolean(,)) As Boolean
        For y = 0 To ink.GetLength(0) - 1
            For x = 0 To ink.GetLength(1) - 1
                If ink(y, x) Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Picks cols close to sqrt(count * cellH / cellW), so cols * cellW roughly equals rows *
    ''' cellH. For example, 95 cells of 60x108 give round(sqrt(171)) = 13 columns and 8 rows, a
    ''' 780x864 sheet.
    ''' </summary>
    Private Function ComputeGridColumns(ByVal count As Integer, ByVal cellW As Integer, ByVal cellH As Integer) As Integer
        If count <= 1 Then Return 1
        ' For a square preview. When cells are taller than wide, more columns are needed.
        Dim cols As Integer = CInt(Math.Round(Math.Sqrt(count * cellH / cellW)))
        ' Clamped so there is at least one column and never more columns than cells.
        Return Math.Max(1, Math.Min(cols, count))
    End Function

    Private Function ToImageSource(ByVal bmp As Drawing.Bitmap) As Media.Imaging.BitmapSource
        Return GlyphRenderer.ToBitmapSource(bmp)
    End Function

    ''' <summary>
    ''' Clearing _lastBdfMetrics switches the click handler to SND mode. Pan resets to the top-left
    ''' corner because the canvas is rebuilt.
    ''' </summary>
    Private Sub ShowGlyphGrid(ByVal glyphs As List(Of RenderedGlyph))
        _lastBdfMetrics = Nothing
        Using bmp As Drawing.Bitmap = BuildGlyphGridBitmap(glyphs)
            imgPreview.Source = ToImageSource(bmp)
            _lastGridPixelWidth = bmp.Width
            _lastGridPixelHeight = bmp.Height
        End Using
        If _tftCanvas IsNot Nothing Then _tftCanvas.Dispose()
        ' The SND canvas is a plain grid and doesn't depend on the TFT screen width.
        _tftCanvas = BuildTftCanvasBitmap(glyphs) ' (works for SND; BDF tft canvas is in BuildBdfTftCanvasBitmap)
        _tftPanX = 0 : _tftPanY = 0
        If _tftMode Then RenderTftViewport()
        FitZoomToWindow()
    End Sub

    Private Sub Slider_PreviewMouseWheel(sender As Object, e As Input.MouseWheelEventArgs)
        ' Wheel over an enabled slider steps it by 1, or by 10 with Shift held
        Dim slider As Slider = TryCast(sender, Slider)
        If slider IsNot Nothing AndAlso slider.IsEnabled Then
            ' Steps by 1, or by 10 while Shift alone is held. The value is clamped to the slider's
            ' range.
            Dim stepSize As Double = If(Input.Keyboard.Modifiers = Input.ModifierKeys.Shift, 10, 1)
            Dim delta As Double = If(e.Delta > 0, stepSize, -stepSize)
            slider.Value = Math.Max(slider.Minimum, Math.Min(slider.Maximum, slider.Value + delta))
            ' Marking the preview event handled also stops the wheel from scrolling the
            ' surrounding panel.
            e.Handled = True
        End If
    End Sub

    Private Sub Window_PreviewMouseWheel(sender As Object, e As Input.MouseWheelEventArgs)
        ' WHEEL OVER PREVIEW AREA IMAGE = ZOOM IN/OUT
        If gridPreviewHost.IsVisible Then
            Dim pos = e.GetPosition(gridPreviewHost)
            ' Zooms only while the pointer is inside the preview host. Each notch changes zoom by
            ' 15%, kept between 0.05 and 20.
            If pos.X >= 0 AndAlso pos.Y >= 0 AndAlso
               pos.X <= gridPreviewHost.ActualWidth AndAlso pos.Y <= gridPreviewHost.ActualHeight Then
                If e.Delta > 0 Then
                    _zoomFactor = Math.Min(_zoomFactor * 1.15, 20.0)
                Else
                    _zoomFactor = Math.Max(_zoomFactor / 1.15, 0.05)
                End If
                ApplyZoom()
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub imgPreview_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        ' A click on a glyph cell of the preview grid opens the pixel editor for that glyph
        If _tftMode Then Return
        ' ShowBdfPreview clears _lastGlyphs, so a BDF preview is recognised by _lastGlyphs being
        ' empty and _lastBdfMetrics being non-empty.
        Dim inGridMode = _lastGlyphs IsNot Nothing AndAlso _lastGlyphs.Count > 0
        Dim inBdfMode = Not inGridMode AndAlso _lastBdfMetrics IsNot Nothing AndAlso _lastBdfMetrics.Count > 0

        If inGridMode OrElse inBdfMode Then
            If _lastCellW <= 0 OrElse _lastCellH <= 0 OrElse _lastCols <= 0 OrElse
           imgPreview.ActualWidth <= 0 OrElse imgPreview.ActualHeight <= 0 OrElse
           _lastGridPixelWidth <= 0 OrElse _lastGridPixelHeight <= 0 Then Return
            Dim pos As Point = e.GetPosition(imgPreview)
            ' Converts display coordinates to bitmap pixels. If a 780-px grid is shown 390 px
            ' wide, scaleX is 2, and a click at x = 100 lands at 200 px, which is column 3 of
            ' 60-px cells.
            Dim scaleX As Double = _lastGridPixelWidth / imgPreview.ActualWidth
            Dim scaleY As Double = _lastGridPixelHeight / imgPreview.ActualHeight
            Dim clickPxX As Double = pos.X * scaleX
            Dim clickPxY As Double = pos.Y * scaleY
            Dim col As Integer = CInt(Math.Floor(clickPxX / _lastCellW))
            Dim row As Integer = CInt(Math.Floor(clickPxY / _lastCellH))
            Dim glyphIndex As Integer = row * _lastCols + col

            If inGridMode Then
                If glyphIndex >= 0 AndAlso glyphIndex < _lastGlyphs.Count Then
                    OpenPixelEditorForGlyph(glyphIndex)
                End If
            Else
                If glyphIndex >= 0 AndAlso glyphIndex < _lastBdfMetrics.Count Then
                    OpenPixelEditorForGlyphBdf(glyphIndex)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' An existing override of the same size is edited again. Otherwise editing starts from the
    ''' rendered ink. Both are cloned, so cancelling changes nothing.
    ''' </summary>
    Private Sub OpenPixelEditorForGlyph(ByVal glyphIndex As Integer)
        Dim glyph = _lastGlyphs(glyphIndex)
        Dim ink As Boolean(,)
        Dim ov As Boolean(,) = Nothing
        If _manualGlyphOverrides.TryGetValue(glyph.Codepoint, ov) AndAlso
           ov.GetLength(0) = glyph.Height AndAlso ov.GetLength(1) = glyph.Width Then
            ink = CType(ov.Clone(), Boolean(,)) ' re-edit an existing override
        Else
            ink = CType(glyph.Ink.Clone(), Boolean(,))
        End If
        Dim dlg As New PixelEditorWindow(glyph.Width, glyph.Height, ink, glyph.Codepoint) With {.Owner = Me}
        If dlg.ShowDialog() = True Then
            ' The edit is stored by codepoint, and AutoRedraw runs right away instead of waiting
            ' for the debounce.
            _manualGlyphOverrides(glyph.Codepoint) = dlg.EditedInk
            AutoRedraw()
        End If
    End Sub

    ''' <summary>
    ''' Any change that affects rendering drops every manual edit, because the stored grids were
    ''' drawn for the old cell shape.
    ''' </summary>
    Private Sub InvalidateManualOverrides()
        _manualGlyphOverrides.Clear()
    End Sub

    ''' <summary>
    ''' Lays the glyphs out at 1:1 with no gaps. The column count comes from the unscaled glyph
    ''' size, so it can differ from the 6x preview grid.
    ''' </summary>
    Private Function BuildTftCanvasBitmap(ByVal glyphs As List(Of RenderedGlyph)) As Drawing.Bitmap
        Dim cellW As Integer = glyphs(0).Width
        Dim cellH As Integer = glyphs(0).Height
        Dim cols As Integer = ComputeGridColumns(glyphs.Count, cellW, cellH)
        Dim rows As Integer = CInt(Math.Ceiling(glyphs.Count / cols))
        ' The Max(1, …) keeps both bitmap dimensions at least one pixel.
        Dim pageBmp As New Drawing.Bitmap(Math.Max(1, cols * cellW), Math.Max(1, rows * cellH))
        Using g As Drawing.Graphics = Drawing.Graphics.FromImage(pageBmp)
            g.Clear(Drawing.Color.Black)
            For i = 0 To glyphs.Count - 1
                Dim gph = glyphs(i)
                Dim c = i Mod cols
                Dim r = i \ cols
                Using cell As Drawing.Bitmap = GlyphRenderer.ToPreviewBitmap(gph, 1, Drawing.Color.White, Drawing.Color.Black)
                    g.DrawImageUnscaled(cell, c * cellW, r * cellH)
                End Using
            Next
        End Using
        Return pageBmp
    End Function

    Private Sub RenderTftViewport()
        ' Copies the visible part of the TFT canvas, at the current pan position, into the
        ' simulated screen of the configured size
        If _tftCanvas Is Nothing Then Return
        Dim viewW As Integer
        ' An unreadable width or height, or one below 8, falls back to 320x240. Each side is
        ' capped at 2048.
        If Not Integer.TryParse(txtTftWidth.Text, viewW) OrElse viewW < 8 Then viewW = 320
        Dim viewH As Integer
        If Not Integer.TryParse(txtTftHeight.Text, viewH) OrElse viewH < 8 Then viewH = 240
        viewW = Math.Min(viewW, 2048)
        viewH = Math.Min(viewH, 2048)

        ' Clamp pan so we never show past the canvas edge
        Dim maxPanX As Integer = Math.Max(0, _tftCanvas.Width - viewW)
        Dim maxPanY As Integer = Math.Max(0, _tftCanvas.Height - viewH)
        _tftPanX = Math.Max(0, Math.Min(_tftPanX, maxPanX))
        _tftPanY = Math.Max(0, Math.Min(_tftPanY, maxPanY))

        Using viewportBmp As New Drawing.Bitmap(viewW, viewH)
            Using vg As Drawing.Graphics = Drawing.Graphics.FromImage(viewportBmp)
                vg.Clear(Drawing.Color.Black)  ' outside page = the actual TFT screen's background
                Dim srcWidth As Integer = Math.Max(0, Math.Min(viewW, _tftCanvas.Width - _tftPanX))
                Dim srcHeight As Integer = Math.Max(0, Math.Min(viewH, _tftCanvas.Height - _tftPanY))
                If srcWidth > 0 AndAlso srcHeight > 0 Then
                    Dim srcRect As New Drawing.Rectangle(_tftPanX, _tftPanY, srcWidth, srcHeight)
                    vg.DrawImage(_tftCanvas, New Drawing.Rectangle(0, 0, srcWidth, srcHeight),
                                 srcRect, Drawing.GraphicsUnit.Pixel)
                End If
            End Using
            imgTftScreen.Source = ToImageSource(viewportBmp)
            imgTftScreen.Width = viewW : imgTftScreen.Height = viewH
        End Using
        ' Scene sizes for the zoom-to-fit function (screen + pan buttons)
        _tftSceneNaturalWidth = viewW + 60
        _tftSceneNaturalHeight = viewH + 60
    End Sub

    ''' <summary>
    ''' One pan step is one glyph cell. With no SND glyphs, as in the BDF preview, the step is 8 px.
    ''' </summary>
    Private Function TftPanStepX() As Integer
        If _lastGlyphs IsNot Nothing AndAlso _lastGlyphs.Count > 0 Then Return Math.Max(1, _lastGlyphs(0).Width)
        Return 8
    End Function

    Private Function TftPanStepY() As Integer
        If _lastGlyphs IsNot Nothing AndAlso _lastGlyphs.Count > 0 Then Return Math.Max(1, _lastGlyphs(0).Height)
        Return 8
    End Function

    Private Sub btnTftPanUp_Click(sender As Object, e As RoutedEventArgs)
        ' RenderTftViewport clamps the new pan value, so repeated clicks stop at the canvas edge.
        _tftPanY -= TftPanStepY() : RenderTftViewport()
    End Sub

    Private Sub btnTftPanDown_Click(sender As Object, e As RoutedEventArgs)
        _tftPanY += TftPanStepY() : RenderTftViewport()
    End Sub

    Private Sub btnTftPanLeft_Click(sender As Object, e As RoutedEventArgs)
        _tftPanX -= TftPanStepX() : RenderTftViewport()
    End Sub

    Private Sub btnTftPanRight_Click(sender As Object, e As RoutedEventArgs)
        _tftPanX += TftPanStepX() : RenderTftViewport()
    End Sub

    Private Sub btnTftToggle_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If _uiReady Then
            ' Switching modes shows one view and hides the other, then refits the zoom to
            ' whichever content is now shown.
            _tftMode = CBool(btnTftToggle.IsChecked)
            scrollPreview.Visibility = If(_tftMode, Visibility.Collapsed, Visibility.Visible)
            pnlTftScene.Visibility = If(_tftMode, Visibility.Visible, Visibility.Collapsed)
            If _tftMode Then RenderTftViewport()
            FitZoomToWindow()
        End If
    End Sub

    Private Sub TftSize_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _uiReady Then
            ' BDF text wraps at the screen width, so its canvas has to be rebuilt, in grid view too
            Dim err As String = Nothing
            Dim job = ValidateRangeAndGetJob(err)
            If job IsNot Nothing AndAlso job.Format = "BDF" Then
                Try
                    Dim bdfMetrics = ComputeBdfMetrics(job)
                    If _tftCanvas IsNot Nothing Then _tftCanvas.Dispose()
                    _tftCanvas = BuildBdfTftCanvasBitmap(bdfMetrics, job.Height)
                    _tftPanX = 0 : _tftPanY = 0
                Catch
                End Try
            End If
            ' SND canvases don't depend on the screen size, so for them only the viewport is
            ' redrawn.
            If _tftMode Then
                RenderTftViewport()
                FitZoomToWindow()
            End If
        End If
    End Sub

    Private Sub ApplyZoom()
        ' TFT mode zooms the whole scene through a scale transform. Grid mode resizes the image
        ' instead.
        If _tftMode Then
            tftSceneScale.ScaleX = _zoomFactor
            tftSceneScale.ScaleY = _zoomFactor
        Else
            If _lastGridPixelWidth <= 0 OrElse _lastGridPixelHeight <= 0 Then Return
            imgPreview.Width = _lastGridPixelWidth * _zoomFactor
            imgPreview.Height = _lastGridPixelHeight * _zoomFactor
        End If
        lblZoom.Text = $"Zoom: {CInt(Math.Round(_zoomFactor * 100))}%"
    End Sub

    ''' <summary>
    ''' Fits the current content into the host. For example, a host of 800x600 and a grid of 780x864
    ''' give min(1.026, 0.694) = 0.694, shown as 69%. Before layout the host size is 0, so the zoom
    ''' falls back to 1.0.
    ''' </summary>
    Private Sub FitZoomToWindow()
        Dim contentWidth As Double
        Dim contentHeight As Double
        If _tftMode Then
            contentWidth = _tftSceneNaturalWidth
            contentHeight = _tftSceneNaturalHeight
        Else
            contentWidth = _lastGridPixelWidth
            contentHeight = _lastGridPixelHeight
        End If
        If contentWidth <= 0 OrElse contentHeight <= 0 Then Return
        Dim hostW As Double = gridPreviewHost.ActualWidth
        Dim hostH As Double = gridPreviewHost.ActualHeight
        If hostW <= 0 OrElse hostH <= 0 Then
            _zoomFactor = 1.0
        Else
            Dim fit = Math.Min(hostW / contentWidth, hostH / contentHeight)
            _zoomFactor = Math.Max(0.05, Math.Min(fit, 20.0))
        End If
        ApplyZoom()
    End Sub

    Private Sub btnZoomIn_Click(sender As Object, e As RoutedEventArgs)
        ' Each button click changes zoom by 25%, kept between 0.05 and 20.
        _zoomFactor = Math.Min(_zoomFactor * 1.25, 20.0)
        ApplyZoom()
    End Sub

    Private Sub btnZoomOut_Click(sender As Object, e As RoutedEventArgs)
        _zoomFactor = Math.Max(_zoomFactor / 1.25, 0.05)
        ApplyZoom()
    End Sub

    Private Sub btnZoomFit_Click(sender As Object, e As RoutedEventArgs)
        FitZoomToWindow()
    End Sub

    Private Sub gridPreviewHost_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        FitZoomToWindow()
    End Sub

    Private Sub previewViewbox_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        Dim viewboxWidth As Double = previewViewbox.ActualWidth
        If viewboxWidth <= 0 Then Return
        previewToolbar.Width = viewboxWidth
        ' The output bar stays 440 px wider than the preview viewbox.
        outputBarBorder.Width = 440 + viewboxWidth
    End Sub

    Private Sub mainTabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _uiReady Then
            previewToolbar.Visibility = If(mainTabs.SelectedIndex = 0, Visibility.Visible, Visibility.Collapsed)
            If mainTabs.SelectedIndex = 0 Then
                ' The redraw is queued at ContextIdle so it runs after the tab's content has been
                ' laid out, giving FitZoomToWindow real sizes.
                Dispatcher.BeginInvoke(Sub()
                                           ScheduleRedraw()
                                       End Sub, Windows.Threading.DispatcherPriority.ContextIdle)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Restarting the timer means each change resets the 350 ms countdown, so only the last change
    ''' in a burst leads to a render.
    ''' </summary>
    Private Sub ScheduleRedraw()
        _debounceTimer.Stop()
        _debounceTimer.Start()
    End Sub

    Private Sub _debounceTimer_Tick(sender As Object, e As EventArgs) Handles _debounceTimer.Tick
        ' Stopped on the first tick so that one schedule gives one redraw.
        _debounceTimer.Stop()
        AutoRedraw()
    End Sub

    ''' <summary>
    ''' Invalid settings and render errors are ignored here, so the preview keeps its last image
    ''' until a valid render succeeds.
    ''' </summary>
    Private Sub AutoRedraw()
        Dim err As String = Nothing
        Dim job = ValidateRangeAndGetJob(err)
        If job IsNot Nothing Then
            Try
                If job.Format = "BDF" Then
                    Dim bdfMetrics = ComputeBdfMetrics(job)
                    ShowBdfPreview(bdfMetrics, job.Height, job.TrackingAdjust)
                Else
                    Dim glyphs = RenderJobGlyphs(job)
                    _lastGlyphs = glyphs
                    ShowGlyphGrid(glyphs)
                End If
            Catch
            End Try
        End If
    End Sub
End Class
