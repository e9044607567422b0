' A calling program of Engine: a setting written and read back, an angle, and the probes of the
' running PC-DMIS (here its stand-in, started by the README's command).
Imports System.IO

Module Program

    Sub Main()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "EngineExample") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(Folder)

        Dim Settings As New Engine.Files
        Settings.Write_INI_Setting_Into_FormatedFile(Folder, Folder & "Example.ini", "Machine", "Name", "CMM 1")
        Console.WriteLine("[Machine] Name = " & Settings.Read_INI_Setting_UTF8File(Folder, Folder & "Example.ini", "Machine", "Name"))

        Console.WriteLine("Angle of (0.5, 0, -0.866) around X: " & New Engine.Mat().GetDeg360Angle(Folder, "X", 0.5, 0, -0.866))

        File.WriteAllLines(Folder & "PROBE_A.prb", {"T1A0B0", "T1A90B0"})
        File.WriteAllLines(Folder & "PROBE_B.prb", {"T1A90B90"})
        Dim Probes = New Engine.PCDMIS().ListOfProbes(Folder)
        If Probes Is Nothing Then
            Console.WriteLine("PC-DMIS is not running.")
        Else
            For Each Probe In Probes
                Console.WriteLine("Probe " & Probe.ID & ": " & String.Join(", ", Probe.Winkelposition))
            Next
        End If
    End Sub

End Module
