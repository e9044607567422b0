''' <summary>
''' Wraps the PCDLRN automation library of PC-DMIS to read probe point data from a feature command,
''' query version and dongle information through Engine, attach to or start the application, and
''' list the probes of a part program. PCDMISIsRunning stores the application object in PCD.App, and
''' ListOfProbes calls it and then works through the shared PCD fields (App, Parts, Part, Probes,
''' Cmds, Tips). Each public method catches its own exceptions, and most of them log the stack trace
''' with DebugdateiSchreibenUndSchliessen into FolderAlleUserSettings. After a failure, callers get
''' Nothing or a default value rather than an exception.
''' </summary>
Public Class PCDMIS
#Region "LOCKS"
    Dim Feature As FeatureValues
    Dim curPortLock As PCDLRN.PortLock
#End Region

    Public Probes As List(Of Probe)

#Region "Structures"
    ''' <summary>
    ''' X/Y/Z and I/J/K hold the actual probe point and vector. The T-prefixed fields hold the
    ''' nominal point and vector of the same feature.
    ''' </summary>
    Public Structure FeatureValues
        Dim ID As String
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
        Dim I As Double
        Dim J As Double
        Dim K As Double
        Dim TX As Double
        Dim TY As Double
        Dim TZ As Double
        Dim TI As Double
        Dim TJ As Double
        Dim TK As Double
    End Structure

    Public Structure Probe
        Dim ID As String
        ''' <summary>
        ''' Holds the tip IDs of one probe, in the order that the Tips collection reports them.
        ''' </summary>
        Dim Winkelposition As List(Of String)
    End Structure

