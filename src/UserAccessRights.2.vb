Imports System.IO
Imports System.Text
Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Microsoft.Win32

Public Class UserAccessRights
    ''' <summary>
    ''' Allow and Deny are set independently and may both be True; the Can… properties treat Deny as
    ''' winning.
    ''' </summary>
    Private Class AccessRight
        Public Property Deny() As Boolean
            Get
                Return pDeny
            End Get

            Set(ByVal value As Boolean)
                pDeny = value
            End Set
        End Property

        Public Property Allow() As Boolean
            Get
                Return pAllow
            End Get

            Set(ByVal value As Boolean)
                pAllow = value
            End Set
        End Property

        ' Methods
        Public Sub New()
            MyBase.New
        End Sub


        ' Fields
        Private pAllow As Boolean
        Private pDeny As Boolean
    End Class

    Private myFolderAlleUserSettings As String

    ''' <summary>
    ''' FilesList stays Nothing unless DirDurchsuchen fills it. DirDurchsuchen sets the flag True
    ''' only after the full listing succeeds.
    ''' </summary>
    Public Structure FilesForPermissions
        Dim FilesList As List(Of String)
        Dim PermissionForSearchingInsideOfFoldersExists As Boolean
    End Structure

    ''' <summary>
    ''' StringType is "Path", "File" or empty. When set, FullDirectoryOrFilePath is the folder
    ''' itself or the file's folder, always ending in "\".
    ''' </summary>
    Public Structure FileInformations
        Dim PassedFullPathOrFile As String
        Dim FullDirectoryOrFilePath As String
        Dim StringType As String
        Dim FileOrPathExists As Boolean
        Dim RootExists As Boolean
    End Structure


    ''' <summary>
    ''' Walks up from FullPath one segment at a time and returns the first folder that exists, or an
    ''' empty string when none does. With SearchInsideOfSubLevelsOnly True, FullPath itself is
    ''' skipped even if it exists.
    ''' </summary>
    Private Function NextExistingFolderOrSubFolder(FullPath As String, SearchInsideOfSubLevelsOnly As Boolean) As String
        Dim SplitStringOnString
        Dim LastString As String = String.Empty
        Dim LenghtOfFoundSplittedString As Integer
        Try
            SplitStringOnString = Split(FullPath, "\")
            LastString = String.Empty
            If SearchInsideOfSubLevelsOnly = False Then
                If Directory.Exists(FullPath) Then
                    Return FullPath
                End If
            End If
            ' Starting at Length - 2 skips the empty element after a trailing "\". Example:
            ' "C:\A\B\" splits into "C:", "A", "B", "", and the loop trims it to "C:\A\" and then
            ' "C:\".
            For i As Integer = SplitStringOnString.Length - 2 To 0 Step -1
                'Find the last folder or subfolder string
                LenghtOfFoundSplittedString = Split(FullPath, SplitStringOnString(i))(0).Length
                If LenghtOfFoundSplittedString = 1 Then
                    Return String.Empty
                Else
                    ' Removes the segment plus one separator from the end. For "C:\A\B\" and
                    ' segment "B", 7 - 1 - 1 = 5 characters remain, giving "C:\A\".
                    FullPath = Left(FullPath, FullPath.Length - SplitStringOnString(i).ToString.Length - 1)
                End If
                If Directory.Exists(FullPath) Then
                    Return FullPath
                End If
            Next
            Return String.Empty
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
        End Try
        Return String.Empty
    End Function

    Public Function TakeAllFileFolderPropperties(ByRef AllFileFolderPropperties As FileInformations) As Boolean
        Try
            Dim MyDirectoryInfo As New DirectoryInfo(AllFileFolderPropperties.PassedFullPathOrFile)

            'Find out if string is file or directory or root?
            If True = MyDirectoryInfo.Attributes.ToString.Contains(FileAttributes.Directory.ToString) Then
                AllFileFolderPropperties.StringType = "Path"

                ' Folder paths always end in "\" after this, and the split-count comparison in
                ' DirectoryPermissionsExist relies on it. Example: "C:\Data" becomes "C:\Data\".
                If Right(AllFileFolderPropperties.PassedFullPathOrFile, 1) <> "\" Then
                    AllFileFolderPropperties.PassedFullPathOrFile += "\"
                End If

                AllFileFolderPropperties.FullDirectoryOrFilePath = AllFileFolderPropperties.PassedFullPathOrFile
                AllFileFolderPropperties.FileOrPathExists = True

            ElseIf (True = MyDirectoryInfo.Attributes.ToString.Contains(FileAttributes.Archive.ToString)) Then
                AllFileFolderPropperties.StringType = "File"

                AllFileFolderPropperties.FileOrPathExists = True

                AllFileFolderPropperties.FullDirectoryOrFilePath = System.IO.Path.GetDirectoryName(AllFileFolderPropperties.PassedFullPathOrFile)

                If Right(AllFileFolderPropperties.FullDirectoryOrFilePath, 1) <> "\" Then
                    AllFileFolderPropperties.FullDirectoryOrFilePath += "\"
                End If

            ElseIf True = MyDirectoryInfo.Attributes.ToString.Contains(-1) Then
                'Root and not existing file or Directory
                Dim MyStringExtension As String = System.IO.Path.GetExtension(AllFileFolderPropperties.PassedFullPathOrFile)

                'Is file or directory not existing
                If MyStringExtension = String.Empty Then
                    AllFileFolderPropperties.StringType = "Path"
                    If Right(AllFileFolderPropperties.PassedFullPathOrFile, 1) <> "\" Then
                        AllFileFolderPropperties.PassedFullPathOrFile += "\"
                    End If
                    AllFileFolderPropperties.FullDirectoryOrFilePath = AllFileFolderPropperties.PassedFullPathOrFile
                    AllFileFolderPropperties.FileOrPathExists = False
                Else
                    'Is file not existing
                    AllFileFolderPropperties.StringType = "File"
                    AllFileFolderPropperties.FullDirectoryOrFilePath = System.IO.Path.GetDirectoryName(AllFileFolderPropperties.PassedFullPathOrFile)

                    If Right(AllFileFolderPropperties.FullDirectoryOrFilePath, 1) <> "\" Then
                        AllFileFolderPropperties.FullDirectoryOrFilePath += "\"
                    End If

                    AllFileFolderPropperties.FileOrPathExists = False

                End If

            End If

            'Root exists?
            AllFileFolderPropperties.RootExists = Directory.Exists(Directory.GetDirectoryRoot(AllFileFolderPropperties.PassedFullPathOrFile))

            ' True means only that no exception occurred; StringType may still be empty.
            Return True
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' For a file, its containing folder is checked. If StringType is empty, MyTestFolderPath stays
    ''' empty, Directory.Exists fails, and Success is False with no message. The return value only
    ''' reports that the check ran.
    ''' </summary>
    Private Function DeleteForder(ByRef MyStringInformations As FileInformations, ByRef ShowMessageBoxInformation As Boolean, ByRef Success As Boolean) As Boolean
        Try
            Dim MyTestFolderPath As String = String.Empty
            'Check for File or Path
            Select Case MyStringInformations.StringType
                Case "File"
                    MyTestFolderPath = System.IO.Path.GetDirectoryName(MyStringInformations.PassedFullPathOrFile)
                    If Right(MyTestFolderPath, 1) <> "\" Then
                        MyTestFolderPath += "\"
                    End If
                Case "Path"
                    MyTestFolderPath = MyStringInformations.PassedFullPathOrFile
            End Select

            'Check if Folder exists
            Select Case Directory.Exists(MyTestFolderPath)
                Case False
                    Success = False
                    ShowMessageBoxInformation = False
                Case True
                    'Check for this folder because this folder belongs to folders subfolders and files
                    Dim DirectoryPermissions As New UserAccessRights(MyTestFolderPath)
                    ' Any of these three rights on the folder itself counts as enough; the files
                    ' and subfolders below are not examined here.
                    If DirectoryPermissions.CanDelete = True Or
                        DirectoryPermissions.CanDeleteSubdirectoriesAndFiles = True Or
                        DirectoryPermissions.CanFullControl = True Then
                        Success = True
                        ShowMessageBoxInformation = False
                    Else
                        Success = False
                        ShowMessageBoxInformation = True
                    End If
            End Select

            Return True
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The return value only reports whether the check ran; the answer is in Success and
    ''' ShowMessageBoxInformation.
    ''' </summary>
    Private Function DeleteFile(ByRef MyStringInformations As FileInformations, ByRef ShowMessageBoxInformation As Boolean, ByRef Success As Boolean) As Boolean
        Try
            ' A missing file yields Success False without asking for a message box.
            Select Case MyStringInformations.FileOrPathExists
                Case False
                    ShowMessageBoxInformation = False
                    Success = False
                Case True
                    Try
                        ' The probe creates a sibling named after the target plus "^^". So it
                        ' measures whether a file can be created and removed in the same folder,
                        ' not the rights on the target itself. CreateNew fails if that sibling
                        ' already exists, and that is also reported as no permission.
                        Using fs As FileStream = New FileStream(MyStringInformations.PassedFullPathOrFile & "^^", FileMode.CreateNew, FileAccess.Write)
                            fs.WriteByte(255)
                        End Using
                        If IO.File.Exists(MyStringInformations.PassedFullPathOrFile & "^^") Then IO.File.Delete(MyStringInformations.PassedFullPathOrFile & "^^")
                        ShowMessageBoxInformation = False
                        Success = True
                    Catch ex As Exception
                        ShowMessageBoxInformation = True
                        Success = False
                    End Try

            End Select
            Return True
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' TestFor selects the check: "MkDir", "FolderDelete", "Delete", "FileDelete", "FileCopy",
    ''' "FileRead" or "FileWrite". Any other value, any failed check and any exception end at a
    ''' message box and False. Only a passed check returns True without a box. DirectoryPermissions
    ''' is left holding the last object evaluated.
    ''' </summary>
    Public Function DirectoryPermissionsExist(FolderAlleUserSettings As String, FileOrDirectory As String, TestFor As String, Optional ByRef DirectoryPermissions As UserAccessRights = Nothing) As Boolean
        Try

            Dim AllFileFolderPropperties As New FileInformations
            AllFileFolderPropperties.PassedFullPathOrFile = FileOrDirectory
            Dim Success = TakeAllFileFolderPropperties(AllFileFolderPropperties)
            Select Case AllFileFolderPropperties.StringType
                Case "File"
                    Select Case AllFileFolderPropperties.FileOrPathExists
                        Case False

                            'Check for file this folder because this folder belongs to the ŕootfolder
                            DirectoryPermissions = New UserAccessRights(AllFileFolderPropperties.FullDirectoryOrFilePath)

                        Case True

                            Select Case TestFor
                                ' For these tests an existing file is judged by its containing
                                ' folder; for all other tests it is judged by the file itself.
                                Case "FolderDelete", "MkDir"

                                    'Check for file this folder because this folder belongs to the ŕootfolder
                                    DirectoryPermissions = New UserAccessRights(AllFileFolderPropperties.FullDirectoryOrFilePath)

                                Case "Delete"
                                    'Check for file this folder because this folder belongs to the ŕootfolder
                                    DirectoryPermissions = New UserAccessRights(AllFileFolderPropperties.PassedFullPathOrFile)

                                Case Else
                                    DirectoryPermissions = New UserAccessRights(AllFileFolderPropperties.PassedFullPathOrFile)
                            End Select

                    End Select
                Case "Path"
                    Select Case Directory.Exists(AllFileFolderPropperties.FullDirectoryOrFilePath)
                        Case False

                            Select Case TestFor
                                Case "MkDir"

                                    ' A folder that does not exist yet is judged by its nearest
                                    ' existing ancestor, since that is where it would be created.
                                    ' If no ancestor exists the path is empty, the resulting
                                    ' object has no rights, and the check fails.
                                    Dim MyNextExistingFolderPath As String = NextExistingFolderOrSubFolder(AllFileFolderPropperties.FullDirectoryOrFilePath, False)

                                    'Check for file this folder because this folder belongs to the ŕootfolder
                                    DirectoryPermissions = New UserAccessRights(MyNextExistingFolderPath)

                                Case Else
                                    'If folder or file does not exist and all functions wants to create a file or directories
                                    MsgBox(ErrorMessage(AllFileFolderPropperties.FullDirectoryOrFilePath, TestFor), vbInformation + MsgBoxStyle.SystemModal, "No permissions")
                                    Return False
                            End Select

                        Case True
                            DirectoryPermissions = New UserAccessRights(AllFileFolderPropperties.FullDirectoryOrFilePath)
                    End Select

            End Select

            ' If StringType matched neither case, DirectoryPermissions is whatever the caller
            ' passed in. When that is Nothing, the first member access throws and the outer Catch
            ' shows the box.
            With DirectoryPermissions
                Select Case TestFor

                    Case "MkDir"
                        If .CanCreateDirectories = True Or .CanFullControl = True Then Return True

                    Case "FolderDelete"

                        Dim StringForSearch As New UserAccessRights.FilesForPermissions
                        ' The listing is recursive. If any subfolder cannot be read, the flag
                        ' stays False and the whole delete is refused. An empty folder passes with
                        ' no further check.
                        StringForSearch = DirDurchsuchen("c:\windows\", "*.*", AllFileFolderPropperties.FullDirectoryOrFilePath, True, True)

                        If StringForSearch.PermissionForSearchingInsideOfFoldersExists = False Then
                            MsgBox(ErrorMessage(FileOrDirectory, TestFor), vbInformation + MsgBoxStyle.SystemModal, "No permissions")
                            Return False
                        ElseIf StringForSearch.PermissionForSearchingInsideOfFoldersExists = True Then

                            'Check if there are any files with clear directory or file access rights
                            For l As Integer = 0 To StringForSearch.FilesList.Count - 1
                                DirectoryPermissions = New UserAccessRights(StringForSearch.FilesList(l))
                                If DirectoryPermissions.CanDelete = False And
                                                    DirectoryPermissions.CanDeleteSubdirectoriesAndFiles = False And
                                                    DirectoryPermissions.CanFullControl = False Then
                                    MsgBox(ErrorMessage(FileOrDirectory, TestFor), vbInformation + MsgBoxStyle.SystemModal, "No permissions")
                                    Return False
                                End If
                            Next

                            'Find Directories with nor clear access rights and check for path access rights
                            Dim PathsOfFoldersWithAccessRights As New List(Of String)
                            ' Collects every folder on each file's path that lies below the target
                            ' folder. Example: target "C:\Data\" splits into 3 parts. For
                            ' "C:\Data\Sub\a.txt" the prefix "C:\Data\Sub\" splits into 4 and is
                            ' added, while "C:\" and "C:\Data\" are not. A folder is added once
                            ' per file under it and is checked again each time. Folders with no
                            ' files below them are never listed.
                            For k As Integer = 0 To StringForSearch.FilesList.Count - 1
                                Dim SplittedPaths = Split(StringForSearch.FilesList(k), "\")
                                Dim PathForTakeProperties As String = String.Empty
                                Dim PathForSelection As String = String.Empty

                                For t = 0 To SplittedPaths.Length - 1
                                    If Not SplittedPaths(t) = String.Empty Then
                                        PathForSelection += SplittedPaths(t) & "\"
                                        Dim AllFileFolderProppertiesForSplit As New FileInformations
                                        AllFileFolderProppertiesForSplit.PassedFullPathOrFile = PathForSelection
                                        Success = TakeAllFileFolderPropperties(AllFileFolderProppertiesForSplit)

                                        If Split(AllFileFolderPropperties.FullDirectoryOrFilePath, "\").Length < Split(PathForSelection, "\").Length Then
                                            If AllFileFolderProppertiesForSplit.StringType = "Path" Then
                                                PathsOfFoldersWithAccessRights.Add(PathForSelection)
                                            End If
                                        End If
                                    End If
                                Next
                            Next

                            'Check if there are any Paths with clear directory or file access rights
                            For l As Integer = 0 To PathsOfFoldersWithAccessRights.Count - 1
                                DirectoryPermissions = New UserAccessRights(PathsOfFoldersWithAccessRights(l))
                                If DirectoryPermissions.CanDelete = False And
                                                    DirectoryPermissions.CanDeleteSubdirectoriesAndFiles = False And
                                                    DirectoryPermissions.CanFullControl = False Then
                                    MsgBox(ErrorMessage(FileOrDirectory, TestFor), vbInformation + MsgBoxStyle.SystemModal, "No permissions")
                                    Return False
                                End If
                            Next

                            Return True
                        End If

                    ' On a folder, "Delete" runs the same checks as "FolderDelete"; on a file only
                    ' the file's own rights count.
                    Case "Delete"
                        Select Case AllFileFolderPropperties.StringType
                            Case "File"
                                If .CanDelete = True Or .CanDeleteSubdirectoriesAndFiles = True Or .CanFullControl = True Then Return True
                            Case "Path"
                                Dim StringForSearch As New UserAccessRights.FilesForPermissions
                                StringForSearch = DirDurchsuchen("c:\windows\", "*.*", AllFileFolderPropperties.FullDirectoryOrFilePath, True, True)

                                If StringForSearch.PermissionForSearchingInsideOfFoldersExists = False Then
                                    MsgBox(ErrorMessage(FileOrDirectory, TestFor), vbInformation + MsgBoxStyle.SystemModal, "No permissions")
                                    Return False
                                ElseIf StringForSearch.PermissionForSearchingInsideOfFoldersExists = True Then

                                    'Check if there are any files with clear directory or file access rights
                                    For l As Integer = 0 To StringForSearch.FilesList.Count - 1
                                        DirectoryPermissions = New UserAccessRights(StringForSearch.FilesList(l))
                                        If DirectoryPermissions.CanDelete = False And
                                                DirectoryPermissions.CanDeleteSubdirectoriesAndFiles = False And
                                                DirectoryPermissions.CanFullControl = False Then
                                            MsgBox(ErrorMessage(FileOrDirectory, TestFor), vbInformation + MsgBoxStyle.SystemModal, "No permissions")
                                            Return False
                                        End If
                                    Next

                                    'Find Directories with nor clear access rights and check for path access rights
                                    Dim PathsOfFoldersWithAccessRights As New List(Of String)
                                    For k As Integer = 0 To StringForSearch.FilesList.Count - 1
                                        Dim SplittedPaths = Split(StringForSearch.FilesList(k), "\")
                                        Dim PathForTakeProperties As String = String.Empty
                                        Dim PathForSelection As String = String.Empty

                                        For t = 0 To SplittedPaths.Length - 1
                                            If Not SplittedPaths(t) = String.Empty Then
                                                PathForSelection += SplittedPaths(t) & "\"
                                                Dim AllFileFolderProppertiesForSplit As New FileInformations
                                                AllFileFolderProppertiesForSplit.PassedFullPathOrFile = PathForSelection
                                                Success = TakeAllFileFolderPropperties(AllFileFolderProppertiesForSplit)

                                                If Split(AllFileFolderPropperties.FullDirectoryOrFilePath, "\").Length < Split(PathForSelection, "\").Length Then
                                                    If AllFileFolderProppertiesForSplit.StringType = "Path" Then
                                                        PathsOfFoldersWithAccessRights.Add(PathForSelection)
                                                    End If
                                                End If
                                            End If
                                        Next
                                    Next

                                    'Check if there are any Paths with clear directory or file access rights
                                    For l As Integer = 0 To PathsOfFoldersWithAccessRights.Count - 1
                                        DirectoryPermissions = New UserAccessRights(PathsOfFoldersWithAccessRights(l))
                                        If DirectoryPermissions.CanDelete = False And
                                            DirectoryPermissions.CanDeleteSubdirectoriesAndFiles = False And
                                            DirectoryPermissions.CanFullControl = False Then
                                            MsgBox(ErrorMessage(FileOrDirectory, TestFor), vbInformation + MsgBoxStyle.SystemModal, "No permissions")
                                            Return False
                                        End If
                                    Next

                                    Return True
                                End If
                        End Select

                    Case "FileDelete"
                        If .CanDelete = True Or
                            .CanDeleteSubdirectoriesAndFiles = True Or
                            .CanFullControl = True Then Return True

                    Case "FileCopy"
                        ' Copying needs both a delete right and a create or append right.
                        ' CanAppendData and CanCreateDirectories read the same AppendData flag.
                        If .CanDelete = True Or
                        .CanDeleteSubdirectoriesAndFiles = True Or
                        .CanFullControl = True Then
                            If .CanAppendData = True Or
                        .CanCreateDirectories = True Or
                        .CanCreateFiles = True Then Return True
                        End If

                    Case "FileRead"
                        ' Modify alone is enough to count as read access here.
                        If .CanModify = True Or .CanRead = True Or .CanReadAndExecute = True Or .CanReadData = True Then Return True
                    Case "FileWrite"
                        ' CanCreateFiles and CanWriteData read the same WriteData flag.
                        If .CanCreateFiles = True Or .CanWrite = True Or .CanWriteData = True Then Return True
                End Select
            End With

        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        MsgBox(ErrorMessage(FileOrDirectory, TestFor), vbInformation + MsgBoxStyle.SystemModal, "No permissions")
        Return False
    End Function


    ''' <summary>
    ''' strKuerzel is the file pattern. With FullName True, full paths are returned; otherwise file
    ''' names are returned, with or without extension as WithExtension says.
    ''' </summary>
    Public Function DirDurchsuchen(strPfad As String, strKuerzel As String, strSuchOrdner As String, Optional FullName As Boolean = False, Optional WithExtension As Boolean = False) As UserAccessRights.FilesForPermissions
        ' Dateien in diesem Ordner ermitteln

        Dim MyFilesForPermissions As New UserAccessRights.FilesForPermissions
        MyFilesForPermissions.FilesList = New List(Of String)

        ' Wenn Dateien vorhanden Namenm ermitteln und Dateienliste erweitern
        Try
            For Each MyFile As String In My.Computer.FileSystem.GetFiles(strSuchOrdner, FileIO.SearchOption.SearchAllSubDirectories, strKuerzel)

                Select Case FullName
                    Case False
                        Dim MyFileName As String = System.IO.Path.GetFileName(MyFile)
                        Select Case WithExtension
                            Case False
                                MyFileName = System.IO.Path.GetFileNameWithoutExtension(MyFileName)
                            Case True
                                MyFileName = MyFileName
                        End Select
                        MyFilesForPermissions.FilesList.Add(MyFileName)
                    Case True
                        MyFilesForPermissions.FilesList.Add(MyFile)
                End Select


            Next
            MyFilesForPermissions.PermissionForSearchingInsideOfFoldersExists = True
            Return MyFilesForPermissions
        Catch ex As Exception
            Return MyFilesForPermissions
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when spath exists as a file or folder, and an exception object, which is
    ''' never thrown, otherwise. The result is kept in the field DirOrPatNotExists, which is reset
    ''' at each call.
    ''' </summary>
    Private Function FileOrDirectoryExists(spath As String)
        Try

            DirOrPatNotExists = Nothing
            If Not File.Exists(spath) AndAlso Not Directory.Exists(spath) Then
                If String.IsNullOrEmpty(System.IO.Path.GetExtension(spath)) Then
                    DirOrPatNotExists = New DirectoryNotFoundException
                Else
                    DirOrPatNotExists = New DirectoryNotFoundException
                End If
            End If
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
        End Try
        Return DirOrPatNotExists
    End Function
    Dim DirOrPatNotExists

    Public Sub New(Optional path As String = "")
        Try
            If path <> "" Then
                ' FileOrDirectoryExists returns Nothing when the path exists, so the rights table
                ' is built only for an existing file or folder. Otherwise pRights stays Nothing,
                ' the lookup in every Can… getter throws, and the getter returns False.
                If IsNothing(FileOrDirectoryExists(path)) Then
                    pFileInfo = New FileInfo(path)

                    pUser = WindowsIdentity.GetCurrent
                    pRights = New Dictionary(Of String, AccessRight)

                    ' GetNames includes alias names that share a value, such as ListDirectory and
                    ' ReadData, so each alias gets its own entry. InitializeRights sets both
                    ' entries the same way, so a getter may look up either name.
                    Dim rightNames As String() = [Enum].GetNames(GetType(FileSystemRights))
                    For Each name As String In rightNames
                        pRights.Add(name, New AccessRight)
                    Next

                    InitializeRights()
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub


    Private Function ErrorMessage(Directory As String, TestFor As String) As String
        Try
            Return "You have not enough rights for writing or reading into the directory:" & vbCrLf & Directory & vbCrLf & "Please contact your administrator." & vbCrLf & "You need <" & TestFor & "> rights."
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, myFolderAlleUserSettings)
        End Try
        Return Nothing
    End Function
    Public Function WritePermissionsForRegistryExist(FolderAlleUserSettings As String, Directory As String) As Boolean
        Try
            Dim TestKey As RegistryKey = Nothing

            myFolderAlleUserSettings = FolderAlleUserSettings

            Dim SplittedString
            SplittedString = Split(Directory, "\")
            ' Strips the hive name and its "\" separator. Example: "HKEY_CURRENT_USER\Software\X"
            ' has 28 characters and a 17-character hive, so Mid starts at 19 and takes 28 - 17 - 1
            ' = 10 characters, giving "Software\X".
            Dim MySubKey As String = Mid(Directory, SplittedString(0).ToString.Length + 2, Directory.ToString.Length - SplittedString(0).ToString.Length - 1)

            ' Only the five full hive names are recognised. Any other first segment, such as
            ' "HKCU", leaves TestKey Nothing, and the inner Catch reports no permission.
            Select Case SplittedString(0)
                Case "HKEY_CLASSES_ROOT"
                    TestKey = Registry.ClassesRoot

                Case "HKEY_CURRENT_USER"
                    TestKey = Registry.CurrentUser

                Case "HKEY_LOCAL_MACHINE"
                    TestKey = Registry.LocalMachine

                Case "HKEY_USERS"
                    TestKey = Registry.Users

                Case "HKEY_CURRENT_CONFIG"
                    TestKey = Registry.CurrentConfig
            End Select

            Try
                ' CreateSubKey opens the key for writing and creates it when it is missing, so a
                ' successful check can leave a new empty key behind. A value already named "Test"
                ' is overwritten and then removed.
                TestKey.CreateSubKey(MySubKey).SetValue("Test", True)
                TestKey.CreateSubKey(MySubKey).DeleteValue("Test")
                Return True

            Catch ex As Exception
                MsgBox(ErrorMessage(Directory, "Write Key"), vbInformation + MsgBoxStyle.SystemModal, "No permissions")
                Return False
            End Try

        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, myFolderAlleUserSettings)
        End Try
        MsgBox(ErrorMessage(Directory, "Write Key"), vbInformation + MsgBoxStyle.SystemModal, "No permissions")
        Return False
    End Function
    Public Function ReadPermissionsForRegistryKeyExist(FolderAlleUserSettings As String, Directory As String, ValueID As String) As Boolean
        Try
            Dim TestKey As RegistryKey = Nothing
            Dim SplittedString
            SplittedString = Split(Directory, "\")
            myFolderAlleUserSettings = FolderAlleUserSettings
            Dim MySubKey As String = Mid(Directory, SplittedString(0).ToString.Length + 2, Directory.ToString.Length - SplittedString(0).ToString.Length - 1)

            Select Case SplittedString(0)
                Case "HKEY_CLASSES_ROOT"
                    TestKey = Registry.ClassesRoot
                Case "HKEY_CURRENT_USER"
                    TestKey = Registry.CurrentUser
                Case "HKEY_LOCAL_MACHINE"
                    TestKey = Registry.LocalMachine
                Case "HKEY_USERS"
                    TestKey = Registry.Users
                Case "HKEY_CURRENT_CONFIG"
                    TestKey = Registry.CurrentConfig
            End Select

            Try
                ' The read check also goes through CreateSubKey, so it needs the same access as
                ' opening the key for writing. GetValue returns the default True for a missing
                ' value, so success depends only on opening the key.
                TestKey.CreateSubKey(MySubKey).GetValue(ValueID, True)
                Return True
            Catch ex As Exception
                MsgBox(ErrorMessage(Directory, "Read Key"), vbInformation + MsgBoxStyle.SystemModal, "No permissions")
                Return False
            End Try

        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, myFolderAlleUserSettings)
        End Try
        MsgBox(ErrorMessage(Directory, "Read Key"), vbInformation + MsgBoxStyle.SystemModal, "No permissions")
        Return False
    End Function
    '' <summary>
    ' Gets the rights this user has for the current file/folder
    ' </summary>
    Public ReadOnly Property CanAppendData() As Boolean
        Get
            Try
                ' Deny always wins over Allow; both flags come from the merged user and group
                ' rules.
                Return IIf(pRights.Item(FileSystemRights.AppendData.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.AppendData.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CanChangePermissions() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.ChangePermissions.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.ChangePermissions.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property


    Public ReadOnly Property CanCreateDirectories() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.AppendData.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.AppendData.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CanCreateFiles() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.WriteData.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.WriteData.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CanDelete() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.Delete.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.Delete.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property


    Public ReadOnly Property CanDeleteSubdirectoriesAndFiles() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.DeleteSubdirectoriesAndFiles.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.DeleteSubdirectoriesAndFiles.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property


    Public ReadOnly Property CanExecuteFile() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.ExecuteFile.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.ExecuteFile.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property


    Public ReadOnly Property CanFullControl() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.FullControl.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.FullControl.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CanListDirectory() As Boolean
        Get
            Try
                ' Reads the ReadData flag, so it always agrees with CanReadData.
                Return IIf(pRights.Item(FileSystemRights.ReadData.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.ReadData.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CanModify() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.Modify.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.Modify.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CanRead() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.Read.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.Read.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CanReadAndExecute() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.ReadAndExecute.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.ReadAndExecute.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
    Public ReadOnly Property CanReadAttributes() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.ReadAttributes.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.ReadAttributes.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CanReadData() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.ReadData.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.ReadData.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CanReadExtendedAttributes() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.ReadExtendedAttributes.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.ReadExtendedAttributes.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property


    Public ReadOnly Property CanReadPermissions() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.ReadPermissions.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.ReadPermissions.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CanSynchronize() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.Synchronize.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.Synchronize.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CanTakeOwnership() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.TakeOwnership.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.TakeOwnership.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CanTraverse() As Boolean
        Get
            Try
                ' Reads the ExecuteFile flag, so it always agrees with CanExecuteFile.
                Return IIf(pRights.Item(FileSystemRights.ExecuteFile.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.ExecuteFile.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CanWrite() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.Write.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.Write.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CanWriteAttributes() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.WriteAttributes.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.WriteAttributes.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CanWriteData() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.WriteData.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.WriteData.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    Public ReadOnly Property CanWriteExtendedAttributes() As Boolean
        Get
            Try
                Return IIf(pRights.Item(FileSystemRights.WriteExtendedAttributes.ToString).Deny = False AndAlso pRights.Item(FileSystemRights.WriteExtendedAttributes.ToString).Allow = True, True, False)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property


    ' <summary>
    ' The path to check
    ' </summary>
    Public Property Path() As String
        Get
            Return pFileInfo.FullName
        End Get

        Set(ByVal value As String)
            pFileInfo = New FileInfo(value)
            InitializeRights()
        End Set
    End Property

    Private Function Contains(ByVal right As String, ByVal rule As FileSystemAccessRule) As Boolean
        Dim accessmask As FileSystemRights = CType([Enum].Parse(GetType(FileSystemRights), right), FileSystemRights)
        ' A rule matches a right only when it grants every bit of that right's mask. A rule
        ' granting Read, which includes the ReadData bit, matches ReadData. A rule granting only
        ' ReadData does not match Read, and only a rule covering every bit matches FullControl.
        Return ((accessmask And rule.FileSystemRights) = accessmask)
    End Function

    Public Function GetAllowedRights() As String
        Return GetRights(True)
    End Function

    Public Function GetDeniedRights() As String
        Return GetRights(False)
    End Function

    Private Function GetRights(ByVal rightState As Boolean) As String
        Dim s As New StringBuilder
        Dim props As Reflection.PropertyInfo() = Me.GetType.GetProperties
        For Each prop As Reflection.PropertyInfo In props
            ' Any public Boolean property whose name starts with "Can" is included automatically.
            ' The prefix is cut off, giving e.g. "Delete; FullControl; ".
            If prop.Name.StartsWith("Can") AndAlso prop.CanRead Then
                Dim val As String = prop.GetValue(Me, Nothing).ToString
                Dim allowed As Boolean
                If Boolean.TryParse(val, allowed) Then
                    If allowed = rightState Then s.Append(prop.Name.Substring(3) & "; ")
                End If
            End If
        Next

        ' Drops the final "; ", so "Delete; FullControl; " becomes "Delete; FullControl". With
        ' nothing appended, the string stays empty.
        If s.Length > 2 Then s.Remove(s.Length - 2, 2)

        Return s.ToString
    End Function

    Private Sub InitializeRights()
        'apparently user can be null in some cases
        If pUser.User Is Nothing Then Exit Sub

        'ignore file when no path specified
        If [String].IsNullOrEmpty(Path) Then
            ResetRights()
            Exit Sub
        End If

        Dim acl As AuthorizationRuleCollection
        Try
            ' Both explicit and inherited rules are read, as SIDs, so they compare directly with
            ' the user's and groups' SIDs. When the ACL cannot be read, every flag stays False and
            ' every Can… property reports False.
            acl = pFileInfo.GetAccessControl.GetAccessRules(True, True, GetType(SecurityIdentifier))
        Catch ex As UnauthorizedAccessException
            Exit Sub
        End Try

        For i As Integer = 0 To acl.Count - 1
            Dim rule As FileSystemAccessRule = CType(acl(i), FileSystemAccessRule)

            'set user rights
            If pUser.User.Equals(rule.IdentityReference) Then
                For Each name As String In [Enum].GetNames(GetType(FileSystemRights))
                    If Contains(name, rule) Then
                        If AccessControlType.Deny = rule.AccessControlType Then
                            pRights.Item(name).Deny = True
                        Else
                            pRights.Item(name).Allow = True
                        End If
                    End If
                Next
            End If
        Next

        'set group rights if no specific user permissions set
        Dim groups As IdentityReferenceCollection = pUser.Groups

        For userGroup As Integer = 0 To groups.Count - 1
            For i As Integer = 0 To acl.Count - 1
                Dim rule As FileSystemAccessRule = CType(acl(i), FileSystemAccessRule)

                'set group rights
                If groups.Item(userGroup).Equals(rule.IdentityReference) Then
                    For Each name As String In [Enum].GetNames(GetType(FileSystemRights))
                        If Contains(name, rule) Then
                            If AccessControlType.Deny = rule.AccessControlType Then
                                pRights.Item(name).Deny = True
                            Else
                                pRights.Item(name).Allow = True
                            End If
                        End If
                    Next
                End If
            Next
        Next
    End Sub

    Private Sub ResetRights()
        For Each kvp As KeyValuePair(Of String, AccessRight) In pRights
            Dim right As AccessRight = kvp.Value

            right.Allow = False
            right.Deny = False
        Next
    End Sub


    Private pFileInfo As FileInfo

    Private pRights As Dictionary(Of String, AccessRight)

    Private pUser As WindowsIdentity
End Class
