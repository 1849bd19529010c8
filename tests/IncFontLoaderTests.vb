''' <summary>
''' J10: files that the Edit &amp; Save tab must refuse, each with its own reason.
''' </summary>
Public Class IncFontLoaderTests

    ''' <summary>
    ''' Each case gets its own temp folder, and ThrowsAny accepts any exception type, so only the
    ''' message text ties a failure to its cause.
    ''' </summary>
    Private Shared Function LoadError(text As String) As String
        Dim filePath As String = WriteToTempFolder("broken.inc", text)
        Return Assert.ThrowsAny(Of Exception)(Function() IncFontLoader.LoadIncFile(filePath)).Message
    End Function

    <Fact>
    Public Sub BrokenFilesAreRejectedWithTheirOwnMessage()
        ' The table name matches neither known layout, so the format cannot be detected.
        Assert.Contains("Could not recognize", LoadError("Dim Table0 As Flash8 = 0x01" & vbCrLf))

        ' The SND table stops after three bytes, which the loader must report as a glyph cut short
        ' rather than load.
        Dim partialSnd As String = String.Join(vbCrLf,
            "Symbol FontSndSpace0 = 2", "Symbol FontSndPixels0 = 8", "Symbol FontSndOffset0 = 65",
            "Dim TableFont0 As Flash8 =_", "    0x01,0x02,0x03")
        Assert.Contains("part-way through a glyph", LoadError(partialSnd))

        ' Every BDF table holds one entry except BbY0, which holds two, so the per-glyph arrays
        ' disagree in length.
        Dim mismatchedBdf As String = String.Join(vbCrLf,
            "Symbol AsciiStartOffset0 = 65", "",
            "Dim BitmapOffset0 As Flash16 = $0000, $0001", "",
            "Dim Bitmap0 As Flash8 = $80", "",
            "Dim DwidthOffsetX0 As Flash8 = $02", "",
            "Dim DwidthOffsetY0 As Flash8 = $00", "",
            "Dim BbX0 As Flash8 = $01", "",
            "Dim BbY0 As Flash8 = $01, $01", "",
            "Dim BBOffsetX0 As Flash8 = $00", "",
            "Dim BBOffsetY0 As Flash8 = $00")
        Assert.Contains("mismatched lengths", LoadError(mismatchedBdf))
    End Sub
End Class
