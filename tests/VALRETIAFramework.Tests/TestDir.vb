Public Module TestDir
    ''' <summary>
    ''' A new empty folder under the system's temporary folder.
    ''' </summary>
    Public Function Make() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "valretia-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function
End Module
