Imports Engine.Tests.MeasuringApplicationProcess

''' <summary>
''' The job manager's client, run against the job manager's stand-in on 127.0.0.1, with the
''' measuring application's stand-in running where the jobs need it. The files that application
''' writes after a run or an action are written here, as it would.
''' </summary>
Public Class TcpIpConnectionTests
    Implements IDisposable

    ''' <summary>
    ''' Robot is the subfolder in which the client writes the files for the measuring application
    ''' and reads the ones written back.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()
    Private ReadOnly Robot As String = Folder & "RunningFiles/Robot/"
    ''' <summary>
    ''' Each test instance starts its own job manager process on a free port, and Dispose stops it
    ''' after the client.
    ''' </summary>
    Private ReadOnly Manager As New JobManagerProcess
    Private ReadOnly Client As New TCPIPConnection

    ''' <summary>
    ''' The separators follow the commands sent below: ";" ends the command type, "&gt;&gt;" splits
    ''' the key=value pairs and "&lt;&lt;:" ends a command, so Run
    ''' Measurement;A=1&gt;&gt;B=2&lt;&lt;: carries two pairs. The Robot folder is created before
    ''' the client gets the settings.
    ''' </summary>
    Private Function Properties(Optional ByVal Port As String = Nothing, Optional ByVal CommunicationType As Integer = 0) As TCPIPConnection.ConnectionProperties
        IO.Directory.CreateDirectory(Robot)
        Return New TCPIPConnection.ConnectionProperties With {
            .StartEndStringCommandsSeparator = ">>", .CommandTypeSeparator = ";", .CommandEndString = "<<:",
            .FolderAlleUserSettings = Folder, .TCPAdress = "127.0.0.1", .TCPPort = If(Port, Manager.Port),
            .UseCommunicationType = CommunicationType, .StartSettingFileExtention = ".set",
            .Files = New TCPIPConnection.Filenames With {.StatusRequest = "StatusRequest.ini", .ProgramStart = "ProgramStart.ini",
                .CMMAction = "CMMAction.ini", .CMMError = "CMMError.ini", .ProgramEnd = "ProgramEnd.ini", .StatusAnswer = "StatusAnswer.ini"}}
    End Function

    ''' <summary>
    ''' On connecting, the client first sends ONLINE, and each test reads that line off before
    ''' looking at any later one.
    ''' </summary>
    Private Sub Connect(Optional ByVal CommunicationType As Integer = 0)
        Assert.True(Client.TCPIPDataExchaneConnected(Properties(CommunicationType:=CommunicationType)))
        Assert.Equal("ONLINE", Manager.NextLine())
    End Sub

    ''' <summary>
    ''' Waits up to 15 seconds for the file, then gives its writer 200 ms more before reading it.
    ''' </summary>
    Private Function FileText(ByVal File As String) As String
        Assert.True(WaitFor(Function() IO.File.Exists(File)), File)
        Threading.Thread.Sleep(200)
        Return IO.File.ReadAllText(File)
    End Function

    <Fact>
    Public Sub ConnectsSaysOnlineIsMonitoredAndStops()
        Connect()
        ' The monitoring connection is reported as connected, and StopConnectingAsClient drops it
        ' again.
        Assert.True(Client.StartMonitoringTCPIPConnectionToJobManager("127.0.0.1", Manager.Port))
        Assert.True(WaitFor(Function() Client.IsSupervisorConnectedToServer()))
        Assert.True(Client.StopConnectingAsClient())
        Assert.True(WaitFor(Function() Not Client.IsSupervisorConnectedToServer()))
        ' Connecting to a second manager brings the monitor back, and disposing that manager kills
        ' it, after which the monitor reports no connection.
        Using Other As New JobManagerProcess
            Assert.True(Client.TCPIPDataExchaneConnected(Properties(Other.Port)))
            Assert.Equal("ONLINE", Other.NextLine())
            Assert.True(WaitFor(Function() Client.IsSupervisorConnectedToServer()))
        End Using
        Assert.True(WaitFor(Function() Not Client.IsSupervisorConnectedToServer()))
        ' FreePort has just released its port, so nothing listens there and the connection fails
        ' with False.
        Assert.False(New TCPIPConnection().TCPIPDataExchaneConnected(Properties(JobManagerProcess.FreePort())))
    End Sub

    <Fact>
    Public Sub RunMeasurementWritesTheStartFileAndSendsTheEndOfTheMeasurement()
        Using New MeasuringApplicationProcess
            Connect()
            Manager.Send("Run Measurement;Measuring program=C:\Parts\A.prg>>Pallet name=P1>>Unknown=1>>Protocol file name=A.pdf<<:")
            ' Every well-formed command is first acknowledged with Received.
            Assert.Equal("Received", Manager.NextLine())
            ' Known keys are copied under [Run settings] in the order sent; Pallet name is written
            ' as pallet name and the pair Unknown=1 is dropped.
            Assert.Equal("[Run settings]" & vbCrLf & "Measuring program=C:\Parts\A.prg" & vbCrLf & "pallet name=P1" & vbCrLf & "Protocol file name=A.pdf" & vbCrLf, FileText(Robot & "ProgramStart.ini"))
            IO.File.WriteAllText(Robot & "ProgramEnd.ini", "[Run information]" & vbCrLf & "Termination Type=Normal" & vbCrLf & "[Protocol]" & vbCrLf & "file=C:\Parts\A.pdf" & vbCrLf & "[Q-DAS files]" & vbCrLf & "file2=A.dfq" & vbCrLf)
            ' The client turns the end file into one command; a key from a later section is
            ' prefixed with its section name, so file under [Protocol] becomes Protocol file.
            Assert.Equal("End of measurement;Termination Type=Normal>>Protocol file=C:\Parts\A.pdf>>Q-DAS file2=A.dfq<<:", Manager.NextLine())
            ' After sending, the client deletes the end file so the same end is not reported
            ' twice.
            Assert.True(WaitFor(Function() Not IO.File.Exists(Robot & "ProgramEnd.ini")))
        End Using
    End Sub

    <Fact>
    Public Sub RunMeasurementInXmlTakesTheMeasuringProgramsSettingFile()
        Using New MeasuringApplicationProcess
            ' Communication type 1 makes the client write the start file as XML instead of INI
            ' text.
            Connect(CommunicationType:=1)
            ' The setting file sits beside the first named program and has the .set extension from
            ' the properties.
            IO.File.WriteAllText(Folder & "A.set", "[Settings]" & vbCrLf & "Protocol_file_name=A.pdf" & vbCrLf & "Pallet_name=P2" & vbCrLf)
            Manager.Send("Run Measurement;Measuring program=" & Folder & "A.prg>>Measuring program=" & Folder & "Missing.prg<<:")
            Assert.Equal("Received", Manager.NextLine())
            Dim Start = XDocument.Parse(FileText(Robot & "ProgramStart.ini")).Root.Element("Runsettings")
            ' Of the two Measuring program pairs the later one fills the element, while protocol
            ' and pallet still come from A.set; the XML names are the keys without spaces and
            ' underscores, so Protocol_file_name becomes Protocolfilename.
            Assert.Equal(Folder & "Missing.prg", Start.Element("Measuringprogram").Value)
            Assert.Equal("A.pdf", Start.Element("Protocolfilename").Value)
            Assert.Equal("P2", Start.Element("Palletname").Value)
            ' Type and Ordername appear in the file although neither was sent.
            Assert.Equal("3", Start.Element("Type").Value)
            Assert.Equal("", Start.Element("Ordername").Value)
        End Using
    End Sub

    <Fact>
    Public Sub StatusRequestAndHomePositionActionAreAnsweredWithTheStatus()
        Using New MeasuringApplicationProcess
            Connect()
            Manager.Send("CMM Status Request;HAND<<:")
            Assert.Equal("Received", Manager.NextLine())
            ' The status asked for in the body becomes Status= under [Status type].
            Assert.Equal("[Status type]" & vbCrLf & "Status=HAND" & vbCrLf, FileText(Robot & "StatusRequest.ini"))
            IO.File.WriteAllText(Robot & "StatusAnswer.ini", "[Status type]" & vbCrLf & "HAND=True" & vbCrLf & "AUTO=False" & vbCrLf)
            ' The pairs of the answer file are sent back in file order, and the file is then
            ' deleted.
            Assert.Equal("CMM Status;HAND=True>>AUTO=False<<:", Manager.NextLine())
            Assert.True(WaitFor(Function() Not IO.File.Exists(Robot & "StatusAnswer.ini")))

            Manager.Send("CMM Action;Goto Home Position<<:")
            Assert.Equal("Received", Manager.NextLine())
            Assert.Equal("[Action type]" & vbCrLf & "Action=Goto Home Position" & vbCrLf, FileText(Robot & "CMMAction.ini"))
            IO.File.WriteAllText(Robot & "StatusAnswer.ini", "[Status type]" & vbCrLf)
            ' An answer file with only its section header gives a status command with an empty
            ' body.
            Assert.Equal("CMM Status;<<:", Manager.NextLine())

            Assert.True(Client.StopConnectingAsClient())
            ' The old request file is removed so that the wait below can only see the one written
            ' for the new manager.
            IO.File.Delete(Robot & "StatusRequest.ini")
            Using Other As New JobManagerProcess
                Dim EndSettings = Properties(Other.Port)
                ' With a different end string, #END closes a command in place of <<:.
                EndSettings.CommandEndString = "#END"
                Assert.True(Client.TCPIPDataExchaneConnected(EndSettings))
                Assert.Equal("ONLINE", Other.NextLine())
                Other.Send("CMM Status Request;HAND#END")
                Assert.Equal("Received", Other.NextLine())
                Assert.Equal("[Status type]" & vbCrLf & "Status=HAND" & vbCrLf, FileText(Robot & "StatusRequest.ini"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AStatusRequestIsAnsweredByTheAutoCellStatusQueriesOfTheMeasuringApplication()
        Using New MeasuringApplicationProcess
            Connect()
            Dim Settings As New AutoCellSettings(Folder, Robot)
            ' CMMHand is set true in the settings so the status query timer has a value to answer
            ' HAND with.
            Settings.SupervisorSettings.CurStatus.CMMHand.Value = True
            Dim AutoCell As New TCPIPConnection
            Assert.True(AutoCell.StartStatusQueryTimer(Settings, AutoCellSettings.Words))
            Manager.Send("CMM Status Request;HAND<<:")
            Assert.Equal("Received", Manager.NextLine())
            ' The request is answered from the AutoCellSettings values, here HAND=True.
            Assert.Equal("CMM Status;HAND=True<<:", Manager.NextLine())
            Using Shown As New Boxes
                ' Holding the request file open with no sharing makes the timer's next query fail,
                ' and the test waits up to 40 seconds for the one box it shows.
                Using Busy As New IO.FileStream(Robot & "StatusRequest.ini", IO.FileMode.CreateNew, IO.FileAccess.ReadWrite, IO.FileShare.None)
                    Assert.True(WaitFor(Function() Shown.Shown.Count = 1, 40))
                End Using
            End Using
            ' Once the file is released, requests are answered as before.
            Manager.Send("CMM Status Request;HAND<<:")
            Assert.Equal("Received", Manager.NextLine())
            Assert.Equal("CMM Status;HAND=True<<:", Manager.NextLine())
            AutoCell.StopStatusQueryTimer()
        End Using
    End Sub

    <Fact>
    Public Sub OtherCommandsAreOnlyReceivedAndAnUnfinishedOneIsAWrongFormat()
        Using New MeasuringApplicationProcess
            Connect()
            ' An unknown command type is acknowledged with Received and nothing else follows.
            Manager.Send("Hello;World<<:")
            Assert.Equal("Received", Manager.NextLine())
            ' Without the end string the client answers with the raw text in an error line and
            ' writes no request file.
            Manager.Send("CMM Status Request;HAND")
            Assert.Equal("wrong data format received (CMM Status Request;HAND)", Manager.NextLine())
            Assert.False(IO.File.Exists(Robot & "StatusRequest.ini"))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTheMeasuringApplicationACommandIsAnsweredOffline()
        Connect()
        Manager.Send("CMM Status Request;HAND<<:")
        Assert.Equal("Received", Manager.NextLine())
        ' Without the measuring application running, a command is acknowledged and then answered
        ' OFFLINE, with no file written.
        Assert.Equal("OFFLINE", Manager.NextLine())
        Assert.False(IO.File.Exists(Robot & "StatusRequest.ini"))
    End Sub

    <Fact>
    Public Sub AnErrorFileIsSentOnceWhileItIsThere()
        Using New MeasuringApplicationProcess
            Connect()
            IO.File.WriteAllText(Robot & "CMMError.ini", "[CMM Error]" & vbCrLf & "Message=Probe crash" & vbCrLf & "Code=7" & vbCrLf)
            Assert.Equal("CMM Error;Message=Probe crash>>Code=7<<:", Manager.NextLine())
            ' While the error file stays in place, it is not sent again within 4 seconds.
            Assert.Null(Manager.NextLine(4))
            IO.File.Delete(Robot & "CMMError.ini")
            ' After the file is deleted, the pause lets the client notice it is gone before a new
            ' one appears.
            Threading.Thread.Sleep(2000)
            IO.File.WriteAllText(Robot & "CMMError.ini", "[CMM Error]" & vbCrLf)
            ' A new error file is sent again, and one holding only its section header gives an
            ' empty body.
            Assert.Equal("CMM Error;<<:", Manager.NextLine())
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The client is stopped before the manager is killed.
        Client.StopConnectingAsClient()
        Manager.Dispose()
    End Sub

End Class
