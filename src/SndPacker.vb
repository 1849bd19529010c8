' Turns a list of rendered glyphs into include-file text: three symbols give the height, width and
' first codepoint, followed by a Flash8 table of hex bytes. Each glyph is first packed into bytes
' by PackGlyphBytes, and the bytes are then written out by EmitLine, either one line per glyph or
' one line per row. Every table line ends with a ",_" continuation except the final one. A
' separate function builds the matching file name from the slot, the size, the font name and a
' style word.
Imports System.Drawing
Imports System.Text

Public Module SndPacker
#Region "SND file generation"

    ''' <summary>
    ''' Build the symbol header + data table for a .inc file.
    ''' </summary>
    Public Function BuildIncFile(slot As Integer, width As Integer, height As Integer,
                                    startCodepoint As Integer,
                                    glyphs As List(Of RenderedGlyph)) As String
        ' Rounds up to whole bytes, so a width of 12 gives 2 bytes per row, with the last 4 bits
        ' left as zero padding.
        Dim bytesPerRow As Integer = CInt(Math.Ceiling(width / 8.0))
        Dim sb As New StringBuilder()

        sb.AppendLine($"$define FontSnd{slot}")
        sb.AppendLine($"Symbol FontSndSpace{slot} = {height}")
        sb.AppendLine($"Symbol FontSndPixels{slot} = {width}")
        sb.AppendLine($"Symbol FontSndOffset{slot} = {startCodepoint}")
        sb.AppendLine()
        sb.AppendLine($"Dim TableFont{slot} As Flash8 =_")

        ' Serialise each glyph's bytes
        Dim glyphByteLists As New List(Of Byte())()
        For Each rg In glyphs
            glyphByteLists.Add(PackGlyphBytes(rg, bytesPerRow))
        Next

        For gi As Integer = 0 To glyphs.Count - 1
            Dim rg As RenderedGlyph = glyphs(gi)
            Dim bytes As Byte() = glyphByteLists(gi)
            Dim isLast As Boolean = (gi = glyphs.Count - 1)
            Dim comment As String = $"index={gi}, codepoint={rg.Codepoint}, char={DisplayChar(rg.Codepoint)}"

            ' At this width a row is at most 6 bytes, but the whole glyph still goes on a single
            ' line.
            If width <= 48 Then
                ' Narrow glyphs: write all bytes on one line
                EmitLine(sb, bytes, 0, bytes.Length, isLast, comment)
            Else
                ' Wide glyphs: each font row on its own line
                Dim gH As Integer = rg.Height
                ' The row count comes from the glyph's own Height, which matches the row count
                ' PackGlyphBytes used, not from the height parameter.
                For r As Integer = 0 To gH - 1
                    Dim startIdx As Integer = r * bytesPerRow
                    Dim endIdx As Integer = startIdx + bytesPerRow
                    ' Only the last row of the last glyph drops the continuation, which closes the
                    ' table.
                    Dim thisLast As Boolean = isLast AndAlso r = gH - 1
                    Dim lineComment As String = If(r = 0, comment, $"index={gi} (row {r})")
                    EmitLine(sb, bytes, startIdx, endIdx, thisLast, lineComment)
                Next
            End If
        Next

        Return sb.ToString()
    End Function

    Private Sub EmitLine(sb As StringBuilder, bytes As Byte(),
                             startIdx As Integer, endIdx As Integer,
                             isLastLineOverall As Boolean, comment As String)
        Dim parts As New List(Of String)()
        For j As Integer = startIdx To endIdx - 1
            parts.Add("0x" & bytes(j).ToString("X2"))
        Next
        ' The ",_" suffix continues the table statement onto the next line.
        Dim line As String = "    " & String.Join(",", parts) & If(isLastLineOverall, "", ",_")
        If comment <> "" Then line &= "  ' " & comment
        sb.AppendLine(line)
    End Sub

    Private Function PackGlyphBytes(rg As RenderedGlyph, bytesPerRow As Integer) As Byte()
        ' Returns bytesPerRow * glyph.Height bytes
        Dim result(bytesPerRow * rg.Height - 1) As Byte
        Dim idx As Integer = 0
        For r As Integer = 0 To rg.Height - 1
            For byteIdx As Integer = 0 To bytesPerRow - 1
                Dim v As Byte = 0
                For bit As Integer = 0 To 7
                    Dim xPos As Integer = byteIdx * 8 + bit
                    ' The width check keeps padding bits at zero and stops Ink from being read
                    ' past the glyph width; with width 10, byte 1 bits 2 to 7 (columns 10 to 15)
                    ' are skipped.
                    If xPos < rg.Width AndAlso rg.Ink(r, xPos) Then
                        ' Bit 0 maps to 0x80, so column 9 (byte 1, bit 1) sets 0x40.
                        v = v Or CByte(1 << (7 - bit))   ' MSB = leftmost column
                    End If
                Next
                result(idx) = v
                idx += 1
            Next
        Next
        Return result
    End Function

    Private Function DisplayChar(cp As Integer) As String
        ' Control characters and DEL are shown as hex so the table comment stays printable.
        If cp < 32 OrElse cp = 127 Then Return $"0x{cp:X2}"
        Try
            Return Char.ConvertFromUtf32(cp)
        Catch
            ' ConvertFromUtf32 throws for surrogate or out-of-range values, and those values fall
            ' back to four-digit hex.
            Return $"0x{cp:X4}"
        End Try
    End Function

    ''' <summary>
    ''' Build the output .inc filename from slot, dimensions, font name and style.
    ''' </summary>
    Public Function BuildFileName(slot As Integer, width As Integer, height As Integer,
                                     fontName As String, style As FontStyle) As String
        Dim bold As Boolean = (style And FontStyle.Bold) <> 0
        Dim italic As Boolean = (style And FontStyle.Italic) <> 0
        Dim styleName As String
        If bold AndAlso italic Then
            styleName = "BoldItalic"
        ElseIf bold Then
            styleName = "Bold"
        ElseIf italic Then
            styleName = "Italic"
        Else
            styleName = "Regular"
        End If

        Dim safeName As String = SanitizeForFileName(fontName)
        Return $"F{slot}_SND_{width}x{height}_{safeName}_{styleName}.inc"
    End Function

    Private Function SanitizeForFileName(s As String) As String
        Dim sb As New StringBuilder()
        For Each c As Char In s
            ' Drops spaces and punctuation, so "Courier New" becomes "CourierNew"; a name with no
            ' letters or digits yields an empty segment.
            If Char.IsLetterOrDigit(c) Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

#End Region
End Module
