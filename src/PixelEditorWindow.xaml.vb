Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Drawing
Imports System.Drawing.Imaging

''' <summary>
''' Small pixel editor.
''' Click a pixel to toggle it. Pixels are drawn as white squares.
''' </summary>
Public Class PixelEditorWindow

    ' Drawing dimensions
    Private ReadOnly _width As Integer
    Private ReadOnly _height As Integer
    Private ReadOnly _codepoint As Integer

    ' Mutable ink copy
    Private _ink As Boolean(,)

    ' Undo stack — each entry is a copy of _ink
    Private ReadOnly _undoStack As New Stack(Of Boolean(,))

    ' Pixel size in screen pixels per font pixel
    Private ReadOnly _cellPx As Integer

    ' Result: written back to caller on Save & Close
    Public Property EditedInk As Boolean(,)

    ' ----------------------------------------------------------------
    Public Sub New(width As Integer, height As Integer,
                       initialInk As Boolean(,),
                       codepoint As Integer)
        InitializeComponent()
        _width = width
        _height = height
        _codepoint = codepoint
        ' Work on a copy so Close leaves the caller's array untouched and only Save hands changes
        ' back; Boolean elements are values, so the clone shares nothing with initialInk.
        _ink = DirectCast(initialInk.Clone(), Boolean(,))

        ' Choose a pixel size that makes the grid reasonably large but fits on screen
        _cellPx = Math.Max(6, Math.Min(32, CInt(640.0 / Math.Max(width, height))))

        ' Enable crisp scaling
        RenderOptions.SetBitmapScalingMode(imgEditor, BitmapScalingMode.NearestNeighbor)
        RenderOptions.SetEdgeMode(imgEditor, EdgeMode.Aliased)

        RenderEditorBitmap()
    End Sub

    ' ----------------------------------------------------------------
    ' Find the bounding box of all 1 pixels in _ink.
    ' Returns Nothing if the bitmap is entirely blank.
    ' The returned rectangle has: X=left column, Y=top row,
    ' Width=column span, Height=row span.
    ' ----------------------------------------------------------------
    Private Function FindInkBoundingBox() As Rectangle?
        ' Sentinels sit one past the last valid index (and -1 for the maxima), so the first set
        ' pixel always replaces them.
        Dim minRow As Integer = _height     ' will shrink to smallest set row
        Dim maxRow As Integer = -1
        Dim minCol As Integer = _width      ' will shrink to smallest set column
        Dim maxCol As Integer = -1

        For row As Integer = 0 To _height - 1
            For col As Integer = 0 To _width - 1
                If _ink(row, col) Then
                    If row < minRow Then minRow = row
                    If row > maxRow Then maxRow = row
                    If col < minCol Then minCol = col
                    If col > maxCol Then maxCol = col
                End If
            Next
        Next

        ' No set pixels found
        If maxCol < 0 Then Return Nothing

        ' maxCol stays -1 only when no pixel is set. Spans are inclusive, so columns 2..5 give
        ' Width 4.
        Return New Rectangle(minCol, minRow,
                             maxCol - minCol + 1,
                             maxRow - minRow + 1)
    End Function

    ' ----------------------------------------------------------------
    Private Sub RenderEditorBitmap()
        ' Compute ink bounding box for display initialization
        Dim bb As Rectangle? = FindInkBoundingBox()

        If bb.HasValue Then
            lblTitle.Text = $"Editing codepoint {_codepoint} {_width}x{_height} px ({bb.Value.Width}x{bb.Value.Height} px)"
        Else
            lblTitle.Text = $"Editing codepoint {_codepoint} {_width}x{_height} px (blank)"
        End If

        ' _cellPx is 640 divided by the longer side, clamped to 6..32. A 16x24 glyph gives 640/24
        ' ≈ 27, so 432x648 screen pixels.
        Dim totalW As Integer = _width * _cellPx
        Dim totalH As Integer = _height * _cellPx

        Using bmp As New Bitmap(totalW, totalH)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(System.Drawing.Color.Black)

                ' Draw each set pixel as a white square
                Using brush As New SolidBrush(System.Drawing.Color.White)
                    For y As Integer = 0 To _height - 1
                        For x As Integer = 0 To _width - 1
                            If _ink(y, x) Then
                                ' _ink is indexed (row, column), so y comes first here and in
                                ' every other access.
                                g.FillRectangle(brush, x * _cellPx, y * _cellPx, _cellPx, _cellPx)
                            End If
                        Next
                    Next
                End Using

                ' Draw thin grid lines so the user can see cell boundaries
                If _cellPx >= 6 Then
                    Using gridPen As New System.Drawing.Pen(System.Drawing.Color.FromArgb(90, 255, 255, 255))
                        ' Loops run to _width and _height inclusive, giving one more line than
                        ' cells so both outer borders get a line.
                        For x As Integer = 0 To _width
                            g.DrawLine(gridPen, x * _cellPx, 0, x * _cellPx, totalH)
                        Next
                        For y As Integer = 0 To _height
                            g.DrawLine(gridPen, 0, y * _cellPx, totalW, y * _cellPx)
                        Next
                    End Using
                End If

                ' Draw ink bounding box outline
                If bb.HasValue Then
                    Using bbPen As New System.Drawing.Pen(System.Drawing.Color.FromArgb(220, 255, 200, 0), 1.0F)
                        ' A 1-pixel pen outlines Width+1 pixels, so -1 keeps the right and bottom
                        ' edges inside the last inked cell. Three cells at 10 px span 0..29.
                        g.DrawRectangle(bbPen,
                                        bb.Value.X * _cellPx,
                                        bb.Value.Y * _cellPx,
                                        bb.Value.Width * _cellPx - 1,
                                        bb.Value.Height * _cellPx - 1)
                    End Using
                End If

            End Using  ' end Graphics — must complete before ToImageSource()

            ' bmp is disposed when this Using ends, so the source must not depend on it
            ' afterwards.
            imgEditor.Source = ToImageSource(bmp)
            ' Stretch is None and the size is set exactly, so mouse positions map 1:1 to bitmap
            ' pixels in the click handler.
            imgEditor.Width = totalW
            imgEditor.Height = totalH
        End Using  ' Bitmap disposed here
    End Sub

    Private Function ToImageSource(bmp As Bitmap) As BitmapSource
        Return GlyphRenderer.ToBitmapSource(bmp)
    End Function

    ' ----------------------------------------------------------------
    Private Sub imgEditor_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Position is relative to the image, so ScrollViewer scrolling does not shift the cell
        ' mapping.
        Dim pt As System.Windows.Point = e.GetPosition(imgEditor)

        ' Floor, not plain CInt, which rounds. At 8 px, X=15.9 is cell 1, not 2. Negative
        ' positions floor below 0 and fail the bounds check.
        Dim col As Integer = CInt(Math.Floor(pt.X / _cellPx))
        Dim row As Integer = CInt(Math.Floor(pt.Y / _cellPx))

        ' Ignore clicks outside the bitmap
        If col < 0 OrElse col >= _width OrElse row < 0 OrElse row >= _height Then Return

        ' Push current state onto undo stack before changing
        _undoStack.Push(DirectCast(_ink.Clone(), Boolean(,)))

        ' Toggle pixel
        _ink(row, col) = Not _ink(row, col)

        RenderEditorBitmap()
    End Sub

    ' ----------------------------------------------------------------
    Private Sub btnUndo_Click(sender As Object, e As RoutedEventArgs)
        If _undoStack.Count = 0 Then Return
        ' The popped snapshot becomes the live array. There is no redo, and an empty stack leaves
        ' the grid unchanged.
        _ink = _undoStack.Pop()
        RenderEditorBitmap()
    End Sub

    ' ----------------------------------------------------------------
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        ' EditedInk stays unset on this path, so callers should read it only when ShowDialog
        ' returns True.
        DialogResult = False
        Close()
    End Sub

    ' ----------------------------------------------------------------
    Private Sub btnSaveClose_Click(sender As Object, e As RoutedEventArgs)
        EditedInk = DirectCast(_ink.Clone(), Boolean(,))
        DialogResult = True
        Close()
    End Sub

End Class
