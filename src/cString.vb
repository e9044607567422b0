''' <summary>
''' Wraps StringCodierenEnkodieren encoding for strings. Each call logs exceptions to the settings
''' folder and returns a fallback value.
''' </summary>
Public Class cString

	Public Function StringEncode(ByVal FolderAlleUserSettings As String, ByVal MyString As String, ByVal CodeKey As Integer) As String
		Try
			' A "=" is appended before encoding, and surrounding spaces are trimmed from the
			' result.
			Return Trim(StringCodierenEnkodieren.EncodeString(MyString & "=", CodeKey))
		Catch ex As Exception
			mdlFunktionen.DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
		End Try

		' On failure this returns the text "False".
		Return CStr(False)

	End Function

	Public Function StringCode(ByVal FolderAlleUserSettings As String, ByVal MyString As String, ByVal CodeKey As Integer) As String

		Try
			' Coded as the licence files code a line: padded to 50 characters, the final "=" left out.
			Dim Coded As String = StringCodierenEnkodieren.CodeString(StringErgaenzen(FolderAlleUserSettings, MyString), CodeKey)
			' An empty coded result makes the length -1, so Left throws and the method returns
			' Nothing.
			Return Left(Coded, Coded.Length - 1)
		Catch ex As Exception
			mdlFunktionen.DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
		End Try

		Return Nothing

	End Function


End Class
