''' <summary>
''' Carries one glyph's codepoint, size, Boolean pixel grid and blank flag.
''' </summary>
Public Class RenderedGlyph
    Public Property Codepoint As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property Ink As Boolean(,)
    Public Property IsBlank As Boolean
End Class
