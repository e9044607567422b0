Public Class TCPIPConnection
    Public Structure ConnectionProperties
        Public StartEndStringCommandsSeparator As String
        Public CommandTypeSeparator As String
        Public CommandEndString As String
        Public FolderAlleUserSettings As String
        Public TCPAdress As String
        Public TCPPort As String
        Public PathOutput As String
        Public PathInput As String
        Public IniFileFullName As String
        Public UseEverytimeCHUCKFromSupervisor As Boolean
        Public StandardCHUCKID As String
        Public Files As Filenames
        Public UseCommunicationType As Integer
        Public StartSettingFileExtention As String
    End Structure
    Structure Filenames
        Dim StatusRequest As String
        Dim ProgramStart As String
        Dim CMMAction As String
        Dim CMMError As String
        Dim ProgramEnd As String
        Dim StatusAnswer As String
    End Structure
#Region "API, in anderen Versionen"
    'Die Funktion ist um sicherzustellen, dass die Ini-Datei mit UTF8 Format gelesen werden kann.
    'Dies funktioniert sicher mit den Windows eigenen Ini-SChreiben und Lese funktionen nicht
    ' zu lösen.
#Region "Lese und Schreibe Funktionen für den Zugriff auf ini Datein "
    Private Declare Function GetPrivateProfileStringA Lib "kernel32.dll" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, lpReturnedString As System.Text.StringBuilder, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
    Private Declare Function WritePrivateProfileStringA Lib "kernel32.dll" (ByVal lpSection As String, ByVal lpSetting As String, ByVal lpValue As String, ByVal lpFileName As String) As Int32
#End Region
#End Region
#Region "Listen Variablen"
    Dim t As New System.Threading.Thread(AddressOf Listen)
#End Region
#Region "Original Variablen"
    Public ConnectionSettingsFromSupervisor As ConnectionProperties
#End Region

