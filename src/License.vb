''' <summary>
''' Creates and checks coded software license files. WriteLicenseRequestFile asks the user for a
''' target path and writes ten lines: a header line and the software key, both coded with CodeKey,
''' then the remaining license fields, coded with the license's own software key. Each line has its
''' last character removed before it is written. ReadLicenseOrLicenseRequestFile reads the same
''' ten-line layout plus any extra option lines and decodes each line after appending "=". It then
''' checks the header, software key, dongle ID, version and expiry date in that order. Both methods
''' use file number 1 and the shared LicenseSettings fields, and the reader builds its result in the
''' class field LicenseData, which it resets at the start of each read.
''' </summary>
Public Class License
    Dim PCDMISDongleExistiert As Boolean = True

    ''' <summary>
    ''' Caller-supplied message texts for InfoLicenseFalse; CommentTitle is the caption of every
    ''' message, and the two CommentExpiryDateWillBeExceeded parts are joined around the remaining
    ''' day count with single spaces.
    ''' </summary>
    Public Structure MSGBoxComments
        Dim CommentTitle As String
        Dim CommentFalseSoftwareCodeKey As String
        Dim CommentFalsePortlockID As String
        Dim CommentApplicationMajorVersionIsHigherThanInLicense As String
        Dim CommentExpiryDateExceeded As String
        Dim CommentExpiryDateWillBeExceeded1 As String
        Dim CommentExpiryDateWillBeExceeded2 As String
    End Structure

    ''' <summary>
    ''' Result of a license read. Valid is only True after every check passes, and ValidDays holds
    ''' either a day count as text or the literal unlimited marker from the file.
    ''' </summary>
    Public Structure LicenseInfos
        Dim ValidDays As String
        Dim Valid As Boolean
        Dim DongleID As String
        Dim OrderNumber As String
        Dim Version As Integer
        Dim Type As Integer
        Dim Volume As Integer
        Dim CustomerName As String
        Dim Plant As String
        Dim ExpiryDate As String
        Dim SoftwareKey As String
    End Structure
    ''' <summary>
    ''' Reused by every call to ReadLicenseOrLicenseRequestFile and reset there before filling;
    ''' WriteLicenseRequestFile takes a parameter of the same name that hides this field.
    ''' </summary>
    Dim LicenseData As LicenseInfos


    ''' <summary>
    ''' Writes the fields of LicenseData to a file chosen in a save dialog, using the ten-line
    ''' layout the reader expects. It returns True both when the file is written and when the dialog
    ''' is cancelled; False comes only from an exception outside the inner Try blocks, which is also
    ''' logged.
    ''' </summary>
    Public Function WriteLicenseRequestFile(ByVal OutputFile As String, ByVal FolderAlleUserSettings As String, ByVal CodeKey As Integer, ByVal LicenseData As LicenseInfos) As Boolean
        Try
            Dim Datei As New SaveFileDialog
            With Datei
                .Filter = "Lizenzdatei Name ((*.dat)|*.DAT|All files|*.*"
                .FileName = OutputFile
                If .ShowDialog = DialogResult.OK Then
                    ' The header and the software key are coded with CodeKey, while all later
                    ' fields use LicenseData.SoftwareKey. The reader relies on this: it first
                    ' decodes the software key with CodeKey and then uses that result as the key
                    ' for the other fields.
                    LicenseSettings.sLizenzAnfrageStartInfo = CodeString(StringErgaenzen(FolderAlleUserSettings, "Software Lizenzanfrage NET Version"), CodeKey)
                    LicenseSettings.sSoftwareschluessel = CodeString(StringErgaenzen(FolderAlleUserSettings, LicenseData.SoftwareKey), CodeKey)
                    LicenseSettings.sDongleID = CodeString(StringErgaenzen(FolderAlleUserSettings, LicenseData.DongleID), LicenseData.SoftwareKey)
                    LicenseSettings.sOrderNumber = CodeString(StringErgaenzen(FolderAlleUserSettings, LicenseData.OrderNumber), LicenseData.SoftwareKey)
                    LicenseSettings.sLizenzVersion = CodeString(StringErgaenzen(FolderAlleUserSettings, LicenseData.Version), LicenseData.SoftwareKey)
                    LicenseSettings.sLizenzArt = CodeString(StringErgaenzen(FolderAlleUserSettings, LicenseData.Type), LicenseData.SoftwareKey)
                    LicenseSettings.sLizenzUmfang = CodeString(StringErgaenzen(FolderAlleUserSettings, LicenseData.Volume), LicenseData.SoftwareKey)
                    LicenseSettings.sAblaufdatum = CodeString(StringErgaenzen(FolderAlleUserSettings, LicenseData.ExpiryDate), LicenseData.SoftwareKey)
                    LicenseSettings.sKundenname = CodeString(StringErgaenzen(FolderAlleUserSettings, LicenseData.CustomerName), LicenseData.SoftwareKey)
                    LicenseSettings.sWerk = CodeString(StringErgaenzen(FolderAlleUserSettings, LicenseData.Plant), LicenseData.SoftwareKey)
                    ' Each coded string loses its final character here, and the reader appends "="
                    ' to every line before decoding. These two steps must stay paired. A coded
                    ' string of length zero would make Length - 1 negative and throw, which ends
                    ' up in the outer Catch.
                    LicenseSettings.sSoftwareschluessel = Left(LicenseSettings.sSoftwareschluessel, LicenseSettings.sSoftwareschluessel.Length - 1)
                    LicenseSettings.sLizenzAnfrageStartInfo = Left(LicenseSettings.sLizenzAnfrageStartInfo, LicenseSettings.sLizenzAnfrageStartInfo.Length - 1)
                    LicenseSettings.sDongleID = Left(LicenseSettings.sDongleID, LicenseSettings.sDongleID.Length - 1)
                    LicenseSettings.sOrderNumber = Left(LicenseSettings.sOrderNumber, LicenseSettings.sOrderNumber.Length - 1)
                    LicenseSettings.sLizenzVersion = Left(LicenseSettings.sLizenzVersion, LicenseSettings.sLizenzVersion.Length - 1)
                    LicenseSettings.sLizenzArt = Left(LicenseSettings.sLizenzArt, LicenseSettings.sLizenzArt.Length - 1)
                    LicenseSettings.sLizenzUmfang = Left(LicenseSettings.sLizenzUmfang, LicenseSettings.sLizenzUmfang.Length - 1)
                    LicenseSettings.sAblaufdatum = Left(LicenseSettings.sAblaufdatum, LicenseSettings.sAblaufdatum.Length - 1)
                    LicenseSettings.sKundenname = Left(LicenseSettings.sKundenname, LicenseSettings.sKundenname.Length - 1)
                    LicenseSettings.sWerk = Left(LicenseSettings.sWerk, LicenseSettings.sWerk.Length - 1)
                    Try
                        ' Every file operation sits in its own Try with an empty Catch. A failed
                        ' open or write is therefore ignored, and the later PrintLine calls on
                        ' file number 1 fail silently as well.
                        FileOpen(1, .FileName, OpenMode.Output)
                    Catch ex As Exception
                    End Try
                    Try
                        ' The line order here must match the LineInput order in
                        ' ReadLicenseOrLicenseRequestFile: header, software key, dongle ID, order
                        ' number, version, type, volume, expiry date, customer, plant.
                        PrintLine(1, LicenseSettings.sLizenzAnfrageStartInfo)
                    Catch ex As Exception
                    End Try
                    Try
                        PrintLine(1, LicenseSettings.sSoftwareschluessel)
                    Catch ex As Exception
                    End Try
                    Try
                        PrintLine(1, LicenseSettings.sDongleID)
                    Catch ex As Exception
                    End Try
                    Try
                        PrintLine(1, LicenseSettings.sOrderNumber)
                    Catch ex As Exception
                    End Try
                    Try
                        PrintLine(1, LicenseSettings.sLizenzVersion)
                    Catch ex As Exception
                    End Try
                    Try
                        PrintLine(1, LicenseSettings.sLizenzArt)
                    Catch ex As Exception
                    End Try
                    Try
                        PrintLine(1, LicenseSettings.sLizenzUmfang)
                    Catch ex As Exception
                    End Try
                    Try
                        PrintLine(1, LicenseSettings.sAblaufdatum)
                    Catch ex As Exception
                    End Try
                    Try
                        PrintLine(1, LicenseSettings.sKundenname)
                    Catch ex As Exception
                    End Try
                    Try
                        PrintLine(1, LicenseSettings.sWerk)
                    Catch ex As Exception
                    End Try
                    Try
                        FileClose(1)
                    Catch ex As Exception
                    End Try
                End If
            End With
            Return True
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns True only when PortlockID equals the text of CStr(True) or CStr(False). A Nothing
    ''' PortlockID compares like an empty string and gives False. The reader skips all license
    ''' checks when this is True.
    ''' </summary>
    Private Function PortlockIDIsBoolean(ByVal FolderAlleUserSettings As String, ByVal PortlockID As String) As Boolean
        Try
            Try
                Select Case PortlockID
                    Case CStr(True), CStr(False)
                        Return True
                    Case Else
                        Return False
                End Select
            Catch ex As Exception
                Return False
            End Try
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Reads and validates a license file from APPPath, or builds fixed license values when
    ''' IsDemoDongle reports True. Each failed check sets Valid to False and returns at once, some
    ''' checks after showing a message, others silently. Any exception is logged and also yields an
    ''' invalid result.
    ''' </summary>
    Public Function ReadLicenseOrLicenseRequestFile(ByVal LicenseOrLicenseRequestFile As String, ByVal APPPath As String, ByVal FolderAlleUserSettings As String, ByVal CodeKey As Integer, ByVal SoftwareCodeKey As Integer, ByVal ApplicationInfoVersionMajor As Integer, ByVal CommentsMSGBox As MSGBoxComments, Optional ByVal MSGBOXInfoPCDMISHasToBeStarted As String = Nothing) As LicenseInfos
        Dim TypePCDMISExists As Boolean
        Try

            Dim ExpiryDate As Date
            Dim foundExpiryDate As Date = Today
            Dim x As Integer
            Dim Temp As String
            Dim xx As Integer

            ' Both folders get a trailing backslash so the later concatenations form valid paths.
            If Right(FolderAlleUserSettings, 1) <> "\" Then
                FolderAlleUserSettings = FolderAlleUserSettings & "\"
            End If
            If Right(APPPath, 1) <> "\" Then
                APPPath = APPPath & "\"
            End If
            ' The extension check ignores case. For example, "Lizenz" becomes "Lizenz.dat", while
            ' "Lizenz.DAT" stays unchanged.
            If Right(LicenseOrLicenseRequestFile.ToLower(), 4) <> ".dat" Then
                LicenseOrLicenseRequestFile = LicenseOrLicenseRequestFile & ".dat"
            End If
            LicenseSettings.LizenzStartInfo = "Softwarelizenz NET Version"
            LicenseSettings.LizenzAnfrageStartInfo = "Software Lizenzanfrage NET Version"
            If IsNothing(MSGBOXInfoPCDMISHasToBeStarted) = False Then
                LicenseSettings.PortlockID = DongleID(FolderAlleUserSettings, MSGBOXInfoPCDMISHasToBeStarted)
            Else
                LicenseSettings.PortlockID = DongleID(FolderAlleUserSettings, Nothing)
            End If

            ' Resets the shared structure to default values (Valid False, strings Nothing, numbers
            ' 0), so values from an earlier read do not carry over.
            LicenseData = Nothing

            ' When the dongle ID reads as a Boolean text, this whole block is skipped and the
            ' function falls through to the invalid result at the end.
            If PortlockIDIsBoolean(FolderAlleUserSettings, LicenseSettings.PortlockID) = False Then

                ' A dongle ID of "0" is replaced by the result of GetPCInformations before it is
                ' stored and compared.
                If LicenseSettings.PortlockID = "0" Then
                    LicenseSettings.PortlockID = GetPCInformations()
                End If
                LicenseData.DongleID = LicenseSettings.PortlockID

                If IsDemoDongle(APPPath, FolderAlleUserSettings) = False Then

                    ' A missing file returns an invalid result without any message box.
                    If System.IO.File.Exists(APPPath & LicenseOrLicenseRequestFile) = False Then
                        LicenseData.Valid = False
                        Return LicenseData
                    Else
                        FileOpen(1, APPPath & LicenseOrLicenseRequestFile, OpenMode.Input)
                        LicenseSettings.sLizenzStartInfo = LineInput(1)
                        LicenseSettings.sSoftwareschluessel = LineInput(1)
                        LicenseSettings.sDongleID = LineInput(1)
                        LicenseSettings.sOrderNumber = LineInput(1)
                        LicenseSettings.sLizenzVersion = LineInput(1)
                        LicenseSettings.sLizenzArt = LineInput(1)
                        LicenseSettings.sLizenzUmfang = LineInput(1)
                        LicenseSettings.sAblaufdatum = LineInput(1)
                        LicenseSettings.sKundenname = LineInput(1)
                        LicenseSettings.sWerk = LineInput(1)

                        ' x starts at -1 so the first extra line lands at index 0. ZusatzOption is
                        ' resized together with sZusatzOption, which gives the decoding loop below
                        ' the same length. Without extra lines, neither array is touched here.
                        x = -1
                        Do While Not EOF(1)
                            x = x + 1
                            ReDim Preserve LicenseSettings.sZusatzOption(x)
                            ReDim Preserve LicenseSettings.ZusatzOption(x)
                            LicenseSettings.sZusatzOption(x) = LineInput(1)
                        Loop
                        FileClose(1)

                        ' The decoded first line must equal the LizenzStartInfo text set above;
                        ' otherwise the file is rejected silently. Every decode appends "=" to
                        ' undo the character the writer removed.
                        If LicenseSettings.LizenzStartInfo = Trim(EncodeString(LicenseSettings.sLizenzStartInfo & "=", CodeKey)) Then
                            LicenseSettings.Softwareschluessel = Trim(EncodeString(LicenseSettings.sSoftwareschluessel & "=", CodeKey))
                            LicenseSettings.DongleID = Trim(EncodeString(LicenseSettings.sDongleID & "=", LicenseSettings.Softwareschluessel))
                            LicenseSettings.OrderNumber = Trim(EncodeString(LicenseSettings.sOrderNumber & "=", LicenseSettings.Softwareschluessel))
                            LicenseSettings.LizenzVersion = Trim(EncodeString(LicenseSettings.sLizenzVersion & "=", LicenseSettings.Softwareschluessel))
                            LicenseSettings.LizenzArt = Trim(EncodeString(LicenseSettings.sLizenzArt & "=", LicenseSettings.Softwareschluessel))
                            LicenseSettings.LizenzUmfang = Trim(EncodeString(LicenseSettings.sLizenzUmfang & "=", LicenseSettings.Softwareschluessel))
                            LicenseSettings.Ablaufdatum = Trim(EncodeString(LicenseSettings.sAblaufdatum & "=", LicenseSettings.Softwareschluessel))
                            LicenseSettings.Kundenname = Trim(EncodeString(LicenseSettings.sKundenname & "=", LicenseSettings.Softwareschluessel))
                            LicenseSettings.Werk = Trim(EncodeString(LicenseSettings.sWerk & "=", LicenseSettings.Softwareschluessel))

                            If Not IsNothing(LicenseSettings.ZusatzOption) Then
                                For xx = 0 To LicenseSettings.ZusatzOption.Length - 1
                                    ' Each decoded option has the form "dongle;option". For
                                    ' example, "ABC;Opt1" stores "ABC" in DongleIDOption and
                                    ' "Opt1" in ZusatzOption. A decoded value without ";" makes
                                    ' index 1 out of range, and the outer Catch then logs it and
                                    ' returns invalid.
                                    Temp = Trim(EncodeString(LicenseSettings.sZusatzOption(xx) & "=", LicenseSettings.Softwareschluessel))
                                    ReDim Preserve LicenseSettings.DongleIDOption(xx)
                                    LicenseSettings.DongleIDOption(xx) = Split(Temp, ";")(0)
                                    LicenseSettings.ZusatzOption(xx) = Split(Temp, ";")(1)
                                Next
                            End If
                        Else
                            LicenseData.Valid = False
                            Return LicenseData
                        End If


                    End If
                Else
                    ' With IsDemoDongle True, no file is read. The fields are filled so that the
                    ' software key, dongle ID and version checks below all pass: the key equals
                    ' SoftwareCodeKey, the ID equals PortlockID, and the version equals the
                    ' application's major version.
                    LicenseSettings.Softwareschluessel = SoftwareCodeKey
                    LicenseSettings.DongleID = LicenseSettings.PortlockID
                    LicenseSettings.OrderNumber = "Demodongle"
                    LicenseSettings.LizenzVersion = ApplicationInfoVersionMajor
                    LicenseSettings.LizenzArt = 1
                    LicenseSettings.LizenzUmfang = 3
                    LicenseSettings.Kundenname = "Muster Messtechnik GmbH"
                    LicenseSettings.Werk = "Muster Messtechnik GmbH"
                End If

                If SoftwareCodeKey <> LicenseSettings.Softwareschluessel Then
                    Call InfoLicenseFalse(CommentsMSGBox.CommentFalseSoftwareCodeKey, CommentsMSGBox.CommentTitle)
                    LicenseData.Valid = False
                    Return LicenseData
                End If

                ' The dongle ID comparison ignores case. A mismatch is rejected only while
                ' TypePCDMISExists is False.
                If LicenseSettings.PortlockID.ToLower <> LicenseSettings.DongleID.ToLower() Then
                    If TypePCDMISExists = False Then
                        Call InfoLicenseFalse(CommentsMSGBox.CommentFalsePortlockID, CommentsMSGBox.CommentTitle)
                        LicenseData.Valid = False
                        Return LicenseData
                    End If
                End If

                ' The license version is the highest major version it allows. For example,
                ' application 5 is rejected with license version 4, but accepted with version 5 or
                ' 6.
                If ApplicationInfoVersionMajor > LicenseSettings.LizenzVersion Then
                    Call InfoLicenseFalse(CommentsMSGBox.CommentApplicationMajorVersionIsHigherThanInLicense, CommentsMSGBox.CommentTitle)
                    LicenseData.Valid = False
                    Return LicenseData
                End If

                ' An expiry text of "unbegrenzt", in any case, means no expiry and skips the date
                ' checks. Otherwise the stored text goes through ConvertDateTimeToCulture with
                ' "de-DE" and the current culture name before CDate parses it.
                If LicenseSettings.Ablaufdatum.ToLower() <> "unbegrenzt".ToLower() Then
                    ExpiryDate = CDate(ConvertDateTimeToCulture(LicenseSettings.Ablaufdatum, "de-DE", System.Globalization.CultureInfo.CurrentCulture.Name))
                    foundExpiryDate = Today
                    Dim aa As Integer = ExpiryDate.ToOADate()
                    Dim bb As Integer = foundExpiryDate.ToOADate()


                    ' OA dates count days, and Today has no time part, so the difference is whole
                    ' days. For example, expiry on the 10th and today the 12th gives ValidDays
                    ' "-2" and an invalid result, with no message.
                    If ((foundExpiryDate.ToOADate()) > (ExpiryDate.ToOADate())) Then
                        LicenseData.Valid = False
                        LicenseData.ValidDays = CStr(ExpiryDate.ToOADate() - foundExpiryDate.ToOADate())
                        Return LicenseData
                    Else

                        ' For 0 to 5 days left, a warning is shown but the license stays valid.
                        ' For example, expiry on the 15th and today the 12th shows the day count
                        ' 3. A license that expires today (0 days) is still accepted.
                        If ((ExpiryDate.ToOADate() - foundExpiryDate.ToOADate()) >= 0 And ExpiryDate.ToOADate() - foundExpiryDate.ToOADate() <= 5) Then
                            LicenseData.ValidDays = CStr(ExpiryDate.ToOADate() - foundExpiryDate.ToOADate())
                            Call InfoLicenseFalse(CommentsMSGBox.CommentExpiryDateWillBeExceeded1 & " " & LicenseData.ValidDays & " " & CommentsMSGBox.CommentExpiryDateWillBeExceeded2, CommentsMSGBox.CommentTitle)
                        End If

                    End If
                End If

                LicenseData.CustomerName = LicenseSettings.Kundenname
                LicenseData.Type = LicenseSettings.LizenzArt
                LicenseData.Volume = LicenseSettings.LizenzUmfang
                LicenseData.Version = LicenseSettings.LizenzVersion
                LicenseData.OrderNumber = LicenseSettings.OrderNumber
                LicenseData.ExpiryDate = LicenseSettings.Ablaufdatum
                LicenseData.Plant = LicenseSettings.Werk

                ' ValidDays is set again for the returned result: the unlimited marker text as it
                ' stands in the file, or the day count computed against today.
                Select Case LicenseSettings.Ablaufdatum.ToLower()
                    Case "unbegrenzt"
                        LicenseData.ValidDays = LicenseSettings.Ablaufdatum
                    Case Else
                        ExpiryDate = CDate(ConvertDateTimeToCulture(LicenseSettings.Ablaufdatum, "de-DE", System.Globalization.CultureInfo.CurrentCulture.Name))
                        LicenseData.ValidDays = CStr(ExpiryDate.ToOADate() - foundExpiryDate.ToOADate())
                End Select
                LicenseData.Valid = True
                Return LicenseData
            End If
        Catch ex As Exception
            ' Logs the stack trace to the user settings folder; the code below then returns
            ' LicenseData with Valid False, keeping any fields already filled.
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
        LicenseData.Valid = False
        Return LicenseData
    End Function


End Class
