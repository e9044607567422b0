''' <summary>
''' The PC-DMIS objects that the class PCDMIS works on.
''' </summary>
Module PCD

    Public App As PCDLRN.Application
    Public Parts As PCDLRN.PartPrograms
    Public Part As PCDLRN.PartProgram
    Public Probes As PCDLRN.Probes
    Public Probe As PCDLRN.Probe
    Public Tips As PCDLRN.Tips
    Public Tip As PCDLRN.Tip
    Public Cmds As PCDLRN.Commands
    Public Cmd As PCDLRN.Command

End Module
