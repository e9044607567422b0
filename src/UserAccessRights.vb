' Answers whether the current Windows user may read, write, copy, delete or create at a
' file-system path, or write or read a registry key, and reports refusals in system-modal message
' boxes. PathPermission picks a FileSystemRights mask and a target (the item itself or its parent
' folder) and hands both to HasPathPermissions, which scans deny rules before allow rules.
' PathPermissionAsync instead matches whole masks collected by ListDirectoryACLsAsync. An instance
' built on an existing path fills a per-right dictionary of Allow and Deny flags in
' InitializeRights, which the Can properties and GetRights read; setting Path clears those flags
' before reading the new rules.
#Region "Imports"
Imports System.IO
Imports System.Reflection
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text
#End Region 'Imports

Public Class UserAccessRights

#Region "path permission"
    ''' <summary>
    ''' Names accepted in the permissionType string of PathPermission, which parses them
    ''' case-insensitively; a name outside this list makes Enum.Parse throw, and PathPermission
    ''' reports that in its "unexpected error" box.
    ''' </summary>
    Private Enum Permission
        FileRead
        FileWrite
        FileCopy
        FileDelete
        MkDir
        FolderDelete
    End Enum

    ''' <summary>
    ''' Decides from the text alone whether the path means a file or a folder, maps the requested
    ''' kind to one FileSystemRights mask and one target path, and returns HasPathPermissions'
    ''' answer. For example, FileWrite on a missing "C:\Data\new.txt" checks WriteData on "C:\Data"
    ''' as a directory, while FileWrite on an existing file checks Write on the file itself. A False
    ''' result always ends with a message box, either the ErrorMessage text or the exception text.
    ''' </summary>
    Public Function PathPermission(fileOrPath As String, permissionType As String, Optional timeoutMs As Integer = 5000) As Boolean
        Dim sPath As String = fileOrPath
        Try
            If String.IsNullOrWhiteSpace(fileOrPath) Then
                MsgBox("File or path is empty", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "Invalid input")
                Return False
            End If

            Dim hasPermission As Boolean = False
            ' Enum.Parse also accepts numeric text, so "1" parses to FileWrite; a number that
            ' matches no member reaches neither Select Case branch and leaves hasPermission False.
            Dim permissionKind As Permission = CType([Enum].Parse(GetType(Permission), permissionType, True), Permission)
            ' HasExtension only looks at the text, so "C:\Data\v1.0" counts as a file and an
            ' extensionless file such as "C:\Data\README" counts as a folder.
            Dim isFile As Boolean = IO.Path.HasExtension(sPath)

            If isFile Then
                ' PathExists accepts a file or a folder, so an existing folder whose name has an
                ' extension is also treated as an existing item here.
                Dim fileExists As Boolean = PathExists(sPath, timeoutMs)
                ' For a file that does not exist yet, the check moves to the folder that would
                ' hold it. Not fileExists is passed below as isDirectory, so HasPathPermissions
                ' reads a DirectorySecurity in that case and a FileSecurity otherwise.
                Dim checkPath As String = If(fileExists, sPath, IO.Path.GetDirectoryName(sPath))
                Select Case permissionKind
                    Case Permission.FileRead
                        hasPermission = HasPathPermissions(checkPath, FileSystemRights.Read, Not fileExists, timeoutMs)
                    Case Permission.FileWrite
                        ' An existing file needs the full Write set (data, append and attributes)
                        ' on itself; a new file only needs WriteData on its folder, which for a
                        ' directory is the right to create files in it.
                        hasPermission = HasPathPermissions(checkPath, If(fileExists, FileSystemRights.Write, FileSystemRights.WriteData), Not fileExists, timeoutMs)
                    Case Permission.FileCopy
                        ' Copying always writes into the folder, so an existing file is swapped
                        ' for its parent here, and the check always runs as a directory check.
                        checkPath = If(fileExists, IO.Path.GetDirectoryName(sPath), checkPath)
                        hasPermission = HasPathPermissions(checkPath, FileSystemRights.WriteData, True, timeoutMs)
                    Case Permission.FileDelete
                        ' A missing file falls back to DeleteSubdirectoriesAndFiles on its folder;
                        ' for an existing file with plain Delete, HasPathPermissions also consults
                        ' the parent folder when the file's own rules grant nothing.
                        hasPermission = HasPathPermissions(checkPath, If(fileExists, FileSystemRights.Delete, FileSystemRights.DeleteSubdirectoriesAndFiles), Not fileExists, timeoutMs)
                End Select
            Else
                ' Without trimming, GetDirectoryName("C:\Data\New\") returns "C:\Data\New" instead
                ' of the parent "C:\Data", and the MkDir branch would test the wrong folder.
                sPath = TrimEndingDirectorySeparator(sPath)
                Select Case permissionKind
                    Case Permission.MkDir
                        ' For "C:\Data\New" the parent is "C:\Data". A root such as "C:" yields
                        ' Nothing, which PathExists rejects, so HasPathPermissions reports it as
                        ' not found.
                        Dim parentDirectory As String = IO.Path.GetDirectoryName(sPath)
                        ' On a directory the AppendData bit is the same value as
                        ' CreateDirectories, so this asks whether subfolders may be created in the
                        ' parent.
                        hasPermission = HasPathPermissions(parentDirectory, FileSystemRights.AppendData, True, timeoutMs)
                    Case Permission.FolderDelete
                        hasPermission = HasPathPermissions(sPath, FileSystemRights.DeleteSubdirectoriesAndFiles, True, timeoutMs)
                    ' The remaining folder cases all test the folder itself, with the same masks
                    ' used for an existing file, except that deleting and copying use the
                    ' folder-scoped DeleteSubdirectoriesAndFiles and WriteData.
                    Case Permission.FileRead
                        hasPermission = HasPathPermissions(sPath, FileSystemRights.Read, True, timeoutMs)
                    Case Permission.FileWrite
                        hasPermission = HasPathPermissions(sPath, FileSystemRights.Write, True, timeoutMs)
                    Case Permission.FileCopy
                        hasPermission = HasPathPermissions(sPath, FileSystemRights.WriteData, True, timeoutMs)
                    Case Permission.FileDelete
                        hasPermission = HasPathPermissions(sPath, FileSystemRights.DeleteSubdirectoriesAndFiles, True, timeoutMs)
                End Select
            End If

            ' Reached with False both when a right is missing and when HasPathPermissions already
            ' showed its own "not found" or ACL error box, so the user can see two boxes in a row.
            If hasPermission Then Return True
            MsgBox(ErrorMessage(fileOrPath, permissionType), MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "No permissions")

        Catch ex As Exception
            ' Catches Enum.Parse failures for unknown permission names as well as path errors
            ' raised by GetDirectoryName.
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, $"{NameOf(PathPermission)}: unexpected error")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Judges from the rights masks that the folder's rules allow the current user, and
    ''' FullControl is enough.
    ''' </summary>
    Public Async Function PathPermissionAsync(fileOrPath As String, permissionType As String, Optional timeoutMs As Integer = 5000) As Task(Of Boolean)
        Try
            If String.IsNullOrWhiteSpace(fileOrPath) Then
                MsgBox("File or path is empty", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "Invalid input")
                Return False
            End If

            Dim folderPath As String = fileOrPath
            ' A file path or one ending in the main separator is reduced to its folder:
            ' "C:\Data\a.txt" and "C:\Data\" both become "C:\Data". Any other text is taken as the
            ' folder itself.
            If IO.Path.HasExtension(folderPath) OrElse folderPath.EndsWith(IO.Path.DirectorySeparatorChar) Then
                ' GetDirectoryName only parses the string; running it through Task.Run and
                ' awaiting it gives the same result off the calling thread.
                folderPath = Await Task.Run(Function() IO.Path.GetDirectoryName(fileOrPath))
            End If

            Dim hasPermission As Boolean = False

            ' The list holds the distinct rights masks that the folder's rules allow the current
            ' user. Contains below matches whole mask values, not single flags.
            Dim lst As List(Of FileSystemRights) = Await ListDirectoryACLsAsync(folderPath, timeoutMs)

            ' An empty list comes back both when no allow rule for the user exists and when
            ' ListDirectoryACLsAsync hit an error and already showed its own box; both go to the
            ' "No permissions" box below.
            If lst.Count > 0 Then
                ' Only a rule whose whole mask equals FullControl passes here; a mask such as
                ' Modify does not.
                If lst.Contains(FileSystemRights.FullControl) Then Return True

                Dim comp = StringComparison.InvariantCultureIgnoreCase
                ' Types compare case-insensitively. "Delete" is accepted here although it is no
                ' Permission member; unknown types leave hasPermission False.
                If permissionType.Equals(NameOf(Permission.MkDir), comp) Then
                    ' Because whole masks are compared, a rule allowing Modify does not equal
                    ' AppendData, so such a user fails MkDir here unless another rule grants
                    ' AppendData alone or FullControl.
                    hasPermission = lst.Contains(FileSystemRights.AppendData)
                ElseIf permissionType.Equals(NameOf(Permission.FolderDelete), comp) Then
                    hasPermission = lst.Contains(FileSystemRights.DeleteSubdirectoriesAndFiles)
                ElseIf permissionType.Equals("Delete", comp) Then
                    'FullControl is tested before
                    hasPermission = lst.Contains(FileSystemRights.DeleteSubdirectoriesAndFiles)
                ElseIf permissionType.Equals(NameOf(Permission.FileRead), comp) Then
                    ' Reading is accepted for a ReadAndExecute mask, a bare ReadData mask or a
                    ' bare AppendData mask; a rule whose mask is Read only, with no other bits,
                    ' matches none of them.
                    hasPermission =
                        lst.Contains(FileSystemRights.ReadAndExecute) Or
                        lst.Contains(FileSystemRights.ReadData) Or
                        lst.Contains(FileSystemRights.AppendData)
                ElseIf permissionType.Equals(NameOf(Permission.FileCopy), comp) Then
                    ' Copy needs two things: first a delete mask (either folder-scoped or plain
                    ' Delete), and only then a write mask; without a delete mask hasPermission
                    ' stays False whatever write masks exist.
                    If lst.Contains(FileSystemRights.DeleteSubdirectoriesAndFiles) Or
                        lst.Contains(FileSystemRights.Delete) Then

                        hasPermission =
                            lst.Contains(FileSystemRights.AppendData) Or
                            lst.Contains(FileSystemRights.WriteData) Or
                            lst.Contains(FileSystemRights.AppendData)
                    End If
                ElseIf permissionType.Equals(NameOf(Permission.FileWrite), comp) Then
                    ' Writing is accepted for a bare WriteData mask or the combined Write mask.
                    hasPermission =
                        lst.Contains(FileSystemRights.WriteData) Or
                        lst.Contains(FileSystemRights.WriteData) Or
                        lst.Contains(FileSystemRights.Write)
                ElseIf permissionType.Equals(NameOf(Permission.FileDelete), comp) Then
                    ' File deletion accepts either delete mask; FullControl was already accepted
                    ' above.
                    hasPermission = lst.Contains(FileSystemRights.DeleteSubdirectoriesAndFiles) Or lst.Contains(FileSystemRights.Delete)
                End If

                If hasPermission Then
                    Return True
                End If
            End If
            ' Every path that did not return True ends here, including unknown permission types,
            ' so an unknown type is reported as a missing right rather than as an error.
            MsgBox(ErrorMessage(fileOrPath, permissionType), MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "No permissions")


        Catch ex As Exception
            ' Only exceptions from this method's own steps land here; ListDirectoryACLsAsync
            ' handles its own failures and returns an empty list instead of throwing.
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "Unexpected error")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the distinct masks that the folder's rules allow the current user. Any problem shows
    ''' a box and returns an empty list.
    ''' </summary>
    Private Async Function ListDirectoryACLsAsync(
    directoryPath As String,
    Optional timeoutMs As Integer = 5000
) As Task(Of List(Of FileSystemRights))

        Dim sNewLine = Environment.NewLine
        ' Suffix appended to every box in this method so the user sees which folder failed, e.g. a
        ' new line then "<C:\Data>".
        Dim message As String = $"{sNewLine}<{directoryPath}>"
        Dim lst As New List(Of FileSystemRights)
        Try
            ' Empty or blank input leaves the Try with an empty list and shows no box.
            If String.IsNullOrWhiteSpace(directoryPath) Then Exit Try

            Dim directoryExistsTask = Task.Run(Function() Directory.Exists(directoryPath))
            Dim timeoutTask = Task.Delay(timeoutMs)
            ' WhenAny returns whichever task finishes first: the existence check or a plain delay
            ' of timeoutMs milliseconds.
            Dim completedTask = Await Task.WhenAny(directoryExistsTask, timeoutTask)
            ' With the default 5000 ms the text reads "timed out after 5 seconds". After this box
            ' the code still awaits the existence task below, so the method returns only once
            ' Directory.Exists has finished.
            If completedTask Is timeoutTask Then
                MsgBox(
                     $"Checking the directory timed out after {timeoutMs / 1000} seconds.{sNewLine}{message}",
                     MsgBoxStyle.Critical + MsgBoxStyle.SystemModal,
                     "Directory not found")
            End If

            Dim directoryExists As Boolean = Await directoryExistsTask
            If directoryExists Then
                Dim directoryInfo As New DirectoryInfo(directoryPath)
                Dim directoryAcl As DirectorySecurity = directoryInfo.GetAccessControl()
                ' Rules are returned as SIDs, explicit and inherited, so they can be compared
                ' directly with the user's SID and the group SIDs of WindowsIdentity.
                Dim accessRules As AuthorizationRuleCollection =
                    directoryAcl.GetAccessRules(True, True, GetType(SecurityIdentifier))
                Dim currentUser = WindowsIdentity.GetCurrent()
                ' Collects every bit denied to the user or their groups so far, in the order the
                ' rules come back.
                Dim deniedRights As FileSystemRights = 0

                ' Only the rules of the current user and their groups count, in the order of the
                ' ACL: an Allow mask that shares a right with an earlier Deny rule is left out.
                For Each accessRule As FileSystemAccessRule In accessRules
                    If currentUser.User.Equals(accessRule.IdentityReference) OrElse currentUser.Groups.Contains(accessRule.IdentityReference) Then
                        If accessRule.AccessControlType = AccessControlType.Deny Then
                            deniedRights = deniedRights Or accessRule.FileSystemRights
                        ElseIf (accessRule.FileSystemRights And deniedRights) = 0 AndAlso Not lst.Contains(accessRule.FileSystemRights) Then
                            lst.Add(accessRule.FileSystemRights)
                        End If
                    End If
                Next
            Else
                ' Turns a missing folder into the "Directory not found" box of the handler below;
                ' the list stays empty.
                Throw New DirectoryNotFoundException()
            End If

        Catch uaEx As UnauthorizedAccessException
            MsgBox(
                    $"{uaEx.Message}{sNewLine}{message}",
                    MsgBoxStyle.Critical + MsgBoxStyle.SystemModal,
                    "Access denied")
        Catch directoryNotFoundEx As DirectoryNotFoundException
            MsgBox(
                    $"{directoryNotFoundEx.Message}{sNewLine}{message}",
                    MsgBoxStyle.Critical + MsgBoxStyle.SystemModal,
                    "Directory not found")
        Catch ex As Exception
            MsgBox(
                    $"{ex.Message}{sNewLine}{message}",
                    MsgBoxStyle.Critical + MsgBoxStyle.SystemModal,
                    "Unexpected error")
        End Try
        Return lst
    End Function

    ''' <summary>
    ''' Synchronous listing of the distinct rights masks on a file (when the text has an extension)
    ''' or on a folder. Unlike the async version it keeps the masks of every rule, for any identity
    ''' and both Allow and Deny, so the result describes the ACL as a whole rather than the current
    ''' user's access. Problems show a box and return the list built so far, usually empty.
    ''' </summary>
    Public Function ListDirectoryACLs(
    directoryPath As String,
    Optional timeoutMs As Integer = 5000
) As List(Of FileSystemRights)

        Dim sNewLine = Environment.NewLine
        Dim message As String = $"{sNewLine}<{directoryPath}>"
        Dim lst As New List(Of FileSystemRights)
        Try
            ' Empty or blank input returns an empty list without a box.
            If String.IsNullOrWhiteSpace(directoryPath) Then Exit Try

            If IO.Path.HasExtension(directoryPath) Then
                Dim fileExists = Task.Run(Function() File.Exists(directoryPath))
                ' Wait returns False when File.Exists does not finish within timeoutMs, and OrElse
                ' then skips reading Result, so a slow check is reported exactly like a missing
                ' file. The same applies to the folder branch below.
                If Not fileExists.Wait(timeoutMs) OrElse Not fileExists.Result Then
                    MsgBox(
                         $"File does not exist:{sNewLine}{message}",
                         MsgBoxStyle.Critical + MsgBoxStyle.SystemModal,
                         "File not found")

                    Return lst
                End If

                Dim fileItemInfo As New FileInfo(directoryPath)
                Dim fileAcl As FileSecurity = fileItemInfo.GetAccessControl()
                ' Identities come back as account names here, unlike the SIDs used by
                ' ListDirectoryACLsAsync; only the rights masks are kept in the list.
                Dim accessRules As AuthorizationRuleCollection = fileAcl.GetAccessRules(True, True, GetType(NTAccount))

                For Each accessRule As FileSystemAccessRule In accessRules
                    ' Duplicate masks from different identities or inherited copies are stored
                    ' once, in the order first met.
                    If Not lst.Contains(accessRule.FileSystemRights) Then
                        lst.Add(accessRule.FileSystemRights)
                    End If
                Next
            Else
                Dim directoryExists = Task.Run(Function() Directory.Exists(directoryPath))
                If Not directoryExists.Wait(timeoutMs) OrElse Not directoryExists.Result Then

                    MsgBox(
                         $"Directory does not exist:{sNewLine}{message}",
                         MsgBoxStyle.Critical + MsgBoxStyle.SystemModal,
                         "Directory not found")

                    Return lst
                End If

                ' Reached only for text without an extension, so a folder with a dot in its name
                ' goes to the file branch above and is reported as "File does not exist".
                Dim directoryInfo As New DirectoryInfo(directoryPath)
                Dim directoryAcl As DirectorySecurity = directoryInfo.GetAccessControl()
                Dim accessRules As AuthorizationRuleCollection =
                    directoryAcl.GetAccessRules(True, True, GetType(NTAccount))

                For Each accessRule As FileSystemAccessRule In accessRules
                    If Not lst.Contains(accessRule.FileSystemRights) Then
                        lst.Add(accessRule.FileSystemRights)
                    End If
                Next

            End If

        Catch uaEx As UnauthorizedAccessException
            MsgBox(
                    $"{uaEx.Message}{sNewLine}{message}",
                    MsgBoxStyle.Critical + MsgBoxStyle.SystemModal,
                    "Access denied")
        Catch directoryNotFoundEx As DirectoryNotFoundException
            MsgBox(
                    $"{directoryNotFoundEx.Message}{sNewLine}{message}",
                    MsgBoxStyle.Critical + MsgBoxStyle.SystemModal,
                    "Directory not found")
        Catch ex As Exception
            MsgBox(
                    $"{ex.Message}{sNewLine}{message}",
                    MsgBoxStyle.Critical + MsgBoxStyle.SystemModal,
                    "Unexpected error")
        End Try
        Return lst
    End Function

    ''' <summary>
    ''' Tries File.Exists and then Directory.Exists, each with its own wait, so a path that is
    ''' neither can block for up to twice timeoutMs. A timed-out check counts as not existing, and
    ''' any exception is written to the debug output and gives False.
    ''' </summary>
    Private Function PathExists(path As String, timeoutMs As Integer) As Boolean
        Try
            If String.IsNullOrWhiteSpace(path) Then Return False

            Dim fileItemExists = Task.Run(Function() File.Exists(path))
            If fileItemExists.Wait(timeoutMs) AndAlso fileItemExists.Result Then
                Return True
            End If

            Dim directoryExists = Task.Run(Function() Directory.Exists(path))
            If directoryExists.Wait(timeoutMs) AndAlso directoryExists.Result Then
                Return True
            End If
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
        End Try

        Return False
    End Function
    Private Function TrimEndingDirectorySeparator(sPath As String) As String

        ' Empty or Nothing is returned unchanged.
        If String.IsNullOrEmpty(sPath) Then Return sPath

        Dim fileSepEnd As Boolean =
            sPath.EndsWith(IO.Path.DirectorySeparatorChar.ToString) OrElse
            sPath.EndsWith(IO.Path.AltDirectorySeparatorChar.ToString)

        If fileSepEnd AndAlso
            Not IO.Path.GetPathRoot(sPath) Is sPath Then

            ' TrimEnd removes every trailing separator of either kind, so "C:\Data\\" and
            ' "C:\Data/" both become "C:\Data".
            Return sPath.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Else
            Return sPath
        End If

    End Function
#End Region 'path permission

#Region "path permission via ACL"
    ''' <summary>
    ''' Decides from the ACL of path whether the current user holds all bits of fsr. A matching Deny
    ''' rule that contains all of fsr returns False before any Allow rule is considered; otherwise
    ''' the first matching Allow rule that contains all of fsr returns True. For an existing file
    ''' asked for Delete, the parent folder's DeleteSubdirectoriesAndFiles rules are consulted as a
    ''' fallback. Missing paths and ACL read errors show a box and return False.
    ''' </summary>
    Private Function HasPathPermissions(
    path As String,
    fsr As FileSystemRights,
    isDirectory As Boolean,
    Optional timeoutMs As Integer = 5000
) As Boolean
        Try
            ' isDirectory only chooses the word in the box text; PathExists itself accepts both
            ' files and folders.
            If Not PathExists(path, timeoutMs) Then
                Dim strType As String = If(isDirectory, "Directory", "File")
                MsgBox($"{strType} does not exist:{Environment.NewLine}<{path}>",
                   MsgBoxStyle.Critical + MsgBoxStyle.SystemModal,
                   $"{strType} not found")
                Return False
            End If

            Dim accessRules As AuthorizationRuleCollection
            ' The caller's isDirectory decides whether a DirectorySecurity or FileSecurity is
            ' read, so a directory path passed with isDirectory False is opened through FileInfo.
            If isDirectory Then
                Dim dirInfo As New DirectoryInfo(path)
                Dim dirSecurity As DirectorySecurity = dirInfo.GetAccessControl()
                ' Identities are translated to account names so they can be passed to IsInRole,
                ' which takes a group name.
                accessRules = dirSecurity.GetAccessRules(True, True, GetType(NTAccount))
            Else
                Dim fileInfo As New FileInfo(path)
                Dim fileSecurity As FileSecurity = fileInfo.GetAccessControl()
                accessRules = fileSecurity.GetAccessRules(True, True, GetType(NTAccount))
            End If

            ' Get the current user's groups
            Dim currentUser = WindowsIdentity.GetCurrent()
            ' IsInRole on this principal checks membership in the group named by each rule,
            ' including the user's own group memberships.
            Dim principal = New WindowsPrincipal(currentUser)
            ' check deny rights
            For Each accessRule As FileSystemAccessRule In accessRules

                Try
                    If principal.IsInRole(accessRule.IdentityReference.Value) OrElse
                   accessRule.IdentityReference.Value = currentUser.User.Value Then

                        ' HasFlag requires every bit of fsr to be in the rule's mask. A Deny of
                        ' WriteData alone does not block fsr = Write, because Write also includes
                        ' AppendData and the attribute rights that the denied mask lacks.
                        If accessRule.FileSystemRights.HasFlag(fsr) AndAlso
                            accessRule.AccessControlType = AccessControlType.Deny Then
                            Return False
                        End If
                    End If

                Catch ex As Exception
                    ' Ignore exceptions from IsInRole if the identity reference is invalid
                End Try

            Next


            ' Allow rules are searched only after no Deny rule matched; the order of rules in the
            ' ACL does not matter here.
            For Each accessRule As FileSystemAccessRule In accessRules
                Try

                    If principal.IsInRole(accessRule.IdentityReference.Value) OrElse
                        accessRule.IdentityReference.Value = currentUser.User.Value Then
                        ' check rights
                        If accessRule.FileSystemRights.HasFlag(fsr) AndAlso
                            accessRule.AccessControlType = AccessControlType.Allow Then
                            Return True
                        End If

                    End If
                Catch ex As Exception
                    ' Ignore exceptions from IsInRole if the identity reference is invalid
                End Try
            Next

            ' Only a file checked for plain Delete gets this fallback; folders and the other
            ' rights go straight to the False at the end. This block has no inner Try, so an
            ' IsInRole exception here is caught by the outer handler and shown as an ACL error.
            If Not isDirectory AndAlso
            fsr = FileSystemRights.Delete Then
                Dim directoryName As String = IO.Path.GetDirectoryName(path)
                ' GetDirectoryName returns Nothing or empty for a root, which skips the fallback.
                If Not String.IsNullOrEmpty(directoryName) AndAlso
                   PathExists(directoryName, timeoutMs) Then
                    Dim dirInfo As New DirectoryInfo(directoryName)
                    Dim dirSecurity As DirectorySecurity = dirInfo.GetAccessControl()
                    Dim accessRules_Dir As AuthorizationRuleCollection = dirSecurity.GetAccessRules(True, True, GetType(NTAccount))

                    ' check deny rights
                    For Each accessRule As FileSystemAccessRule In accessRules_Dir
                        If principal.IsInRole(accessRule.IdentityReference.Value) OrElse
                            accessRule.IdentityReference.Value = currentUser.User.Value Then

                            ' As with the file itself, a Deny for the folder right is checked
                            ' before any Allow so that a folder-level denial cannot be overridden
                            ' by an earlier Allow entry.
                            If accessRule.FileSystemRights.HasFlag(FileSystemRights.DeleteSubdirectoriesAndFiles) AndAlso
                                accessRule.AccessControlType = AccessControlType.Deny Then
                                Return False
                            End If
                        End If
                    Next

                    For Each accessRule As FileSystemAccessRule In accessRules_Dir
                        If principal.IsInRole(accessRule.IdentityReference.Value) OrElse
                            accessRule.IdentityReference.Value = currentUser.User.Value Then

                            If accessRule.FileSystemRights.HasFlag(FileSystemRights.DeleteSubdirectoriesAndFiles) AndAlso
                                accessRule.AccessControlType = AccessControlType.Allow Then
                                Return True
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' Handle or log exceptions
            Dim caption As String = $"Error reading {If(isDirectory, "directory", "file")} ACLs"
            ' The box shows the exception type in angle brackets above its message, and the
            ' caption names whether a directory or a file ACL was being read.
            Dim message = $"<{ex.GetType}>:{Environment.NewLine}{ex.Message}"
            MsgBox(message,
               MsgBoxStyle.Critical + MsgBoxStyle.SystemModal,
               caption)
        End Try
        ' Reached when no matching Allow rule contained all of fsr, and after any handled
        ' exception.
        Return False
    End Function