#Region "Sendefunktionen definieren"
    ''' <summary>
    ''' Mit der Public Funktion kann auch später von anderen Modulen aus eine Verbindung zum
    ''' Server aufgebaut werden. Die Public Funktion started aber nur den Server Timer, der in
    ''' definierten Interwallen prüft, ob eine solche Verbindung besteht???????
    ''' </summary>
    ''' <param name="ConnectionSettings"> Connection properties, see definition in Connection properties</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TCPIPDataExchaneConnected(ByVal ConnectionSettings As ConnectionProperties) As Boolean
        Try
            ConnectionSettingsFromSupervisor = ConnectionSettings
            With ConnectionSettingsFromSupervisor.Files
                If System.IO.File.Exists(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & .CMMAction) Then Kill(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & .CMMAction)
                If System.IO.File.Exists(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & .CMMError) Then Kill(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & .CMMError)
                If System.IO.File.Exists(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & .ProgramEnd) Then Kill(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & .ProgramEnd)
                If System.IO.File.Exists(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & .ProgramStart) Then Kill(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & .ProgramStart)
                If System.IO.File.Exists(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & .StatusAnswer) Then Kill(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & .StatusAnswer)
                If System.IO.File.Exists(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & .StatusRequest) Then Kill(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & .StatusRequest)
            End With


            Dim tErrorTimerStart As Boolean = StartErrorTimer()
            TCPIPDataExchaneConnected = ConnectToServerForTCPIPDataExchange(ConnectionSettings)
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, ConnectionSettings.FolderAlleUserSettings)
            TCPIPDataExchaneConnected = False
        End Try
    End Function
    ''' <summary>
    ''' Die Funktion startet den Timer, der die Fehler-Datei überwacht
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StartErrorTimer() As Boolean
        Try
            If Not IsNothing(MyErrorTimer) Then
                If MyErrorTimer.Enabled Then MyErrorTimer.Stop()
            End If
            MyErrorTimer = New Timers.Timer
            With MyErrorTimer
                .Interval = 1000
                .Start()
            End With
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, ConnectionSettingsFromSupervisor.FolderAlleUserSettings)
        End Try
        Return MyErrorTimer.Enabled
    End Function
    ''' <summary>
    ''' Die Funktion prüft, ob die Verbindung hergestellt werden kann und stellt die Verbindung her
    ''' </summary>
    ''' <param name="ConnectionSettings">Connection properties, see definition in Connection properties</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConnectToServerForTCPIPDataExchange(ByVal ConnectionSettings As ConnectionProperties) As Boolean
        Try
            ConnectToServerForTCPIPDataExchange = StartConnectingAsClient(ConnectionSettings.TCPAdress, ConnectionSettings.TCPPort)
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, ConnectionSettings.FolderAlleUserSettings)
            ConnectToServerForTCPIPDataExchange = False
        End Try
    End Function
    ''' <summary>
    ''' Die Funktion schreibt in ein ini_File
    ''' </summary>
    ''' <param name="Section"></param>
    ''' <param name="Key"></param>
    ''' <param name="Value"></param>
    ''' <param name="WriteOldIniFile"></param>
    ''' <param name="IniFile"></param>
    ''' <remarks></remarks>
    Public Sub IniWrite(ByRef Section As String, ByRef Key As String, ByRef Value As String, ByVal WriteOldIniFile As Boolean,
                        Optional ByRef IniFile As String = "", Optional WriteXMLFormat As Boolean = False)
        Try
            Dim Fa As New Files
            If IniFile = "" Then IniFile = IniPath()

            If WaitUntilFileNotInUse(IniFile) Then
                Select Case WriteOldIniFile
                    Case False
                        Fa.Write_INI_Setting_Into_FormatedFile(ConnectionSettingsFromSupervisor.FolderAlleUserSettings, IniFile, Section, Key, Value, 65001, WriteXMLFormat)
                    Case True
                        Dim lngResult As Long = WritePrivateProfileStringA(Section, Key, Value, IniFile)
                        If lngResult = 0 Then Err.Raise(5)
                End Select

            End If
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, ConnectionSettingsFromSupervisor.FolderAlleUserSettings)
        End Try
    End Sub
    ''' <summary>
    ''' Die Funktion liest in ein ini_File
    ''' </summary>
    ''' <param name="Section"></param>
    ''' <param name="Key"></param>
    ''' <param name="IniFile"></param>
    ''' <param name="Default_Renamed"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IniRead(ByRef Section As String, ByRef Key As String,
                            Optional ByRef IniFile As String = "",
                            Optional ByRef Default_Renamed As String = "") As String
        Try
            Dim Fa As New Files
            If IniFile = "" Then IniFile = IniPath()

            'Schauen, ob die datei mit UTF8 Format geschrieben ist     UTF     formatiert kann nicht über die standard GetPrivateProfileStringA gelesen werden!!!!
            'daher muss mit einem eigenen Programm die Datei gelesen werden
            If WaitUntilFileNotInUse(IniFile) Then
                Select Case Fa.IsUTF8File(ConnectionSettingsFromSupervisor.FolderAlleUserSettings, IniFile)
                    Case True
                        Return Fa.Read_INI_Setting_UTF8File(ConnectionSettingsFromSupervisor.FolderAlleUserSettings, IniFile, Section, Key, Default_Renamed)

                    Case False
                        Dim udtINIReturnedString As New System.Text.StringBuilder(256)
                        Dim lngLength As Integer
                        lngLength = GetPrivateProfileStringA(Section, Key, Default_Renamed, udtINIReturnedString, udtINIReturnedString.Capacity, IniFile)
                        Return Left(udtINIReturnedString.ToString, lngLength)
                End Select
            End If
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Die Funktion liefert den Dateipfad der ini-Datei
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Dim d As String
    Function IniPath() As String
        Try
            d = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & My.Application.Info.AssemblyName & ".ini"
            Return d
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
            Return ""
        End Try
    End Function
    Public Function WaitUntilFileNotInUse(ByVal sFile As String) As Boolean
        Try
            Dim waitLimit As Integer = 0
            If System.IO.File.Exists(sFile) Then
                Dim blnStillActive As Boolean = True
                Dim iFile As Short

                Do While blnStillActive
                    Try
                        'Aktuelle Datei zum Schreiben Öffnen
                        iFile = FreeFile()
                        FileOpen(iFile, sFile, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        'Datei ist nicht in Gebrauch
                        FileClose(iFile)
                        blnStillActive = False
                    Catch ex As Exception
                        'Datei ist in Gebrauch
                        blnStillActive = True

                        System.Threading.Thread.Sleep(1000)
                        waitLimit = waitLimit + 1
                        If waitLimit = 20 Then
                            MsgBox("The file do you try to open or delete is busy. Make sure, that the file:" & vbCrLf & sFile & vbCrLf & "can be use, and start the measurement job again!!!", MsgBoxStyle.Information + MsgBoxStyle.SystemModal, ("File busy"))
                            Return False
                        End If
                    End Try
                Loop

                Return True

            Else    'Datei ist überhaupt nicht vorhanden
                Return True

            End If
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
            Return False
        End Try

    End Function
#End Region
#Region "Sendefunktionen definieren"
    ''' <summary>
    ''' Die Funktion versendet einen String als Client 
    ''' </summary>
    ''' <param name="stext">Als Argument wird der zu versendene String übergeben.</param>
    ''' <remarks></remarks>
    Public Sub Send(ByVal stext As String)
        Try
            If Not IsNothing(mdlVariablen.clientForCommunication) Then
                Try
                    If mdlVariablen.clientForCommunication.Connected Then
                        mdlVariablen.streamw.WriteLine(stext)
                        System.Threading.Thread.Sleep(1000)
                        mdlVariablen.streamw.Flush()
                        Call PrintCommDebugFile("From Supervisor <client> >> " & stext)
                    End If
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        End Try



    End Sub
#End Region
#Region "Empfangsfunktionen definieren"
    Private Function Receive() As String
        Try
            Try


                Dim tMessage As String = mdlVariablen.streamr.ReadLine.ToString()
                Call PrintCommDebugFile("From Job Manager <server> << " & tMessage)

                Return tMessage
            Catch ex As Exception
                Return ""
            End Try
        Catch ex As Exception

        End Try
        Return ""
    End Function
#End Region
#Region "Verbindungsfunktionen Client definieren "
    ''' <summary>
    ''' Die Funktion versucht, als Client unter der Adresse und der Port zum Server eine Verbindung aufzubauen
    ''' Bei Misserfolg wird False zurückgegeben.
    ''' </summary>
    ''' <param name="TCPIP">Als Argument wird der TCPIP Adresse übermittelt z.B. "192.168.30.2."</param>
    ''' <param name="Port">Als Argument wird der Port TCPIP Adresse übermittelt z.B. "2000"</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StartConnectingAsClient(ByVal TCPIP As String, ByVal Port As String) As Boolean
        Try
            Try
                clientForCommunication = New System.Net.Sockets.TcpClient
                t = New System.Threading.Thread(AddressOf Listen)
                'Einen Client anlegen
                clientForCommunication.Connect(TCPIP, CInt(Port))
                If clientForCommunication.Connected Then
                    stream = clientForCommunication.GetStream()
                    streamw = New System.IO.StreamWriter(stream)
                    streamr = New System.IO.StreamReader(stream)
                    t.Start()
                    Send("ONLINE")
                    Return True


                Else
                    Send("OFFLINE")
                    Return False
                End If

            Catch ex As Exception
                Send("OFFLINE")
                Return False
            End Try
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, ConnectionSettingsFromSupervisor.FolderAlleUserSettings)
        End Try

        Return False
    End Function
#End Region

#Region "MyEndTimer definieren und Überwachen der ENDE Datei und Senden der Daten zurück zum Job-Manager"
    ''' <summary>
    ''' Der Timer ist gestartet, wenn der Job manager vom Supervisor einen RUN MEASUREMENT string empfangen hat
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents MyEndTimer As New Timers.Timer
    Private Sub MyEndTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles MyEndTimer.Elapsed
        Try
            'Schauen ob die Ende-Datei  vorhanden ist, wenn ja so soll der Büschel dagestoppt werden

            Dim DateiStatusPrüfung As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.ProgramEnd


            If System.IO.File.Exists(DateiStatusPrüfung) Then
                'Steuerbefehl senden, dass die Messung gestoppt wurde
                MyEndTimer.Stop()


                If WaitUntilFileNotInUse(DateiStatusPrüfung) Then
                    'Programm wurde beendet und die Ergebnisse sollen übertragen werden.
                    Dim tStartString As String = "End of measurement" & ConnectionSettingsFromSupervisor.CommandTypeSeparator
                    Dim tResultString As String = tStartString
                    tResultString = AddDataToOutputString(tStartString, tResultString, IniRead("Run information", "Termination Type", DateiStatusPrüfung, ""), "Termination Type")
                    tResultString = AddDataToOutputString(tStartString, tResultString, IniRead("Status", "Results Out of Tolerance", DateiStatusPrüfung, ""), "Results Out of Tolerance")
                    tResultString = AddDataToOutputString(tStartString, tResultString, IniRead("Protocol", "file", DateiStatusPrüfung, ""), "Protocol file")
                    tResultString = AddDataToOutputString(tStartString, tResultString, IniRead("Offset file", "file", DateiStatusPrüfung, ""), "Offset file")
                    tResultString = AddDataToOutputString(tStartString, tResultString, IniRead("ASCII file", "file", DateiStatusPrüfung, ""), "ASCII file")
                    tResultString = AddDataToOutputString(tStartString, tResultString, IniRead("Q-DAS files", "file", DateiStatusPrüfung, ""), "Q-DAS file")
                    tResultString = AddDataToOutputString(tStartString, tResultString, IniRead("Q-DAS files", "file1", DateiStatusPrüfung, ""), "Q-DAS file1")
                    tResultString = AddDataToOutputString(tStartString, tResultString, IniRead("Q-DAS files", "file2", DateiStatusPrüfung, ""), "Q-DAS file2")
                    tResultString = AddDataToOutputString(tStartString, tResultString, IniRead("Saved macro file", "file", DateiStatusPrüfung, ""), "Saved macro file")
                    Send(tResultString & ConnectionSettingsFromSupervisor.CommandEndString)
                    Try
                        Kill(DateiStatusPrüfung)
                    Catch ex As Exception

                    End Try

                End If
            End If

        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, ConnectionSettingsFromSupervisor.FolderAlleUserSettings)
        End Try
    End Sub
#End Region
#Region "MyStatusRequestTimer definieren und Überwachen der Statusfile und Senden der Daten zurück zum Job-Manager"
    ''' <summary>
    ''' Der Timer wird gestartet, nachdem gestestet wurde, dass die Datei zum überschreiben bereit ist.
    ''' Die Statusfile aus dem FolderAlleUserSettings\RunningFiles\Robot\. & .Filenames.StatusAnswer
    ''' sobald diese Datei bereit ist, wird sie gelesen und zuück zum Jobmanger gesendet.
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents MyStatusRequestTimer As New Timers.Timer
    Private Sub MyStatusRequest_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles MyStatusRequestTimer.Elapsed
        Try
            'Schauen ob die Status-Datei  vorhanden ist und ob mann darauf zugreiffen kann, wenn ja, so einlesen und zurück zum Jobmanager
            'versenden.

            Dim DateiStatusPrüfung As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.StatusAnswer


            If System.IO.File.Exists(DateiStatusPrüfung) Then
                'Es muss einmal sichergestellt sein, dass die Status-Message erwtet wurde.
                MyStatusRequestTimer.Stop()
                'Wenn es gelungen ist, die kompletten Daten zu senden, so Kill die Datei zurücksetzen
                'nur dann macht es Sinn weiter zu machen, wenn alles gesendet wurde.
                Dim tInfoWasSend As Boolean = ReadAndSendCurrentInformation(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.StatusAnswer, "CMM Status" & ConnectionSettingsFromSupervisor.CommandTypeSeparator)

            End If
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, ConnectionSettingsFromSupervisor.FolderAlleUserSettings)
        End Try
    End Sub
#End Region
#Region "MyActionTimer definieren und Überwachen der Action File und Senden der Daten zurück zum Job-Manager"
    ''' <summary>
    ''' Der Timer wird gestartet, nachdem gestestet wurde, dass die Datei zum überschreiben bereit ist.
    ''' Die Actionfile in FolderAlleUserSettings\RunningFiles\Robot\ & .Filenames.CMMAction
    ''' sobald diese Datei bereitist, wird sie gelesen und zuück zum Jobmanager gesendet.
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents MyActionTimer As New Timers.Timer
    Private Sub MyActionTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles MyActionTimer.Elapsed
        Try
            'Schauen ob die Status-Datei  vorhanden ist und ob mann darauf zugreiffen kann, wenn ja, so einlesen und zurück zum Jobmanager
            'versenden.

            Dim DateiStatusPrüfung As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.StatusAnswer


            If System.IO.File.Exists(DateiStatusPrüfung) Then
                'Es muss einmal sichergestellt sein, dass die Action-Message empfangen wurde.
                MyActionTimer.Stop()
                'Wenn es gelungen ist, die kompletten Daten zu senden, so Kill die Datei zurücksetzen
                'nur dann macht es Sinn weiter zu machen, wenn alles gesendet wurde.
                Dim tInfoWasSend As Boolean = ReadAndSendCurrentInformation(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.StatusAnswer, "CMM Status" & ConnectionSettingsFromSupervisor.CommandTypeSeparator)
            End If
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, ConnectionSettingsFromSupervisor.FolderAlleUserSettings)
        End Try


    End Sub
#End Region
#Region "MyErrorTimer definieren und Überwachen der Error Datei und Senden der Daten zurück zum Job-Manager"
    ''' <summary>
    ''' Der Timer wird gestartet, nachdem gestestet wurde, dass die Datei zum überschreiben bereit ist.
    ''' die Fehler-datei in FolderAlleUserSettings\RunningFiles\Robot\ & .Filenames.CMMError muss 
    ''' sobald diese Datei bereitist, wird sie gelesen und zuück zum Jobmanager gesendet.
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents MyErrorTimer As New Timers.Timer
    Dim ErrorMessageFileExixts As Boolean
    Private Sub MyErrorTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles MyErrorTimer.Elapsed
        Try
            'Schauen ob die Status-Datei  vorhanden ist und ob mann darauf zugreiffen kann, wenn ja, so einlesen und zurück zum Jobmanager
            'versenden.

            Dim DateiStatusPrüfung As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\PCDMIS\" & ConnectionSettingsFromSupervisor.Files.CMMError


            If System.IO.File.Exists(DateiStatusPrüfung) Then
                'Es muss einmal sichergestellt sein, dass die Status-Message empfangen wurde.
                If Not ErrorMessageFileExixts Then
                    'Wenn es gelungen ist, die kompletten Daten zu senden, so Kill die Datei zurücksetzen
                    'nur dann macht es Sinn weiter zu machen, wenn alles gesendet wurde.
                    Dim tInfoWasSend As Boolean = ReadAndSendCurrentInformation(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\PCDMIS\" & ConnectionSettingsFromSupervisor.Files.CMMError, "CMM Error" & ConnectionSettingsFromSupervisor.CommandTypeSeparator)
                End If
                ErrorMessageFileExixts = True

            Else
                ErrorMessageFileExixts = False
            End If
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, ConnectionSettingsFromSupervisor.FolderAlleUserSettings)
        End Try
    End Sub
#End Region
#Region "Zubehör zum Auslesen und Senden der Daten aus der STATUS, ERROR und ACTION Datei"
    ''' <summary>
    ''' Die Public Funktion versucht, die Daten aus dem einen statischen File zu lesen und zum Supervisor
    ''' zu senden. In der Datei selbst müssen alle verfügbaren Leerzeichen enthalten sein
    ''' </summary>
    ''' <param name="MessageFileFullName">MessageFileFullName=vollständige Pfad Dateiname</param>
    ''' <param name="MessageTypeString">MessageTypeString=Kopfbezeichnung zum senden, wie z.B. Error, Acion, Status</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReadAndSendCurrentInformation(MessageFileFullName As String, MessageTypeString As String) As Boolean
        Try
            'Nur dann soll die Status Datei überprüft werden, wenn sie überhaupt vorhanden ist.

            If WaitUntilFileNotInUse(MessageFileFullName) Then
                System.Threading.Thread.Sleep(100)
                Dim tSendString As String = MessageTypeString
                Dim tSendStringOld As String = tSendString

                'Es wird die Section [Status] with den einzelnen Keys von der Status-Datei eingelesen

                Dim FileNumber As Integer = FreeFile()
                Dim fileReader As List(Of String) = New List(Of String)
                FileOpen(FileNumber, MessageFileFullName, OpenMode.Input)
                Do Until EOF(FileNumber)
                    fileReader.Add(LineInput(FileNumber))
                Loop
                FileClose(FileNumber)

                Try
                    'Schauen, ob es ein oder mehrere Strings bei den Daten der CMM Status im File existieren 
                    Dim tAuswertung() As String = Split(fileReader(1), "=") 'Es wird die zweite Zeile, die Verwendung der Daten ausgelesen, da die erste Zeile die Überschrift enthält
                    If tAuswertung.Length > 1 Then
                        'Es kann nur den String mit mehreren Daten übertragen
                        For k As Integer = 1 To fileReader.Count - 1
                            'Wie viele Daten sind in der CMM Status vorhanden

                            If k <> 1 Then
                                'Status-String
                                tSendString = tSendString & ConnectionSettingsFromSupervisor.StartEndStringCommandsSeparator & fileReader(k)
                            Else
                                tSendString = MessageTypeString & fileReader(k)
                            End If
                        Next
                        tSendString = tSendString & ConnectionSettingsFromSupervisor.CommandEndString
                    Else
                        tSendString = MessageTypeString & ConnectionSettingsFromSupervisor.CommandEndString
                    End If
                Catch ex As Exception
                    tSendString = MessageTypeString & ConnectionSettingsFromSupervisor.CommandEndString
                End Try

                'Status mit Inhalt senden
                Call Send(tSendString)
                If Not MessageTypeString = "CMM Error" & ConnectionSettingsFromSupervisor.CommandTypeSeparator Then

                    'Status File wurde ausgelesen und versendet, so löschen.

                    'Bei Anwendungen muss der ACTION File nicht gekillt werden, wichtig ist nur, aus welchem
                    'Level die Anwendung gestartet wurden.

                    If System.IO.File.Exists(MessageFileFullName) Then
                        Try
                            Kill(MessageFileFullName)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Function IsComplitlyString(ByVal befehl As String) As Boolean
        Try
            Dim SeparatorPositions() As String = Split(befehl, ConnectionSettingsFromSupervisor.CommandTypeSeparator)
            Dim StartEndPositions() As String = Split(befehl, "<<:")
            Dim SeparatorExisted As Boolean
            SeparatorExisted = False
            Dim EndExisted As Boolean
            EndExisted = False

            If SeparatorPositions.Length > 1 Then

                SeparatorExisted = If(SeparatorPositions(0) = "", False, True)
            End If
            If StartEndPositions.Length > 1 Then

                EndExisted = If(StartEndPositions(UBound(StartEndPositions)) = "", True, False)
            End If

            Return (SeparatorExisted And EndExisted)

        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, ConnectionSettingsFromSupervisor.FolderAlleUserSettings)
        End Try
        Return False
    End Function
    Dim TempBefehl As String = ""
    Private WithEvents CheckStringIsNotComplitlyTimer As New Timers.Timer
    Private Sub Listen()
        Try
            If Not IsNothing(clientForCommunication.Client) Then
                While clientForCommunication.Connected
                    'Damit beim Starten des Jobmanagers jeder Job-Manager wirklich nur einmal abgearbeitet wird, dass deshalb, weil die Datei GO.ini nur einmal 
                    'durch den Supervisor versendet werden soll. Wenn dann im MeasuringJob allerdings ein Fehler auftritt, so darf denn nicht mehr auf GO vom Supervisor gewartet
                    'werden sondern mehr auf den weiteren Befehl Continue.
                    'Ev. gibt es noch einen Befehl STOP, welcher die weitere Abarbeitung des Job-Manager unterbindet.

                    Dim tServerCliendReceivedString As String = Receive()
                    If IsComplitlyString(tServerCliendReceivedString) Then
                        CheckStringIsNotComplitlyTimer.Stop()
                        TempBefehl = ""
                        Dim tSenderStarted As Boolean = RunSenderOption(tServerCliendReceivedString)
                    Else
                        TempBefehl += tServerCliendReceivedString
                        'Checken ob es sich um einen String handelt, welcher nicht überprüfbar ist.

                        Select Case IsComplitlyString(TempBefehl)
                            Case False
                                'Mit einem Timer überprüfen, ob der String in kurzer zeitt nicht komplett ist, so die Rückmeldung ausgeben.
                                If Not CheckStringIsNotComplitlyTimer.Enabled Then
                                    CheckStringIsNotComplitlyTimer.Interval = 10000
                                    CheckStringIsNotComplitlyTimer.Start()
                                End If
                            Case True
                                CheckStringIsNotComplitlyTimer.Stop()
                                Dim tSenderStarted As Boolean = RunSenderOption(TempBefehl)
                                TempBefehl = ""
                        End Select

                    End If
                End While
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub CheckStringIsNotComplitlyTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles CheckStringIsNotComplitlyTimer.Elapsed
        Try
            CheckStringIsNotComplitlyTimer.Stop()
            'Falls der Sting nicht komlett ist, so zurück zum Senden senden.
            If Not IsComplitlyString(TempBefehl) Then
                Send("wrong data format received (" & TempBefehl & ")")
            End If
            TempBefehl = ""
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, ConnectionSettingsFromSupervisor.FolderAlleUserSettings)
        End Try
    End Sub
    Private Function RunSenderOption(ByVal befehl As String) As Boolean
        Try
            Dim CHUCKNo As String = ""
            'dass nur die Befehle zum Job Manager geschickt werden, welche verfügbar sind.
            'Der Befehl kann auch Config=<name> enthalten, mit diesem Inhalt muss sichergestellt sein, 
            'dass der Befehl nur von ihm selbst gelesen wird. Es wird also die Information, welche mit diesem 
            'Befehl übertragen wird, nur für den Job-manager bestimmt sein.

            'Es muss der eingetragene Kopfbereich ebenso geprüft werden. Das Befehls-ende muss geprüft werden

            Dim tBefehlsVorderseite() As String = Split(befehl, ConnectionSettingsFromSupervisor.CommandTypeSeparator)
            Dim tBefehl1 As String = tBefehlsVorderseite(0)

            'Im tBefehlRestString kann noch die Information, welche File-Name oder Pfadname geändert werden soll, eingetragen sein
            Dim tBefehlRestString As String = Split(tBefehlsVorderseite(1), ConnectionSettingsFromSupervisor.CommandEndString)(0)

            Dim tActivJobManagerString As Boolean = GetSetting("Supervisor DE", "AUTOCell", "Activ_SUPERVISOR", CStr(False))
            Send("Received")
            Select Case clientForCommunication.Connected
                Case False
                    'Ist der Client nicht verbunden, wird kein Befehl ausgeführt
                Case True
                    'Punkt 1 verbunden und eingeschaltet, so soll mann mit Punkt 2 fortfahren
                    If Not tActivJobManagerString Then
                        Send("OFFLINE")
                    Else

                        Select Case tBefehl1.ToLower

                            Case "cmm status request"
                                Dim tStatusRequestFile As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.StatusRequest
                                Dim tFileTemp As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & System.IO.Path.GetFileNameWithoutExtension(tStatusRequestFile) & ".temp"
                                'Verwendet, dass nicht nur einmal geschaut werden muss ob die Datei zugänglich ist.
                                'Sauberer wäre , aber den StandBy Ablauf prüfen
                                IniWrite("Status type", "Status", tBefehlRestString, True, tFileTemp)
                                If System.IO.File.Exists(tStatusRequestFile) Then Kill(tStatusRequestFile)
                                Rename(tFileTemp, tStatusRequestFile)

                                MyStatusRequestTimer = New Timers.Timer
                                With MyStatusRequestTimer
                                    .Interval = 100
                                    .Start()
                                End With
                            Case "run measurement"
                                Dim tStartRunFile As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.ProgramStart
                                Dim tFileTemp As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & System.IO.Path.GetFileNameWithoutExtension(tStartRunFile) & ".temp"
                                If System.IO.File.Exists(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.ProgramStart) Then Kill(ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.ProgramStart)

                                Dim SeperatedInput() As String = Split(tBefehlRestString, ConnectionSettingsFromSupervisor.StartEndStringCommandsSeparator)

                                'Wie die Informationen in die Start-Datei geschrieben werden, wird über UseCommunicationType festgelegt.
                                Select Case ConnectionSettingsFromSupervisor.UseCommunicationType
                                    Case 0
                                        'Standard Communication Option, das heisst, die Informationen vom Supervisor werden direkt
                                        'in die Start-Datei übernommen.

                                        For i As Integer = 0 To SeperatedInput.Count - 1
                                            Select Case Split(SeperatedInput(i), "=")(0).ToLower
                                                Case "protocol file name"
                                                    IniWrite("Run settings", "Protocol file name", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "offset file name"
                                                    IniWrite("Run settings", "Offset file name", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "measuring program"
                                                    IniWrite("Run settings", "Measuring program", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "pallet position"
                                                    IniWrite("Run settings", "Pallet position", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "pallet name"
                                                    CHUCKNo = Split(SeperatedInput(i), "=")(1)
                                                Case "pallet id"
                                                    IniWrite("Run settings", "Pallet id", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "previous machine name"
                                                    IniWrite("Run settings", "Previous machine name", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "article no"
                                                    IniWrite("Run settings", "Article no", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "piece id"
                                                    IniWrite("Run settings", "Piece id", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "postprocessor id"
                                                    IniWrite("Run settings", "Postprocessor id", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "part type"
                                                    IniWrite("Run settings", "Part type", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "aux data file"
                                                    IniWrite("Run settings", "Aux Data File", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "type"
                                                    IniWrite("Run settings", "Type", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "mode"
                                                    IniWrite("Run settings", "Mode", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "additional parameters"
                                                    IniWrite("Run settings", "Additional parameters", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "projekt name"
                                                    IniWrite("Run settings", "Projekt Name", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "order name"
                                                    IniWrite("Run settings", "Order name", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "preset parameter"
                                                    IniWrite("Run settings", "Preset Parameter", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "user"
                                                    IniWrite("Run settings", "User", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "company name"
                                                    IniWrite("Run settings", "Company name", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                                Case "processing machine"
                                                    IniWrite("Run settings", "Processing machine", Split(SeperatedInput(i), "=")(1), True, tFileTemp)
                                            End Select
                                        Next

                                        Select Case ConnectionSettingsFromSupervisor.UseEverytimeCHUCKFromSupervisor
                                            Case True
                                                IniWrite("Run settings", "Pallet name", ConnectionSettingsFromSupervisor.StandardCHUCKID, True, tFileTemp)
                                            Case False
                                                If Not CHUCKNo = "" Then
                                                    'Name ersetzen.
                                                    'Erst am Schluss mit einsetzen
                                                    IniWrite("Run settings", "Pallet name", CHUCKNo, True, tFileTemp)
                                                End If
                                        End Select
                                    Case 1
                                        'Zweite Communication Option, das heisst, die Informationen werden aus der Startsetting-Datei
                                        'des Messprogramms umgerechnet.

                                        'die Umrechnungen: <measuringProgramm> in <SupTest.ini:Settings>Measuring_program" >> <SupTest.ini:Runsettings>Measuringprogramm
                                        ' 

                                        For i As Integer = 0 To SeperatedInput.Count - 1
                                            Select Case Split(SeperatedInput(i), "=")(0).ToLower
                                                Case "measuring program"

                                                    'Aus dem .TXT File jetzt das richtige Messprogramm mit dem passenden Startfile auslösen, dazu muss gelesen werden, in welchem File das Programm 
                                                    'enthalten ist.
                                                    'Wie kann erkannt werden, dass dies in einer .TXT Datei abgelegt ist.
                                                    'Wie kann erkannt werden, dass dies in einem .TXT File abgelegt ist.
                                                    If Not Split(SeperatedInput(i), "=")(1) = String.Empty Then
                                                        'Aus dem Pfadnamen muss der reine File-Name und die erweiterung ausgelesen werden
                                                        Dim FilePfadName As String = System.IO.Path.GetDirectoryName(Split(SeperatedInput(i), "=")(1))
                                                        If Not Right(FilePfadName, 1) = "\" Then FilePfadName = FilePfadName & "\"
                                                        FilePfadName = FilePfadName & System.IO.Path.GetFileNameWithoutExtension(Split(SeperatedInput(i), "=")(1)) & ConnectionSettingsFromSupervisor.StartSettingFileExtention

                                                        'FileName beinhaltet noch den gesamten Pfadnamen.
                                                        Dim weitereVariable As String = String.Empty

                                                        If System.IO.File.Exists(FilePfadName) Then
                                                            IniWrite("Runsettings", "Measuringprogram", Split(SeperatedInput(i), "=")(1), False, tFileTemp, True)
                                                            'Neues Messprogramm jetzt start file auslesen und editieren , dabei ist zu bedenken, dass die neuen Bezeichnungen
                                                            'nicht mehr no_ das Anfangsbuchstaben haben , sondern dass direkt der richtige Bezeichnungszug verwendet wird.
                                                            'neue File no ini in das richtige File schreiben.
                                                            'Zuerst mit dem mit den Protocol File anfangen - 
                                                            weitereVariable = IniRead("Settings", "Protocol_file_name", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "Protocolfilename", weitereVariable, False, tFileTemp, True)
                                                            'Offset File mit dem jeweiligen Neuen ersetzen.
                                                            weitereVariable = IniRead("Settings", "Offset_file_name", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "Offsetfilename", weitereVariable, False, tFileTemp, True)
                                                            'Pallet position ersetzen - muss so länger -da noch nicht alle Prozesse aufgesetzt sind.pallet position
                                                            'Aus der Pallette position kann rausgelesen werden, ob gemessen wird oder nicht. 
                                                            'Name ersetzen.
                                                            'sollte derzeit hier reingeschrieben werden - Achtung muss zwischengespeichert werden!!!!
                                                            weitereVariable = IniRead("Settings", "Pallet_position", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "Palletposition", weitereVariable, False, tFileTemp, True)
                                                            'Namen ersetzen.
                                                            weitereVariable = IniRead("Settings", "Pallet_name", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "Palletname", weitereVariable, False, tFileTemp, True)
                                                            'CHUCKNO muss mit überstellt werden.
                                                            CHUCKNo = weitereVariable
                                                            'Palet id ersetzen
                                                            weitereVariable = IniRead("Settings", "Pallet_id", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "Palletid", weitereVariable, False, tFileTemp, True)
                                                            'Previous machine name ersetzen
                                                            weitereVariable = IniRead("Settings", "Previous_machine_name", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "Previousmachinename", weitereVariable, False, tFileTemp, True)
                                                            'Article no ersetzen
                                                            weitereVariable = IniRead("Settings", "Article_no", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "Articleno", weitereVariable, False, tFileTemp, True)
                                                            'Piece id ersetzen
                                                            weitereVariable = IniRead("Settings", "Piece_id", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "Pieceid", weitereVariable, False, tFileTemp, True)
                                                            'Postprocessor id ersetzen
                                                            weitereVariable = IniRead("Settings", "Postprocessor_id", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "Postprocessorid", weitereVariable, False, tFileTemp, True)
                                                            'Part type ersetzen
                                                            weitereVariable = IniRead("Settings", "Part_type", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "Parttype", weitereVariable, False, tFileTemp, True)
                                                            'Aux_Data_File ersetzen
                                                            weitereVariable = IniRead("Settings", "Aux_Data_File", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "AuxDataFile", weitereVariable, False, tFileTemp, True)
                                                            'Type
                                                            weitereVariable = IniRead("Settings", "Type", FilePfadName, CStr(3))
                                                            IniWrite("Runsettings", "Type", weitereVariable, False, tFileTemp, True)
                                                            'Mode
                                                            weitereVariable = IniRead("Settings", "Mode", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "Mode", weitereVariable, False, tFileTemp, True)
                                                            'Additional_parameters
                                                            weitereVariable = IniRead("Settings", "Additional_parameters", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "Additionalparameters", weitereVariable, False, tFileTemp, True)
                                                            'Projekt_Name
                                                            weitereVariable = IniRead("Settings", "Projekt_Name", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "ProjektName", weitereVariable, False, tFileTemp, True)
                                                            'Order_name
                                                            weitereVariable = IniRead("Settings", "Order_name", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "Ordername", weitereVariable, False, tFileTemp, True)
                                                            'Preset_Parameter
                                                            weitereVariable = IniRead("Settings", "Preset_Parameter", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "PresetParameter", weitereVariable, False, tFileTemp, True)
                                                            'User
                                                            weitereVariable = IniRead("Settings", "User", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "User", weitereVariable, False, tFileTemp, True)
                                                            'Company_name
                                                            weitereVariable = IniRead("Settings", "Company_name", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "Companyname", weitereVariable, False, tFileTemp, True)
                                                            'Processing_machine
                                                            weitereVariable = IniRead("Settings", "Processing_machine", FilePfadName, String.Empty)
                                                            IniWrite("Runsettings", "Processingmachine", weitereVariable, False, tFileTemp, True)

                                                            Call PrintCommDebugFile("Setting file exists <" & FilePfadName & ">=" & CStr(System.IO.File.Exists(FilePfadName)))
                                                        Else
                                                            Dim MeasuringProgramme As String = Split(SeperatedInput(i), "=")(1)
                                                            IniWrite("Runsettings", "Measuringprogram", MeasuringProgramme, False, tFileTemp, True)
                                                            Call PrintCommDebugFile("Setting file exists <" & FilePfadName & ">=" & CStr(System.IO.File.Exists(FilePfadName)))
                                                        End If

                                                    End If
                                            End Select
                                        Next

                                        Select Case ConnectionSettingsFromSupervisor.UseEverytimeCHUCKFromSupervisor
                                            Case True
                                                IniWrite("Runsettings", "Palletname", ConnectionSettingsFromSupervisor.StandardCHUCKID, False, tFileTemp, True)
                                            Case False
                                                If CHUCKNo = "" Then
                                                    'Name ersetzen.
                                                    'Erst am Schluss mit einsetzen
                                                    IniWrite("Runsettings", "Palletname", CHUCKNo, False, tFileTemp, True)
                                                End If
                                        End Select
                                End Select

                                'Ini Informationen werden alle für die richtigen Information eingetragen.

                                If System.IO.File.Exists(tStartRunFile) Then Kill(tStartRunFile)
                                Rename(tFileTemp, tStartRunFile)
                                MyEndTimer = New Timers.Timer
                                With MyEndTimer
                                    .Interval = 1000
                                    .Start()
                                End With
                            Case "cmm action"
                                Dim tStartActionRequestFile As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & ConnectionSettingsFromSupervisor.Files.CMMAction
                                Dim tFileTemp As String = ConnectionSettingsFromSupervisor.FolderAlleUserSettings & "RunningFiles\Robot\" & System.IO.Path.GetFileNameWithoutExtension(tStartActionRequestFile) & ".temp"
                                'Verwendet, dass nicht nur einmal geschaut werden muss ob die Datei zugänglich ist.
                                'Sauberer wäre , aber den StandBy Ablauf prüfen
                                IniWrite("Action type", "Action", tBefehlRestString, True, tFileTemp)
                                If System.IO.File.Exists(tStartActionRequestFile) Then Kill(tStartActionRequestFile)
                                Rename(tFileTemp, tStartActionRequestFile)

                                'Action kann auch Ready beinhalten, dann soll nur der Wert einmal abgefragt und zurück gesendet werden.
                                If tBefehlRestString = "Goto Home Position" Then
                                    MyActionTimer = New Timers.Timer
                                    With MyActionTimer
                                        .Interval = 100
                                        .Start()
                                    End With
                                End If

                            Case Else
                        End Select
                    End If
            End Select

            'Sobald der Befehl stimmt, fange mit dem Auswerten an.
            Return True
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, ConnectionSettingsFromSupervisor.FolderAlleUserSettings)
        End Try

        Return False

    End Function
#Region "Subroutine für das Auslesen der lesbaren Informationen aus dem Befehlsstring"

    Private Function AddDataToOutputString(ByVal StartString As String, ByVal OutputString As String, ByVal NewString As String, StringType As String) As String
        Try
            If Not NewString = "" Then
                Select Case StartString = OutputString
                    Case True
                        Return OutputString & StringType & "=" & NewString
                    Case False
                        Return OutputString & ConnectionSettingsFromSupervisor.StartEndStringCommandsSeparator & StringType & "=" & NewString
                End Select
            End If

        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, ConnectionSettingsFromSupervisor.FolderAlleUserSettings)
        End Try
        Return OutputString
    End Function
#End Region
#End Region

    Private Function PrintCommDebugFile(ByVal InfoString As String) As Boolean
        Try
            Dim datum As String, Uhrzeit As String
            Dim tageswert As String = CDate(Date.Today).Day.ToString
            If tageswert.Length = 1 Then tageswert = "0" & tageswert
            Dim monatswert As String = CDate(Date.Today).Month.ToString
            If monatswert.Length = 1 Then monatswert = "0" & monatswert
            Dim jahreswert As String = CDate(Date.Today).Year.ToString


            datum = tageswert & "." & monatswert & "." & jahreswert


            Dim Stundenwert As String = TimeOfDay.Hour
            If Stundenwert.Length = 1 Then Stundenwert = "0" & Stundenwert
            Dim Minutenwert As String = TimeOfDay.Minute
            If Minutenwert.Length = 1 Then Minutenwert = "0" & Minutenwert
            Dim Sekundenwert As String = TimeOfDay.Second
            If Sekundenwert.Length = 1 Then Sekundenwert = "0" & Sekundenwert
            Uhrzeit = Stundenwert & ":" & Minutenwert & ":" & Sekundenwert

            Dim tFileName As String = PathFolderAlleUserEinstellungen("Supervisor", "")
            Dim WriteToFileDisabled As Boolean
            If Not Right(tFileName, 1) = "\" Then tFileName = tFileName & "\"
            tFileName = tFileName & "Communication\"

            Dim tAccessRights As New UserAccessRights(tFileName)
            WriteToFileDisabled = False
            Try
                WriteToFileDisabled = tAccessRights.DirectoryPermissionsExist(PathFolderAlleUserEinstellungen("Supervisor", ""), tFileName & CStr(CDate(Date.Today).ToOADate) & ".temp", "FileWrite", Nothing)
            Catch ex As Exception
                WriteToFileDisabled = False
            End Try
            If WriteToFileDisabled Then
                'Daei schreiben und löschen....

                Dim f As Integer = FreeFile()
                Try
                    If WaitUntilFileNotInUse(tFileName & CStr(CDate(Date.Today).ToOADate) & ".temp") Then
                        FileOpen(f, tFileName & CStr(CDate(Date.Today).ToOADate) & ".temp", OpenMode.Append)
                        PrintLine(f, datum & "  " & Uhrzeit & "     " & InfoString)
                        FileClose(f)
                    End If
                Catch ex As Exception
                    FileClose(f)
                End Try
            End If

            Return True
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
            Return False
        End Try
    End Function
    Public Function IsSupervisorConnectedToServer() As Boolean
        Try
            IsSupervisorConnectedToServer = IsPossibleToConnect
        Catch ex As Exception
            Call DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
            IsSupervisorConnectedToServer = False
        End Try
    End Function
    Private tTCPAdres As String
    Private tTCPPort As String
    Public Function StartMonitoringTCPIPConnectionToJobManager(ByVal TCPAdress As String, ByVal TCPPort As String) As Boolean
        Try
            tTCPAdres = TCPAdress
            tTCPPort = TCPPort
            TCPIPStartTimer = New Timers.Timer
            With TCPIPStartTimer
                .Interval = 1000
                .Start()
            End With
            StartMonitoringTCPIPConnectionToJobManager = True
        Catch ex As Exception
            StartMonitoringTCPIPConnectionToJobManager = False
        End Try

    End Function
    Public Function StopConnectingAsClient() As Boolean
        Try
            'Überprüfen, ob der Client bereits verbunden ist - falls, anzeigen, dass der Client bereits verbunden ist und server nicht mehr starten .
            'Nur wennn nicht es ist, dann server starten
            MyEndTimer.Stop()
            MyStatusRequestTimer.Stop()
            MyActionTimer.Stop()
            MyErrorTimer.Stop()
            clientForCommunication.Close()
            stream.Close()
            streamw.Close()
            streamr.Close()
        Catch ex As Exception

        End Try
        Return False
    End Function
#Region "Überwachen, dass die Verbindung zum Jobmanager verfügbar ist. IsPosibelToConnect"
    Private WithEvents TCPIPStartTimer As Timers.Timer
    Private Sub TCPIPStartTimer_Tick(sender As Object, e As System.EventArgs) Handles TCPIPStartTimer.Elapsed
        Try
            If Not IsNothing(clientForCommunication) Then
                Try
                    IsPossibleToConnect = clientForCommunication.Connected
                Catch ex As Exception
                    IsPossibleToConnect = False
                End Try

            Else
                IsPossibleToConnect = False
            End If
        Catch ex As Exception
            IsPossibleToConnect = False
        End Try
    End Sub
#End Region

End Class
