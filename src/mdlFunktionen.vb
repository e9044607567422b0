' Shared helpers for a tool that drives the running PCDLRN automation application. The helpers
' identify the PC by its name and drive serials, and they reach the PCDLRN COM object only after
' checking that its process runs, to read the dongle ID and version. They match that dongle ID
' against encrypted demo lists and resolve the all-users settings folder for each calling
' application. Most methods catch their own exceptions and hand the stack trace to
' DebugdateiSchreibenUndSchliessen, which shows it shortened in a modal box and appends it to
' Debug.txt in the folder passed as FolderAlleUserSettings. Failures therefore come back as
' Nothing, False or "False"; ConvertDateTimeToCulture is the exception and throws.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization

Module mdlFunktionen

    ''' <summary>
    ''' Receives the result of every information MsgBox shown by this module; the code here never
    ''' reads it back.
    ''' </summary>
    Private Abfrage As Object

    ''' <summary>
    ''' Builds "MachineName|serialC|serialD", with -1 standing for any drive that is missing, not
    ''' ready or fails to answer. For example, machine PC1 with C: serial 12345 and no D: drive
    ''' gives "PC1|12345|-1". It returns Nothing only if something outside the per-drive handlers
    ''' fails.
    ''' </summary>
    Public Function GetPCInformations() As String
        Try
            Dim VAL As Long
            Dim DriveObject, StringDrive As Object
            Dim aInstallationValue As String = Nothing

            ' Late-bound Scripting.FileSystemObject; its members are resolved at run time, so
            ' spelling errors surface only as exceptions.
            DriveObject = CreateObject("Scripting.FileSystemObject")
            ' Index 0 is drive C: and index 1 is drive D:. StringDrive is reset each pass so a
            ' failed lookup cannot reuse the previous drive.
            For index As Integer = 0 To 1
                StringDrive = Nothing
                Select Case index
                    Case 0
                        Try
                            StringDrive = DriveObject.GetDrive(DriveObject.GetDriveName("C:\"))
                        Catch ex As Exception
                            VAL = -1
                        End Try
                    Case 1
                        Try
                            StringDrive = DriveObject.GetDrive(DriveObject.GetDriveName("D:\"))
                        Catch ex As Exception
                            VAL = -1
                        End Try
                End Select

                ' If the lookup above failed, StringDrive is Nothing and reading IsReady throws;
                ' the catch then records -1, so each drive always yields a value.
                Try
                    If StringDrive.IsReady Then
                        VAL = StringDrive.SerialNumber
                    Else
                        VAL = -1
                    End If
                Catch ex As Exception
                    VAL = -1
                End Try

                ' The Long is converted implicitly to its decimal text. The first drive starts the
                ' string and the second is appended after a pipe.
                Select Case index
                    Case 0
                        aInstallationValue = VAL
                    Case 1
                        aInstallationValue = aInstallationValue & "|" & VAL
                End Select
            Next 'index
            ' The machine name is prefixed last, so the final order is name, C: serial, D: serial.
            aInstallationValue = Environment.MachineName & "|" & aInstallationValue
            Return aInstallationValue
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True when at least one process has exactly the name ProcID, which must be given without
    ''' ".exe". On an exception the trace is logged and False is returned.
    ''' </summary>
    Public Function APPOpen(ByVal FolderAlleUserSettings As String, ByVal ProcID As String) As Boolean
        Try
            Dim p() As Process
            p = Process.GetProcessesByName(ProcID)
            ' Or evaluates both sides. GetProcessesByName returns an array, so the Length check is
            ' what decides the result.
            If p Is Nothing = True Or p.Length = 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' The dongle's ID in hex, "0" where no dongle is plugged. Where PC-DMIS does not run, the
    ''' notice is shown and "False" is returned.
    ''' </summary>
    Public Function DongleID(ByVal FolderAlleUserSettings As String, ByVal MSGBOXInfoString As String) As String
        Try
            ' The process check comes before GetObject, so a missing application produces the
            ' notice and the text "False" instead of a COM failure.
            If APPOpen(FolderAlleUserSettings, "PCDLRN") = False Then
                InfoPCDMISNichtAktiv(FolderAlleUserSettings, MSGBOXInfoString)
                Return CStr(False)
            End If
            ' The automation object is reached by its ProgID PCDLRN.Application.
            Dim PCDApp As PCDLRN.Application = GetObject("", "PCDLRN.Application")
            ' Hex gives uppercase digits without a prefix; a LockID of 255 becomes "FF".
            Return Hex(PCDApp.PortLock.LockID)
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return CStr(False)
    End Function

    ''' <summary>
    ''' The running PC-DMIS's version: "Major", "Minor", or both as "Major.Minor". Nothing where
    ''' PC-DMIS does not run.
    ''' </summary>
    Public Function PCDVersion(ByVal FolderAlleUserSettings As String, ByVal MajorOrMinor As String) As String
        Try
            ' Nothing means the application does not run. The same Nothing is returned after a
            ' logged exception, so callers cannot tell the two cases apart.
            If APPOpen(FolderAlleUserSettings, "PCDLRN") = False Then Return Nothing
            Dim PCDApp As PCDLRN.Application = GetObject("", "PCDLRN.Application")
            ' The match is exact and case-sensitive; any other text, including Nothing, takes the
            ' combined form, for example "3.2" for major 3 and minor 2.
            Select Case MajorOrMinor
                Case "Major"
                    Return CStr(PCDApp.MajorVersion)
                Case "Minor"
                    Return CStr(PCDApp.MinorVersion)
                Case Else
                    Return PCDApp.MajorVersion & "." & PCDApp.MinorVersion
            End Select
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' True where a demo-dongle list (*.cdl in APPPath) holds LicenseSettings.PortlockID. Its first
    ''' line is the expiry date and goes into LicenseSettings.Ablaufdatum.
    ''' </summary>
    Public Function IsDemoDongle(ByVal APPPath As String, ByVal FolderAlleUserSettings As String) As Boolean
        Try
            ' Every .cdl file in APPPath is scanned in the order Directory.GetFiles returns them,
            ' and the first matching line ends the search.
            For Each DemoList As String In Directory.GetFiles(APPPath, "*.cdl")
                Dim Lines() As String = File.ReadAllLines(DemoList)
                For i As Integer = 0 To Lines.Length - 1
                    ' Each line is decoded in two passes, first with key &H9A and then with key
                    ' 21, and is trimmed after each pass; the lists must be written with the
                    ' inverse steps in reverse order.
                    Dim Entschluesselt As String = Trim(cls_StringCodierenEnkodieren.Decrypt(Lines(i), &H9A))
                    Entschluesselt = Trim(cls_StringCodierenEnkodieren.Decrypt(Entschluesselt, 21))
                    If i = 0 Then
                        LicenseSettings.Ablaufdatum = Entschluesselt
                    ElseIf LicenseSettings.PortlockID.ToLower = Entschluesselt.ToLower Then
                        Return True
                    End If
                Next
            Next
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The date read in the first culture, written as a short date of the second.
    ''' </summary>
    Public Function ConvertDateTimeToCulture(ByVal DateString As String, ByVal FromCultureName As String, ByVal ToCultureName As String) As String
        ' There is no handler here, so an unparsable string or an unknown culture name throws to
        ' the caller. For example, a day-first string read with a day-first culture comes out in
        ' month-first order when ToCultureName is en-US.
        Dim ReadDate As Date = Date.Parse(DateString, New System.Globalization.CultureInfo(FromCultureName))
        Return ReadDate.ToString("d", New System.Globalization.CultureInfo(ToCultureName))
    End Function

    ''' <summary>
    ''' Shows a system-modal information box. Without MessageString a fixed English notice and title
    ''' are used; MessageTitel is ignored in that case.
    ''' </summary>
    Public Sub InfoPCDMISNichtAktiv(ByVal FolderAlleUserSettings As String, Optional ByVal MessageString As String = Nothing, Optional ByVal MessageTitel As String = Nothing)
        Try
            Select Case IsNothing(MessageString)
                Case False
                    Abfrage = MsgBox(MessageString, MsgBoxStyle.Information + MsgBoxStyle.SystemModal, MessageTitel)
                Case True
                    Abfrage = MsgBox("PC-DMIS must be started.", MsgBoxStyle.Information + MsgBoxStyle.SystemModal, "!!! ATTENTION !!!")
            End Select
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
    End Sub

    Public Function StringErgaenzen(ByVal FolderAlleUserSettings As String, ByVal EingangsdatenValue As String) As String
        Try
            Dim ValueNew As String = EingangsdatenValue
            ' Pads with trailing spaces up to the module-level length StringsLaenge. With
            ' StringsLaenge 10, "abc" gains 7 spaces. Input already at or above that length makes
            ' the loop run zero times and comes back unchanged. Nothing input throws on Length and
            ' is logged, and the function returns Nothing.
            For i As Integer = 1 To StringsLaenge - EingangsdatenValue.Length
                ValueNew = ValueNew & " "
            Next
            Return ValueNew
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The parameters are untyped and so are Object; MsgBox converts them to text. Errors are
    ''' logged to the default debug folder because no folder is known here.
    ''' </summary>
    Public Sub InfoLicenseFalse(ByVal CommentText, ByVal CommentTitel)
        Try
            Abfrage = MsgBox(CommentText, MsgBoxStyle.Information + MsgBoxStyle.SystemModal, CommentTitel)
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace)
        End Try
    End Sub

    Private Function RemovePathFromString(ByVal MessageString As String) As Boolean
        Try
            Dim ListArrStrg, LinesStrg As Array
            Dim EntryString As String = Nothing
            Dim ListArrStrgNew As New List(Of String)

            ' Split on vbCrLf, which is the line separator of StackTrace, so every frame is
            ' handled separately.
            ListArrStrg = Split(MessageString, vbCrLf)
            For i = 0 To ListArrStrg.Length - 1
                LinesStrg = Split(ListArrStrg(i), "\")
                If LinesStrg.Length > 1 Then
                    ' Without ") " the method prefix cannot be found, and only the last path
                    ' segment is kept.
                    Select Case Split(LinesStrg(0).ToString, ") ").Length > 1
                        Case True
                            ListArrStrgNew.Add(Split(LinesStrg(0).ToString, ") ")(0) & ") in " & LinesStrg(LinesStrg.Length - 1).ToString)
                        Case False
                            ListArrStrgNew.Add(LinesStrg(LinesStrg.Length - 1).ToString)
                    End Select
                Else
                    ListArrStrgNew.Add(ListArrStrg(i).ToString)
                End If
            Next

            For x As Integer = 0 To ListArrStrgNew.Count - 1
                ' EntryString starts as Nothing, so the first line is added without a leading line
                ' break and every later line gets one.
                Select Case IsNothing(EntryString)
                    Case False
                        EntryString = EntryString & vbCrLf & ListArrStrgNew.Item(x)
                    Case True
                        EntryString = EntryString & ListArrStrgNew.Item(x)
                End Select
            Next

            MsgBox(EntryString, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "Error !")
            Return True
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace)
        End Try

        Return False
    End Function


    ''' <summary>
    ''' Central error sink: shows the trace in a box, then appends a "dd.MM.yyyy    HH:mm:ss" line
    ''' and the full trace to Debug.txt. Its own failures are swallowed, because it is called from
    ''' inside other catch blocks and must not throw out of them.
    ''' </summary>
    Public Sub DebugdateiSchreibenUndSchliessen(ByVal MessageString As String, Optional ByVal FolderAlleUserSettings As String = "")
        Try
            ' With no folder given, the log goes to a fixed subfolder of the common documents
            ' folder.
            If FolderAlleUserSettings = "" Then
                FolderAlleUserSettings = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\"
            End If
            ' The file name is appended directly, so the folder must end in a backslash; "C:\Data"
            ' becomes "C:\Data\".
            If Not Right(FolderAlleUserSettings, 1) = "\" Then
                FolderAlleUserSettings = FolderAlleUserSettings & "\"
            End If

            ' The box appears before the file is written and blocks the thread until it is
            ' dismissed. Only the displayed copy is shortened; the file gets the full trace.
            RemovePathFromString(MessageString)

            ' FreeFile supplies an unused legacy file number. Append creates Debug.txt if it is
            ' missing, but not its folder; a missing folder ends up in the empty catch and nothing
            ' is logged.
            Dim fileNummer As Integer = FreeFile()
            FileOpen(fileNummer, FolderAlleUserSettings & "Debug.txt", OpenMode.Append)
            PrintLine(fileNummer, Format(Today, "dd.MM.yyyy") & "    " & Format(TimeOfDay, "HH:mm:ss"))
            PrintLine(fileNummer, MessageString)
            FileClose(fileNummer)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the first existing all-users folder for the named application, in a fixed order: the
    ''' common documents location, then common application data, then a fixed common documents
    ''' fallback. FolderAlleUserSettings is filled with a default only so that the catch can log
    ''' somewhere; it is returned only for an unknown application name or after an exception.
    ''' </summary>
    Public Function PathFolderAlleUserEinstellungen(ByVal StartUpApplicationName As String, Optional ByVal FolderAlleUserSettings As String = "", Optional ByVal InformationForApplicationName As String = Nothing) As String
        Dim PathFolderExist As Boolean = True
        Dim EntryValueString As String = Nothing
        Try
            Select Case StartUpApplicationName
                Case "Inspection Planner"
                    If FolderAlleUserSettings = "" Then
                        FolderAlleUserSettings = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS_Preset & Measure-Inspection Planner\"
                    End If
                    ' The first true case wins: the "Planner" spelling under common documents,
                    ' then the "Planer" spelling there, then "Planer" under common application
                    ' data. If none exists, the "Planer" path under common documents is returned.
                    Select Case True
                        Case Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS_Preset & Measure-Inspection Planner\")
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS_Preset & Measure-Inspection Planner\"
                        Case Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS_Preset & Measure-Inspection Planer\")
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS_Preset & Measure-Inspection Planer\"
                        Case Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\PCDMIS_Preset & Measure-Inspection Planer\")
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\PCDMIS_Preset & Measure-Inspection Planer\"
                        Case Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\PCDMIS_Preset & Measure-Inspection Planer\")
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS_Preset & Measure-Inspection Planer\"
                        Case Else
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS_Preset & Measure-Inspection Planner\"
                    End Select
                Case "Operator Interface"
                    If FolderAlleUserSettings = "" Then
                        FolderAlleUserSettings = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS-Operator Interface\"
                    End If
                    ' Same order for this application: common documents if present, else common
                    ' application data if present, else the common documents path even though it
                    ' does not exist.
                    PathFolderExist = Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS-Operator Interface\")
                    If PathFolderExist Then
                        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS-Operator Interface\"
                    Else
                        PathFolderExist = Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\PCDMIS-Operator Interface\")
                        If PathFolderExist Then
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\PCDMIS-Operator Interface\"
                        ElseIf Not PathFolderExist Then
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS-Operator Interface\"
                        End If
                    End If
                Case "Supervisor"
                    ' VB string equality treats Nothing and "" as equal, so an empty name also
                    ' falls back to this assembly's ProductName.
                    Select Case InformationForApplicationName
                        Case Nothing
                            EntryValueString = My.Application.Info.ProductName
                        Case Else
                            EntryValueString = InformationForApplicationName
                    End Select
                    Select Case EntryValueString
                        Case "PCDMIS_Preset & Measure"
                            ' The branch depends on the calling assembly's major version number,
                            ' not the host's. Below 2026 the older supervisor folders are
                            ' searched, ending in the plain common documents subfolder.
                            Select Case My.Application.Info.Version.Major
                                Case Is < 2026
                                    If FolderAlleUserSettings = "" Then
                                        FolderAlleUserSettings = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Welnovia_CMM_Supervisor\"
                                    End If
                                    PathFolderExist = Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Welnovia_CMM_Supervisor\")
                                    If PathFolderExist Then
                                        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Welnovia_CMM_Supervisor\"
                                    Else
                                        PathFolderExist = Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Welnovia_CMM_Supervisor\")
                                        If PathFolderExist Then
                                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Welnovia_CMM_Supervisor\"
                                        ElseIf Not PathFolderExist Then
                                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\"
                                        End If
                                    End If
                                ' From 2026 on, the path is returned without checking that it
                                ' exists.
                                Case Is >= 2026
                                    If FolderAlleUserSettings = "" Then
                                        FolderAlleUserSettings = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS_Preset & Measure\"
                                    End If
                                    Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS_Preset & Measure\"
                            End Select
                        Case "Welnovia_CMM_Supervisor"
                            If FolderAlleUserSettings = "" Then
                                FolderAlleUserSettings = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Welnovia_CMM_Supervisor\"
                            End If
                            PathFolderExist = Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Welnovia_CMM_Supervisor\")
                            If PathFolderExist Then
                                Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Welnovia_CMM_Supervisor\"
                            Else
                                PathFolderExist = Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Welnovia_CMM_Supervisor\")
                                If PathFolderExist Then
                                    Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Welnovia_CMM_Supervisor\"
                                ElseIf Not PathFolderExist Then
                                    Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Welnovia_CMM_Supervisor\"
                                End If
                            End If
                        ' Any other product name gets the fixed common documents folder, again
                        ' without an existence check.
                        Case Else
                            If FolderAlleUserSettings = "" Then
                                FolderAlleUserSettings = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS_Preset & Measure\"
                            End If
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS_Preset & Measure\"
                    End Select
                Case "Preset And Measure"
                    If FolderAlleUserSettings = "" Then
                        FolderAlleUserSettings = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS_Preset & Measure\"
                    End If
                    PathFolderExist = Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS_Preset & Measure\")
                    If PathFolderExist Then
                        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS_Preset & Measure\"
                    Else
                        PathFolderExist = Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\PCDMIS_Preset & Measure\")
                        If PathFolderExist Then
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\PCDMIS_Preset & Measure\"
                        ElseIf Not PathFolderExist Then
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments) & "\Hexagon\PCDMIS_Preset & Measure\"
                        End If
                    End If
                ' An unrecognised application name falls through with no default applied, so the
                ' caller gets back whatever FolderAlleUserSettings it passed, "" if omitted.
                Case Else

            End Select

        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        ' Reached only through the Case Else above or after a logged exception; in the latter case
        ' it returns the default set by the branch that failed.
        Return FolderAlleUserSettings
    End Function

End Module
