' Answers screen-layout questions and searches windows by title text. DialogIsOpen hands its
' arguments to EnumWindows, which either walks the window z-order list from MeWindow's level or
' probes a point grid spanning all screens' working areas. Each candidate handle, optionally
' filtered by visibility, goes to GetWindowInfo, which compares its title case-insensitively with
' WindowText according to SerchOption. Every function catches exceptions, passes the stack trace
' and settings folder to DebugdateiSchreibenUndSchliessen, and returns Nothing or False.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

Module mdlWindows

    ''' <summary>
    ''' Win32 GetWindow commands: the first window at the same z-order level as the given one, and
    ''' the next window below it.
    ''' </summary>
    Private Const GW_HWNDFIRST As Short = 0
    Private Const GW_HWNDNEXT As Short = 2

    ''' <summary>
    ''' ANSI user32 imports. Handles travel as 32-bit Integer, so callers convert IntPtr values with
    ''' CInt or ToInt32.
    ''' </summary>
    Private Declare Function GetWindowTextLength Lib "user32" Alias "GetWindowTextLengthA" (ByVal hWnd As Integer) As Integer
    Private Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hWnd As Integer, ByVal lpString As String, ByVal cch As Integer) As Integer
    Private Declare Function GetWindow Lib "user32" Alias "GetWindow" (ByVal hWnd As Integer, ByVal wCmd As Integer) As Integer
    Private Declare Function IsWindowVisible Lib "user32" Alias "IsWindowVisible" (ByVal hwnd As Integer) As Integer
    Private Declare Function WindowFromPoint Lib "user32" Alias "WindowFromPoint" (ByVal xPoint As Integer, ByVal yPoint As Integer) As IntPtr

    Declare Function GetDesktopWindow Lib "user32" () As IntPtr
    ''' <summary>
    ''' Returns the Screen.AllScreens index of the first screen whose working area contains the
    ''' point (Left, Top), or Nothing when none does. The return type is undeclared, so the result
    ''' is an Object.
    ''' </summary>
    Public Function CurScreenForUsedForm(FolderAlleUserSettings As String, Left As Integer, Top As Integer)
        Try
            For n = 0 To Screen.AllScreens.Count - 1
                Dim LeftDisplay As Integer = Screen.AllScreens(n).WorkingArea.Left
                Dim RightDisplay As Integer = LeftDisplay + Screen.AllScreens(n).WorkingArea.Width
                Dim TopDisplay As Integer = Screen.AllScreens(n).WorkingArea.Top
                Dim BottomDisplay As Integer = TopDisplay + Screen.AllScreens(n).WorkingArea.Height

                ' Left and top edges count as inside, right and bottom edges do not. With a
                ' working area at X 0 and width 1920, Left 1919 matches, but Left 1920 is tested
                ' against the next screen.
                If Left >= LeftDisplay And Left < RightDisplay AndAlso
                   Top >= TopDisplay And Top < BottomDisplay Then
                    Return n
                End If
            Next
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Copies each screen's working-area position and size into a list in Screen.AllScreens order;
    ''' Nothing comes back only after an exception.
    ''' </summary>
    Public Function CurScreensSize(FolderAlleUserSettings As String) As List(Of Windows.WorkingAreas)
        Try
            Dim CurScreenSize As New List(Of Windows.WorkingAreas)
            Dim N As Windows.WorkingAreas
            For I = 0 To Screen.AllScreens.Count - 1
                N = New Windows.WorkingAreas
                N.Left = Screen.AllScreens(I).WorkingArea.X
                N.Top = Screen.AllScreens(I).WorkingArea.Y
                N.Width = Screen.AllScreens(I).WorkingArea.Width
                N.Height = Screen.AllScreens(I).WorkingArea.Height
                CurScreenSize.Add(N)
            Next
            Return CurScreenSize
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return Nothing
    End Function

    Public Function DialogIsOpen(FolderAlleUserSettings As String, WindowText As String, MeWindow As Object, SerchOption As String, WindowsVisibleOnly As Boolean, Optional SerchWindowsByScreenCoordinates As Boolean = False) As Boolean
        Try
            Return EnumWindows(FolderAlleUserSettings, WindowText, MeWindow, SerchOption, WindowsVisibleOnly, SerchWindowsByScreenCoordinates)
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return False
    End Function

    Private Function EnumWindows(FolderAlleUserSettings As String, WindowText As String, MeWindow As Object, SerchOption As String, WindowsVisibleOnly As Boolean, Optional SerchWindowsByScreenCoordinates As Boolean = False)
        Try
            If SerchWindowsByScreenCoordinates = False Then
                ' Alle Fensterhandles durchgehen und
                ' Visibletext zuweisen
                Dim hWnd As Integer
                ' The desktop window is tested on its own before the z-order walk.
                hWnd = CInt(GetDesktopWindow)
                Select Case WindowsVisibleOnly
                    Case False
                        If GetWindowInfo(hWnd, FolderAlleUserSettings, WindowText, SerchOption) = True Then
                            Return True
                        End If
                    Case True
                        If IsWindowVisible(hWnd) <> 0 Then
                            If GetWindowInfo(hWnd, FolderAlleUserSettings, WindowText, SerchOption) = True Then
                                Return True
                            End If
                        End If
                End Select
                ' MeWindow is late-bound and must expose a Handle returning IntPtr. GW_HWNDFIRST
                ' gives the topmost window at its level, and GW_HWNDNEXT steps downward until
                ' GetWindow returns 0. The condition is checked after the body, so the first
                ' handle is examined even if it is 0.
                hWnd = GetWindow(MeWindow.Handle.ToInt32, GW_HWNDFIRST)
                Do
                    Select Case WindowsVisibleOnly
                        Case False
                            If GetWindowInfo(hWnd, FolderAlleUserSettings, WindowText, SerchOption) = True Then
                                Return True
                            End If
                        Case True
                            If IsWindowVisible(hWnd) <> 0 Then
                                If GetWindowInfo(hWnd, FolderAlleUserSettings, WindowText, SerchOption) = True Then
                                    Return True
                                End If
                            End If
                    End Select
                    ' Nächstes Fenster abrufen
                    hWnd = GetWindow(hWnd, GW_HWNDNEXT)
                Loop While Not hWnd = 0
            Else
                ' The coordinate mode first builds the bounding box of all working areas. The
                ' 30000 and -30000 seeds are overwritten by the first screen, and later screens
                ' can only widen the box. Screens at X 0 and X 1920, each 1920 wide, both at Y 0
                ' and 1040 high, give X 0 to 3840 and Y 0 to 1040.
                Dim WindowsCoordinates As New ScreenCoordinates
                WindowsCoordinates.X.Start = 30000
                WindowsCoordinates.X.Ende = -30000
                WindowsCoordinates.Y.Start = 30000
                WindowsCoordinates.Y.Ende = -30000
                For I = 0 To Screen.AllScreens.Length - 1
                    If WindowsCoordinates.X.Start >= Screen.AllScreens(I).WorkingArea.X Then WindowsCoordinates.X.Start = Screen.AllScreens(I).WorkingArea.X
                    If WindowsCoordinates.X.Ende <= Screen.AllScreens(I).WorkingArea.X + Screen.AllScreens(I).WorkingArea.Width Then WindowsCoordinates.X.Ende = Screen.AllScreens(I).WorkingArea.X + Screen.AllScreens(I).WorkingArea.Width
                    If WindowsCoordinates.Y.Start >= Screen.AllScreens(I).WorkingArea.Y Then WindowsCoordinates.Y.Start = Screen.AllScreens(I).WorkingArea.Y
                    If WindowsCoordinates.Y.Ende <= Screen.AllScreens(I).WorkingArea.Y + Screen.AllScreens(I).WorkingArea.Height Then WindowsCoordinates.Y.Ende = Screen.AllScreens(I).WorkingArea.Y + Screen.AllScreens(I).WorkingArea.Height
                Next
                ' The window under every point 200 pixels apart across and 10 pixels apart down is
                ' checked. For the example box that is 20 columns (0 to 3800) by 105 rows, or 2100
                ' probes, so only windows covering a probed point are found.
                For I As Integer = WindowsCoordinates.X.Start To WindowsCoordinates.X.Ende Step 200
                    For K As Integer = WindowsCoordinates.Y.Start To WindowsCoordinates.Y.Ende Step 10
                        Dim hWnd As IntPtr = WindowFromPoint(I, K)
                        Select Case WindowsVisibleOnly
                            Case True
                                If IsWindowVisible(CInt(hWnd)) <> 0 Then
                                    If GetWindowInfo(CInt(hWnd), FolderAlleUserSettings, WindowText, SerchOption) = True Then
                                        Return True
                                    End If
                                End If
                            Case False
                                If GetWindowInfo(CInt(hWnd), FolderAlleUserSettings, WindowText, SerchOption) = True Then
                                    Return True
                                End If
                        End Select

                    Next
                Next
            End If
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try

        Return False

    End Function
    ''' <summary>
    ''' Start holds the smallest and Ende the largest coordinate along one axis of the combined
    ''' screen area.
    ''' </summary>
    Public Structure Direction
        Public Start As Integer
        Public Ende As Integer
    End Structure
    Public Structure ScreenCoordinates
        Dim X As Direction
        Dim Y As Direction
    End Structure

    ''' <summary>
    ''' Reads the window's title and tests it against WindowText, ignoring case. "Inserted text"
    ''' means a substring match and "Full text" an exact match; any other SerchOption returns False.
    ''' </summary>
    Private Function GetWindowInfo(hWnd As Integer, FolderAlleUserSettings As String, WindowText As String, SerchOption As String) As Boolean
        Try
            ' Wenn das Window sichtbar ist, das Text-Property
            ' bekommen und dem entsprechenden Handle
            ' zuweisen (ohne mögliches Nullterminierungszeichen)
            Dim sBuffer As String
            Dim lLength As Integer
            ' One extra character is reserved for the terminating null that GetWindowText writes,
            ' so a 7-character title such as "Save As" gets an 8-character buffer.
            lLength = GetWindowTextLength(hWnd) + 1
            sBuffer = Space(lLength)
            lLength = GetWindowText(hWnd, sBuffer, lLength)
            ' Removes the last buffer position, the slot reserved for the terminator.
            sBuffer = Left(sBuffer, Len(sBuffer) - 1)
            Select Case SerchOption
                Case "Inserted text"
                    ' An empty WindowText matches every window here, since any string contains the
                    ' empty string.
                    If sBuffer.ToUpper.Contains(WindowText.ToUpper) Then
                        Return True
                    End If
                Case "Full text"
                    If sBuffer.ToUpper = WindowText.ToUpper Then
                        Return True
                    End If
            End Select
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return False
    End Function

End Module
