''' <summary>
''' Turns per-glyph bitmap metrics into the text of a font .inc file made of Symbol and Dim
''' declarations, and builds a matching file name. BuildGlyphMetrics range-checks one glyph's GDI
''' result and packs its rows into a single byte array. BuildIncFile takes a list of those glyphs
''' and works out the font-wide box from them. It then writes a cumulative offset table, the
''' concatenated bitmap and six per-glyph metric arrays, followed by a character listing inside
''' boxed comment lines. The box helpers each produce 83-character lines, and the emitters wrap long
''' arrays with ",_" continuations. BuildFileName reads only the slot, height, name and style.
''' </summary>
Public Module BdfIncPacker

    ' ===== Inc file formatting constants =====
    Private Const BoxWidth As Integer = 83
    ''' <summary>
    ''' The emitters take this width minus the "Dim ... = " prefix to get the first-line capacity.
    ''' Continuation lines carry no prefix and use the width below.
    ''' </summary>
    Private Const WrapWidthFirstLine As Integer = 79
    Private Const WrapWidthContinuation As Integer = 80

    ' ===== Per-glyph metrics (sbyte/byte sized) =====
    Public Class BdfGlyphMetrics
        Public Property Codepoint As Integer
        ''' <summary>
        ''' BuildGlyphMetrics keeps this in 0..255, so BuildIncFile can narrow it with CByte. BBH
        ''' keeps the same range.
        ''' </summary>
        Public Property BBW As Integer
        Public Property BBH As Integer
        ''' <summary>
        ''' The offsets and the advance are SByte so EmitFlash8SignedArray can write them as
        ''' two's-complement bytes.
        ''' </summary>
        Public Property BBOffsetX As SByte
        Public Property BBOffsetY As SByte
        Public Property DWidthX As SByte
        Public Property DWidthY As SByte
        ''' <summary>
        ''' Row-major bitmap, top row first, with each row padded to whole bytes. Its length drives
        ''' the BitmapOffset table.
        ''' </summary>
        Public Property Bytes() As Byte()
        Public Property CharLabel As String
    End Class

    ' Map GDI byte-sized metrics to BdfGlyphMetrics; throws ArgumentException if any field
    ' overflows sbyte/byte and the user must reduce size or track before re-rendering.
    Public Function BuildGlyphMetrics(codepoint As Integer,
                                      gdi As GdiGlyphMetrics.GdiGlyphResult) As BdfGlyphMetrics

        ' These ranges match the CSByte narrowing below and the CByte calls in BuildIncFile, so
        ' none of those conversions can overflow once this check passes. The codepoint itself is
        ' not range-checked.
        If gdi.BBW < 0 OrElse gdi.BBW > 255 OrElse
                gdi.BBH < 0 OrElse gdi.BBH > 255 OrElse
                gdi.AdvanceX < -128 OrElse gdi.AdvanceX > 127 OrElse
                gdi.OffsetX < -128 OrElse gdi.OffsetX > 127 OrElse
                gdi.OffsetY < -128 OrElse gdi.OffsetY > 127 Then

            Throw New ArgumentException(
                $"Codepoint {codepoint} exceeds the BDF byte-sized metrics. Reduce point size, weight or tracking.")
        End If

        ' DWidthY is always zero; only the horizontal advance comes from GDI.
        Dim g As New BdfGlyphMetrics With {
            .Codepoint = codepoint,
            .DWidthX = CSByte(gdi.AdvanceX),
            .DWidthY = CSByte(0),
            .CharLabel = DisplayChar(codepoint),
            .BBW = gdi.BBW,
            .BBH = gdi.BBH,
            .BBOffsetX = CSByte(gdi.OffsetX),
            .BBOffsetY = CSByte(gdi.OffsetY)
        }

        ' Stream rows top-down as MSB-first bytes; width is byte-aligned (BBW+7)\8.
        Dim bytesPerRow As Integer = CInt(Math.Ceiling(g.BBW / 8.0))
        ' The array's upper bound is size minus one. A 10x12 glyph gets 2 bytes per row and 24
        ' bytes in all. A zero width or height still yields a one-byte zero array, and that byte
        ' is counted in the offsets.
        Dim data(Math.Max(0, bytesPerRow * g.BBH - 1)) As Byte
        Dim j As Integer = 0
        ' Rows are copied in the order GDI supplies them, with no padding added here, so the total
        ' row bytes must fit the size computed above.
        For Each row In gdi.RowBytesTopDown
            For Each b In row
                data(j) = b
                j += 1
            Next
        Next
        g.Bytes = data
        Return g
    End Function

    ' Assemble the full .inc file text from per-glyph entries plus shared metadata.
    Public Function BuildIncFile(slot As Integer,
                                 canvasWidth As Integer,
                                 canvasHeight As Integer,
                                 fontName As String,
                                 glyphMetrics As List(Of BdfGlyphMetrics)) As String

        ' The sentinels are replaced by the first glyph. Width and height come from the largest
        ' glyph dimensions, and X and Y from the smallest offsets, each taken on its own.
        Dim maxW As Integer = Integer.MinValue
        Dim maxH As Integer = Integer.MinValue
        Dim minX As Integer = Integer.MaxValue
        Dim minY As Integer = Integer.MaxValue

        For Each g In glyphMetrics
            If g.BBW > maxW Then maxW = g.BBW
            If g.BBH > maxH Then maxH = g.BBH
            If g.BBOffsetX < minX Then minX = g.BBOffsetX
            If g.BBOffsetY < minY Then minY = g.BBOffsetY
        Next

        Dim sb As New Text.StringBuilder()

        ' Header + copyright block
        sb.Append(BorderLine() & vbCrLf)
        sb.Append(BoxedTextLine("BDF TO FLASH DATA CONVERTER") & vbCrLf)
        sb.Append(BoxedTextLine("Copyright (C) <2026>  <QUALARIX FENDATO>") & vbCrLf)
        sb.Append(BoxedTextLine("") & vbCrLf)
        sb.Append(BoxedTextLine("This software and hardware are free: you can redistribute them and/or") & vbCrLf)
        sb.Append(BoxedTextLine("modify them under the terms of the GNU General Public License as") & vbCrLf)
        sb.Append(BoxedTextLine("published by the Free Software Foundation, either version 3 of the") & vbCrLf)
        sb.Append(BoxedTextLine("License, or (at your option) any later version.") & vbCrLf)
        sb.Append(BoxedTextLine("") & vbCrLf)
        sb.Append(BoxedTextLine("QUALARIX FENDATO") & vbCrLf)
        sb.Append(BoxedTextLine("qualarix@live.com") & vbCrLf)
        sb.Append(BorderLine() & vbCrLf)
        sb.Append(CenteredAsteriskLine("FILE START") & vbCrLf)
        sb.Append(BorderLine() & vbCrLf)
        ' The font name is centred in 76 columns and cut off past that.
        sb.Append(BoxedCenteredLine(fontName) & vbCrLf)
        sb.Append(BorderLine() & vbCrLf & vbCrLf)

        ' Bounding box + AsciiStartOffset symbols
        sb.Append($"$define Font{slot}" & vbCrLf)
        ' Each symbol name ends in the slot number, so names from different slots do not collide.
        sb.Append($"Symbol BoundingBoxWidth{slot} = {maxW}" & vbCrLf)
        sb.Append($"Symbol BoundingBoxHeight{slot} = {maxH}" & vbCrLf)
        sb.Append($"Symbol BoundingBoxX{slot} = {minX}" & vbCrLf)
        sb.Append($"Symbol BoundingBoxY{slot} = {minY}" & vbCrLf)
        ' The first entry's codepoint becomes the start offset. Array index i therefore stands for
        ' the i-th glyph of the list, so list order matters.
        sb.Append($"Symbol AsciiStartOffset{slot} = {glyphMetrics(0).Codepoint}" & vbCrLf & vbCrLf)

        ' BitmapOffset: cumulative byte offset per glyph plus a trailing total (count = N+1).
        Dim runningOffset As Integer = 0
        ' The list holds N+1 entries, so glyph i's bytes run from offset(i) to offset(i+1)-1.
        ' Glyphs of 24 and 18 bytes give $0000, $0018, $002A.
        Dim offsetList As New List(Of Integer)
        For Each g In glyphMetrics
            offsetList.Add(runningOffset)
            ' The check is written as a subtraction so it cannot overflow itself. Passing it keeps
            ' the total at or below 65535, which fits the four hex digits EmitFlash16Array writes.
            If g.Bytes.Length > 65535 - runningOffset Then
                Throw New ArgumentException(
                    "BDF bitmap data exceeds the 65535-byte Flash16 offset limit. Reduce the range or point size.")
            End If
            runningOffset += g.Bytes.Length
        Next
        offsetList.Add(runningOffset)
        sb.Append(EmitFlash16Array($"BitmapOffset{slot}", offsetList) & vbCrLf & vbCrLf)

        ' Bitmap: concatenated MSB-first row bytes for all glyphs.
        Dim allBytes As New List(Of Byte)()
        ' The bytes are concatenated in list order, matching the offsets computed above.
        For Each g In glyphMetrics
            allBytes.AddRange(g.Bytes)
        Next
        sb.Append(EmitFlash8HexArray($"Bitmap{slot}", allBytes) & vbCrLf & vbCrLf)

        ' Per-glyph metric arrays.
        sb.Append(EmitFlash8SignedArray($"DwidthOffsetX{slot}",
            glyphMetrics.Select(Function(m) m.DWidthX).ToList()) & vbCrLf & vbCrLf)
        ' Every value in this array is zero, because BuildGlyphMetrics fixes DWidthY at zero.
        sb.Append(EmitFlash8SignedArray($"DwidthOffsetY{slot}",
            glyphMetrics.Select(Function(m) m.DWidthY).ToList()) & vbCrLf & vbCrLf)
        ' Despite the names, BbX and BbY hold box width and height, written unsigned.
        sb.Append(EmitFlash8HexArray($"BbX{slot}",
            glyphMetrics.Select(Function(m) CByte(m.BBW)).ToList()) & vbCrLf & vbCrLf)
        sb.Append(EmitFlash8HexArray($"BbY{slot}",
            glyphMetrics.Select(Function(m) CByte(m.BBH)).ToList()) & vbCrLf & vbCrLf)
        sb.Append(EmitFlash8SignedArray($"BBOffsetX{slot}",
            glyphMetrics.Select(Function(m) m.BBOffsetX).ToList()) & vbCrLf & vbCrLf)
        sb.Append(EmitFlash8SignedArray($"BBOffsetY{slot}",
            glyphMetrics.Select(Function(m) m.BBOffsetY).ToList()) & vbCrLf & vbCrLf)

        ' AVAILABLE CHARACTERS list — one line per glyph: codepoint + display char.
        sb.Append(BorderLine() & vbCrLf)
        sb.Append(CenteredAsteriskLine("AVAILABLE CHARACTERS") & vbCrLf)
        sb.Append(BorderLine() & vbCrLf & vbCrLf)

        For Each g In glyphMetrics
            ' X2 sets a minimum width, so codepoints above 0xFF print with more digits.
            sb.Append(CharListLine($"0x{g.Codepoint:X2} - {g.CharLabel}") & vbCrLf)
        Next
        sb.Append(vbCrLf)

        ' Footer
        sb.Append(BorderLine() & vbCrLf)
        sb.Append(CenteredAsteriskLine("END FILE") & vbCrLf)
        sb.Append(BorderLine())

        Return sb.ToString()
    End Function

    ' ===== Box-drawing helpers (BDF .inc header format) =====

    Private Function BorderLine() As String
        ' One apostrophe plus 82 stars equals BoxWidth.
        Return "'" & New String("*"c, 82)
    End Function

    Private Function BoxedTextLine(text As String) As String
        ' Layout: "'**" + 4-space indent + content + "**" = BoxWidth chars total.
        Dim innerWidth As Integer = BoxWidth - "'**    ".Length - "**".Length
        Dim t = If(text Is Nothing, "", text)
        ' Text longer than 74 characters is truncated so the right border stays aligned.
        If t.Length > innerWidth Then t = t.Substring(0, innerWidth)
        Return "'**    " & t.PadRight(innerWidth) & "**"
    End Function

    Private Function BoxedCenteredLine(text As String) As String
        ' Layout: "'** " + centered content + " **" = BoxWidth chars total.
        Dim innerWidth As Integer = BoxWidth - "'** ".Length - " **".Length
        Dim t = If(text Is Nothing, "", text)
        If t.Length > innerWidth Then t = t.Substring(0, innerWidth)

        ' An odd remainder puts the extra space on the right: a 5-character name in 76 columns
        ' leaves 71, split 35 left and 36 right.
        Dim totalPad As Integer = innerWidth - t.Length
        Dim padLeft As Integer = totalPad \ 2
        Dim padRight As Integer = totalPad - padLeft
        Return "'** " & New String(" "c, padLeft) & t & New String(" "c, padRight) & " **"
    End Function

    Private Function CenteredAsteriskLine(text As String) As String
        ' No '**' border — fills width with '*' on both sides.
        Dim middle As String = "      " & text & "      "
        Dim totalWidth As Integer = 82

        Dim line As String
        ' Text that fills the width is cut to 82 characters and gets no stars at all.
        If middle.Length >= totalWidth Then
            line = "'" & middle.Substring(0, totalWidth)
        Else
            ' For "FILE START" the middle part is 22 characters, which leaves 60 stars split 30
            ' and 30 for an 83-character line.
            Dim total As Integer = totalWidth - middle.Length
            Dim leftStars As Integer = total \ 2
            Dim rightStars As Integer = total - leftStars
            line = "'" & New String("*"c, leftStars) & middle & New String("*"c, rightStars)
        End If
        Return line
    End Function

    Private Function CharListLine(text As String) As String
        ' Layout: "' " + content(79) + "**" = BoxWidth chars total.
        Dim innerWidth As Integer = BoxWidth - "' ".Length - "**".Length
        Dim t = If(text Is Nothing, "", text)
        ' Entries longer than 79 characters are truncated so the trailing "**" stays in place.
        If t.Length > innerWidth Then t = t.Substring(0, innerWidth)
        Return "' " & t.PadRight(innerWidth) & "**"
    End Function

    ' ===== Flash array emitters =====

    Private Function EmitFlash16Array(name As String, values As List(Of Integer)) As String
        ' Per-line capacity: "$XXXX" = 5 chars + ", " separator = 7 chars per item.
        ' Continuation lines wrap to WrapWidthContinuation (80), not WrapWidthFirstLine (79).
        Dim prefix As String = $"Dim {name} As Flash16 = "
        Dim capacityFirst As Integer = Math.Max(1, (WrapWidthFirstLine - prefix.Length) \ 7)
        Dim capacityCont As Integer = Math.Max(1, WrapWidthContinuation \ 7)

        Dim sb As New Text.StringBuilder()
        sb.Append(prefix)

        Dim firstLine As Boolean = True
        Dim lineItemCount As Integer = 0

        ' A separator follows every value except the last. When a line reaches its capacity, the
        ' separator becomes ",_" plus CRLF and the next line starts unindented. An empty list
        ' emits only the prefix.
        For i = 0 To values.Count - 1
            sb.Append("$" & values(i).ToString("X4"))
            If i < values.Count - 1 Then
                lineItemCount += 1
                Dim cap As Integer = If(firstLine, capacityFirst, capacityCont)
                If lineItemCount >= cap Then
                    sb.Append($",_{vbCrLf}")
                    lineItemCount = 0
                    firstLine = False
                Else
                    sb.Append(", ")
                End If
            End If
        Next

        Return sb.ToString()
    End Function

    Private Function EmitFlash8HexArray(name As String, values As List(Of Byte)) As String
        ' Per-line capacity: "$XX" = 3 chars + ", " separator = 5 chars per item.
        Dim prefix As String = $"Dim {name} As Flash8 = "
        ' For Bitmap0 the prefix is 24 characters, giving 11 bytes on the first line and 16 on
        ' each continuation.
        Dim capacityFirst As Integer = Math.Max(1, (WrapWidthFirstLine - prefix.Length) \ 5)
        Dim capacityCont As Integer = Math.Max(1, WrapWidthContinuation \ 5)

        Dim sb As New Text.StringBuilder()
        sb.Append(prefix)

        Dim firstLine As Boolean = True
        Dim lineItemCount As Integer = 0

        For i = 0 To values.Count - 1
            sb.Append("$" & values(i).ToString("X2"))
            If i < values.Count - 1 Then
                lineItemCount += 1
                Dim cap As Integer = If(firstLine, capacityFirst, capacityCont)
                If lineItemCount >= cap Then
                    sb.Append($",_{vbCrLf}")
                    lineItemCount = 0
                    firstLine = False
                Else
                    sb.Append(", ")
                End If
            End If
        Next

        Return sb.ToString()
    End Function

    ' Two's-complement sbyte array stored as Flash8 hex.
    Private Function EmitFlash8SignedArray(name As String, values As List(Of SByte)) As String
        Dim bytes As New List(Of Byte)
        For Each v In values
            ' SByte And Integer widens with sign extension before masking, so -3 becomes 253 ($FD)
            ' and non-negative values pass through unchanged.
            bytes.Add(CByte(v And &HFF))
        Next
        Return EmitFlash8HexArray(name, bytes)
    End Function

    ' Display label for the AVAILABLE CHARACTERS list: '0xHH' for control chars, '0xHHHH' for unconvertible codepoints.
    Private Function DisplayChar(cp As Integer) As String
        ' Control characters and DEL get a hex label so the listing stays printable; 0x0A yields
        ' "0x0A".
        If cp < &H20 OrElse cp = &H7F Then Return $"0x{cp:X2}"
        Try
            ' Surrogate codepoints and values past 0x10FFFF make this throw and fall to the catch.
            ' Codepoints above 0xFFFF return a two-character string.
            Return Char.ConvertFromUtf32(cp)
        Catch
            Return $"0x{cp:X4}"
        End Try
    End Function

    ' ===== File naming =====

    ' Build Fn_BDF_Npx_Font_Style.inc from the font metadata.
    Public Function BuildFileName(slot As Integer,
                                  canvasWidth As Integer,
                                  canvasHeight As Integer,
                                  fontName As String,
                                  style As System.Drawing.FontStyle) As String

        Dim styleName As String
        ' The flags are tested separately, so any mix maps to one of four names. Underline and
        ' Strikeout do not affect the name.
        Dim isBold = (style And System.Drawing.FontStyle.Bold) <> 0
        Dim isItalic = (style And System.Drawing.FontStyle.Italic) <> 0

        If isBold AndAlso isItalic Then
            styleName = "BoldItalic"
        ElseIf isBold Then
            styleName = "Bold"
        ElseIf isItalic Then
            styleName = "Italic"
        Else
            styleName = "Regular"
        End If

        Dim safeName = SanitizeForFileName(fontName)

        ' Only the height appears in the name. Slot 2, height 16, name "My Font 2" and Bold give
        ' F2_BDF_16px_MyFont2_Bold.inc.
        Return $"F{slot}_BDF_{canvasHeight}px_{safeName}_{styleName}.inc"
    End Function

    ' Letters and digits only — strip punctuation that is unsafe in filenames.
    Private Function SanitizeForFileName(s As String) As String
        Dim sb As New Text.StringBuilder()
        ' IsLetterOrDigit also accepts non-ASCII letters. A name with no letters or digits leaves
        ' an empty segment between two underscores.
        For Each c In s
            If Char.IsLetterOrDigit(c) Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

End Module