#End Region 'path permission via ACL

    ''' <summary>
    ''' Returns True for text starting with two backslashes, and otherwise for a path whose root is
    ''' a drive that DriveInfo reports as DriveType.Network. For example "\\host\share\x" is True by
    ''' its prefix alone, "Z:\Data" is True only if Z: is a network drive, and a relative path has
    ''' an empty root and gives False.
    ''' </summary>
    Public Function IsNetworkOrMappedPath(sPath As String) As Boolean
        If String.IsNullOrEmpty(sPath) Then Return False

        ' Check if it's a UNC path
        If sPath.StartsWith("\\") Then
            ' It's a UNC path
            Return True
        Else
            ' Check if it's a mapped network path
            Dim driveInfo As DriveInfo
            Try
                Dim driveLetter As String = IO.Path.GetPathRoot(sPath)
                If Not String.IsNullOrEmpty(driveLetter) Then
                    driveInfo = New DriveInfo(driveLetter)
                    ' DriveInfo accepts a drive root such as "C:\"; a root it rejects raises
                    ' ArgumentException, which breaks into an attached debugger and then falls
                    ' through to False.
                    Return driveInfo.DriveType = DriveType.Network
                End If
            Catch ex As ArgumentException
                If Debugger.IsAttached Then Debugger.Break()
            End Try
        End If

        ' It's neither a UNC path nor a mapped network path
        Return False
    End Function

    ''' <summary>
    ''' Checks, within timeout milliseconds, whether the folder that contains networkPath exists.
    ''' Uri turns a UNC path or a file URI into a local path form, and FileInfo.Directory takes its
    ''' parent, so "\\host\share\folder" checks "\\host\share". Empty input, a timeout or any error
    ''' gives False.
    ''' </summary>
    Public Function NetworkPathIsAvailable(networkPath As String,
                                           Optional timeout As Integer = 2000) As Boolean
        Try
            If Not String.IsNullOrEmpty(networkPath) Then
                ' The Uri parsing runs inside the task, so an invalid path fails the task; Wait
                ' then throws, and the handler below returns False.
                Dim directoryExists = New Task(Of Boolean)(Function() (New FileInfo(New Uri(networkPath).LocalPath)).Directory.Exists)
                directoryExists.Start()
                ' AndAlso reads Result only after Wait succeeded in time, so a slow share returns
                ' False instead of blocking.
                Return directoryExists.Wait(timeout) AndAlso directoryExists.Result
            End If

        Catch ex As Exception
            If Debugger.IsAttached Then Debugger.Break()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Looks for an existing folder at or above FullPath, split on backslashes. Unless
    ''' SearchInsideOfSubLevelsOnly is True, FullPath itself is returned when it exists. Each loop
    ''' step then shortens FullPath from the end by the length of one component plus one separator,
    ''' moving from the second-to-last component toward the first, and returns the first shortened
    ''' text that exists as a folder. It returns an empty string when nothing matches or on error.
    ''' </summary>
    Private Function NextExistingFolderOrSubFolder(ByVal FullPath As String, ByVal SearchInsideOfSubLevelsOnly As Boolean) As String
        Try
            Dim Components As Array = Split(FullPath, "\")
            If Not SearchInsideOfSubLevelsOnly Then
                If Directory.Exists(FullPath) Then
                    Return FullPath
                End If
            End If
            For i As Integer = Components.Length - 2 To 0 Step -1
                ' Stops with an empty string once the text before the first occurrence of the
                ' current component is a single character.
                If Split(FullPath, Components(i))(0).Length = 1 Then
                    Return String.Empty
                End If
                FullPath = Left(FullPath, FullPath.Length - (Components(i).ToString.Length + 1))
                If Directory.Exists(FullPath) Then
                    Return FullPath
                End If
            Next
            Return String.Empty
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Result of TakeAllFileFolderPropperties: StringType is "Path" or "File",
    ''' FullDirectoryOrFilePath is the folder part ending in a backslash, and RootExists tells
    ''' whether the drive root of the path exists.
    ''' </summary>
    Public Structure FileInformations
        Public PassedFullPathOrFile As String
        Public FullDirectoryOrFilePath As String
        Public StringType As String
        Public FileOrPathExists As Boolean
        Public RootExists As Boolean

    End Structure

    ''' <summary>
    ''' Result of DirDurchsuchen; the flag is True only when the whole search finished without an
    ''' exception.
    ''' </summary>
    Public Structure FilesForPermissions
        Public FilesList As List(Of String)
        Public PermissionForSearchingInsideOfFoldersExists As Boolean

    End Structure

    ''' <summary>
    ''' Fills the ByRef structure from its PassedFullPathOrFile and returns True, or False after an
    ''' exception. An existing folder becomes "Path" with a backslash appended to the passed text;
    ''' an existing file becomes "File" with its folder as FullDirectoryOrFilePath. A missing path
    ''' is classed by its extension: "C:\Data\new.txt" gives "File", "C:\Data\" and FileOrPathExists
    ''' False, while "C:\Data\New" gives "Path" and "C:\Data\New\".
    ''' </summary>
    Public Function TakeAllFileFolderPropperties(ByRef AllFileFolderPropperties As FileInformations) As Boolean
        Try
            Dim FileFolderobject As System.IO.DirectoryInfo
            FileFolderobject = New IO.DirectoryInfo(AllFileFolderPropperties.PassedFullPathOrFile)
            ' Tests the text of the attributes, e.g. "ReadOnly, Directory". An existing file is
            ' recognised by its existence as a file.
            If FileFolderobject.Attributes.ToString.Contains(IO.FileAttributes.Directory.ToString) Then
                AllFileFolderPropperties.StringType = "Path"
                If Right(AllFileFolderPropperties.PassedFullPathOrFile, 1) <> "\" Then
                    ' Adding the backslash changes the caller's PassedFullPathOrFile, so later
                    ' uses of the structure see the folder form.
                    AllFileFolderPropperties.PassedFullPathOrFile += "\"
                End If
                AllFileFolderPropperties.FullDirectoryOrFilePath = AllFileFolderPropperties.PassedFullPathOrFile
                AllFileFolderPropperties.FileOrPathExists = True
            ElseIf IO.File.Exists(AllFileFolderPropperties.PassedFullPathOrFile) Then
                AllFileFolderPropperties.StringType = "File"
                AllFileFolderPropperties.FileOrPathExists = True
                AllFileFolderPropperties.FullDirectoryOrFilePath = System.IO.Path.GetDirectoryName(AllFileFolderPropperties.PassedFullPathOrFile)
                If Right(AllFileFolderPropperties.FullDirectoryOrFilePath, 1) <> "\" Then
                    AllFileFolderPropperties.FullDirectoryOrFilePath += "\"
                End If
            ElseIf FileFolderobject.Attributes.ToString.Contains(-1) Then
                Dim Extension As String = System.IO.Path.GetExtension(AllFileFolderPropperties.PassedFullPathOrFile)
                If Extension = String.Empty Then
                    AllFileFolderPropperties.StringType = "Path"
                    If Right(AllFileFolderPropperties.PassedFullPathOrFile, 1) <> "\" Then
                        AllFileFolderPropperties.PassedFullPathOrFile += "\"
                    End If
                    AllFileFolderPropperties.FullDirectoryOrFilePath = AllFileFolderPropperties.PassedFullPathOrFile
                    AllFileFolderPropperties.FileOrPathExists = False
                Else
                    AllFileFolderPropperties.StringType = "File"
                    AllFileFolderPropperties.FullDirectoryOrFilePath = System.IO.Path.GetDirectoryName(AllFileFolderPropperties.PassedFullPathOrFile)
                    If Right(AllFileFolderPropperties.FullDirectoryOrFilePath, 1) <> "\" Then
                        AllFileFolderPropperties.FullDirectoryOrFilePath += "\"
                    End If
                    AllFileFolderPropperties.FileOrPathExists = False
                End If
            End If
            ' Set in every case that reaches this line, including paths that matched none of the
            ' three branches.
            AllFileFolderPropperties.RootExists = Directory.Exists(Directory.GetDirectoryRoot(AllFileFolderPropperties.PassedFullPathOrFile))
            Return True
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Tells through the ByRef arguments whether the folder that holds the item may be deleted
    ''' from: for "File" the parent folder with a trailing backslash, for "Path" the given folder. A
    ''' missing folder gives Success False without a message; otherwise a new instance on the folder
    ''' is asked for CanDelete, CanDeleteSubdirectoriesAndFiles or CanFullControl. The return value
    ''' only says whether the check ran without an exception.
    ''' </summary>
    Private Function DeleteForder(ByRef MyStringInformations As UserAccessRights.FileInformations, ByRef ShowMessageBoxInformation As Boolean, ByRef Success As Boolean) As Boolean
        Try
            Dim AboveParentDir As String = String.Empty
            Select Case MyStringInformations.StringType
                Case "File"
                    AboveParentDir = System.IO.Path.GetDirectoryName(MyStringInformations.PassedFullPathOrFile)
                    If Right(AboveParentDir, 1) <> "\" Then
                        AboveParentDir = AboveParentDir + "\"
                    End If
                Case "Path"
                    AboveParentDir = MyStringInformations.PassedFullPathOrFile
            End Select
            ' Any StringType other than "File" or "Path" leaves AboveParentDir empty, and
            ' Directory.Exists on an empty string gives False, so Success is False without a
            ' message.
            Select Case Directory.Exists(AboveParentDir)
                Case False
                    Success = False
                    ShowMessageBoxInformation = False
                Case True
                    Dim PermissionInstanz As New UserAccessRights(AboveParentDir)
                    With PermissionInstanz
                        If .CanDelete _
                        Or .CanDeleteSubdirectoriesAndFiles _
                        Or .CanFullControl Then
                            Success = True
                            ShowMessageBoxInformation = False
                        Else
                            Success = False
                            ShowMessageBoxInformation = True
                        End If
                    End With
            End Select
            Return True
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Probes write access beside an existing file by creating a one-byte file named like it plus
    ''' "^^" (for "C:\Data\a.txt" that is "C:\Data\a.txt^^") and deleting it again. A missing item
    ''' gives Success False with no message; a failure while creating or deleting gives Success
    ''' False and asks for a message. The return value only says whether the method itself ran
    ''' without an exception.
    ''' </summary>
    Private Function DeleteFile(ByRef MyStringInformations As UserAccessRights.FileInformations, ByRef ShowMessageBoxInformation As Boolean, ByRef Success As Boolean) As Boolean
        Try
            Select Case MyStringInformations.FileOrPathExists
                Case False
                    ShowMessageBoxInformation = False
                    Success = False
                Case True
                    Try
                        ' CreateNew fails when a file of that probe name already exists, which is
                        ' reported the same way as missing rights.
                        Using fs As New FileStream(MyStringInformations.PassedFullPathOrFile & "^^", FileMode.CreateNew, FileAccess.Write)
                            fs.WriteByte(CByte(255))
                        End Using
                        If File.Exists(MyStringInformations.PassedFullPathOrFile & "^^") = True Then
                            File.Delete(MyStringInformations.PassedFullPathOrFile & "^^")
                        End If
                        ShowMessageBoxInformation = False
                        Success = True
                    Catch ex As Exception
                        ShowMessageBoxInformation = True
                        Success = False
                    End Try
            End Select
            Return True
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Gives the same answer and boxes as PathPermission for FileOrDirectory, TestFor and the
    ''' timeout.
    ''' </summary>
    Public Function DirectoryPermissionsExist(
    FolderAlleUserSettings As String,
    FileOrDirectory As String,
    TestFor As String,
    Optional ByRef DirectoryPermissions As UserAccessRights = Nothing,
    Optional timeoutMilliseconds As Integer = 5000
) As Boolean

        Return PathPermission(FileOrDirectory, TestFor, timeoutMilliseconds)

    End Function

    ''' <summary>
    ''' Searches strSuchOrdner and all its subfolders for files matching the pattern strKuerzel.
    ''' With FullName True the list holds full paths; otherwise it holds bare names, without
    ''' extension unless WithExtension is True, so "C:\Data\sub\a.txt" becomes "a" or "a.txt". An
    ''' exception returns the structure with the flag still False.
    ''' </summary>
    Public Function DirDurchsuchen(strPfad As String,
                                         ByVal strKuerzel As String,
                                         ByVal strSuchOrdner As String,
                                         Optional ByVal FullName As Boolean = False,
                                         Optional ByVal WithExtension As Boolean = False) As FilesForPermissions

        Dim MyFilesForPermissions As New FilesForPermissions
        MyFilesForPermissions.FilesList = New List(Of String)
        Try
            Dim listOfFiles As IEnumerable(Of String) = My.Computer.FileSystem.GetFiles(strSuchOrdner, FileIO.SearchOption.SearchAllSubDirectories, strKuerzel)
            For Each item As String In listOfFiles
                Select Case FullName
                    Case False
                        'Datei Name ohne Pfad
                        Dim FileName As String = IO.Path.GetFileName(item)
                        'Datei Name ohen Endung
                        Select Case WithExtension
                            Case False
                                FileName = IO.Path.GetFileNameWithoutExtension(FileName)
                            Case True
                                'Nothing
                        End Select
                        MyFilesForPermissions.FilesList.Add(FileName)
                    Case True
                        MyFilesForPermissions.FilesList.Add(item)
                End Select
            Next
            ' Set only after every found file was added, so callers can tell a complete search
            ' from one that stopped on an error.
            MyFilesForPermissions.PermissionForSearchingInsideOfFoldersExists = True
            Return MyFilesForPermissions
        Catch ex As Exception
            Return MyFilesForPermissions
        End Try


    End Function

    ''' <summary>
    ''' Shared between calls: each FileOrDirectoryExists call first sets it to Nothing and then
    ''' fills it, and the value is returned to the caller.
    ''' </summary>
    Private DirOrPatNotExists As Object
    ''' <summary>
    ''' Returns Nothing when spath exists as a file or a folder, and otherwise an unthrown
    ''' DirectoryNotFoundException object; the constructor uses IsNothing on the result to decide
    ''' whether to read rights.
    ''' </summary>
    Private Function FileOrDirectoryExists(spath As String) As Object
        Try
            DirOrPatNotExists = Nothing
            If Not File.Exists(spath) AndAlso Not Directory.Exists(spath) Then
                If String.IsNullOrEmpty(IO.Path.GetExtension(spath)) Then
                    DirOrPatNotExists = New DirectoryNotFoundException
                Else
                    DirOrPatNotExists = New DirectoryNotFoundException
                End If
            End If
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
        End Try
        Return DirOrPatNotExists
    End Function

