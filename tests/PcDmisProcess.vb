''' <summary>
''' Runs the PC-DMIS stand-in's program (the native PCDLRN beside the tests) while it lives, with the
''' dongle's ID in PCDLRN_LOCKID where one is given, so that PC-DMIS counts as running.
''' </summary>
Public Class PcDmisProcess
    Implements IDisposable

    Private ReadOnly Program As Process

    Public Sub New(Optional ByVal LockID As String = Nothing)
        Environment.SetEnvironmentVariable("PCDLRN_LOCKID", LockID)
        Program = Process.Start(New ProcessStartInfo(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PCDLRN")) With {.UseShellExecute = False})
        Assert.True(MeasuringApplicationProcess.WaitFor(Function() Process.GetProcessesByName("PCDLRN").Length > 0))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("PCDLRN_LOCKID", Nothing)
        Program.Kill()
        Program.WaitForExit()
    End Sub

End Class