#End Region


    ''' <summary>
    ''' Cmmd must expose a FeatureCommand. The nominal and actual probe point and the nominal and
    ''' actual probe vector are read into one FeatureValues.
    ''' </summary>
    Public Function GetFeatureValues(ByVal FolderAlleUserSettings As String, ByRef Cmmd As PCDLRN.Command) As FeatureValues
        Try
            Dim Values As FeatureValues = New FeatureValues
            Dim FeatureCommand As PCDLRN.FeatCmd = Cmmd.FeatureCommand
            Values.ID = Cmmd.ID

            ' One PointData serves as a scratch buffer for all four reads. Each GetPoint or
            ' GetVector overwrites it, so each triple must be copied out before the next call.
            Dim PointProb As PCDLRN.PointData = CreateObject("PCDLRN.PointData")
            FeatureCommand.GetPoint(PCDLRN.FPOINT_TYPES.PROBE_POINT, PCDLRN.FDATA_DATASET.NOMINAL, PointProb.X, PointProb.Y, PointProb.Z)
            Values.TX = PointProb.X
            Values.TY = PointProb.Y
            Values.TZ = PointProb.Z
            FeatureCommand.GetPoint(PCDLRN.FPOINT_TYPES.PROBE_POINT, PCDLRN.FDATA_DATASET.ACTUAL, PointProb.X, PointProb.Y, PointProb.Z)
            Values.X = PointProb.X
            Values.Y = PointProb.Y
            Values.Z = PointProb.Z
            FeatureCommand.GetVector(PCDLRN.FVECTOR_TYPES.PROBE_VECTOR, PCDLRN.FDATA_DATASET.NOMINAL, PointProb.I, PointProb.J, PointProb.K)
            Values.TI = PointProb.I
            Values.TJ = PointProb.J
            Values.TK = PointProb.K
            FeatureCommand.GetVector(PCDLRN.FVECTOR_TYPES.PROBE_VECTOR, PCDLRN.FDATA_DATASET.ACTUAL, PointProb.I, PointProb.J, PointProb.K)
            Values.I = PointProb.I
            Values.J = PointProb.J
            Values.K = PointProb.K
            Return Values
        Catch ex As Exception
            ' After logging, the function ends without a Return, so VB yields a default
            ' FeatureValues: ID is Nothing and every coordinate is 0.
            Engine.DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
    End Function

    ''' <summary>
    ''' Both branches hand the call to Engine.DongleID, passing either the given message text or
    ''' Nothing.
    ''' </summary>
    Public Function GetDongleID(ByVal FolderAlleUserSettings As String, Optional ByVal MSGBOXInfoString As String = Nothing) As String
        Try
            If IsNothing(MSGBOXInfoString) Then
                Return Engine.DongleID(FolderAlleUserSettings, Nothing)
            Else
                Return Engine.DongleID(FolderAlleUserSettings, MSGBOXInfoString)
            End If
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return False
    End Function

    Public Function GetPCDVersion(ByVal FolderAlleUserSettings As String, Optional ByVal MajorOrMinor As String = Nothing) As String

        Try
            Return Engine.PCDVersion(FolderAlleUserSettings, MajorOrMinor)
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return Nothing
    End Function

    Public Function GetPCDProcess(ByVal FolderAlleUserSettings As String, Optional ByVal MajorOrMinor As String = Nothing) As String
        Try
            Return Engine.PCDVersion(FolderAlleUserSettings, MajorOrMinor)
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' STARTS PCDMIS Process if not running.
    ''' </summary>
    Public Function PCDMISIsRunning(ByVal FolderAlleUserSettings As String, ByVal StartPCDMISProcessIfDoesntExists As Boolean, ByVal PCDLRNVisible As Boolean) As PCDLRN.Application
        ' Engine.APPOpen decides the path. With no PCDLRN process running, a new instance is
        ' created only when StartPCDMISProcessIfDoesntExists is True. Otherwise the running
        ' instance is fetched with GetObject. Either way the object lands in PCD.App,
        ' WaitUntilReady(10) is called, and visibility is set before it is returned.
        Try

            If Engine.APPOpen(FolderAlleUserSettings, "PCDLRN") = False Then
                Try
                    Select Case StartPCDMISProcessIfDoesntExists
                        Case True
                            PCD.App = CreateObject("PCDLRN.Application")
                            PCD.App.WaitUntilReady(10)
                            PCD.App.Visible = PCDLRNVisible
                            Return PCD.App
                        Case False
                            Return Nothing
                    End Select

                Catch ex As Exception
                    ' A failure while creating or attaching returns Nothing without writing to the
                    ' debug file; only errors outside these inner blocks are logged.
                    Return Nothing
                End Try


            Else
                Try
                    PCD.App = GetObject("", "PCDLRN.Application")
                    PCD.App.WaitUntilReady(10)
                    PCD.App.Visible = PCDLRNVisible
                    Return PCD.App
                Catch ex As Exception
                    Return Nothing
                End Try
            End If
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return Nothing
    End Function

    Public Function ListOfProbes(ByVal FolderAlleUserSettings As String) As List(Of Probe)
        ' False means this only attaches and never starts PC-DMIS. If PC-DMIS is not running,
        ' PCD.App is Nothing and the method returns Nothing.
        PCD.App = PCDMISIsRunning(FolderAlleUserSettings, False, False)
        ' The original visibility is saved so that both the success path and the error path can
        ' restore it.
        Dim VisibleState As Boolean = False
        If IsNothing(PCD.App) = False Then VisibleState = PCD.App.Visible
        Try
            If IsNothing(PCD.App) = False Then PCD.App.Visible = False
            If IsNothing(PCD.App) = False Then
                PCD.Parts = PCD.App.PartPrograms
                PCD.Part = PCD.App.ActivePartProgram
                ' With no active part program, a temporary mm OFFLINE program is created at
                ' FolderAlleUserSettings & "PartProgram.prg". Any old file is deleted first. The
                ' folder string must end with a path separator, because it is concatenated
                ' directly.
                If IsNothing(PCD.Part) = True Then
                    If System.IO.File.Exists(FolderAlleUserSettings & "PartProgram.prg") = True Then
                        Kill(FolderAlleUserSettings & "PartProgram.prg")
                    End If
                    If PCD.App.DefaultProbeFile <> "" Then
                        PCD.Part = PCD.Parts.Add(FolderAlleUserSettings & "PartProgram.prg", PCDLRN.UNITTYPE.MM, "OFFLINE", PCD.App.DefaultProbeFile)
                    Else
                        PCD.Part = PCD.Parts.Add(FolderAlleUserSettings & "PartProgram.prg", PCDLRN.UNITTYPE.MM, "OFFLINE", "PRESET")
                    End If
                End If

                If IsNothing(PCD.Part) = False Then
                    PCD.Probes = PCD.Part.Probes
                    PCD.Probes.Visible = False
                    Dim CurrentProbeName As String = ""

                    PCD.Cmds = PCD.Part.Commands
                    ' The collections are 1-based. The first load-probe command supplies the
                    ' current probe's file name; the name stays empty when there is none.
                    For i = 1 To PCD.Cmds.Count
                        PCD.Cmd = PCD.Cmds.Item(i)
                        If PCD.Cmd.IsLoadProbe = True Then
                            CurrentProbeName = PCD.Cmd.GetText(PCDLRN.ENUM_FIELD_TYPES.FILE_NAME, 0)
                            Exit For
                        End If
                    Next

                    Dim Probes As New List(Of Probe)

                    ' Probe is a structure declared once, and List.Add stores a copy of it.
                    ' Winkelposition gets a fresh list on each pass, so the stored entries never
                    ' share a tip list.
                    Dim Probe As New Probe

                    For i = 1 To PCD.Probes.Count
                        PCD.Probe = PCD.Probes.Item(i)
                        Probe.ID = PCD.Probe.Name
                        PCD.Tips = PCD.Probe.Tips
                        Probe.Winkelposition = New List(Of String)
                        For n = 1 To PCD.Tips.Count
                            PCD.Tip = PCD.Tips.Item(n)

                            Probe.Winkelposition.Add(PCD.Tip.ID)
                        Next
                        ' Probes without tips are left out. For example, probe A with 2 tips and
                        ' probe B with 0 give a list holding only A, with two Winkelposition
                        ' entries.
                        If Probe.Winkelposition.Count > 0 Then Probes.Add(Probe)
                    Next


                    For i = 1 To PCD.Probes.Count
                        PCD.Probe = PCD.Probes.Item(i)
                        If PCD.Probe.Name = CurrentProbeName Then
                            Exit For
                        End If
                    Next

                    ' The shared PCD references are cleared before the window's saved visibility
                    ' is restored and the list is returned.
                    PCD.Tip = Nothing
                    PCD.Tips = Nothing
                    PCD.Probe = Nothing
                    PCD.Probes = Nothing
                    PCD.App.Visible = VisibleState
                    Return Probes
                End If
            End If
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        ' This is reached after an exception, or when no application or part program is available.
        ' Visibility is restored and Nothing is returned.
        If IsNothing(PCD.App) = False Then PCD.App.Visible = VisibleState
        Return Nothing
    End Function
End Class
