Imports System
Imports System.Runtime.InteropServices
Imports System.ValueType
Imports System.Security
Imports System.BitConverter
Imports System.Convert
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.IO.Compression
Imports System.text

Module mdlFunktionen
    Private Abfrage
    Public Function GetPCInformations() As String

        Try
            Dim fso
            Dim d
            Dim PCinfoDrive As Long
            Dim AllPCinfoDrive As String = Nothing
            fso = CreateObject("Scripting.FileSystemObject")
            For count = 0 To 1
                d = Nothing
                Select Case count
                    Case 0
                        Try
                            d = fso.GetDrive(fso.GetDriveName("C:\"))
                        Catch ex As Exception
                            PCinfoDrive = -1
                        End Try
                    Case 1
                        Try
                            d = fso.GetDrive(fso.GetDriveName("D:\"))
                        Catch ex As Exception
                            PCinfoDrive = -1
                        End Try
                End Select
                Try
                    If d.IsReady Then
                        PCinfoDrive = d.SerialNumber
                    Else
                        PCinfoDrive = -1
                    End If
                Catch ex As Exception
                    PCinfoDrive = -1
                End Try
                Select Case count
                    Case 0
                        AllPCinfoDrive = PCinfoDrive
                    Case 1
                        AllPCinfoDrive = AllPCinfoDrive & "|" & PCinfoDrive
                End Select
            Next

            AllPCinfoDrive = Environment.MachineName & "|" & AllPCinfoDrive
            GetPCInformations = AllPCinfoDrive
        Catch ex As Exception
            GetPCInformations = Nothing
        End Try

    End Function

    Public Function APPOpen(ByVal FolderAlleUserSettings As String, ByVal ProcID As String) As Boolean
        Try
            Dim PcProcesse As Process()
            PcProcesse = Process.GetProcessesByName(ProcID)

            If PcProcesse Is Nothing Or PcProcesse.Length = 0 Then
                '"PCDMIS ist nicht aktiv."  (Process was not found 
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        APPOpen = False

    End Function

    Public Sub InfoPCDMISNichtAktiv(ByVal FolderAlleUserSettings As String, Optional ByVal MessageString As String = Nothing, Optional ByVal MessageTitel As String = Nothing)

        Try
            Select Case Not IsNothing(MessageString)
                Case True
                    Abfrage = MsgBox(MessageString, MsgBoxStyle.Information + MsgBoxStyle.SystemModal, MessageTitel)
                Case False
                    Abfrage = MsgBox("PC-DMIS must be started.", MsgBoxStyle.Information + MsgBoxStyle.SystemModal, "!!! ATTENTION !!!")
            End Select

        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try


    End Sub
    Public Function StringErgaenzen(ByVal FolderAlleUserSettings As String, ByVal EingangsdatenValue As String) As String
        Try
            Dim Eingangsdaten = EingangsdatenValue
            For add = 1 To 50 - Eingangsdaten.Length
                Eingangsdaten += " "
            Next
            Return Eingangsdaten
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        StringErgaenzen = Nothing
    End Function
    Public Sub InfoLicenseFalse(ByVal CommentText, ByVal CommentTitel)

        Try

            Abfrage = MsgBox(CommentText, MsgBoxStyle.Information + MsgBoxStyle.SystemModal, CommentTitel)
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace)
        End Try

    End Sub
    Private Function RemovePathFromString(ByVal MessageString As String) As Boolean
        Const Yes As Boolean = True
        Try
            Dim Daten As New List(Of String)
            Dim MyArray As Array = Split(MessageString, vbCrLf)
            Dim ArrayEinzeln As Array = Nothing
            Dim AllInfo As String = Nothing

            For count = 0 To MyArray.Length - 1

                ArrayEinzeln = Split(MyArray(count), "\")
                If ArrayEinzeln.Length > 1 Then
                    Select Case Split(ArrayEinzeln(0).ToString, ") ").Length > 1
                        Case True
                            Daten.Add(Split(ArrayEinzeln(0).ToString, ") ")(0) & ") in " & ArrayEinzeln(ArrayEinzeln.Length - 1).ToString)
                        Case False
                            Daten.Add(ArrayEinzeln(ArrayEinzeln.Length - 1).ToString)
                    End Select
                Else
                    Daten.Add(MyArray(count).ToString)
                End If
            Next

            For count = 0 To Daten.Count - 1
                Select Case IsNothing(AllInfo)
                    Case False
                        AllInfo &= vbCrLf & Daten(count).ToString
                    Case Yes
                        AllInfo &= Daten(count).ToString
                End Select
            Next

            MsgBox(AllInfo, MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "Error !")
            Return Yes
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace)
        End Try
        Return False

    End Function
    Public Sub DebugdateiSchreibenUndSchliessen(ByVal MessageString As String, Optional ByVal FolderAlleUserSettings As String = "")

        Try
            If FolderAlleUserSettings = "" Then FolderAlleUserSettings = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\"
            If Right(FolderAlleUserSettings, 1) <> "\" Then FolderAlleUserSettings &= "\"
            Dim Platzhalter = mdlFunktionen.RemovePathFromString(MessageString)
            Dim FileNr As Integer = FreeFile()

            FileOpen(FileNr, FolderAlleUserSettings & "Debug.txt", OpenMode.Append)
            PrintLine(FileNr, Format(Today, "dd.MM.yyyy").ToString & "    " & Format(TimeOfDay, "HH:mm:ss").ToString)
            PrintLine(FileNr, MessageString)
            FileClose(FileNr)
        Catch ex As Exception
        End Try

    End Sub

    Public Function PathFolderAlleUserEinstellungen(ByVal ProductName As String, Optional ByVal FolderAlleUserSettings As String = "") As String

        Try
            Const YES As Boolean = True
            Const NO As Boolean = False
            Select Case ProductName
                Case "Inspection Planner"
                    If FolderAlleUserSettings = "" Then FolderAlleUserSettings = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\PCDMIS_Preset & Measure-Inspection Planer" & "\"
                    Dim pfad2x As Boolean = IO.Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\PCDMIS_Preset & Measure-Inspection Planer" & "\")
                    If pfad2x = NO Then
                        Dim pfad1 As Boolean = IO.Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToString & "\" & "PCDMIS_Preset & Measure-Inspection Planer" & "\")
                        If pfad1 = NO Then
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\PCDMIS_Preset & Measure-Inspection Planer" & "\"
                        ElseIf pfad1 = YES Then
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToString & "\" & "PCDMIS_Preset & Measure-Inspection Planer" & "\"
                        End If
                    ElseIf pfad2x = YES Then
                        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\PCDMIS_Preset & Measure-Inspection Planer" & "\"
                    End If
                Case "Operator Interface"
                    If FolderAlleUserSettings = "" Then FolderAlleUserSettings = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\PCDMIS-Operator Interface" & "\"
                    Dim pfad2x As Boolean = IO.Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\PCDMIS-Operator Interface" & "\")
                    If pfad2x = NO Then
                        Dim pfad1 As Boolean = IO.Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToString & "\" & "PCDMIS-Operator Interface" & "\")
                        If pfad1 = NO Then
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\PCDMIS-Operator Interface" & "\"
                        ElseIf pfad1 = YES Then
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToString & "\" & "PCDMIS-Operator Interface" & "\"
                        End If
                    ElseIf pfad2x = YES Then
                        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\PCDMIS-Operator Interface" & "\"
                    End If

                Case "Supervisor"   ' Case Produkt (Supervisor)
                    If FolderAlleUserSettings = "" Then FolderAlleUserSettings = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\Welnovia_CMM_Supervisor" & "\"
                    Dim pfad2x As Boolean = IO.Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\Welnovia_CMM_Supervisor" & "\")
                    If pfad2x = NO Then
                        Dim pfad1 As Boolean = IO.Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToString & "\" & "Welnovia_CMM_Supervisor" & "\")
                        If pfad1 = NO Then
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\Welnovia_CMM_Supervisor" & "\"
                        ElseIf pfad1 = YES Then
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToString & "\" & "Welnovia_CMM_Supervisor" & "\"
                        End If
                    ElseIf pfad2x = YES Then
                        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\Welnovia_CMM_Supervisor" & "\"
                    End If

                Case "Preset And Measure"
                    If FolderAlleUserSettings = "" Then FolderAlleUserSettings = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\PCDMIS_Preset & Measure" & "\"
                    Dim pfad1x As Boolean = IO.Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\PCDMIS_Preset & Measure" & "\")
                    If pfad1x = NO Then
                        Dim pfad2 As Boolean = IO.Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToString & "\" & "PCDMIS_Preset & Measure" & "\")
                        If pfad2 = NO Then
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\PCDMIS_Preset & Measure" & "\"
                        ElseIf pfad2 = YES Then
                            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).ToString & "\" & "PCDMIS_Preset & Measure" & "\"
                        End If
                    ElseIf pfad1x = YES Then
                        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\PCDMIS_Preset & Measure" & "\"
                    End If


            End Select

        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        PathFolderAlleUserEinstellungen = Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments).ToString & "\Hexagon" & "\"
    End Function

End Module
