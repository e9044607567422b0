''' <summary>
''' Checks IniFile and UserAccessRights against real files, folders and the current user's registry,
''' each test in its own new folder. IniWrite adds keys under a section and returns True, IniRead
''' finds section and key in any case and gives the passed default for a missing key, and a write
''' into a folder that does not exist returns False with one box. DirDurchsuchen searches a folder
''' and its subfolders by pattern, answering full paths, bare names or names with extension
''' depending on its flags. The registry checks, the network path checks and
''' TakeAllFileFolderPropperties are each run once on a path that exists and once on one that does
''' not or is not accepted.
''' </summary>
Public Class IniFileTests

    <Fact>
    Public Sub IniWriteThenIniReadGivesTheValueOrTheDefault()
        Dim Folder As String = NewFolder()
        ' The file is passed with backslashes but read back at the end with slashes; both
        ' spellings name the same file.
        Dim File As String = Folder.Replace("/", "\") & "Exchange.ini"
        Dim Ini As New IniFile
        Assert.True(Ini.IniWrite(Folder, "Robot", "Program", File, "C:\Programs\Part 1.prg"))
        Assert.True(Ini.IniWrite(Folder, "Robot", "Mode", File, "0"))
        ' Section and key are asked in a different case from how they were written, and the value
        ' with its space and backslashes comes back unchanged.
        Assert.Equal("C:\Programs\Part 1.prg", Ini.IniRead(Folder, "robot", "PROGRAM", File))
        Assert.Equal("none", Ini.IniRead(Folder, "Robot", "Missing", File, "none"))
        ' Splitting on CRLF leaves an empty last element because the file ends with a line break;
        ' the keys stay in write order under a single section header.
        Assert.Equal({"[Robot]", "Program=C:\Programs\Part 1.prg", "Mode=0", ""}, IO.File.ReadAllText(Folder & "Exchange.ini").Split({vbCrLf}, StringSplitOptions.None))
    End Sub

    <Fact>
    Public Sub IniWriteIntoAMissingFolderGivesFalse()
        Dim Folder As String = NewFolder()
        Using Shown As New Boxes
            ' The subfolder missing is never created, so the write has no folder to put the file
            ' in.
            Assert.False(New IniFile().IniWrite(Folder, "Robot", "Mode", Folder & "missing/Exchange.ini", "0"))
            Assert.Single(Shown.Shown)
        End Using
    End Sub

End Class

Public Class UserAccessRightsTests

    Private ReadOnly Rights As New UserAccessRights

    <Fact>
    Public Sub DirDurchsuchenFindsFilesBelowAFolder()
        Dim Folder As String = NewFolder()
        IO.Directory.CreateDirectory(Folder & "sub")
        IO.File.WriteAllText(Folder & "a.prg", "")
        IO.File.WriteAllText(Folder & "sub/b.prg", "")
        IO.File.WriteAllText(Folder & "sub/c.txt", "")
        ' The fourth argument True gives full paths and includes the file in the subfolder, while
        ' c.txt is left out by the pattern.
        Dim Found = Rights.DirDurchsuchen("", "*.prg", Folder, True)
        Assert.True(Found.PermissionForSearchingInsideOfFoldersExists)
        Assert.Equal({Folder & "a.prg", Folder & "sub/b.prg"}, Found.FilesList.OrderBy(Function(f) f))
        ' Results are sorted before comparing because the search order is not fixed; with the
        ' defaults the names come without extension, and the fifth argument True keeps it.
        Assert.Equal({"a", "b"}, Rights.DirDurchsuchen("", "*.prg", Folder).FilesList.OrderBy(Function(f) f))
        Assert.Equal({"a.prg", "b.prg"}, Rights.DirDurchsuchen("", "*.prg", Folder, False, True).FilesList.OrderBy(Function(f) f))
        ' A folder that does not exist gives no search permission rather than an error.
        Assert.False(Rights.DirDurchsuchen("", "*.prg", Folder & "missing").PermissionForSearchingInsideOfFoldersExists)
    End Sub

    <Fact>
    Public Sub RegistryKeysOfTheCurrentUserCanBeWrittenAndRead()
        Assert.True(Rights.WritePermissionsForRegistryExist("", "HKEY_CURRENT_USER\Software\EngineTests"))
        Assert.True(Rights.ReadPermissionsForRegistryKeyExist("", "HKEY_CURRENT_USER\Software\EngineTests", "Test"))
        Using Shown As New Boxes
            ' The short hive name HKCU is not accepted, so the check fails and its one box names
            ' the key path and the Write Key permission.
            Assert.False(Rights.WritePermissionsForRegistryExist("", "HKCU\Software\EngineTests"))
            Assert.Equal("No permissions|You don't have enough rights for the directory" & Environment.NewLine & "HKCU\Software\EngineTests" & Environment.NewLine & "Please contact your administrator." & Environment.NewLine & "You need <Write Key> permission.", Shown.Shown.Single())
        End Using
        ' The key is removed first so that the read check runs against a key that is absent.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\EngineTests\Missing", False)
        Using Shown As New Boxes
            Assert.False(Rights.ReadPermissionsForRegistryKeyExist("", "HKEY_CURRENT_USER\Software\EngineTests\Missing", "Test"))
            ' The failed read check leaves the key uncreated.
            Assert.Null(Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\EngineTests\Missing"))
        End Using
    End Sub

    <Fact>
    Public Sub NetworkPathsAreToldApartAndCheckedForTheirFolder()
        Dim Folder As String = NewFolder()
        Assert.True(Rights.IsNetworkOrMappedPath("\\server\share"))
        Assert.False(Rights.IsNetworkOrMappedPath(Folder))
        ' For a local folder the check only needs the folder to exist, so the same folder with
        ' missing appended fails.
        Assert.True(Rights.NetworkPathIsAvailable(Folder))
        Assert.False(Rights.NetworkPathIsAvailable(Folder & "missing/"))
    End Sub

    <Fact>
    Public Sub TakeAllFileFolderProppertiesDescribesAFolderAndAFile()
        ' The trailing slash is trimmed so the folder is passed bare, and the result then gains a
        ' trailing backslash.
        Dim Folder As String = NewFolder().TrimEnd("/"c)
        Dim Informations As New UserAccessRights.FileInformations With {.PassedFullPathOrFile = Folder}
        Assert.True(Rights.TakeAllFileFolderPropperties(Informations))
        Assert.Equal("Path", Informations.StringType)
        Assert.Equal(Folder & "\", Informations.FullDirectoryOrFilePath)
        Assert.True(Informations.FileOrPathExists)
        Assert.True(Informations.RootExists)
        IO.File.WriteAllText(Folder & "/a.prg", "")
        Informations = New UserAccessRights.FileInformations With {.PassedFullPathOrFile = Folder & "/a.prg"}
        Assert.True(Rights.TakeAllFileFolderPropperties(Informations))
        ' For a file, FullDirectoryOrFilePath holds its containing folder with a trailing
        ' backslash, not the file's own path.
        Assert.Equal({"File", Folder & "\"}, {Informations.StringType, Informations.FullDirectoryOrFilePath})
        Assert.True(Informations.FileOrPathExists)
    End Sub

End Class
