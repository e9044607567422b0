Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Xml

''' <summary>
''' Acts as a TCP client to a job manager and turns its text commands into request files for the
''' measuring applications. StartConnectingAsClient opens the socket and runs Listen on a background
''' thread. Listen joins received lines into complete commands and passes each to RunSenderOption,
''' which writes a request file as a .temp file and then renames it. Polling timers then wait for
''' the reply, end and error files and send their contents back through Send. A separate 10 ms
''' status-query timer answers request files from the late-bound ApplicationSettings. Each sent,
''' received or answered item is queued in StatusPatameters until UpdateAplicationSettings writes
''' the queue to a debug log.
''' </summary>
Public Class TCPIPConnection

#Region "Timers"
    ''' <summary>
    ''' Listener thread. StartConnectingAsClient creates a new instance on each call, because a
    ''' Thread can be started only once.
    ''' </summary>
    Private t As New Threading.Thread(AddressOf Listen)
    ''' <summary>
    ''' CMM Application settings
    ''' </summary>
    Public ConnectionSettingsFromSupervisor As ConnectionProperties
    ''' <summary>
    ''' Protocol settings. CommandTypeSeparator splits the command type from its body.
    ''' CommandEndString ends a command. StartEndStringCommandsSeparator separates key=value items
    ''' inside a body and inside replies.
    ''' </summary>
    Public Structure ConnectionProperties
        Public StartEndStringCommandsSeparator As String
        Public CommandTypeSeparator As String
        Public CommandEndString As String
        Public FolderAlleUserSettings As String
        ''' <summary>
        ''' Host name or address passed unchanged to TcpClient.Connect.
        ''' </summary>
        Public TCPAdress As String
        ''' <summary>
        ''' Kept as text. It is converted implicitly to the integer port when
        ''' StartConnectingAsClient passes it to Connect.
        ''' </summary>
        Public TCPPort As String
        Public PathOutput As String
        Public PathInput As String
        Public IniFileFullName As String
        Public UseEverytimeCHUCKFromSupervisor As Boolean
        ''' <summary>
        ''' Written as the pallet name of every run when UseEverytimeCHUCKFromSupervisor is True. It
        ''' then replaces any pallet name the command carried.
        ''' </summary>
        Public StandardCHUCKID As String
        Public Files As Filenames
        ''' <summary>
        ''' Other values match neither branch of the "run measurement" handler, so no run settings
        ''' are written.
        ''' </summary>
        Public UseCommunicationType As Integer '0 = Variable typed command; 1=XML typed commad
        ''' <summary>
        ''' Appended directly after the measuring program's base name in XML mode, so it must
        ''' include the leading dot.
        ''' </summary>
        Public StartSettingFileExtention As String
    End Structure
    ''' <summary>
    ''' Bare file names without a folder. They are joined either to FolderAlleUserSettings &amp;
    ''' "RunningFiles\Robot\" or to the Robot path in Settings.
    ''' </summary>
    Public Structure Filenames
        Public StatusRequest As String
        Public ProgramStart As String
        Public CMMAction As String
        Public CMMError As String
        Public ProgramEnd As String
        Public StatusAnswer As String
    End Structure
    ''' <summary>
    ''' The polling timers are created with the default interval and do not run until a command or
    ''' StartErrorTimer replaces them with a started instance. Because the fields are WithEvents,
    ''' assigning a new Timer moves the Handles clauses to it. Elapsed fires on thread-pool threads,
    ''' so the handlers can run alongside Listen.
    ''' </summary>
    Private WithEvents MyEndTimer As New Timers.Timer
    Private WithEvents MyStatusRequestTimer As New Timers.Timer
    Private WithEvents MyActionTimer As New Timers.Timer
    Private WithEvents MyErrorTimer As New Timers.Timer
    ''' <summary>
    ''' Makes each appearance of the error file be reported once. It is set when the file is first
    ''' seen and cleared only when the file is gone, so the next error file is reported again.
    ''' </summary>
    Private ErrorMessageFileExixts As Boolean
    Private clientForCommunication As Net.Sockets.TcpClient
    Private stream As Net.Sockets.NetworkStream
    Private streamw As StreamWriter
    Private streamr As StreamReader
    ''' <summary>
    ''' Cached connection state. TCPIPStartTimer_Tick writes it, StatusQueryTimer_Tick clears it on
    ''' failure, and IsSupervisorConnectedToServer reads it.
    ''' </summary>
    Private IsPossibleToConnect As Boolean

    ''' <summary>
    ''' Win32 ANSI profile read, used by IniRead for files that are not in UTF-8 format. It returns
    ''' the number of characters copied into the buffer, not counting the terminator.
    ''' </summary>
    Private Declare Ansi Function GetPrivateProfileStringA Lib "kernel32.dll" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Win32 ANSI profile write. It returns zero on failure, which IniWrite turns into a VB error.
    ''' </summary>
    Private Declare Ansi Function WritePrivateProfileStringA Lib "kernel32.dll" (ByVal lpSection As String, ByVal lpSetting As String, ByVal lpValue As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Stops and replaces the error timer, so there is only one running one-second poll that fires
    ''' MyErrorTimer_Elapsed repeatedly (AutoReset is on by default). It returns the timer's Enabled
    ''' state, which is True after Start.
    ''' </summary>
    Public Function StartErrorTimer() As Boolean
        Try
            If IsNothing(MyErrorTimer) = False Then
                If MyErrorTimer.Enabled = True Then MyErrorTimer.Stop()
            End If
            MyErrorTimer = New Timers.Timer
            With MyErrorTimer
                .Interval = 1000
                .Start()
            End With
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
        Return MyErrorTimer.Enabled
    End Function

#End Region

#Region "Connect To Supervisor"
    ''' <summary>
    ''' If the connect attempt throws, Return Nothing in a Boolean function yields False.
    ''' </summary>
    Private Function ConnectToServerForTCPIPDataExchange(ConnectionSettings As ConnectionProperties) As Boolean
        Try
            Return StartConnectingAsClient(ConnectionSettings.TCPAdress, ConnectionSettings.TCPPort)
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
        Return Nothing
    End Function

#End Region


    ''' <summary>
    ''' Writes one key either with the Win32 ANSI API (WriteOldIniFile True) or through the Files
    ''' class in UTF-8, optionally as XML (False). IniFile is ByRef, so an empty argument is
    ''' replaced in the caller's variable by IniPath(). If the file stays locked,
    ''' WaitUntilFileNotInUse shows its message and the write is skipped. Failures are swallowed,
    ''' with a debugger break only when one is attached, so callers never learn that a write was
    ''' lost.
    ''' </summary>
    Public Sub IniWrite(ByRef Section As String, ByRef Key As String, ByRef Value As String, WriteOldIniFile As Boolean, Optional ByRef IniFile As String = "", Optional WriteXMLFormat As Boolean = False)
        Try
            'Daten erst in UTF-8 Datei und in alte Datei schreiben
            Dim MyFile As New Files
            ' An empty name means the application's own INI file.
            If IniFile = "" Then IniFile = IniPath()
            If WaitUntilFileNotInUse(IniFile) Then
                Select Case WriteOldIniFile
                    Case False
                        'Daten in UTF-8 Datei schreiben
                        MyFile.Write_INI_Setting_Into_FormatedFile(ConnectionSettingsFromSupervisor.FolderAlleUserSettings, _
                                                                   IniFile, Section, Key, Value, 65001, WriteXMLFormat)
                    Case True
                        'Daten in alte Datei schreiben
                        Dim iErrors As Long
                        iErrors = WritePrivateProfileStringA(Section, Key, Value, IniFile)
                        ' A zero result means the API call failed. The raised VB error goes to the
                        ' Catch below.
                        If iErrors = 0 Then Err.Raise(5)
                End Select
            End If
        Catch ex As Exception
            If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the reader by asking Files.IsUTF8File whether the file is UTF-8. UTF-8 files use the
    ''' Files helper. Other files use GetPrivateProfileStringA with Default_Renamed returned for a
    ''' missing key. When the file stays locked or a call throws, the result is Nothing, which VB
    ''' comparisons treat like an empty string. IniFile is ByRef and may be replaced by IniPath()
    ''' when empty.
    ''' </summary>
    Public Function IniRead(ByRef Section As String, ByRef Key As String, Optional ByRef IniFile As String = "", Optional ByRef Default_Renamed As String = "") As String
        Try
            '4. Suche nach Elementname-Einstellungen
            Dim MyFiles As New Files
            If IniFile = "" Then IniFile = IniPath()
            If WaitUntilFileNotInUse(IniFile) Then
                Select Case MyFiles.IsUTF8File(ConnectionSettingsFromSupervisor.FolderAlleUserSettings, IniFile)
                    Case True
                        'Zurückgeben des Wertes der im Parameter 
                        Return MyFiles.Read_INI_Setting_UTF8File(ConnectionSettingsFromSupervisor.FolderAlleUserSettings, IniFile, Section, Key, Default_Renamed)
                    Case False
                        'Einlesen mit .ini-Format Methode
                        Dim retString As New StringBuilder(256)
                        Dim Result As Integer

                        Result = GetPrivateProfileStringA(Section, Key, Default_Renamed, retString, retString.Capacity, IniFile)
                        ' Trims the buffer to the copied length. For example, a stored "AUTO"
                        ' gives Result 4 and returns "AUTO". A missing key copies the default, so
                        ' Result is the default's length.
                        Return Left(retString.ToString, Result)
                End Select
            End If
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Concatenates without adding a separator. A folder of "C:\Data\" and an assembly name "App"
    ''' give "C:\Data\App.ini", but a folder without the trailing backslash gives "C:\DataApp.ini".
    ''' </summary>
    Public Function IniPath() As String
        Try
            Return ConnectionSettingsFromSupervisor.FolderAlleUserSettings & My.Application.Info.AssemblyName & ".ini"
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Tests whether a file is free by opening it with ReadWrite access and LockReadWrite sharing,
    ''' then closing it at once. A missing file returns True immediately. Each failed open waits one
    ''' second. After the 20th failure, about 20 seconds in, a system-modal message box appears and
    ''' the result is False. A file that cannot be opened for writing for any other reason counts as
    ''' busy too.
    ''' </summary>
    Public Function WaitUntilFileNotInUse(ByVal sFile As String) As Boolean
        Try
            Dim i As Integer = 0
            Dim iFileNumber As Short

            If File.Exists(sFile) = True Then

                Dim blnPause As Boolean = True
                Do While blnPause = True
                    Try

                        ' FreeFile supplies an unused VB file number. The lock lasts only until
                        ' the FileClose on the next line.
                        iFileNumber = FreeFile()
                        Microsoft.VisualBasic.FileOpen(iFileNumber, sFile, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)

                        Microsoft.VisualBasic.FileClose(iFileNumber)
                        blnPause = False
                    Catch ex As Exception
                        blnPause = True
                        Thread.Sleep(1000)
                        i = i + 1
                        ' The counter goes up once per failed attempt, so the message and False
                        ' come after the 20th one-second wait.
                        If i = 20 Then
                            MsgBox("The file do you try to open or delete is busy. Make sure, that the file:" & vbNewLine & sFile & vbNewLine & "can be use, and start the measurement job again!!!" _
                                   , vbInformation + vbSystemModal, "File busy")
                            Return False
                        End If
                    End Try
                Loop
                Return True
            Else
                Return True
            End If
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
        ' Reached only when an exception escapes. Nothing in a Boolean function means False.
        Return Nothing
    End Function

#Region "Send to Supervisor"
    ''' <summary>
    ''' Writes one line to the job manager, then logs it through DebugFileInformationsAreReady. It
    ''' does nothing when no client exists or the socket reports that it is disconnected, and write
    ''' errors are swallowed. Callers on the listener thread and on timer threads share the same
    ''' writer without a lock.
    ''' </summary>
    Public Sub Send(stext As String)
        Try
            If IsNothing(clientForCommunication) = False Then
                Try
                    If clientForCommunication.Connected Then
                        streamw.WriteLine(stext)
                        ' The line stays in the writer's buffer for a second before Flush sends
                        ' it, and every caller, including the listener, is blocked for that
                        ' second.
                        System.Threading.Thread.Sleep(1000)
                        streamw.Flush()
                        DebugFileInformationsAreReady("From Automation Interface <client> >> ", stext)
                    End If
                Catch ex As Exception
                    ' Verbindung zu Server nicht mehr möglich
                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Blocks on ReadLine, which strips the line break. It returns the text, or an empty string on
    ''' end of stream or any read error, for example after StopConnectingAsClient closes the
    ''' streams. Listen treats an empty string as an incomplete fragment, and appending it changes
    ''' nothing.
    ''' </summary>
    Private Function Receive() As String
        Try
            Try
                Dim x As String = streamr.ReadLine()
                If IsNothing(x) Then
                    ' The job manager has closed the connection: the client is closed too, which
                    ' ends Listen.
                    clientForCommunication.Close()
                    Return ""
                End If
                ' Logged before returning, so the log shows each line as it arrived, even when it
                ' turns out to be a fragment.
                DebugFileInformationsAreReady("From Job Manager <server> << ", x)
                Return x
            Catch ex As Exception
                Return ""
            End Try
        Catch ex As Exception

        End Try
        Return ""
    End Function

#End Region

#Region "Start and Stop Data Exchange"
    ''' <summary>
    ''' A Type/DescriptionString pair. It is used both as a queued log entry and as the status
    ''' answer that AutoCellCMMStatusQueries is building.
    ''' </summary>
    Public Structure StatusQueryParameter
        Public Type As String
        Public DescriptionString As String
    End Structure
    ''' <summary>
    ''' Log queue shared by the listener, the timer threads and the caller of
    ''' UpdateAplicationSettings. Every access shown is inside SyncLock Me.
    ''' </summary>
    Private StatusPatameters As New System.Collections.Generic.List(Of StatusQueryParameter)
    ''' <summary>
    ''' One shared scratch value. Because it is a structure, List.Add stores a copy, so later
    ''' changes to this field do not alter entries already queued.
    ''' </summary>
    Private StatusPatameter As New StatusQueryParameter
    ''' <summary>
    ''' Queues a log entry whose description gets "|DLL Input|" and a timestamp in the form
    ''' "MM/dd/yyyy hh:mm:ss tt" (12-hour clock with AM/PM). The calling thread's culture is
    ''' switched to en-US while formatting, so the date separator, time separator and AM/PM marks do
    ''' not depend on the user's locale. The previous culture name is restored afterwards. It
    ''' returns True once the entry is queued.
    ''' </summary>
    Public Function DebugFileInformationsAreReady(ByVal Type As String, DescriptionString As String) As Boolean
        Try
            Dim tempLanguage As String = Globalization.CultureInfo.CurrentCulture.Name
            My.Application.ChangeCulture("en-US")
            ' The listener and the timers add entries while UpdateAplicationSettings hands them on.
            SyncLock Me
                StatusPatameter.Type = Type
                StatusPatameter.DescriptionString = DescriptionString & "|DLL Input|" & Format(Date.Now, "MM/dd/yyyy hh:mm:ss tt")
                If StatusPatameters Is Nothing Then StatusPatameters = New System.Collections.Generic.List(Of StatusQueryParameter)
                StatusPatameters.Add(StatusPatameter)
            End SyncLock
            My.Application.ChangeCulture(tempLanguage)
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function


    ''' <summary>
    ''' Creates a new client and listener thread on every call, then connects synchronously. Connect
    ''' blocks until it succeeds or throws. On success, streams are made over the socket, Listen
    ''' starts, and "ONLINE" is sent. A refused or failed connect goes to the inner Catch and
    ''' returns False.
    ''' </summary>
    Public Function StartConnectingAsClient(ByVal TCPIP As String, ByVal Port As String) As Boolean
        Try
            Try
                clientForCommunication = New Net.Sockets.TcpClient
                t = New System.Threading.Thread(AddressOf Listen)
                clientForCommunication.Connect(TCPIP, Port)
                If clientForCommunication.Connected = True Then
                    stream = clientForCommunication.GetStream
                    streamw = New IO.StreamWriter(stream)
                    streamr = New IO.StreamReader(stream)
                    ' The listener is started before "ONLINE" is sent, so a reply to that message
                    ' is already being read.
                    t.Start()
                    Send("ONLINE")
                    Return True
                Else
                    Send("OFFLINE")
                    Return False
                End If
            Catch ex As Exception
                Send("OFFLINE")
                Return False
            End Try
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Polls every second after "run measurement" for the program-end file and stops itself once
    ''' the file is found, so each run gets one reply. Each of nine keys read from the file is
    ''' appended as Label=value, and empty values are left out. For example, with ':' as the type
    ''' separator, ';' as the item separator, Termination Type "Normal" and a protocol file "p.pdf",
    ''' the message is "End of measurement:Termination Type=Normal;Protocol file=p.pdf" followed by
    ''' CommandEndString. The file is then deleted, and delete errors are ignored.
    ''' </summary>
    Private Sub MyEndTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles MyEndTimer.Elapsed
        Try
            Dim strFileName As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.ProgramEnd
            If File.Exists(strFileName) Then
                '1. Timer stoppen
                MyEndTimer.Stop()
                '2. wait until file can be read
                If WaitUntilFileNotInUse(strFileName) Then
                    Dim strStartString As String = "End of measurement" & ConnectionSettingsFromSupervisor.CommandTypeSeparator
                    Dim strSendData As String = strStartString

                    ' Passing strStartString lets AddDataToOutputString tell whether this is the
                    ' first item and leave out the separator before it.
                    strSendData = AddDataToOutputString(strStartString, strSendData, IniRead("Run information", "Termination Type", strFileName, ""), "Termination Type")
                    strSendData = AddDataToOutputString(strStartString, strSendData, IniRead("Status", "Results Out of Tolerance", strFileName, ""), "Results Out of Tolerance")
                    strSendData = AddDataToOutputString(strStartString, strSendData, IniRead("Protocol", "file", strFileName, ""), "Protocol file")
                    strSendData = AddDataToOutputString(strStartString, strSendData, IniRead("Offset file", "file", strFileName, ""), "Offset file")
                    strSendData = AddDataToOutputString(strStartString, strSendData, IniRead("ASCII file", "file", strFileName, ""), "ASCII file")
                    strSendData = AddDataToOutputString(strStartString, strSendData, IniRead("Q-DAS files", "file", strFileName, ""), "Q-DAS file")
                    strSendData = AddDataToOutputString(strStartString, strSendData, IniRead("Q-DAS files", "file1", strFileName, ""), "Q-DAS file1")
                    strSendData = AddDataToOutputString(strStartString, strSendData, IniRead("Q-DAS files", "file2", strFileName, ""), "Q-DAS file2")
                    strSendData = AddDataToOutputString(strStartString, strSendData, IniRead("Saved macro file", "file", strFileName, ""), "Saved macro file")

                    Send(strSendData & ConnectionSettingsFromSupervisor.CommandEndString)
                    Try
                        Kill(strFileName)
                    Catch ex As Exception

                    End Try
                End If
            End If
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
    End Sub
    ''' <summary>
    ''' Started at 100 ms by a status request. It waits for the status-answer file, stops itself,
    ''' and forwards the file as a "CMM Status" message. ReadAndSendCurrentInformation then deletes
    ''' the file, so a later request waits for a new answer.
    ''' </summary>
    Private Sub MyStatusRequest_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles MyStatusRequestTimer.Elapsed
        Try
            Dim strFileName As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.StatusAnswer
            If File.Exists(strFileName) Then
                '1. Timer stoppen
                MyStatusRequestTimer.Stop()
                '2. wait until file can be read
                ReadAndSendCurrentInformation(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.StatusAnswer, "CMM Status" & ConnectionSettingsFromSupervisor.CommandTypeSeparator)
            End If
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
    End Sub
    ''' <summary>
    ''' Uses the same status-answer file and message type as the status-request poll. It is started
    ''' only after a "Goto Home Position" action, so the home-position result reaches the job
    ''' manager as a status message.
    ''' </summary>
    Private Sub MyActionTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles MyActionTimer.Elapsed
        Try
            Dim strFileName As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.StatusAnswer
            If File.Exists(strFileName) Then
                '1. Timer stoppen
                MyActionTimer.Stop()
                '2. wait until file can be read
                ReadAndSendCurrentInformation(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.StatusAnswer, "CMM Status" & ConnectionSettingsFromSupervisor.CommandTypeSeparator)
            End If
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
    End Sub
    ''' <summary>
    ''' Main start-up call. It loads application data into Settings, copies the connection settings,
    ''' and deletes leftover exchange files so that old replies are not taken as answers. It then
    ''' starts the error poll and connects. Settings must be loaded before StartErrorTimer, because
    ''' MyErrorTimer_Elapsed reads its process names and version. A Kill on a locked file throws,
    ''' and the call returns False without connecting.
    ''' </summary>
    Public Function TCPIPDataExchaneConnected(ConnectionSettings As ConnectionProperties) As Boolean
        Try
            '1. Einlesen des Programmstartpathes von der Supervisor DE Applikation
            Settings = GetPresetAndMeasureAndSupervisorData()

            ' A structure assignment copies every field, including the nested Filenames, so later
            ' changes to the caller's value do not reach this class.
            ConnectionSettingsFromSupervisor = ConnectionSettings
            With ConnectionSettingsFromSupervisor.Files
                ' These deletions use the Robot path from Settings. The polling timers build their
                ' paths from ConnectionSettingsFromSupervisor.FolderAlleUserSettings instead.
                If File.Exists(Settings.Supervisor.Paths.Robot & .CMMAction) Then Kill(Settings.Supervisor.Paths.Robot & .CMMAction)
                If File.Exists(Settings.Supervisor.Paths.Robot & .CMMError) Then Kill(Settings.Supervisor.Paths.Robot & .CMMError)
                If File.Exists(Settings.Supervisor.Paths.Robot & .ProgramEnd) Then Kill(Settings.Supervisor.Paths.Robot & .ProgramEnd)
                If File.Exists(Settings.Supervisor.Paths.Robot & .ProgramStart) Then Kill(Settings.Supervisor.Paths.Robot & .ProgramStart)
                If File.Exists(Settings.Supervisor.Paths.Robot & .StatusAnswer) Then Kill(Settings.Supervisor.Paths.Robot & .StatusAnswer)
                If File.Exists(Settings.Supervisor.Paths.Robot & .StatusRequest) Then Kill(Settings.Supervisor.Paths.Robot & .StatusRequest)
            End With

            StartErrorTimer()
            Return ConnectToServerForTCPIPDataExchange(ConnectionSettings)
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Runs every second. It decides where an error file is expected from which of the two
    ''' applications is running and from the major version of PresetAndMeasure. Both running with
    ''' version 4 or lower means the RunningFiles subfolder other than Robot. Only PresetAndMeasure
    ''' running with version 5 or higher means the Robot subfolder. In every other case ErrorFile
    ''' stays empty, File.Exists returns False and the report flag is cleared.
    ''' </summary>
    Private Sub MyErrorTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles MyErrorTimer.Elapsed
        Try
            Dim SupervisorProcesses() As Process = Process.GetProcessesByName(Settings.Supervisor.APPName)
            Dim PresetAndMeasureProcesses() As Process = Process.GetProcessesByName(Settings.PresetAndMeasure.APPName)
            Dim ErrorFile As String = String.Empty
            Select Case True
                Case SupervisorProcesses.Count > 0 AndAlso PresetAndMeasureProcesses.Count > 0
                    ' Val of the first dot-separated part gives the major version. For example,
                    ' "4.2.1" gives 4.
                    If Val(Split(Settings.PresetAndMeasure.sVersion, ".")(0)) <= 4 Then
                        ErrorFile = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\PCDMIS\" & ConnectionSettingsFromSupervisor.Files.CMMError
                    End If
                Case SupervisorProcesses.Count = 0 AndAlso PresetAndMeasureProcesses.Count > 0
                    If Val(Split(Settings.PresetAndMeasure.sVersion, ".")(0)) >= 5 Then
                        ErrorFile = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.CMMError
                    End If
            End Select
            ' The error file is not deleted after sending, because ReadAndSendCurrentInformation
            ' keeps "CMM Error" files. The flag therefore stops it from being re-sent every
            ' second.
            If File.Exists(ErrorFile) Then
                If ErrorMessageFileExixts = False Then
                    ErrorMessageFileExixts = True
                    ReadAndSendCurrentInformation(ErrorFile, "CMM Error" & ConnectionSettingsFromSupervisor.CommandTypeSeparator)
                End If

            Else
                ErrorMessageFileExixts = False
            End If
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
    End Sub

    Private Function ReadAndSendCurrentInformation(ByVal MessageFileFullName As String, ByVal MessageTypeString As String) As Boolean
        Try
            If WaitUntilFileNotInUse(MessageFileFullName) Then
                ' Short pause after the lock test and before the file is opened for reading.
                Thread.Sleep(100)
                Dim MeldungString As String = MessageTypeString
                'Zeilenweise Einlesen der Datei: Expertenmodus
                Dim intFreeFileNumber As Integer = FreeFile()
                Dim AllLines As New Generic.List(Of String)
                FileOpen(intFreeFileNumber, MessageFileFullName, OpenMode.Input)
                Do Until EOF(intFreeFileNumber)
                    AllLines.Add(LineInput(intFreeFileNumber))
                Loop
                FileClose(intFreeFileNumber)
                Try
                    ' AllLines(1) throws when the file has fewer than two lines. The Catch below
                    ' then builds the prefix-only message.
                    Select Case Split(AllLines(1), "=").Length > 1
                        Case True
                            For i As Integer = 1 To AllLines.Count - 1
                                Select Case i
                                    Case 1
                                        MeldungString = MessageTypeString & AllLines(i)
                                    Case Else
                                        MeldungString = MeldungString & ConnectionSettingsFromSupervisor.StartEndStringCommandsSeparator & AllLines(i)
                                End Select
                            Next
                            MeldungString = MeldungString & ConnectionSettingsFromSupervisor.CommandEndString
                        Case Else
                            MeldungString = MessageTypeString & ConnectionSettingsFromSupervisor.CommandEndString
                    End Select
                Catch ex As Exception
                    MeldungString = MessageTypeString & ConnectionSettingsFromSupervisor.CommandEndString
                End Try

                'Nachricht senden
                Send(MeldungString)

                If MessageTypeString <> "CMM Error" & ConnectionSettingsFromSupervisor.CommandTypeSeparator Then
                    'Nachrichtenfile löschen
                    If File.Exists(MessageFileFullName) Then
                        Try
                            Kill(MessageFileFullName)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If
            ' Also returns True when the file stayed locked and nothing was sent. False comes only
            ' from an exception, such as a file that vanished before FileOpen.
            Return True
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' A command is complete when there is text before the first CommandTypeSeparator and the
    ''' string ends with CommandEndString, which is what the empty last element after splitting on
    ''' it shows. With ':' and '#', "Status request:AUTO#" gives s(0) "Status request" and a final
    ''' empty element, so the result is True. "Status request:AU" has no end string and gives False.
    ''' ":AUTO#" fails because nothing comes before the separator.
    ''' </summary>
    Private Function IsComplitlyString(befehl As String) As Boolean
        Try
            Dim s = Split(befehl, ConnectionSettingsFromSupervisor.CommandTypeSeparator)
            Dim Anfangsteil = Split(befehl, ConnectionSettingsFromSupervisor.CommandEndString)
            Dim AnfangKomplett As Boolean = False
            Dim EndeKomplett As Boolean = False
            If s.Length > 1 Then
                AnfangKomplett = (s(0) <> "")
            End If
            If Anfangsteil.Length > 1 Then
                EndeKomplett = (Anfangsteil(Anfangsteil.Length - 1) = "")
            End If
            ' And on two Booleans gives the logical result here. Both checks are always evaluated.
            Return AnfangKomplett And EndeKomplett
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Ten-second limit for an incomplete command. It is started by Listen and handled by
    ''' CheckStringIsNotComplitlyTimer_Elapsed.
    ''' </summary>
    Private WithEvents CheckStringIsNotComplitlyTimer As New Timers.Timer
    ''' <summary>
    ''' Collects fragments of a command across several ReadLine calls. It is shared by the listener
    ''' thread and the timeout handler.
    ''' </summary>
    Dim TempBefehl As String = ""
    ''' <summary>
    ''' Listener loop on thread t, running while the socket reports that it is connected. A complete
    ''' line is dispatched at once, and any buffered fragment is dropped. Otherwise the line is
    ''' appended to TempBefehl without a line break. When the buffer becomes complete, for example
    ''' "Run measurement:" followed by "Piece id=7#", it is dispatched. While it is still
    ''' incomplete, the timeout is started if it is not already running, so the ten seconds count
    ''' from the first fragment. RunSenderOption runs on this thread, so Send's one-second waits
    ''' delay the next read. Any exception ends the thread.
    ''' </summary>
    Private Sub Listen()
        Try
            If Not IsNothing(clientForCommunication.Client) Then     ' Wenn die ServerVerbindung offen ist, dann führe Listen aus ansonsten breche ab.
                While clientForCommunication.Connected
                    Dim befehl As String = Receive()
                    If IsComplitlyString(befehl) = True Then
                        CheckStringIsNotComplitlyTimer.Stop()
                        TempBefehl = ""
                        RunSenderOption(befehl)
                    Else
                        TempBefehl &= befehl
                        Select Case IsComplitlyString(TempBefehl)
                            Case False
                                If CheckStringIsNotComplitlyTimer.Enabled = False Then
                                    CheckStringIsNotComplitlyTimer.Interval = 10000
                                    CheckStringIsNotComplitlyTimer.Start()
                                End If
                            Case True
                                CheckStringIsNotComplitlyTimer.Stop()
                                RunSenderOption(TempBefehl)
                                TempBefehl = ""
                        End Select
                    End If
                End While
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Stops the timer first, since AutoReset would fire it again. An incomplete buffer is echoed
    ''' back as a format error, and the buffer is then cleared.
    ''' </summary>
    Private Sub CheckStringIsNotComplitlyTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles CheckStringIsNotComplitlyTimer.Elapsed
        Try
            CheckStringIsNotComplitlyTimer.Stop()
            If IsComplitlyString(TempBefehl) = False Then
                Send("wrong data format received (" & TempBefehl & ")")
            End If
            TempBefehl = ""
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
    End Sub
    ''' <summary>
    ''' Filled by GetPresetAndMeasureAndSupervisorData in TCPIPDataExchaneConnected. The error poll
    ''' and RunSenderOption read process names and versions from it.
    ''' </summary>
    Private Settings As New APPs_
    Public Structure Paths_
        Public PCDMIS As String
        Public Robot As String
    End Structure
    ''' <summary>
    ''' Data about the two cooperating applications. Supervisor and PresetAndMeasure are each filled
    ''' only when their executable exists.
    ''' </summary>
    Public Structure APPs_
        Public Supervisor As APPSInformations_
        Public PresetAndMeasure As APPSInformations_
        Public LanguageRessourseFile As String
    End Structure
    ''' <summary>
    ''' sVersion is the executable's file version text, and its first dot-separated part decides
    ''' which exchange mode is used. sDate receives the last-write time text through implicit
    ''' conversion to Date.
    ''' </summary>
    Public Structure APPSInformations_
        Public APPName As String
        Public InstallationFolder As String
        Public AllUserSettingsFolder As String
        Public sVersion As String
        Public sDate As Date
        Public Paths As Paths_
    End Structure
    ''' <summary>
    ''' Adds a trailing backslash to a non-empty path. For example, "C:\X" gives "C:\X\". An empty
    ''' path is returned unchanged. No return type is declared, so the result is typed Object.
    ''' </summary>
    Private Function SetBackSlashOnEndOfPath(ByVal PathName As String)
        Try
            If PathName <> String.Empty Then
                If Not PathName.EndsWith("\") Then
                    PathName = PathName & "\"
                End If
                Return PathName
            End If
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
        Return PathName
    End Function
    ''' <summary>
    ''' Reads one node's text from an XML-format settings file, selected by an XPath path whose
    ''' spaces are removed first. A missing file, a load error, a missing node or an empty text all
    ''' give DefaultValue. If the file stays locked, the document stays empty, SelectSingleNode
    ''' finds nothing, and the default is returned. XmlResolver is set to Nothing, so no external
    ''' resources are fetched while loading.
    ''' </summary>
    Private Function GetXMLKeyValue(XMLKey As String,
                                    FullFileName As String,
                                    Optional DefaultValue As String = "") As String
        Try
            Select Case File.Exists(FullFileName)
                Case False
                    Return DefaultValue
                Case True
                    '2. The Document must be loaded from ASCII file
                    XMLKey = XMLKey.Replace(" ", "")
                    Dim XMLFile As New XmlDocument
                    XMLFile.XmlResolver = Nothing
                    Try
                        If WaitUntilFileNotInUse(FullFileName) Then XMLFile.Load(FullFileName)
                    Catch ex As Exception
                        ' A load error shows a modal message unless the path contains one
                        ' particular settings-file name. That file fails quietly and gives the
                        ' default.
                        If FullFileName.Contains("Welnovia_CMM_Supervisor.ini") = False Then MsgBox("Error by loading of document!" & Chr(13) & "<" & FullFileName & ">", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, My.Application.Info.Title)
                        Return DefaultValue
                    End Try
                    Dim KeyString As String
                    Try
                        KeyString = XMLFile.SelectSingleNode(XMLKey).InnerText
                        Select Case KeyString
                            Case String.Empty
                                Return DefaultValue
                            Case Else
                                Return KeyString
                        End Select
                    Catch ex As Exception
                        Return DefaultValue
                    End Try
            End Select
        Catch ex As Exception

        End Try
        Return DefaultValue
    End Function
    ''' <summary>
    ''' Builds the data for both applications. For each one, the installation folder comes from the
    ''' VB registry settings read by GetSetting, and the rest is filled only if the executable
    ''' exists there: version, date, all-users folder and the two exchange paths. The Supervisor
    ''' paths come from its INI file through IniRead. The PresetAndMeasure paths come from its
    ''' XML-format .ini through GetXMLKeyValue, defaulting to its settings folder. The running
    ''' processes then decide which application's paths are copied to the other. On an exception the
    ''' result is Nothing, an empty structure.
    ''' </summary>
    Private Function GetPresetAndMeasureAndSupervisorData() As APPs_
        Try
            Dim output As APPs_ = Nothing
            ' A missing registry value gives "", and the existence check then looks for a bare
            ' executable name.
            output.Supervisor.InstallationFolder = SetBackSlashOnEndOfPath(GetSetting("Supervisor DE", "Startup", "Path", ""))
            '2. Applicationname/Versionnumber of the Assembly
            output.Supervisor.APPName = "Welnovia_CMM_Supervisor"
            If File.Exists(output.Supervisor.InstallationFolder & output.Supervisor.APPName & ".exe") Then
                '1. Read from registry : Path to installationfolder and path to shared data  
                '3. Get Version number and Create date of the supervisor application
                output.Supervisor.sVersion = Me.GetApplicationData(output.Supervisor.InstallationFolder & output.Supervisor.APPName & ".exe", "Version")
                output.Supervisor.sDate = Me.GetApplicationData(output.Supervisor.InstallationFolder & output.Supervisor.APPName & ".exe", "Date")

                '4. Get Folder of All user AppData
                output.Supervisor.AllUserSettingsFolder = PathFolderAlleUserEinstellungen("Supervisor", "", Nothing)

                output.Supervisor.Paths.Robot = SetBackSlashOnEndOfPath(IniRead("SchemaViaExchangeFiles", "PathInput", output.Supervisor.AllUserSettingsFolder & output.Supervisor.APPName & ".ini", output.Supervisor.AllUserSettingsFolder))
                output.Supervisor.Paths.PCDMIS = SetBackSlashOnEndOfPath(IniRead("SchemaViaExchangeFiles", "PathOutput", output.Supervisor.AllUserSettingsFolder & output.Supervisor.APPName & ".ini", output.Supervisor.AllUserSettingsFolder))
            End If
            output.PresetAndMeasure.InstallationFolder = SetBackSlashOnEndOfPath(GetSetting("PCDMIS_Preset & Measure", "Startup", "Path", ""))

            output.PresetAndMeasure.APPName = "PCDMIS_Preset & Measure"
            If File.Exists(output.PresetAndMeasure.InstallationFolder & output.PresetAndMeasure.APPName & ".exe") Then
                '1. Read from registry : Path to installationfolder and path to shared data  
                '3. Get Version number and Create date of PCDMIS_Preset & Measure application
                output.PresetAndMeasure.sVersion = Me.GetApplicationData(output.PresetAndMeasure.InstallationFolder & output.PresetAndMeasure.APPName & ".exe", "Version")
                output.PresetAndMeasure.sDate = Me.GetApplicationData(output.PresetAndMeasure.InstallationFolder & output.PresetAndMeasure.APPName & ".exe", "Date")

                '4. Get Folder of All user AppData
                output.PresetAndMeasure.AllUserSettingsFolder = PathFolderAlleUserEinstellungen("Preset And Measure", "", Nothing)
                output.PresetAndMeasure.Paths.Robot = SetBackSlashOnEndOfPath(GetXMLKeyValue("ApplicationSettings/SupervisorSettings/SchemaViaExchangeFiles.PathInput", output.PresetAndMeasure.AllUserSettingsFolder & output.PresetAndMeasure.APPName & ".ini", output.PresetAndMeasure.AllUserSettingsFolder))
                ' If the output-path key is absent, the default is a fixed subfolder of the
                ' settings folder.
                output.PresetAndMeasure.Paths.PCDMIS = SetBackSlashOnEndOfPath(GetXMLKeyValue("ApplicationSettings/SupervisorSettings/SchemaViaExchangeFiles.PathOutput", output.PresetAndMeasure.AllUserSettingsFolder & output.PresetAndMeasure.APPName & ".ini", output.PresetAndMeasure.AllUserSettingsFolder & "OutputFolderForPCDMISOnly\"))

            End If
            Dim SupervisorProcesses() As Process = Process.GetProcessesByName(output.Supervisor.APPName)
            Dim PresetAndMeasureProcesses() As Process = Process.GetProcessesByName(output.PresetAndMeasure.APPName)
            ' Reconciles the two applications. Both running with PresetAndMeasure version 4 or
            ' lower copies the Supervisor exchange paths to PresetAndMeasure. Only
            ' PresetAndMeasure running with version 5 or higher copies its paths and folder onto
            ' Supervisor and clears the Supervisor version and date. For example, "5.1.0" splits
            ' to "5", Val gives 5, and the second case applies. Any other combination leaves both
            ' unchanged.
            Select Case True
                Case SupervisorProcesses.Count > 0 AndAlso PresetAndMeasureProcesses.Count > 0
                    If Val(Split(output.PresetAndMeasure.sVersion, ".")(0)) <= 4 Then
                        output.PresetAndMeasure.Paths.Robot = output.Supervisor.Paths.Robot
                        output.PresetAndMeasure.Paths.PCDMIS = output.Supervisor.Paths.PCDMIS
                    End If
                Case SupervisorProcesses.Count = 0 AndAlso PresetAndMeasureProcesses.Count > 0
                    If Val(Split(output.PresetAndMeasure.sVersion, ".")(0)) >= 5 Then
                        output.Supervisor.sVersion = Nothing
                        output.Supervisor.sDate = Nothing
                        output.Supervisor.Paths.Robot = output.PresetAndMeasure.Paths.Robot
                        output.Supervisor.Paths.PCDMIS = output.PresetAndMeasure.Paths.PCDMIS
                        output.Supervisor.AllUserSettingsFolder = output.PresetAndMeasure.AllUserSettingsFolder
                    End If
            End Select
            Return output
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Dispatches one complete command. The part before the first CommandTypeSeparator is the type.
    ''' The second part, up to the first CommandEndString, is the command body. A command without
    ''' the separator makes b(1) throw, so nothing is sent and the result is False. For example,
    ''' "Run measurement:Measuring program=P1;Piece id=7#" gives the type "Run measurement" and the
    ''' body "Measuring program=P1;Piece id=7". Text after a second type separator is ignored.
    ''' </summary>
    Private Function RunSenderOption(ByVal befehl As String) As Boolean
        Try
            Dim PalletenName As String = ""

            Dim b() As String
            b = Split(befehl, ConnectionSettingsFromSupervisor.CommandTypeSeparator)
            Dim type As String = (b(0)) 'Type of Command : Status Form DLLs 
            Dim command As String = (Split((b(1)), ConnectionSettingsFromSupervisor.CommandEndString)(0))  'Commands of the Status workings with this command
            '3. Test if Supervisor or the PCDMIS_Preset&Measure application is running

            Dim AboveVersion5Running As Boolean = False
            Dim SupervisorProcesses() As Process = Process.GetProcessesByName(Settings.Supervisor.APPName)
            Dim PresetAndMeasureProcesses() As Process = Process.GetProcessesByName(Settings.PresetAndMeasure.APPName)
            ' Uses the same process and version test as the error poll. With the older layout, a
            ' registry flag decides. With PresetAndMeasure alone at version 5 or higher, commands
            ' are always accepted. Any other combination leaves the flag False, and the command is
            ' answered with "OFFLINE".
            Select Case True
                Case SupervisorProcesses.Count > 0 AndAlso PresetAndMeasureProcesses.Count > 0
                    If Val(Split(Settings.PresetAndMeasure.sVersion, ".")(0)) <= 4 Then
                        ' GetSetting returns text, which is converted implicitly to Boolean, so
                        ' the stored "True" or "False" becomes the flag.
                        AboveVersion5Running = GetSetting("Supervisor DE", "AUTOCell", "Activ_SUPERVISOR", CStr(False))
                    End If
                Case SupervisorProcesses.Count = 0 AndAlso PresetAndMeasureProcesses.Count > 0
                    If Val(Split(Settings.PresetAndMeasure.sVersion, ".")(0)) >= 5 Then
                        AboveVersion5Running = True 'PreseAndMeasure works always with the Robot based COmmunication
                    End If
            End Select
            ' Every parsed command is acknowledged before it is handled, which costs the
            ' one-second wait in Send.
            Send("Received")
            Select Case clientForCommunication.Connected
                Case False

                Case True
                    Select Case AboveVersion5Running
                        Case False
                            Send("OFFLINE")
                        Case True
                            ' Command types are compared in lower case. Unknown types are
                            ' acknowledged and then ignored.
                            Select Case type.ToLower
                                ' Writes the requested status into a temporary file with the Win32
                                ' API. It then deletes the real request file and renames the
                                ' temporary file over it, so the reader never sees a half-written
                                ' file. The answer poll is then restarted at 100 ms.
                                Case "cmm status request"
                                    'Write the Status Request into the StatusRequest file
                                    Dim StatusRequestFileFullFilename As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.StatusRequest
                                    ' Same folder and base name as the request file, with the
                                    ' extension ".temp".
                                    Dim temporarystatusRequestFileFullFilename As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & Path.GetFileNameWithoutExtension(StatusRequestFileFullFilename) & ".temp"
                                    IniWrite("Status type",
                                                              "Status",
                                                              command,
                                                              True,
                                                              temporarystatusRequestFileFullFilename, False)
                                    If File.Exists(StatusRequestFileFullFilename) Then Kill(StatusRequestFileFullFilename)
                                    Rename(temporarystatusRequestFileFullFilename, StatusRequestFileFullFilename)
                                    'Wait until writing process has finished
                                    MyStatusRequestTimer.Stop()
                                    MyStatusRequestTimer = New Timers.Timer
                                    With MyStatusRequestTimer
                                        .Interval = 100
                                        .Start()
                                    End With
                                ' Builds the program-start file. Any old start file is deleted
                                ' first, the settings are written into a .temp file, and the temp
                                ' file is renamed at the end. The body is split into key=value
                                ' items. In mode 0, each known key, matched in lower case, is
                                ' copied to the "Run settings" section. Unknown keys are skipped.
                                ' A repeated key keeps its last value.
                                Case "run measurement"
                                    Dim ProgramStartFileFullFilename As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.ProgramStart
                                    Dim TemporaryProgramStartFileFullFilename As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & Path.GetFileNameWithoutExtension(ProgramStartFileFullFilename) & ".temp"
                                    'Delete file
                                    If File.Exists(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.ProgramStart) Then Kill(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.ProgramStart)

                                    Dim T() As String = Split(command, ConnectionSettingsFromSupervisor.StartEndStringCommandsSeparator)
                                    Select Case ConnectionSettingsFromSupervisor.UseCommunicationType
                                        Case 0 'Defined Commands are used for Communication
                                            For a As Integer = 0 To T.Count - 1
                                                ' Split(...)(1) takes only the text between the
                                                ' first and second "=". An item without "=" throws
                                                ' and abandons the whole command. A value that
                                                ' itself contains "=" is cut short.
                                                Select Case Split(T(a), "=")(0).ToLower
                                                    Case "protocol file name"
                                                        IniWrite("Run settings",
                                                                       "Protocol file name",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "offset file name"
                                                        IniWrite("Run settings",
                                                                       "Offset file name",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "measuring program"
                                                        IniWrite("Run settings",
                                                                       "Measuring program",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)

                                                    Case "pallet position"
                                                        IniWrite("Run settings",
                                                                       "Pallet position",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "pallet name"
                                                        ' Remembered so that the pallet-name check after the
                                                        ' loop knows whether the command carried one.
                                                        PalletenName = Split(T(a), "=")(1)
                                                        IniWrite("Run settings",
                                                                       "pallet name",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "pallet id"
                                                        IniWrite("Run settings",
                                                                       "Pallet id",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "previous machine name"
                                                        IniWrite("Run settings",
                                                                       "Previous machine name",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "article name"
                                                        IniWrite("Run settings",
                                                                       "Article name",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "article no"
                                                        IniWrite("Run settings",
                                                                       "Article no",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "version no"
                                                        IniWrite("Run settings",
                                                                       "Version no",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "piece id"
                                                        IniWrite("Run settings",
                                                                       "Piece id",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "postprocessor id"
                                                        IniWrite("Run settings",
                                                                       "Postprocessor id",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "part type"
                                                        IniWrite("Run settings",
                                                                       "Part type",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "aux data file"
                                                        IniWrite("Run settings",
                                                                       "Aux Data File",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "type"
                                                        IniWrite("Run settings",
                                                                       "Type",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "mode"
                                                        IniWrite("Run settings",
                                                                       "Mode",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "additional parameters"
                                                        IniWrite("Run settings",
                                                                       "Additional parameters",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "projekt name"
                                                        IniWrite("Run settings",
                                                                       "Projekt Name",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "order name"
                                                        IniWrite("Run settings",
                                                                       "Order name",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "preset parameter"
                                                        IniWrite("Run settings",
                                                                       "Preset Parameter",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "user"
                                                        IniWrite("Run settings",
                                                                       "User",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "company name"
                                                        IniWrite("Run settings",
                                                                       "Company name",
                                                                       Split(T(a), "=")(1),
                                                                       True,
                                                                       TemporaryProgramStartFileFullFilename, False)
                                                    Case "processing machine"
                                                        IniWrite("Run settings",
                                                                     "Processing machine",
                                                                     Split(T(a), "=")(1),
                                                                     True,
                                                                     TemporaryProgramStartFileFullFilename, False)
                                                    Case "measured mode"
                                                        IniWrite("Run settings",
                                                                     "Measured mode",
                                                                     Split(T(a), "=")(1),
                                                                     True,
                                                                     TemporaryProgramStartFileFullFilename, False)
                                                    Case "defaultprobe"
                                                        IniWrite("Run settings",
                                                                     "DefaultProbe",
                                                                     Split(T(a), "=")(1),
                                                                     True,
                                                                     TemporaryProgramStartFileFullFilename, False)
                                                    Case "defaulttip"
                                                        IniWrite("Run settings",
                                                                     "DefaultTip",
                                                                     Split(T(a), "=")(1),
                                                                     True,
                                                                     TemporaryProgramStartFileFullFilename, False)
                                                    Case Else
                                                End Select
                                            Next
                                            ' INI key names are compared without regard to case,
                                            ' so "Pallet name" written here overwrites the "pallet
                                            ' name" value from the loop. With the override on,
                                            ' StandardCHUCKID always replaces the pallet name from
                                            ' the command.
                                            Select Case ConnectionSettingsFromSupervisor.UseEverytimeCHUCKFromSupervisor
                                                Case True
                                                    IniWrite("Run settings",
                                                                 "Pallet name",
                                                                 ConnectionSettingsFromSupervisor.StandardCHUCKID,
                                                                 True,
                                                                 TemporaryProgramStartFileFullFilename, False)

                                                Case False
                                                    If PalletenName = "" Then
                                                        IniWrite("Run settings",
                                                                 "Pallet name",
                                                                 PalletenName,
                                                                 True,
                                                                 TemporaryProgramStartFileFullFilename, False)
                                                    End If
                                            End Select
                                        ' In mode 1 only the "measuring program" item is used. Its
                                        ' settings file lies in the same folder, with the same
                                        ' base name and StartSettingFileExtention. For example,
                                        ' "C:\Progs\Part1.prg" with ".ini" gives
                                        ' "C:\Progs\Part1.ini". If that file exists, each of its
                                        ' "Settings" values, whose keys use underscores, is copied
                                        ' into the XML-format temp file under "Runsettings" with
                                        ' the spaces removed from the key names. Otherwise only
                                        ' the program path is written. An empty program value
                                        ' writes nothing for this item.
                                        Case 1 'XML Commands are used for Communication
                                            For a As Integer = 0 To T.Count - 1
                                                Select Case Split(T(a), "=")(0).ToLower
                                                    Case "measuring program"
                                                        If Split(T(a), "=")(1) <> String.Empty Then
                                                            Dim SettingFile As String = System.IO.Path.GetDirectoryName(Split(T(a), "=")(1))
                                                            If Microsoft.VisualBasic.Right(SettingFile, 1) <> "\" Then SettingFile = SettingFile & "\"
                                                            SettingFile = SettingFile & System.IO.Path.GetFileNameWithoutExtension(Split(T(a), "=")(1)) & ConnectionSettingsFromSupervisor.StartSettingFileExtention
                                                            Dim SettingValue As String = String.Empty
                                                            If File.Exists(SettingFile) Then
                                                                IniWrite("Runsettings",
                                                                         "Measuringprogram",
                                                                         Split(T(a), "=")(1),
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Protocol_file_name", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "Protocolfilename",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Offset_file_name", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "Offsetfilename",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Pallet_position", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "Palletposition",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Pallet_name", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "Palletname",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                PalletenName = SettingValue
                                                                SettingValue = IniRead("Settings", "Pallet_id", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "Palletid",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Previous_machine_name", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "Previousmachinename",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Article_no", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "Articleno",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Article_name", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "Articlename",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Piece_id", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "Pieceid",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Postprocessor_id", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "Postprocessorid",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Part_type", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "Parttype",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Aux_Data_File", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "AuxDataFile",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                ' The only key given a non-empty default, so a
                                                                ' settings file without "Type" still yields "3".
                                                                SettingValue = IniRead("Settings", "Type", SettingFile, "3") : IniWrite("Runsettings",
                                                                         "Type",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Mode", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "Mode",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Additional_parameters", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "Additionalparameters",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Projekt_Name", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "ProjektName",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Order_name", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "Ordername",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Preset_Parameter", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "PresetParameter",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "User", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "User",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Company_name", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "Companyname",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Measured_mode", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "MeasuredMode",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                SettingValue = IniRead("Settings", "Processing_machine", SettingFile, String.Empty) : IniWrite("Runsettings",
                                                                         "Processingmachine",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                ' Logs which settings-file path was checked and
                                                                ' whether it exists. The branch below logs the same
                                                                ' for a missing file.
                                                                DebugFileInformationsAreReady("Setting file exists <", SettingFile & ">=" & File.Exists(SettingFile))
                                                            Else
                                                                SettingValue = Split(T(a), "=")(1)
                                                                IniWrite("Runsettings",
                                                                         "Measuringprogram",
                                                                         SettingValue,
                                                                         False,
                                                                         TemporaryProgramStartFileFullFilename, True)
                                                                DebugFileInformationsAreReady("Setting file exists <", SettingFile & ">=" & File.Exists(SettingFile))
                                                            End If
                                                        End If
                                                    Case Else
                                                End Select

                                            Next
                                            Select Case ConnectionSettingsFromSupervisor.UseEverytimeCHUCKFromSupervisor
                                                Case True
                                                    IniWrite("Runsettings",
                                                             "Palletname",
                                                             ConnectionSettingsFromSupervisor.StandardCHUCKID,
                                                             False,
                                                             TemporaryProgramStartFileFullFilename, True)
                                                Case False
                                                    If PalletenName = "" Then
                                                        IniWrite("Runsettings",
                                                                     "Palletname",
                                                                     PalletenName,
                                                                     False,
                                                                     TemporaryProgramStartFileFullFilename, True)
                                                    End If
                                            End Select
                                    End Select

                                    ' Puts the finished start file in place with a single rename,
                                    ' then restarts the one-second end poll that waits for the
                                    ' program-end file.
                                    If File.Exists(ProgramStartFileFullFilename) Then Kill(ProgramStartFileFullFilename)
                                    Rename(TemporaryProgramStartFileFullFilename, ProgramStartFileFullFilename)
                                    MyEndTimer.Stop()
                                    MyEndTimer = New Timers.Timer
                                    With MyEndTimer
                                        .Interval = 1000
                                        .Start()
                                    End With

                                ' Writes the action into the action file, again through a temp
                                ' file and a rename. Only the exact, case-sensitive text "Goto
                                ' Home Position" starts the 100 ms poll that sends the status
                                ' answer back. Other actions get no reply beyond "Received".
                                Case "cmm action"
                                    Dim CMMActionFileFullFilename As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.CMMAction
                                    Dim TemporaryCMMActionFileFullFilename As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & Path.GetFileNameWithoutExtension(CMMActionFileFullFilename) & ".temp"
                                    IniWrite("Action type",
                                                              "Action",
                                                              command,
                                                              True,
                                                              TemporaryCMMActionFileFullFilename, False)
                                    If File.Exists(CMMActionFileFullFilename) Then Kill(CMMActionFileFullFilename)
                                    Rename(TemporaryCMMActionFileFullFilename, CMMActionFileFullFilename)
                                    Select Case command = "Goto Home Position"
                                        Case True
                                            MyActionTimer.Stop()
                                            MyActionTimer = New Timers.Timer
                                            With MyActionTimer
                                                .Interval = 100
                                                .Start()
                                            End With
                                        Case False

                                    End Select

                                Case Else
                            End Select
                    End Select
            End Select
            Return True
        Catch ex As Exception
            If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the executable's file version for "Version" and its UTC last-write time as
    ''' culture-formatted text for "Date". Any other Area, or any failure, returns "Couldn't be
    ''' detected".
    ''' </summary>
    Public Function GetApplicationData(ByVal FileFullName As String, ByVal Area As String) As String
        Try
            Select Case Area
                Case "Version"
                    Try
                        Dim FVI As FileVersionInfo = FileVersionInfo.GetVersionInfo(FileFullName)
                        Return FVI.FileVersion
                    Catch ex As Exception
                        Return "Couldn't be detected"
                    End Try
                Case "Date"
                    Try
                        Return My.Computer.FileSystem.GetFileInfo(FileFullName).LastWriteTimeUtc.ToString
                    Catch ex As Exception
                        Return "Couldn't be detected"
                    End Try
            End Select
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
        Return "Couldn't be detected"
    End Function
    ''' <summary>
    ''' Appends one Label=value item to a reply. An empty value returns the reply unchanged. The
    ''' first item is added without a separator, which is detected by the output still being equal
    ''' to the start text. For example, "End of measurement:" plus Termination Type "Normal" gives
    ''' "End of measurement:Termination Type=Normal". A second item adds ";Protocol file=p.pdf" when
    ''' ';' is the item separator.
    ''' </summary>
    Private Function AddDataToOutputString(StartString As String, OutputString As String, NewString As String, StringType As String) As String
        Try
            Select Case NewString
                Case ""
                Case Else
                    Select Case StartString = OutputString
                        Case True
                            Return OutputString & StringType & "=" & NewString
                        Case False
                            Return OutputString & ConnectionSettingsFromSupervisor.StartEndStringCommandsSeparator & StringType & "=" & NewString
                    End Select
            End Select
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try

        Return OutputString
    End Function
    ''' <summary>
    ''' Appends one line to CommDebugFile.temp in the Supervisor all-users "Communication" folder.
    ''' It does so only after UserAccessRights confirms write access, probing with a file named
    ''' after today's OLE date number with a .temp extension. It returns True when the access check
    ''' fails as well. False comes only from an exception in building the path.
    ''' </summary>
    Private Function PrintCommDebugFile(InfoString As String) As Boolean
        Try
            Dim msSharedLogPath As String = PathFolderAlleUserEinstellungen("Supervisor", "", Nothing)
            If Microsoft.VisualBasic.Right(msSharedLogPath, 1) <> "\" Then msSharedLogPath = msSharedLogPath & "\"
            msSharedLogPath = msSharedLogPath & "Communication\"

            '1. Test if user can access the communication path
            Dim DirectoryAcces As New UserAccessRights(msSharedLogPath)
            Dim UserCanReadAndWriteWithoutProblemAccessToProgrammData As Boolean = False
            Try
                UserCanReadAndWriteWithoutProblemAccessToProgrammData = DirectoryAcces.DirectoryPermissionsExist(PathFolderAlleUserEinstellungen("Supervisor", "", Nothing), msSharedLogPath & CStr(Date.Today.ToOADate) & ".temp", "FileWrite", Nothing, 5000)
            Catch ex As Exception
                UserCanReadAndWriteWithoutProblemAccessToProgrammData = False
            End Try
            ' Either product-name branch appends to the same file, after waiting for it to be
            ' free.
            If UserCanReadAndWriteWithoutProblemAccessToProgrammData = True Then
                Dim FileNumber As Integer = FreeFile()
                Try
                    If My.Application.Info.ProductName <> "PCDMIS_Preset & Measure" Then
                        If WaitUntilFileNotInUse(msSharedLogPath & "CommDebugFile.temp") Then File.AppendAllText(msSharedLogPath & "CommDebugFile.temp", InfoString & vbNewLine)
                    Else
                        If WaitUntilFileNotInUse(msSharedLogPath & "CommDebugFile.temp") Then File.AppendAllText(msSharedLogPath & "CommDebugFile.temp", InfoString & vbNewLine)
                    End If
                Catch ex As Exception
                    FileClose(FileNumber)
                End Try
            End If
            Return True
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the state cached by the one-second monitor. It stays False until
    ''' StartMonitoringTCPIPConnectionToJobManager has run and its timer has ticked once.
    ''' </summary>
    Public Function IsSupervisorConnectedToServer() As Boolean
        Try
            Return IsPossibleToConnect
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Stores the address and port and starts a one-second timer that only refreshes
    ''' IsPossibleToConnect. It does not open a connection itself.
    ''' </summary>
    Public Function StartMonitoringTCPIPConnectionToJobManager(TCPAdress As String, TCPPort As String) As Boolean
        Try
            tTCPAdres = TCPAdress
            tTCPPort = TCPPort
            TCPIPStartTimer = New Timers.Timer
            With TCPIPStartTimer
                .Interval = 1000
                .Start()
            End With
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function
    ''' <summary>
    ''' Stops the four polling timers, closes the client and then the streams. Closing makes the
    ''' listener's blocked read fail, and any exception that reaches Listen ends its thread. If no
    ''' connection was ever made, stream is Nothing, so the Close call throws after the timers and
    ''' client are handled and the result is False.
    ''' </summary>
    Public Function StopConnectingAsClient() As Boolean
        Try
            MyEndTimer.Stop()
            MyStatusRequestTimer.Stop()
            MyActionTimer.Stop()
            MyErrorTimer.Stop()
            If IsNothing(clientForCommunication) = False Then clientForCommunication.Close()
            stream.Close()
            streamw.Close()
            streamr.Close()
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function


    Private tTCPAdres As String 'IP-Adresse des Servers
    Private tTCPPort As String 'Portnummer
    Private WithEvents TCPIPStartTimer As Timers.Timer
    ''' <summary>
    ''' Copies TcpClient.Connected into the cached flag each second. Connected reflects the socket
    ''' state at the last I/O operation, so a dropped peer may show as connected until the next send
    ''' or read. A missing client, or any exception, counts as not connected.
    ''' </summary>
    Private Sub TCPIPStartTimer_Tick(sender As Object, e As EventArgs) Handles TCPIPStartTimer.Elapsed
        Try
            Select Case IsNothing(clientForCommunication)
                Case False ' If server is running true, otherwise, try to start application again
                    Try
                        IsPossibleToConnect = clientForCommunication.Connected
                    Catch ex As Exception
                        IsPossibleToConnect = False
                    End Try
                Case True
                    IsPossibleToConnect = False
            End Select
        Catch ex As Exception
            IsPossibleToConnect = False
        End Try
    End Sub


#End Region

#Region "Constructor"

    ''' <summary>
    ''' Started at a 10 ms interval by StartStatusQueryTimer. Ticks may overlap on pool threads, and
    ''' StatusQueriesProcessIsOnGoing keeps later ticks out while a query is being answered.
    ''' </summary>
    Private WithEvents StatusQueryTimer As Timers.Timer
    Private Sub StatusQueryTimer_Tick(sender As Object, e As EventArgs) Handles StatusQueryTimer.Elapsed
        Try
            AutoCellCMMStatusQueries()
        Catch ex As Exception
            IsPossibleToConnect = False
        End Try
    End Sub
    ''' <summary>
    ''' Late-bound settings object. Members such as SupervisorSettings.SchemaViaExchangeFiles.Robot
    ''' are resolved at run time, so a missing member throws inside the caller's Try.
    ''' </summary>
    Public ApplicationSettings As Object
    ''' <summary>
    ''' Word list indexed by position. MyCurFileName compares these words to find the configured
    ''' file names.
    ''' </summary>
    Public Language_Strings_For_AutoCellCommunicationWords As New Generic.List(Of String)
    ''' <summary>
    ''' Re-entry guard for AutoCellCMMStatusQueries. It is set before the 200 ms pause, so ticks
    ''' arriving every 10 ms during the pause do nothing.
    ''' </summary>
    Private StatusQueriesProcessIsOnGoing As Boolean = False
    ''' <summary>
    ''' Answers one status request from the request file at index 0 in the Robot exchange folder. It
    ''' reads the "Status type"/"Status" value and deletes the request so that it is answered once.
    ''' It also deletes any old reply (index 5) in the settings folder, writes the new answer there
    ''' with the Win32 API, and then copies it to the exchange folder. Index 1 names a file whose
    ''' presence means a part program is open. Index 4 names the error file.
    ''' </summary>
    Public Sub AutoCellCMMStatusQueries()
        Try
            ' An empty name means no request file is configured, so the tick does nothing.
            If MyCurFileName(0) <> String.Empty Then
                If File.Exists(ApplicationSettings.SupervisorSettings.SchemaViaExchangeFiles.Robot & MyCurFileName(0)) = True AndAlso StatusQueriesProcessIsOnGoing = False Then

                    StatusQueriesProcessIsOnGoing = True
                    Thread.Sleep(200)
                    Dim ReadBackValue As String = IniRead("Status type",
                                   "Status",
                                   ApplicationSettings.SupervisorSettings.SchemaViaExchangeFiles.Robot & MyCurFileName(0), String.Empty)
                    'Delete Status query variable request Area.ini
                    Try
                        File.Delete(ApplicationSettings.SupervisorSettings.SchemaViaExchangeFiles.Robot & MyCurFileName(0))
                    Catch ex As Exception

                    End Try
                    'Delete Status reply Area.ini
                    If File.Exists(ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5)) = True Then
                        Try
                            File.Delete(ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5))
                        Catch ex As Exception

                        End Try
                    End If


                    ' Starts the shared scratch value empty. Each answer branch fills its Type and
                    ' DescriptionString and writes them as key and value in the "Status type"
                    ' section.
                    StatusPatameter = Nothing
                    StatusPatameter.Type = ReadBackValue
                    ' With the automatic cell activated, each known request is answered from the
                    ' matching CurStatus value. Unknown request texts write nothing, so no reply
                    ' file exists and nothing is copied.
                    Select Case ApplicationSettings.SupervisorSettings.AutomaticCell.Activated
                        Case True
                            Select Case ReadBackValue.ToUpper
                                Case "HAND"
                                    If MyCurFileName(5) <> String.Empty Then
                                        With StatusPatameter
                                            .Type = ReadBackValue
                                            .DescriptionString = ApplicationSettings.SupervisorSettings.CurStatus.CMMHand.Value
                                            IniWrite("Status type", .Type, .DescriptionString, True, ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5), False)

                                            DebugFileInformationsAreReady(.Type, .DescriptionString)
                                        End With
                                    End If
                                Case "AUTO"
                                    If MyCurFileName(5) <> String.Empty Then
                                        With StatusPatameter
                                            .Type = ReadBackValue
                                            .DescriptionString = ApplicationSettings.SupervisorSettings.CurStatus.CMMAuto.Value
                                            IniWrite("Status type", .Type, .DescriptionString, True, ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5), False)
                                            DebugFileInformationsAreReady(.Type, .DescriptionString)
                                        End With
                                    End If
                                Case "MOTORS ON"
                                    If MyCurFileName(5) <> String.Empty Then
                                        With StatusPatameter
                                            .Type = ReadBackValue
                                            .DescriptionString = ApplicationSettings.SupervisorSettings.CurStatus.CMMMotorsOn.Value
                                            IniWrite("Status type", .Type, .DescriptionString, True, ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5), False)
                                            DebugFileInformationsAreReady(.Type, .DescriptionString)
                                        End With
                                    End If
                                Case "IS ON HOME POSITION"
                                    If MyCurFileName(5) <> String.Empty Then
                                        With StatusPatameter
                                            .Type = ReadBackValue
                                            .DescriptionString = ApplicationSettings.SupervisorSettings.CurStatus.IsonHomePosition.Value
                                            IniWrite("Status type", .Type, .DescriptionString, True, ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5), False)
                                            DebugFileInformationsAreReady(.Type, .DescriptionString)
                                        End With
                                    End If
                                Case "IS PART PROGRAM OPEN"
                                    If MyCurFileName(5) <> String.Empty Then
                                        With StatusPatameter
                                            ' A file at index 1 in the Communication folder forces
                                            ' the answer "True". Otherwise the stored
                                            ' IsPartProgramOpen value is used.
                                            Select Case File.Exists(ApplicationSettings.FolderAlleUserSettings & "Communication\" & MyCurFileName(1))
                                                Case False
                                                    .Type = ReadBackValue
                                                    .DescriptionString = ApplicationSettings.SupervisorSettings.CurStatus.IsPartProgramOpen.Value
                                                Case True
                                                    .Type = ReadBackValue
                                                    .DescriptionString = True
                                            End Select
                                            IniWrite("Status type", .Type, .DescriptionString, True, ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5), False)
                                            DebugFileInformationsAreReady(.Type, .DescriptionString)
                                        End With
                                    End If
                                ' May first write separate "Are probes ready" and "Are chucks
                                ' ready" keys, when those checks are monitored. It then writes the
                                ' ready state itself, which is forced to "False" while the index 1
                                ' file exists.
                                Case "IS CMM READY"
                                    If ApplicationSettings.SupervisorSettings.Monitoring.PROBEs.Monitor Then
                                        StatusPatameter = Nothing
                                        With StatusPatameter
                                            .Type = "Are probes ready"
                                            .DescriptionString = ApplicationSettings.SupervisorSettings.CurStatus.Probes.Value
                                            IniWrite("Status type", .Type, .DescriptionString, True, ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5), False)
                                            DebugFileInformationsAreReady(.Type, .DescriptionString)
                                        End With
                                    End If
                                    If ApplicationSettings.SupervisorSettings.Monitoring.CHUCKs.Monitor Then
                                        StatusPatameter = Nothing
                                        With StatusPatameter
                                            .Type = "Are chucks ready"
                                            .DescriptionString = ApplicationSettings.SupervisorSettings.CurStatus.Chucks.Value
                                            IniWrite("Status type", .Type, .DescriptionString, True, ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5), False)
                                            DebugFileInformationsAreReady(.Type, .DescriptionString)
                                        End With
                                    End If

                                    ' Type is set back to the request text here, so the copy step
                                    ' at the end runs even after the probe and chuck entries.
                                    With StatusPatameter
                                        Select Case File.Exists(ApplicationSettings.FolderAlleUserSettings & "Communication\" & MyCurFileName(1))
                                            Case False
                                                .Type = ReadBackValue
                                                .DescriptionString = ApplicationSettings.SupervisorSettings.CurStatus.CMMReady.Value
                                            Case True
                                                .Type = ReadBackValue
                                                .DescriptionString = False
                                        End Select
                                        IniWrite("Status type", .Type, .DescriptionString, True, ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5), False)
                                        DebugFileInformationsAreReady(.Type, .DescriptionString)
                                    End With
                                Case "CMM ERROR STATE"
                                    If MyCurFileName(5) <> String.Empty Then
                                        With StatusPatameter
                                            'CHECK IF CMM Error messagebox is showing on screen or not
                                            .Type = ReadBackValue
                                            ' The Boolean existence result is stored as "True" or
                                            ' "False". In this branch the error file is looked for
                                            ' under RunningFiles\Robot in the settings folder.
                                            .DescriptionString = File.Exists(ApplicationSettings.FolderAlleUserSettings & "RunningFiles\Robot\" & MyCurFileName(4))
                                            IniWrite("Status type", .Type, .DescriptionString, True, ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5), False)
                                            DebugFileInformationsAreReady(.Type, .DescriptionString)
                                        End With
                                    End If
                            End Select
                        ' With the automatic cell off, every state query is answered with the
                        ' single key "Is CMM ready" set to "False". Only the error-state query
                        ' still reports the error file, which in this branch is looked for in the
                        ' Robot exchange folder.
                        Case False 'Robot Communication is disabled
                            Select Case ReadBackValue.ToUpper
                                Case "HAND", "AUTO", "MOTORS ON", "IS ON HOME POSITION", "IS PART PROGRAM OPEN", "IS CMM READY"
                                    StatusPatameter.Type = "Is CMM ready"
                                    StatusPatameter.DescriptionString = False
                                    IniWrite("Status type",
                                         StatusPatameter.Type,
                                         StatusPatameter.DescriptionString,
                                         True,
                                         ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5), False)

                                    DebugFileInformationsAreReady(StatusPatameter.Type, StatusPatameter.DescriptionString)
                                Case "CMM ERROR STATE"
                                    If MyCurFileName(5) <> String.Empty Then
                                        With StatusPatameter
                                            .Type = ReadBackValue
                                            .DescriptionString = File.Exists(ApplicationSettings.SupervisorSettings.SchemaViaExchangeFiles.Robot & MyCurFileName(4))
                                            IniWrite("Status type", .Type, .DescriptionString, True, ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5), False)
                                            DebugFileInformationsAreReady(.Type, .DescriptionString)
                                        End With
                                    End If
                            End Select

                    End Select

                    ' Copies the finished reply to the exchange folder, overwriting any copy
                    ' there, and removes the local file. The copy is skipped when the last entry
                    ' written was a probes or chucks answer.
                    If File.Exists(ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5)) = True Then
                        'Copy the status reply to the exchange folder
                        If StatusPatameter.Type <> "Are probes ready" AndAlso StatusPatameter.Type <> "Are chucks ready" Then
                            Try
                                File.Copy(ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5), ApplicationSettings.SupervisorSettings.SchemaViaExchangeFiles.Robot & MyCurFileName(5), True)
                                If File.Exists(ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5)) = True Then File.Delete(ApplicationSettings.FolderAlleUserSettings & MyCurFileName(5))
                            Catch ex As Exception

                            End Try

                        End If
                    End If

                    ' Releases the guard only after the reply has been handed over, so the next
                    ' request is not read while this one is being answered.
                    StatusQueriesProcessIsOnGoing = False
                End If
            End If
        Catch ex As Exception
            ' A query that failed, e.g. on a busy request file, does not hold up the later ones.
            StatusQueriesProcessIsOnGoing = False
            If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
        End Try
    End Sub
    ''' <summary>
    ''' Finds the file name configured for the word at LangStrIndex. The input parameter table is
    ''' searched first and then the output table, and the first parameter whose ParameterIndex
    ''' points to the same word gives its ParameterValue. For example, if word 5 and the word at
    ''' ParametersOutput(3).ParameterIndex are equal, the result is
    ''' ParametersOutput(3).ParameterValue. Index 2 and any word without a match return "". Because
    ''' words are compared as text, two positions holding the same word match each other.
    ''' </summary>
    Public Function MyCurFileName(ByVal LangStrIndex As Integer) As String
        Try
            If LangStrIndex <> 2 Then '2='Status query'
                With ApplicationSettings.SupervisorSettings
                    For a As Integer = 0 To .SchemaViaExchangeFiles.ParametersCounterInput - 1
                        If Language_Strings_For_AutoCellCommunicationWords(.SchemaViaExchangeFiles.ParametersInput(a).ParameterIndex) = Language_Strings_For_AutoCellCommunicationWords(LangStrIndex) Then Return .SchemaViaExchangeFiles.ParametersInput(a).ParameterValue
                    Next
                    For a As Integer = 0 To .SchemaViaExchangeFiles.ParametersCounterOutput - 1
                        If Language_Strings_For_AutoCellCommunicationWords(.SchemaViaExchangeFiles.ParametersOutput(a).ParameterIndex) = Language_Strings_For_AutoCellCommunicationWords(LangStrIndex) Then Return .SchemaViaExchangeFiles.ParametersOutput(a).ParameterValue
                    Next
                End With
            End If
        Catch ex As Exception
            System.Diagnostics.Debugger.Break()
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Pauses in the debugger when one is attached. It then stores the late-bound settings and word
    ''' list and starts a new 10 ms status-query timer.
    ''' </summary>
    Public Function StartStatusQueryTimer(SettingsForAISettingsArea As Object, AutoCellCommunicationWords As Generic.List(Of String)) As Boolean
        Try
            If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
            ApplicationSettings = SettingsForAISettingsArea
            Language_Strings_For_AutoCellCommunicationWords = AutoCellCommunicationWords

            StatusQueryTimer = New Timers.Timer
            With StatusQueryTimer
                .Interval = 10
                .Start()
            End With
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Under the same lock that DebugFileInformationsAreReady takes, it writes every queued entry
    ''' to the debug log and starts a new empty queue. Status answers are logged as
    ''' Type=Description. Other entries, whose Type already ends with a direction marker, are joined
    ''' without "=", for example "From Job Manager &lt;server&gt; &lt;&lt; " followed by the
    ''' received text. Writers wait for the whole log pass, including any 20-second wait for a busy
    ''' file. The new settings are swapped in after the lock is released, and the ByRef arguments
    ''' are not changed.
    ''' </summary>
    Public Function UpdateAplicationSettings(ByRef SettingsForAISettingsArea As Object, ByRef AutoCellCommunicationWords As Generic.List(Of String)) As Object
        Try
            SyncLock Me
                If StatusPatameters Is Nothing = False Then
                    For Each QueryParameter As StatusQueryParameter In StatusPatameters
                        Select Case QueryParameter.Type.ToUpper
                            Case "HAND", "AUTO", "MOTORS ON", "IS ON HOME POSITION", "IS PART PROGRAM OPEN", "CMM ERROR STATE", "IS CMM READY", "ARE CHUCKS READY", "ARE PROBES READY"
                                PrintCommDebugFile(QueryParameter.Type & "=" & QueryParameter.DescriptionString)
                            Case Else
                                PrintCommDebugFile(QueryParameter.Type & QueryParameter.DescriptionString)
                        End Select
                    Next

                End If
                StatusPatameters = New Generic.List(Of StatusQueryParameter)
            End SyncLock
            ApplicationSettings = SettingsForAISettingsArea
            Language_Strings_For_AutoCellCommunicationWords = AutoCellCommunicationWords
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Pauses in the debugger when one is attached, then stops the status-query timer. A tick that
    ''' is already running still finishes its query.
    ''' </summary>
    Public Function StopStatusQueryTimer() As Boolean
        Try
            If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
            If StatusQueryTimer Is Nothing = False Then
                With StatusQueryTimer
                    .Stop()
                End With
            End If
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function

#End Region


End Class
