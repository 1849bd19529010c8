''' <summary>
''' A font loaded for preview and editing.
''' </summary>
Public Class LoadedFont
    ''' <summary>
    ''' Plain data holder: setting any property checks nothing and does not re-render glyphs.
    ''' </summary>
    Public Property Format As String
    Public Property Slot As Integer
    ' Grid dimensions.
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property StartCodepoint As Integer
    ' Per-glyph ink grids.
    Public Property SndGlyphs As List(Of RenderedGlyph)
    ' Per-glyph BDF metrics.
    Public Property BdfGlyphs As List(Of BdfIncPacker.BdfGlyphMetrics)
    Public Property SourcePath As String
End Class
