''' <summary>
''' Codes the whole text of a file in place with StringCodierenEnkodieren, and restores it.
''' </summary>
Module FileCodierenEnkodieren

    Private Const FileCodeKey As Integer = 57

    Public Function CodeFile(ByVal FolderAlleUserSettings As String, ByVal File As String) As Boolean
        Try
            IO.File.WriteAllText(File, CodeString(IO.File.ReadAllText(File), FileCodeKey))
            Return True
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return False
    End Function

    Public Function EncodeFile(ByVal FolderAlleUserSettings As String, ByVal File As String) As Boolean
        Try
            IO.File.WriteAllText(File, EncodeString(IO.File.ReadAllText(File), FileCodeKey))
            Return True
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return False
    End Function

End Module
