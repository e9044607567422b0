''' <summary>
''' Codes the whole text of a file in place with StringCodierenEnkodieren, and restores it.
''' </summary>
Module FileCodierenEnkodieren

    ''' <summary>
    ''' The same key goes to CodeString in CodeFile and to EncodeString in EncodeFile, so a file
    ''' coded by one is restored by the other only while both read this one constant.
    ''' </summary>
    Private Const FileCodeKey As Integer = 57

    Public Function CodeFile(ByVal FolderAlleUserSettings As String, ByVal File As String) As Boolean
        Return RewriteFile(FolderAlleUserSettings, File, AddressOf CodeString)
    End Function

    Public Function EncodeFile(ByVal FolderAlleUserSettings As String, ByVal File As String) As Boolean
        Return RewriteFile(FolderAlleUserSettings, File, AddressOf EncodeString)
    End Function

    ''' <summary>
    ''' Reads the whole text, passes it through Coder with FileCodeKey and writes the result over
    ''' the same file. A read failure therefore leaves the file untouched. Any exception, such as a
    ''' missing or locked file, is passed with its stack trace and the settings folder to
    ''' DebugdateiSchreibenUndSchliessen, and the call gives False.
    ''' </summary>
    Private Function RewriteFile(ByVal FolderAlleUserSettings As String, ByVal File As String, ByVal Coder As Func(Of String, Integer, String)) As Boolean
        Try
            IO.File.WriteAllText(File, Coder(IO.File.ReadAllText(File), FileCodeKey))
            Return True
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return False
    End Function

End Module
