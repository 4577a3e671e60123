''' <summary>
''' Writes the tests' data files into a fresh temporary folder.
''' </summary>
Friend Module TestFiles
    Friend ReadOnly Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, "raldemex-tests-" & Guid.NewGuid.ToString("N"))).FullName & IO.Path.DirectorySeparatorChar

    Friend Function Write(ByVal Name As String, ByVal Text As String) As String
        IO.File.WriteAllText(Folder & Name, Text)
        Return Folder & Name
    End Function
End Module
