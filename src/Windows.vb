''' <summary>
''' Screens and open windows: hands on the functions of the module mdlWindows.
''' </summary>
Public Class Windows

    Public Structure WorkingAreas
        Dim Left As Integer
        Dim Top As Integer
        Dim Width As Integer
        Dim Height As Integer
    End Structure

    ''' <summary>
    ''' Calls the function CurScreenForUsedForm in the module mdlWindows
    ''' </summary>
    Public Function CurScreenForUsedForm(ByVal FolderAlleUserSettings As String, ByVal Left As Integer, ByVal Top As Integer)
        Try
            Return mdlWindows.CurScreenForUsedForm(FolderAlleUserSettings, Left, Top)

        Catch ex As Exception
            mdlFunktionen.DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Calls the function CurScreensSize in the module mdlWindows
    ''' </summary>
    Public Function CurScreensSize(ByVal FolderAlleUserSettings As String) As List(Of WorkingAreas)
        Try
            Return mdlWindows.CurScreensSize(FolderAlleUserSettings)

        Catch ex As Exception
            mdlFunktionen.DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Calls the function DialogIsOpen in the module mdlWindows
    ''' </summary>
    Public Function DialogIsOpen(ByVal FolderAlleUserSettings As String, ByVal WindowText As String, ByVal MeWindow As Object, ByVal SerchOption As String, ByVal WindowsVisibleOnly As Boolean, Optional ByVal SerchWindowsByScreenCoordinates As Boolean = False) As Boolean
        Try
            Return mdlWindows.DialogIsOpen(FolderAlleUserSettings, WindowText, MeWindow, SerchOption, WindowsVisibleOnly, SerchWindowsByScreenCoordinates)

        Catch ex As Exception
            mdlFunktionen.DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try

        Return False

    End Function

End Class
