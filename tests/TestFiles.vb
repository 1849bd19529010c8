''' <summary>
''' Writes a test's .inc text into a folder of its own under the temp folder.
''' </summary>
Friend Module TestFiles
    Function WriteToTempFolder(fileName As String, content As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "pff-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim filePath As String = Path.Combine(folder, fileName)
        File.WriteAllText(filePath, content)
        Return filePath
    End Function
End Module