#Region "Constructors"
    ''' <summary>
    ''' The constructor.
    ''' </summary>
    ''' <param name="path">The path for new instance.</param>
    Public Sub New(Optional path As String = "")
        Try
            ' An empty path or a path that exists as neither file nor folder leaves pFileInfo,
            ' pUser and pRights unset, so every Can property falls into its catch and returns
            ' False.
            If path <> "" Then
                If IsNothing(FileOrDirectoryExists(path)) Then
                    pFileInfo = New FileInfo(path)
                    pUser = WindowsIdentity.GetCurrent()
                    pRights = New Dictionary(Of String, AccessRight)
                    ' One entry per name of the enum, including names that share a value (such as
                    ' ReadData and ListDirectory); InitializeRights sets all such names together,
                    ' so lookups by ToString in the properties find a filled entry whichever of
                    ' the shared names ToString yields.
                    For Each stringRight In [Enum].GetNames(GetType(FileSystemRights))
                        pRights.Add(stringRight, New AccessRight)
                    Next
                    InitializeRights()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region 'Constructors

    ''' <summary>
    ''' Builds the "No permissions" text, naming the path and the requested kind in angle brackets;
    ''' for TestFor "FileWrite" the last line reads "You need &lt;FileWrite&gt; permission."
    ''' </summary>
    Private Function ErrorMessage(Directory As String, TestFor As String) As String
        Try
            Dim sNewLine = Environment.NewLine
            Dim ListOfErrors As String = $"You don't have enough rights for the directory{sNewLine}{Directory}{sNewLine}Please contact your administrator.{sNewLine}You need <{TestFor}> permission."
            Return ListOfErrors
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, myFolderAlleUserSettings)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Set by both registry checks and passed to DebugdateiSchreibenUndSchliessen from their
    ''' handlers and from ErrorMessage; it stays Nothing until one of those checks has run.
    ''' </summary>
    Private myFolderAlleUserSettings As String
    ''' <summary>
    ''' Expects a full key path whose first segment is a hive name, writes a "Test" value under the
    ''' rest of the path and deletes it again. Success returns True; any failure shows the "No
    ''' permissions" box with "Write Key" and returns False. A key that did not exist before is
    ''' created by the test and left in place.
    ''' </summary>
    Public Function WritePermissionsForRegistryExist(ByVal FolderAlleUserSettings As String,
                                            ByVal Directory As String) As Boolean
        Try
            Dim SplittedDirectory As Array
            Dim CurKey As Microsoft.Win32.RegistryKey = Nothing
            myFolderAlleUserSettings = FolderAlleUserSettings
            SplittedDirectory = Split(Directory, "\")
            ' Takes everything after the hive and its backslash. For
            ' "HKEY_CURRENT_USER\Software\X" (28 characters) the hive has 17, so Mid starts at 19
            ' and takes 28 - 17 - 1 = 10 characters: "Software\X". A bare hive such as
            ' "HKEY_USERS" gives a length of -1, Mid throws, and the outer handler reports it.
            Dim RelativMainKey As String = Mid(Directory, SplittedDirectory(0).ToString.Length + 2, Directory.Length - SplittedDirectory(0).ToString.Length - 1)
            ' Only these five full hive names match, and only with exact case; an abbreviation
            ' such as "HKCU" leaves CurKey Nothing, and the call below then fails into the inner
            ' handler.
            Select Case SplittedDirectory(0)
                Case "HKEY_CLASSES_ROOT"
                    CurKey = Microsoft.Win32.Registry.ClassesRoot
                Case "HKEY_CURRENT_USER"
                    CurKey = Microsoft.Win32.Registry.CurrentUser
                Case "HKEY_LOCAL_MACHINE"
                    CurKey = Microsoft.Win32.Registry.LocalMachine
                Case "HKEY_USERS"
                    CurKey = Microsoft.Win32.Registry.Users
                Case "HKEY_CURRENT_CONFIG"
                    CurKey = Microsoft.Win32.Registry.CurrentConfig
            End Select
            Try
                ' CreateSubKey opens the key for writing, creating it when missing, so a
                ' successful set and delete shows that both writing and removing values are
                ' allowed.
                CurKey.CreateSubKey(RelativMainKey).SetValue("Test", True)
                CurKey.CreateSubKey(RelativMainKey).DeleteValue("Test")
                Return True
            Catch ex As Exception
                MsgBox(ErrorMessage(Directory, "Write Key"), MsgBoxStyle.Information + MsgBoxStyle.SystemModal, "No permissions")
                Return False
            End Try
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, myFolderAlleUserSettings)
        End Try
        ' Reached only after the outer handler, e.g. for a bare hive name, so that case also ends
        ' with the box and False.
        MsgBox(ErrorMessage(Directory, "Write Key"), MsgBoxStyle.Information + MsgBoxStyle.SystemModal, "No permissions")
        Return False
    End Function
    ''' <summary>
    ''' Same hive and key parsing as the write check, but opens the key read-only and reads ValueID;
    ''' True means the key could be opened and read.
    ''' </summary>
    Public Function ReadPermissionsForRegistryKeyExist(ByVal FolderAlleUserSettings As String,
                                             ByVal Directory As String,
                                             ByVal ValueID As String) As Boolean
        Try
            Dim SplittedDirectory As Array
            Dim CurKey As Microsoft.Win32.RegistryKey = Nothing
            SplittedDirectory = Split(Directory, "\")
            myFolderAlleUserSettings = FolderAlleUserSettings
            ' Same split as in the write check: "HKEY_LOCAL_MACHINE\Software\X" yields
            ' "Software\X".
            Dim RelativMainKey As String = Mid(Directory, SplittedDirectory(0).ToString.Length + 2, Directory.Length - SplittedDirectory(0).ToString.Length - 1)
            Select Case SplittedDirectory(0)
                Case "HKEY_CLASSES_ROOT"
                    CurKey = Microsoft.Win32.Registry.ClassesRoot
                Case "HKEY_CURRENT_USER"
                    CurKey = Microsoft.Win32.Registry.CurrentUser
                Case "HKEY_LOCAL_MACHINE"
                    CurKey = Microsoft.Win32.Registry.LocalMachine
                Case "HKEY_USERS"
                    CurKey = Microsoft.Win32.Registry.Users
                Case "HKEY_CURRENT_CONFIG"
                    CurKey = Microsoft.Win32.Registry.CurrentConfig
            End Select
            Try
                ' OpenSubKey opens the key for reading only; a missing key fails the check. The
                ' default True means a missing value still counts as readable.
                CurKey.OpenSubKey(RelativMainKey).GetValue(ValueID, True)
                Return True
            Catch ex As Exception
                MsgBox(ErrorMessage(Directory, "Read Key"), MsgBoxStyle.Information + MsgBoxStyle.SystemModal, "No permissions")
                Return False
            End Try
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, myFolderAlleUserSettings)
        End Try
        ' Reached only after the outer handler, so parse errors also end with the "Read Key" box
        ' and False.
        MsgBox(ErrorMessage(Directory, "Read Key"), MsgBoxStyle.Information + MsgBoxStyle.SystemModal, "No permissions")
        Return False
    End Function

