<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A new empty folder for one test's files.
''' </summary>
Friend Module TestFolder
    Public Function Create() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "pmImportExportTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function
End Module
