' Stand-in for the Scripting runtime's FileSystemObject, a Windows COM class that does not exist
' here; CreateObject("Scripting.FileSystemObject") finds this class in Scripting.dll beside the
' program. Only what Engine calls: GetDriveName, GetDrive, and a drive's IsReady and SerialNumber.
' Drive C: is the root file system "/", and its serial number is that file system's ID; no other
' drive is there.

Public Class FileSystemObject

    ''' <summary>The drive part of a path, "C:" for "C:\"; "" where it has none.</summary>
    Public Function GetDriveName(ByVal Path As String) As String
        If Path.Length >= 2 AndAlso Path(1) = ":"c Then Return Path.Substring(0, 2)
        Return ""
    End Function

    ''' <summary>The drive of that name; raises, as the real one does, for a drive that is not there.</summary>
    Public Function GetDrive(ByVal DriveName As String) As Drive
        If DriveName.ToUpperInvariant() = "C:" Then Return New Drive("/")
        Throw New IO.DriveNotFoundException("Drive not found: " & DriveName)
    End Function

End Class

Public Class Drive

    Private ReadOnly Root As String

    Friend Sub New(ByVal RootPath As String)
        Root = RootPath
    End Sub

    Public ReadOnly Property IsReady As Boolean
        Get
            Return IO.Directory.Exists(Root)
        End Get
    End Property

    ''' <summary>The file system's ID (statvfs f_fsid) as an unsigned 32-bit number.</summary>
    Public ReadOnly Property SerialNumber As Long
        Get
            Dim Info As Mono.Unix.Native.Statvfs
            If Mono.Unix.Native.Syscall.statvfs(Root, Info) <> 0 Then Throw New IO.IOException("statvfs failed for " & Root)
            Return CLng(Info.f_fsid And &HFFFFFFFFUL)
        End Get
    End Property

End Class
