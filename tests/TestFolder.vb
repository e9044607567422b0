''' <summary>
''' A new empty folder under the temporary folder for one test, its name ending with "/".
''' </summary>
Public Module TestFolder

    Public Function NewFolder() As String
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "EngineTests-" & Guid.NewGuid().ToString()) & "/"
        IO.Directory.CreateDirectory(Folder)
        Return Folder
    End Function

End Module
