' Sets the calling thread's formatting and UI cultures from a culture name and returns the current
' culture; if the name is rejected, the stack trace goes to DebugdateiSchreibenUndSchliessen and
' the unchanged culture is returned.
Imports System.Globalization
Imports System.Threading

Public Class CultureInfo

    Public Function SetCulture(ByVal FolderAlleUserSettings As String, CultureID As String) As System.Globalization.CultureInfo
        Try
            Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(CultureID)
            Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(CultureID)

            Return System.Globalization.CultureInfo.CurrentCulture
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return System.Globalization.CultureInfo.CurrentCulture
    End Function

End Class
