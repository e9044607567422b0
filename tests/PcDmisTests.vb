''' <summary>
''' Checks the PCDMIS wrapper against the PCDLRN process, with a fresh folder for each test
''' instance. ListOfProbes, GetDongleID and the version queries give Nothing or False while no
''' PCDLRN process runs and a real answer once one does, so the order inside each test matters:
''' calls before the Using block see no process, calls inside it see one. PCDMISIsRunning returns
''' Nothing when it may not start the application, starts a visible one when asked, and attaches to
''' a running one without showing it. ListOfProbes turns each .prb file into a probe with its tip
''' lines, skipping a file holding only an empty line. GetFeatureValues reads the nominal and actual
''' point and vector from a FEATURE line, here command 2 of the part program. GetDongleID shows one
''' box per call without the process, with default text or the text given.
''' </summary>
Public Class PcDmisTests

    Private ReadOnly Folder As String = NewFolder()
    Private ReadOnly PcDmis As New PCDMIS

    <Fact>
    Public Sub PCDMISIsRunningAttachesStartsOrGivesNothing()
        Assert.Null(PcDmis.PCDMISIsRunning(Folder, False, True))
        Dim Started As PCDLRN.Application = PcDmis.PCDMISIsRunning(Folder, True, True)
        Assert.True(Started.Visible)
        Using New PcDmisProcess
            Dim Attached As PCDLRN.Application = PcDmis.PCDMISIsRunning(Folder, False, False)
            Assert.NotNull(Attached)
            Assert.False(Attached.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ListOfProbesGivesEachProbeWithTipsWhilePcDmisRuns()
        IO.File.WriteAllLines(Folder & "PROBE_A.prb", {"T1A0B0", "T1A90B0"})
        IO.File.WriteAllLines(Folder & "PROBE_B.prb", {""})
        IO.File.WriteAllLines(Folder & "PROBE_C.prb", {"T1A90B90"})
        Assert.Null(PcDmis.ListOfProbes(Folder))
        Using New PcDmisProcess
            Dim Probes = PcDmis.ListOfProbes(Folder)
            Assert.Equal({"PROBE_A: T1A0B0 T1A90B0", "PROBE_C: T1A90B90"}, Probes.Select(Function(p) p.ID & ": " & String.Join(" ", p.Winkelposition)))
        End Using
    End Sub

    <Fact>
    Public Sub GetFeatureValuesGivesTheNominalAndActualPointAndVector()
        IO.File.WriteAllLines(Folder & "Part.prg", {"LOADPROBE,PROBE_A", "FEATURE,PNT1,1,2,3,0,0,1,1.1,2.2,3.3,0,0.6,0.8"})
        Dim App As PCDLRN.Application = PcDmis.PCDMISIsRunning(Folder, True, False)
        Dim Part As PCDLRN.PartProgram = App.PartPrograms.Add(Folder.Replace("/", "\") & "Part.prg", PCDLRN.UNITTYPE.MM, "OFFLINE", "PRESET")
        Dim Values = PcDmis.GetFeatureValues(Folder, Part.Commands.Item(2))
        Assert.Equal("PNT1", Values.ID)
        Assert.Equal({1.0, 2.0, 3.0, 0.0, 0.0, 1.0}, {Values.TX, Values.TY, Values.TZ, Values.TI, Values.TJ, Values.TK})
        Assert.Equal({1.1, 2.2, 3.3, 0.0, 0.6, 0.8}, {Values.X, Values.Y, Values.Z, Values.I, Values.J, Values.K})
    End Sub

    <Fact>
    Public Sub GetDongleIDGivesTheHexIDOrZeroOrTellsThatPcDmisMustRun()
        Using Shown As New Boxes
            Assert.Equal("False", PcDmis.GetDongleID(Folder))
            Assert.Equal("False", PcDmis.GetDongleID(Folder, "Start it"))
            Assert.Equal({"!!! ATTENTION !!!|PC-DMIS must be started.", "Engine|Start it"}, Shown.Shown)
        End Using
        Using New PcDmisProcess("11259375")
            Assert.Equal("ABCDEF", PcDmis.GetDongleID(Folder))
        End Using
        Using New PcDmisProcess
            Assert.Equal("0", PcDmis.GetDongleID(Folder))
        End Using
    End Sub

    <Fact>
    Public Sub GetPCDVersionAndGetPCDProcessGiveTheRunningVersion()
        Assert.Null(PcDmis.GetPCDVersion(Folder))
        Using New PcDmisProcess
            Assert.Equal("5", PcDmis.GetPCDVersion(Folder, "Major"))
            Assert.Equal("1", PcDmis.GetPCDProcess(Folder, "Minor"))
            Assert.Equal("5.1", PcDmis.GetPCDVersion(Folder))
        End Using
    End Sub

End Class
