' Stand-in for the measuring application that takes the job manager's jobs through exchange files.
' It is a host program and is not rebuilt: bundled as the native program of its name, it records the
' folder of its own program file where TCPIPConnection reads it (the "Startup" setting "Path") and
' runs until it is ended; while it runs, the application counts as running. The files that the
' application writes after a run or an action are not written here.
Module Host

    Sub Main()
        SaveSetting("PCDMIS_Preset & Measure", "Startup", "Path", IO.Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
