' Reads and writes single INI values through the kernel32 profile-string API, and copies an INI
' file into a "Settings history" subfolder under a timestamped name. Each method catches every
' exception, logs its stack trace through mdlFunktionen.DebugdateiSchreibenUndSchliessen, and
' signals failure by returning "" or False. The methods share no state.
Imports System.Text

Public Class IniFile

    ' --- API-Funktion deklarieren ---
    Private Declare Ansi Function GetPrivateProfileStringA Lib "kernel32.dll" _
      (ByVal lpAppName As String, _
      ByVal lpKeyName As String, _
      ByVal lpDefault As String, _
      ByVal lpReturnedString As StringBuilder, _
      ByVal nSize As Integer, _
      ByVal lpFileName As String) As Integer

    Private Declare Ansi Function WritePrivateProfileStringA Lib "kernel32.dll" _
     (ByVal lpSection As String, _
     ByVal lpSetting As String, _
     ByVal lpValue As String, _
     ByVal lpFileName As String) As Integer

    Public Function IniRead(ByVal FolderAlleUserSettings As String, ByRef Section As String, ByRef Key As String, ByVal IniFile As String, Optional ByRef Default_Renamed As String = "") As String
        Try
            ' The buffer holds at most 255 characters plus the terminating null, so longer values
            ' come back cut off.
            Dim ReturnedString As New StringBuilder(256)
            ' Returns the count of characters copied, without the null. A missing section or key
            ' copies Default_Renamed instead.
            Dim LenStr As Integer = GetPrivateProfileStringA(Section, Key, Default_Renamed, ReturnedString, ReturnedString.Capacity, IniFile)
            ' Left trims the text to that reported count.
            Dim ReadValue As String = Left(ReturnedString.ToString, LenStr)

            Return ReadValue

        Catch ex As Exception
            mdlFunktionen.DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)

        End Try

        Return ""

    End Function

    Public Function IniWrite(ByVal FolderAlleUserSettings As String, ByRef Section As String, ByRef Key As String, ByVal IniFile As String, ByRef Value As String) As Boolean

        Try
            Dim l As Long
            l = WritePrivateProfileStringA(Section, Key, Value, IniFile)
            ' The API returns zero on failure. Err.Raise(5) turns this into an exception, so the
            ' Catch below logs it and the method returns False.
            If l = 0 Then Err.Raise(5)

            Return True

        Catch ex As Exception
            mdlFunktionen.DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)

        End Try

        Return False

    End Function

	''' <summary>
	''' Saves the inifile in the subdirectory "Settings history"
	''' </summary>
	''' <param name="IniFile">Inifile to be saved with new name</param>
	Public Function SaveOldSettings(ByVal FolderAlleUserSettings As String, ByVal IniFile As String) As Boolean
		Try

			Dim UserRights As New UserAccessRights(FolderAlleUserSettings)

			' Überprüfen, ob das Verzeichnis Settings history existiert
			If System.IO.Directory.Exists(FolderAlleUserSettings & "Settings history\") = False Then
				Dim DirExists As Boolean = False
				' Verzeichnis Settings history anlegen

				UserRights = New UserAccessRights(FolderAlleUserSettings)
				' Only a True result from UserAccessRights lets the folder be created. Otherwise
				' the method returns False and copies nothing.
				DirExists = UserRights.DirectoryPermissionsExist(FolderAlleUserSettings, FolderAlleUserSettings, "MkDir", Nothing)
				If DirExists = True Then
					MkDir(FolderAlleUserSettings & "Settings history\")
				Else
					Return False
				End If

			End If

			' Zielverzeichnis ist der Ordner, dessen Settings history oben geprüft und angelegt wurde
			Dim Ziel As String = FolderAlleUserSettings
			' Wenn kein Backslash vorhanden ist, anhängen
			If Right(Ziel, 1) <> "\" Then Ziel = Ziel & "\"

			Dim FileCopied As Boolean = False
			UserRights = New UserAccessRights(FolderAlleUserSettings)
			' FileCopied holds the permission check for the history folder, not the outcome of a
			' copy.
			FileCopied = UserRights.DirectoryPermissionsExist(FolderAlleUserSettings, FolderAlleUserSettings & "Settings history\", "FileCopy", Nothing)
			If FileCopied = False Then Return False

			'Aktuelle Datumsdaten erhalten
			Dim strD As String = Today.Day.ToString.PadLeft(2, "0"c)
			Dim strM As String = Today.Month.ToString.PadLeft(2, "0"c)
			Dim strY As String = Today.Year.ToString.PadLeft(4, "0"c)

			Dim strH As String = Format(TimeOfDay, "HH").PadLeft(2, "0"c)
			Dim strMin As String = TimeOfDay.Minute.ToString.PadLeft(2, "0"c)
			Dim strS As String = TimeOfDay.Second.ToString.PadLeft(2, "0"c)

			' Example: Config.ini copied at 14:07:09 is named
			' Config__Used_Until_D..M..Y....__H14M07S09.ini. The day and month take two digits and
			' the year takes four.
			Ziel = Ziel & "Settings history\" & System.IO.Path.GetFileNameWithoutExtension(IniFile) & "__Used_Until_D" & strD & "M" & strM & "Y" & strY & "__H" & strH & "M" & strMin & "S" & strS & System.IO.Path.GetExtension(IniFile)

			' A missing source file copies nothing, and the method still returns True.
			If System.IO.File.Exists(IniFile) = True Then FileCopy(IniFile, Ziel)

			Return True

		Catch ex As Exception
			mdlFunktionen.DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
		End Try

		Return False

	End Function

End Class