#Region "Public properties"

    ''' <summary>
    ''' Gets a value indicating whether access to data cab be appended.
    ''' This is the Change right.
    ''' </summary>
    Public ReadOnly Property CanAppendData As Boolean
        Get
            Try
                ' Each Can property reads one entry and is True only when some matching rule
                ' allowed that right and no matching rule denied it; a Deny anywhere wins
                ' regardless of rule order. A missing entry or an instance without rights throws
                ' inside the Try and gives False.
                Return (Not pRights(FileSystemRights.AppendData.ToString()).Deny) AndAlso (pRights(FileSystemRights.AppendData.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether the can change permissions.
    ''' </summary>
    Public ReadOnly Property CanChangePermissions As Boolean
        Get
            Try
                Return (Not pRights(FileSystemRights.ChangePermissions.ToString()).Deny) AndAlso (pRights(FileSystemRights.ChangePermissions.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether directories can be created.
    ''' </summary>
    Public ReadOnly Property CanCreateDirectories As Boolean
        Get
            Try
                ' Reads the same entry as CanAppendData, because on a directory the append bit is
                ' the create-subfolders right; both properties always give the same answer.
                Return (Not pRights(FileSystemRights.AppendData.ToString()).Deny) AndAlso (pRights(FileSystemRights.AppendData.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether files can be created.
    ''' </summary>
    Public ReadOnly Property CanCreateFiles As Boolean
        Get
            Try
                ' Reads the same entry as CanWriteData, because on a directory the write-data bit
                ' is the create-files right.
                Return (Not pRights(FileSystemRights.WriteData.ToString()).Deny) AndAlso (pRights(FileSystemRights.WriteData.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether deletion is permitted.
    ''' </summary>
    Public ReadOnly Property CanDelete As Boolean
        Get
            Try
                ' True only when one rule's mask contained the Delete bit; the folder-scoped
                ' DeleteSubdirectoriesAndFiles right is a separate entry.
                Return (Not pRights(FileSystemRights.Delete.ToString()).Deny) AndAlso (pRights(FileSystemRights.Delete.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether the right to subdirectories and files is permitted.
    ''' </summary>
    Public ReadOnly Property CanDeleteSubdirectoriesAndFiles As Boolean
        Get
            Try
                Return (Not pRights(FileSystemRights.DeleteSubdirectoriesAndFiles.ToString()).Deny) AndAlso (pRights(FileSystemRights.DeleteSubdirectoriesAndFiles.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether to execute (or traverse) the file.
    ''' </summary>
    Public ReadOnly Property CanExecuteFile As Boolean
        Get
            Try
                Return (Not pRights(FileSystemRights.ExecuteFile.ToString()).Deny) AndAlso (pRights(FileSystemRights.ExecuteFile.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether full control access is permitted.
    ''' </summary>
    Public ReadOnly Property CanFullControl As Boolean
        Get
            Try
                ' FullControl is set only by a single rule whose mask holds every FullControl bit;
                ' separate rules that together cover all bits do not set it.
                Return (Not pRights(FileSystemRights.FullControl.ToString()).Deny) AndAlso (pRights(FileSystemRights.FullControl.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether a directory can be listed.
    ''' </summary>
    Public ReadOnly Property CanListDirectory As Boolean
        Get
            Try
                ' Reads the same entry as CanReadData, because listing a directory and reading
                ' file data share one bit.
                Return (Not pRights(FileSystemRights.ReadData.ToString()).Deny) AndAlso (pRights(FileSystemRights.ReadData.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether the file can be modified.
    ''' </summary>
    Public ReadOnly Property CanModify As Boolean
        Get
            Try
                ' Modify is a combined right, so the entry is only allowed when one rule contains
                ' all its bits, for example a rule allowing Modify or FullControl.
                Return (Not pRights(FileSystemRights.Modify.ToString()).Deny) AndAlso (pRights(FileSystemRights.Modify.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether access to the file can be read.
    ''' </summary>
    Public ReadOnly Property CanRead As Boolean
        Get
            Try
                ' Read is a combined right: a rule allowing ReadAndExecute sets it because it
                ' includes every Read bit, while separate rules for ReadData and ReadAttributes do
                ' not.
                Return (Not pRights(FileSystemRights.Read.ToString()).Deny) AndAlso (pRights(FileSystemRights.Read.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether access to the file is granted to read and execute.
    ''' </summary>
    Public ReadOnly Property CanReadAndExecute As Boolean
        Get
            Try
                Return (Not pRights(FileSystemRights.ReadAndExecute.ToString()).Deny) AndAlso (pRights(FileSystemRights.ReadAndExecute.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether attributes can be read.
    ''' </summary>
    Public ReadOnly Property CanReadAttributes As Boolean
        Get
            Try
                Return (Not pRights(FileSystemRights.ReadAttributes.ToString()).Deny) AndAlso (pRights(FileSystemRights.ReadAttributes.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether data can be read.
    ''' </summary>
    Public ReadOnly Property CanReadData As Boolean
        Get
            Try
                Return (Not pRights(FileSystemRights.ReadData.ToString()).Deny) AndAlso (pRights(FileSystemRights.ReadData.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether extended attributes can be read.
    ''' </summary>
    Public ReadOnly Property CanReadExtendedAttributes As Boolean
        Get
            Try
                Return (Not pRights(FileSystemRights.ReadExtendedAttributes.ToString()).Deny) AndAlso (pRights(FileSystemRights.ReadExtendedAttributes.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether permissions can be read.
    ''' </summary>
    Public ReadOnly Property CanReadPermissions As Boolean
        Get
            Try
                Return (Not pRights(FileSystemRights.ReadPermissions.ToString()).Deny) AndAlso (pRights(FileSystemRights.ReadPermissions.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether to synchronize a file.
    ''' </summary>
    Public ReadOnly Property CanSynchronize As Boolean
        Get
            Try
                Return (Not pRights(FileSystemRights.Synchronize.ToString()).Deny) AndAlso (pRights(FileSystemRights.Synchronize.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether take ownership is permitted.
    ''' </summary>
    Public ReadOnly Property CanTakeOwnership As Boolean
        Get
            Try
                Return (Not pRights(FileSystemRights.TakeOwnership.ToString()).Deny) AndAlso (pRights(FileSystemRights.TakeOwnership.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether to traverse the file.
    ''' </summary>
    Public ReadOnly Property CanTraverse As Boolean
        Get
            Try
                ' Reads the same entry as CanExecuteFile, since traversing a folder and executing
                ' a file share one bit.
                Return (Not pRights(FileSystemRights.ExecuteFile.ToString()).Deny) AndAlso (pRights(FileSystemRights.ExecuteFile.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether the file can be written.
    ''' </summary>
    Public ReadOnly Property CanWrite As Boolean
        Get
            Try
                ' Write is a combined right: a rule allowing only WriteData leaves this False
                ' while CanWriteData is True.
                Return (Not pRights(FileSystemRights.Write.ToString()).Deny) AndAlso (pRights(FileSystemRights.Write.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether attributes can be written.
    ''' </summary>
    Public ReadOnly Property CanWriteAttributes As Boolean
        Get
            Try
                Return (Not pRights(FileSystemRights.WriteAttributes.ToString()).Deny) AndAlso (pRights(FileSystemRights.WriteAttributes.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether data can be written.
    ''' </summary>
    Public ReadOnly Property CanWriteData As Boolean
        Get
            Try
                Return (Not pRights(FileSystemRights.WriteData.ToString()).Deny) AndAlso (pRights(FileSystemRights.WriteData.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether extended attributes can be written.
    ''' </summary>
    Public ReadOnly Property CanWriteExtendedAttributes As Boolean
        Get
            Try
                Return (Not pRights(FileSystemRights.WriteExtendedAttributes.ToString()).Deny) AndAlso (pRights(FileSystemRights.WriteExtendedAttributes.ToString()).Allow)
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

#End Region 'Public properties

    Public Property Path As String
        Get
            ' Gives the full form of the path the instance was built with, e.g. a relative path
            ' expanded against the current directory.
            Return pFileInfo.FullName
        End Get
        Set(value As String)
            ' Clears the flags of the previous path and reads the rules for the new one.
            pFileInfo = New IO.FileInfo(value)
            ' InitializeRights only ever sets flags to True, so the flags of the previous path
            ' must be cleared first or they would carry over to the new one.
            ResetRights()
            InitializeRights()
        End Set
    End Property

    ''' <summary>
    ''' Checks whether the access control list contains a specific right.
    ''' </summary>
    ''' <param name="right">The right.</param>
    ''' <param name="rule">The access control rule.</param>
    ''' <returns>True if the right is contained, false otherwise.</returns>
    Private Function Contains(right As String, rule As FileSystemAccessRule) As Boolean
        ' Converts the right's name to its value and tests that every bit of it is in the rule's
        ' mask. For a rule allowing ReadAndExecute, "ReadData" gives True and "WriteData" gives
        ' False; for a rule allowing Modify, "Write" gives True and "FullControl" gives False.
        Dim Rechte As FileSystemRights = CType([Enum].Parse(GetType(FileSystemRights), right), FileSystemRights)
        Return (Rechte And rule.FileSystemRights) = Rechte
    End Function

    ''' <summary>
    ''' Retrieves a concatenated string value, containing all of those permissions set to allow.
    ''' </summary>
    ''' <returns>All explicitly granted rights.</returns>
    Public Function GetAllowedRights() As String
        ' Names of every Can property that is True, in the format produced by GetRights.
        Return GetRights(True)

    End Function

    ''' <summary>
    ''' Retrieves a concatenated string value, containing all of those permissions set to deny.
    ''' </summary>
    ''' <returns>All explicitly denied rights.</returns>
    Public Function GetDeniedRights() As String
        ' Names of every Can property that is False, which includes rights never granted as well
        ' as rights denied by a rule.
        Return GetRights(False)
    End Function

    ''' <summary>
    ''' Gets a string value which contains the permission rights.
    ''' </summary>
    ''' <param name="rightState">Denied or allowed rights.</param>
    ''' <returns>A string formatted as "right1; right2; right3".</returns>
    Private Function GetRights(rightState As Boolean) As String
        Dim strB As New StringBuilder
        ' Uses reflection over this instance's public properties; every readable one whose name
        ' starts with "Can" contributes, so a new Can property appears in the output without
        ' further changes.
        For Each item As PropertyInfo In Me.GetType().GetProperties()
            If item.Name.StartsWith("Can") AndAlso item.CanRead Then
                Dim value As Boolean
                ' Boolean values print as "True" or "False", which TryParse reads back; any
                ' property whose value is not a Boolean is skipped.
                If Boolean.TryParse(item.GetValue(Me, Nothing).ToString(), value) Then
                    If value = rightState Then
                        ' The "Can" prefix is cut off, so with CanRead and CanWrite True the
                        ' output is "Read; Write".
                        strB.Append(item.Name.Substring(3) & "; ")
                    End If
                End If
            End If
        Next
        ' Removes the "; " after the last name; an empty result stays empty.
        If strB.Length > 2 Then
            strB.Remove(strB.Length - 2, 2)
        End If
        Return strB.ToString()
    End Function

    ''' <summary>
    ''' Tries to initialize all flags.
    ''' </summary>
    Private Sub InitializeRights()

        ' With no user SID (for example an anonymous identity) the method returns without touching
        ' any flag, so all Can properties stay False.
        If pUser.User Is Nothing Then
            Return
        Else
            ' like C:\Windows
            If String.IsNullOrEmpty(Path) Then
                ResetRights()
            Else
                ' Get access control
                Dim accessRules As AuthorizationRuleCollection
                Try
                    ' Rules are read as SIDs, explicit and inherited, so they compare directly
                    ' with pUser.User and the SIDs in pUser.Groups. Only a missing right to read
                    ' the ACL is caught here and leaves the flags as they were; other exceptions
                    ' go to the caller, which the constructor swallows but the Path setter passes
                    ' on.
                    accessRules = pFileInfo.GetAccessControl().GetAccessRules(True, True, GetType(SecurityIdentifier))
                Catch uaEx As UnauthorizedAccessException
                    ' e.g. C:\System Volume Information
                    Return
                End Try

                ' Evaluate user permissions
                For i As Integer = 0 To accessRules.Count - 1
                    Dim accessRule = DirectCast(accessRules(i), FileSystemAccessRule)
                    If pUser.User.Equals(accessRule.IdentityReference) Then
                        ' Userrights precede grouprights, so we have to query the ruleset first
                        For Each ruleString In [Enum].GetNames(GetType(FileSystemRights))
                            ' Every name whose bits are all in the rule's mask is marked, so one
                            ' rule allowing Modify sets Modify, Write, WriteData, Read and the
                            ' other contained names at once.
                            If Contains(ruleString, accessRule) Then
                                If AccessControlType.Deny = accessRule.AccessControlType Then
                                    pRights(ruleString).Deny = True
                                Else
                                    pRights(ruleString).Allow = True
                                End If
                            End If
                        Next
                    End If
                Next
                ' Evaluate group permissions
                Dim groups = pUser.Groups
                ' Group rules are applied the same way after the user's own rules; since flags are
                ' only ever set to True, the combined result does not depend on this order, and a
                ' Deny from a group still overrides an Allow given to the user.
                For j As Integer = 0 To groups.Count - 1
                    For i As Integer = 0 To accessRules.Count - 1
                        Dim accessRule = DirectCast(accessRules(i), FileSystemAccessRule)
                        If groups(j).Equals(accessRule.IdentityReference) Then
                            For Each ruleString In [Enum].GetNames(GetType(FileSystemRights))
                                If Contains(ruleString, accessRule) Then
                                    If AccessControlType.Deny = accessRule.AccessControlType Then
                                        pRights(ruleString).Deny = True
                                    Else
                                        pRights(ruleString).Allow = True
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets all rights.
    ''' </summary>
    Private Sub ResetRights()
        ' AccessRight is a class, so Value refers to the object stored in the dictionary and
        ' clearing it changes the entry itself without reassigning the dictionary value.
        Dim AccessRightEnumerator As Dictionary(Of String, AccessRight).Enumerator = pRights.GetEnumerator()
        Dim Value As AccessRight
        Try

            While (AccessRightEnumerator.MoveNext())
                Value = AccessRightEnumerator.Current.Value
                Value.Allow = False
                Value.Deny = False
            End While
        Finally
            ' The Finally disposes the enumerator even when clearing an entry throws.
            AccessRightEnumerator.Dispose()
        End Try
    End Sub

#Region "Private fields"

    ''' <summary>
    ''' Target whose ACL is read; built from the constructor path or the Path setter.
    ''' </summary>
    Private pFileInfo As FileInfo
    ''' <summary>
    ''' Maps each FileSystemRights name to its Allow and Deny flags; filled with one fresh entry per
    ''' name in the constructor and only cleared, never rebuilt, by ResetRights.
    ''' </summary>
    Private pRights As Dictionary(Of String, AccessRight)
    ''' <summary>
    ''' Identity captured once in the constructor; setting Path later reads the new rules against
    ''' this same identity.
    ''' </summary>
    Private pUser As WindowsIdentity

#End Region 'Privates

#Region "AccessRight class"

    ''' <summary>
    ''' AccessRight
    ''' </summary>
    Private Class AccessRight

#Region "Private fields"

        ''' <summary>
        ''' Set when any rule for the user or their groups allows the right; it stays set until
        ''' ResetRights.
        ''' </summary>
        Private pAllow As Boolean

        ''' <summary>
        ''' Set when any such rule denies the right; both flags can be True at once, and the Can
        ''' properties then report False.
        ''' </summary>
        Private pDeny As Boolean

#End Region 'Privates

        ''' <summary>
        ''' Gets or sets a value indicating whether the denied right is set (True) or not (False).
        ''' </summary>
        Public Property Deny As Boolean
            Get
                Return pDeny
            End Get
            Set(value As Boolean)
                pDeny = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a value indicating whether the allowed right is set (True) or not (False).
        ''' </summary>
        Public Property Allow As Boolean
            Get
                Return pAllow
            End Get
            Set(value As Boolean)
                pAllow = value
            End Set
        End Property

    End Class

#End Region 'Class AccessRight

End Class
