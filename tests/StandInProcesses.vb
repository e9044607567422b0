''' <summary>
''' Runs the job manager's stand-in (stubs/JobManager) on 127.0.0.1 at a free port while it lives:
''' Send gives it a command line for its client, NextLine waits for the next line the client sent.
''' </summary>
Public Class JobManagerProcess
    Implements IDisposable

    Public ReadOnly Port As String = FreePort()
    Private ReadOnly Program As Process
    Private ReadOnly Lines As New Concurrent.BlockingCollection(Of String)

    Public Sub New()
        Program = Process.Start(New ProcessStartInfo(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "JobManager.exe"), Port) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        AddHandler Program.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then Lines.Add(e.Data)
        Program.BeginOutputReadLine()
        Assert.Equal("Listening on 127.0.0.1:" & Port, NextLine())
    End Sub

    Public Shared Function FreePort() As String
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CStr(CType(Listener.LocalEndpoint, Net.IPEndPoint).Port)
        Listener.Stop()
    End Function

    Public Sub Send(ByVal Line As String)
        Program.StandardInput.WriteLine(Line)
        Program.StandardInput.Flush()
    End Sub

    ''' <summary>The next line from the client, or Nothing when none comes within the seconds.</summary>
    Public Function NextLine(Optional ByVal Seconds As Integer = 15) As String
        Dim Line As String = Nothing
        Lines.TryTake(Line, Seconds * 1000)
        Return Line
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Program.HasExited Then Program.Kill()
        Program.WaitForExit()
    End Sub

End Class

''' <summary>
''' Runs the measuring application's stand-in (the native program of that name beside the tests)
''' from another folder while it lives, once it has recorded its own folder, so that the application
''' counts as running.
''' </summary>
Public Class MeasuringApplicationProcess
    Implements IDisposable

    Public Const Name As String = "PCDMIS_Preset & Measure"
    Private ReadOnly Program As Process

    Public Sub New()
        Program = Process.Start(New ProcessStartInfo(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Name)) With {.UseShellExecute = False, .WorkingDirectory = IO.Path.GetTempPath()})
        Assert.True(WaitFor(Function() Process.GetProcessesByName(Name).Length > 0 AndAlso GetSetting(Name, "Startup", "Path").TrimEnd("/"c) = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)))
    End Sub

    ''' <summary>Waits until the condition holds, at most the seconds; tells whether it holds.</summary>
    Public Shared Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 15) As Boolean
        Dim Timer As Stopwatch = Stopwatch.StartNew()
        Do Until Condition()
            If Timer.Elapsed.TotalSeconds > Seconds Then Return False
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Program.Kill()
        Program.WaitForExit()
    End Sub

End Class
