Imports Engine.Tests.MeasuringApplicationProcess

''' <summary>
''' TCPIPConnection's exchange files: its INI and XML settings, file locks, application data, and
''' the AutoCell status queries that answer a status request in the measuring application.
''' </summary>
Public Class ExchangeFilesTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder and its own
    ''' TCPIPConnection.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()
    ''' <summary>
    ''' The exchange folder handed to AutoCellSettings as the robot path. Status requests, answers
    ''' and the CMM error file live here.
    ''' </summary>
    Private ReadOnly Robot As String = Folder & "RunningFiles/Robot/"
    Private ReadOnly Connection As New TCPIPConnection

    <Fact>
    Public Sub IniWriteAndIniReadInTheOldTheUtf8AndTheXmlForm()
        Connection.ConnectionSettingsFromSupervisor.FolderAlleUserSettings = Folder
        ' IniPath is the settings folder plus the entry assembly's name and ".ini". Where there is
        ' no entry assembly, the library's own name is used.
        Assert.Equal(Folder & If(Reflection.Assembly.GetEntryAssembly(), GetType(TCPIPConnection).Assembly).GetName().Name & ".ini", Connection.IniPath())
        ' With True as the fourth argument the setting is written in the old plain form, a section
        ' line and a key line, each ending in CRLF.
        Connection.IniWrite("Robot", "Mode", "1", True)
        Assert.Equal("[Robot]" & vbCrLf & "Mode=1" & vbCrLf, IO.File.ReadAllText(Connection.IniPath()))
        Assert.Equal("1", Connection.IniRead("Robot", "Mode"))
        ' A missing key gives back Default_Renamed.
        Assert.Equal("none", Connection.IniRead("Robot", "Port", Default_Renamed:="none"))

        ' False with an explicit file writes UTF-8 with the byte-order mark EF BB BF (239, 187,
        ' 191), so "ü" reads back unchanged.
        Connection.IniWrite("Robot", "Program", "Prüfung 1", False, Folder & "Utf8.ini")
        Assert.Equal({239, 187, 191}, IO.File.ReadAllBytes(Folder & "Utf8.ini").Take(3).Select(Function(b) CInt(b)))
        Assert.Equal("Prüfung 1", Connection.IniRead("Robot", "Program", Folder & "Utf8.ini"))

        ' The sixth argument True writes XML: the section becomes an element holding the key
        ' element, and "&" is escaped. IniRead on the same path gives the plain text back.
        Connection.IniWrite("Robot", "Program", "A&B", False, Folder & "Xml.ini", True)
        Assert.Equal("A&B", XDocument.Load(Folder & "Xml.ini").Root.Element("Robot").Element("Program").Value)
        Assert.Equal("A&B", Connection.IniRead("Robot", "Program", Folder & "Xml.ini"))
    End Sub

    <Fact>
    Public Sub WaitUntilFileNotInUseWaitsForALockedFileAndGivesUpAfter20Seconds()
        ' A file that does not exist counts as not in use, so the call gives True at once.
        Assert.True(Connection.WaitUntilFileNotInUse(Folder & "Missing.ini"))
        IO.File.WriteAllText(Folder & "a.ini", "")
        Dim Lock As New IO.FileStream(Folder & "a.ini", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
        Using Shown As New Boxes
            ' While the FileShare.None lock is held, the wait gives up with False and shows
            ' exactly one "File busy" box.
            Assert.False(Connection.WaitUntilFileNotInUse(Folder & "a.ini"))
            Assert.StartsWith("File busy|The file do you try to open or delete is busy.", Shown.Shown.Single())
        End Using
        ' The lock is released after 2.5 s on another thread. The wait must then end between 2.5 s
        ' and 19 s, which shows it returns soon after the release instead of running to its limit.
        Dim Release = Threading.Tasks.Task.Run(Sub()
                                                    Threading.Thread.Sleep(2500)
                                                    Lock.Dispose()
                                                End Sub)
        Dim Timer As Stopwatch = Stopwatch.StartNew()
        Assert.True(Connection.WaitUntilFileNotInUse(Folder & "a.ini"))
        Assert.InRange(Timer.Elapsed.TotalSeconds, 2.5, 19)
    End Sub

    <Fact>
    Public Sub GetApplicationDataGivesTheVersionAndDateOfAFile()
        Dim Program As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Name & ".exe")
        Assert.Equal("10.0.0.0", Connection.GetApplicationData(Program, "Version"))
        Assert.Equal(IO.File.GetLastWriteTimeUtc(Program).ToString(), Connection.GetApplicationData(Program, "Date"))
        Assert.Equal("Couldn't be detected", Connection.GetApplicationData(Folder & "Missing.exe", "Version"))
        ' For a missing file the version is a fixed text and the date is 1601-01-01, the value
        ' File.GetLastWriteTimeUtc gives for a file that is not there.
        Assert.Equal(New Date(1601, 1, 1).ToString(), Connection.GetApplicationData(Folder & "Missing.exe", "Date"))
    End Sub

    <Fact>
    Public Sub DebugFileInformationsAreReadyKeepsTheCulture()
        ' The culture is set to de-DE to show the call does not change it. Finally sets the
        ' invariant culture rather than the one before.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(Connection.DebugFileInformationsAreReady("From Job Manager <server> << ", "CMM Status Request;HAND<<:"))
            Assert.Equal("de-DE", Globalization.CultureInfo.CurrentCulture.Name)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        End Try
    End Sub

    <Fact>
    Public Sub MyCurFileNameGivesTheFileOfAWord()
        ' UpdateAplicationSettings takes the input and output parameters. MyCurFileName then gives
        ' the file of a word's index, and "" for index 2 or 3, which no parameter has.
        Assert.True(Connection.UpdateAplicationSettings(New AutoCellSettings(Folder, Robot), AutoCellSettings.Words))
        Assert.Equal("StatusRequest.ini", Connection.MyCurFileName(0))
        Assert.Equal("StatusAnswer.ini", Connection.MyCurFileName(5))
        Assert.Equal("", Connection.MyCurFileName(2))
        Assert.Equal("", Connection.MyCurFileName(3))
    End Sub

    ''' <summary>Writes a status request as the job manager's client does, and gives the answer.</summary>
    Private Function Answer(ByVal Status As String) As String
        ' The answer is awaited for up to 3 s, and Nothing comes back when none appears. The 200
        ' ms pause lets the writer finish before the read. Deleting the answer makes the next call
        ' wait for a new one. The request must have been consumed, and no answer may be left in
        ' the settings folder itself.
        IO.File.WriteAllText(Robot & "StatusRequest.ini", "[Status type]" & vbCrLf & "Status=" & Status & vbCrLf)
        If Not WaitFor(Function() IO.File.Exists(Robot & "StatusAnswer.ini"), 3) Then Return Nothing
        Threading.Thread.Sleep(200)
        Answer = IO.File.ReadAllText(Robot & "StatusAnswer.ini")
        IO.File.Delete(Robot & "StatusAnswer.ini")
        Assert.False(IO.File.Exists(Robot & "StatusRequest.ini"))
        Assert.False(IO.File.Exists(Folder & "StatusAnswer.ini"))
    End Function

    <Fact>
    Public Sub StatusQueriesAreAnsweredFromTheCurrentStatus()
        ' Both folders must exist before the timer starts: requests and the CMM error file sit in
        ' Robot, and the open part program file sits in Communication.
        IO.Directory.CreateDirectory(Robot)
        IO.Directory.CreateDirectory(Folder & "Communication")
        Dim Settings As New AutoCellSettings(Folder, Robot)
        Settings.SupervisorSettings.CurStatus.CMMHand.Value = True
        Settings.SupervisorSettings.CurStatus.CMMReady.Value = True
        Settings.SupervisorSettings.Monitoring.PROBEs.Monitor = True
        Assert.True(Connection.StartStatusQueryTimer(Settings, AutoCellSettings.Words))
        Try
            ' Each answer is a "[Status type]" section keyed by the asked status.
            Assert.Equal("[Status type]" & vbCrLf & "HAND=True" & vbCrLf, Answer("HAND"))
            Assert.Equal("[Status type]" & vbCrLf & "AUTO=False" & vbCrLf, Answer("AUTO"))
            ' Probes are monitored, so "Is CMM ready" also reports "Are probes ready", which is
            ' False here.
            Assert.Equal("[Status type]" & vbCrLf & "Are probes ready=False" & vbCrLf & "Is CMM ready=True" & vbCrLf, Answer("Is CMM ready"))
            ' Once PartProgramOpen.txt exists, "Is CMM ready" turns False although
            ' CurStatus.CMMReady stays True, and "Is part program open" turns True.
            IO.File.WriteAllText(Folder & "Communication/PartProgramOpen.txt", "")
            Assert.Equal("[Status type]" & vbCrLf & "Are probes ready=False" & vbCrLf & "Is CMM ready=False" & vbCrLf, Answer("Is CMM ready"))
            Assert.Equal("[Status type]" & vbCrLf & "Is part program open=True" & vbCrLf, Answer("Is part program open"))
            IO.File.WriteAllText(Robot & "CMMError.ini", "")
            Assert.Equal("[Status type]" & vbCrLf & "CMM error state=True" & vbCrLf, Answer("CMM error state"))

            ' After the automatic cell is deactivated, reapplying the settings shows a box. A HAND
            ' request is then answered only with "Is CMM ready=False".
            Settings.SupervisorSettings.AutomaticCell.Activated = False
            Using New Boxes
                Assert.True(Connection.UpdateAplicationSettings(Settings, AutoCellSettings.Words))
            End Using
            Assert.Equal("[Status type]" & vbCrLf & "Is CMM ready=False" & vbCrLf, Answer("HAND"))
        Finally
            ' The timer is stopped in Finally so it cannot keep answering into other tests. After
            ' the stop, a request gets no answer within 3 s.
            Assert.True(Connection.StopStatusQueryTimer())
        End Try
        Threading.Thread.Sleep(100)
        Assert.Null(Answer("HAND"))
    End Sub

End Class
