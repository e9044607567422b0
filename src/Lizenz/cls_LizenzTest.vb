Option Strict On

Imports PCDLRN
Imports System.IO
Imports Microsoft.Win32
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices

Namespace Lizenz
''' <summary>
''' Holds the license check entry point, which reads and writes the shared variables of
''' LicenseSettings, so other code can read the decoded license fields after the call returns.
''' </summary>
Public Class cls_LizenzTest

  ''' <summary>
  ''' Returns either the single text "False" for an early rejection, or "True"/"False" as text
  ''' followed by nine semicolon-separated info fields and then any extra options. The language
  ''' strings are message texts and captions passed on in pairs (0/1, 2/3, 4/5, 6/7, 11/5) and a
  ''' triple (8/9/10). APPAdresse is joined directly to LizenzName, so it must already end with a
  ''' separator when it names a folder.
  ''' </summary>
  Public Shared Function Lizenz_ueberpruefen _
      (ByVal LizenzName As String, _
       ByVal APPAdresse As String, _
        gintProductCode As Integer, _
        ProduktHauptversion As Integer, _
       ByVal Language_Strings_For_MessageBoxen_0 As String, _
       ByVal Language_Strings_For_MessageBoxen_1 As String, _
       ByVal Language_Strings_For_MessageBoxen_2 As String, _
       ByVal Language_Strings_For_MessageBoxen_3 As String, _
       ByVal Language_Strings_For_MessageBoxen_4 As String, _
       ByVal Language_Strings_For_MessageBoxen_5 As String, _
       ByVal Language_Strings_For_MessageBoxen_6 As String, _
       ByVal Language_Strings_For_MessageBoxen_7 As String, _
       ByVal Language_Strings_For_MessageBoxen_8 As String, _
       ByVal Language_Strings_For_MessageBoxen_9 As String, _
       ByVal Language_Strings_For_MessageBoxen_10 As String, _
       ByVal Language_Strings_For_MessageBoxen_11 As String) As String


    ' Used only as the value True that the ElseIf below compares against.
    Dim LizenzDateiVorhanden As Boolean = True

    Dim blnPcDMISOffen As Boolean

    Dim counter, counterC As Integer

    Dim strOption As String

    Dim intSicherung As Integer
    Dim blnLizenzMaxAnzeige As Boolean
    Dim blnLizenzNEGVorhanden As Boolean

    ' Checked before GetDongleID because that call attaches to the running application through
    ' GetObject.
    blnPcDMISOffen = PCDMISOffenPrueffen()

    'Es soll die Warnung ausgegeben werden, wenn PCDMIS nicht aktiv ist.
    If Not blnPcDMISOffen Then
      InfoPCDMISNichtAktiv(Language_Strings_For_MessageBoxen_0, Language_Strings_For_MessageBoxen_1)
      Return CStr(False)
    End If

    blnLizenzNEGVorhanden = False

    ' This is a global, so it is reset here and becomes True only in the list-file branch further
    ' down.
    DemoDongleVerwendet = False

    ' Fills PortlockID from the application's port lock. If the version test fails, PortlockID
    ' keeps whatever value it already held.
    GetDongleID(Language_Strings_For_MessageBoxen_0, Language_Strings_For_MessageBoxen_1, _
                 Language_Strings_For_MessageBoxen_2, Language_Strings_For_MessageBoxen_3)

    ' Keys for the ".cdl" list file: each line is decoded with iString, and that result is decoded
    ' again with iSchluessel.
    Dim iSchluessel As Integer = 21
    Dim iString As Integer = &H9A

    ' Cleared so decoded text from an earlier call cannot match the port lock ID.
    SchluesselDaten = ""
    Entschluesselt = ""

#Region "Lizenzdatei öffnen und auf den Dongle kontrollieren"
    ' ********************************************************************************
    ' Lizenzdatei öffnen und auf den Dongle kontrollieren
    ' ********************************************************************************

    If File.Exists(APPAdresse & LizenzName & ".cdl") = False Then
      blnLizenzNEGVorhanden = False
    ElseIf File.Exists(APPAdresse & LizenzName & ".cdl") = LizenzDateiVorhanden Then
      ' File number 1 is reused for the main license file below, so this file is closed before
      ' that one is opened.
      FileOpen(1, APPAdresse & LizenzName & ".cdl", OpenMode.Input, OpenAccess.Default, OpenShare.Default)

      ' The first line of the list file holds the expiry date, not a dongle ID, so it goes to
      ' Ablaufdatum and is never compared in the loop.
      SchluesselDaten = LineInput(1)
      Entschluesselt = Trim(cls_StringCodierenEnkodieren.Decrypt(SchluesselDaten, iString))
      Ablaufdatum = Trim(cls_StringCodierenEnkodieren.Decrypt(Entschluesselt, iSchluessel))

      Do While EOF(1) = False

        SchluesselDaten = LineInput(1)
        Entschluesselt = Trim(cls_StringCodierenEnkodieren.Decrypt(SchluesselDaten, iString))
        Entschluesselt = Trim(cls_StringCodierenEnkodieren.Decrypt(Entschluesselt, iSchluessel))


        ' A case-insensitive match between a decoded list line and the port lock ID marks a list
        ' license. That skips reading the main license file and the dongle comparison.
        If PortlockID.ToLower = Entschluesselt.ToLower Then

          blnLizenzNEGVorhanden = True

          Exit Do

        End If

      Loop

      FileClose(1)

    End If

    ' Hier wird die Lizenzdatei auf vorhandensein überprüft
    If blnLizenzNEGVorhanden = False Then
      ' The main license file is looked up without any extension, unlike the ".cdl" list file.
      GepruefterPfad = APPAdresse & LizenzName
      Adressentest = File.Exists(GepruefterPfad)

    Else
      Adressentest = True

    End If

    ' With neither a license file nor a list match, the result is "False" and all checks are
    ' skipped, but the info fields are still appended below.
    If Adressentest = False Then

      If blnLizenzNEGVorhanden = False Then
        LizenzVorhandern = CStr(False)
      End If

    Else

      LizenzVorhandern = CStr(True)

      ' Lizenzdatei öffnen
      On Error Resume Next

      ' Lizenzdatei öffnen
      If blnLizenzNEGVorhanden = False Then
        FileOpen(1, GepruefterPfad, OpenMode.Input, OpenAccess.Default, OpenShare.Default)

        ' There are ten fixed header lines in this order. Each is kept encoded until the file is
        ' closed and is then decoded below.
        sLizenzStartInfo = LineInput(1)
        sSoftwareschluessel = LineInput(1)
        sDongleID = LineInput(1)
        sOrderNumber = LineInput(1)
        sLizenzVersion = LineInput(1)
        sLizenzArt = LineInput(1)
        sLizenzUmfang = LineInput(1)
        sAblaufdatum = LineInput(1)
        sKundenname = LineInput(1)
        sWerk = LineInput(1)

        ' Starts at -1 so the first extra line lands at index 0. Both arrays grow together, so
        ' with two extra lines each has indices 0 and 1 and length 2.
        Dim Option2 As Integer = -1

        Do While EOF(1) = False
          Option2 = Option2 + 1
          ReDim Preserve sZusatzOption(CInt(Option2))
          ReDim Preserve ZusatzOption(CInt(Option2))

          sZusatzOption(Option2) = LineInput(1)

        Loop

        FileClose(1)
        On Error GoTo 0

        ' "=" is appended before Base64 decoding because the stored lines lack one trailing pad
        ' character. The first line must decode with the fixed key to LizenzStartInfo before any
        ' other field is decoded.
        If LizenzStartInfo = Trim(cls_StringCodierenEnkodieren.Decrypt(sLizenzStartInfo & "=", KodiernummerFuerSchluessel)) Then

          ' The decoded software key becomes the key for every later field, so a wrong value
          ' garbles them all. Non-numeric text makes CInt raise an exception, which leaves the
          ' function.
          Softwareschluessel = CInt(Trim(cls_StringCodierenEnkodieren.Decrypt(sSoftwareschluessel & "=", KodiernummerFuerSchluessel)))
          DongleID = Trim(cls_StringCodierenEnkodieren.Decrypt(sDongleID & "=", Softwareschluessel))
          OrderNumber = Trim(cls_StringCodierenEnkodieren.Decrypt(sOrderNumber & "=", Softwareschluessel))
          LizenzVersion = CInt(Trim(cls_StringCodierenEnkodieren.Decrypt(sLizenzVersion & "=", Softwareschluessel)))
          LizenzArt = CInt(Trim(cls_StringCodierenEnkodieren.Decrypt(sLizenzArt & "=", Softwareschluessel)))
          LizenzUmfang = CInt(Trim(cls_StringCodierenEnkodieren.Decrypt(sLizenzUmfang & "=", Softwareschluessel)))
          Ablaufdatum = Trim(cls_StringCodierenEnkodieren.Decrypt(sAblaufdatum & "=", Softwareschluessel))
          Kundenname = Trim(cls_StringCodierenEnkodieren.Decrypt(sKundenname & "=", Softwareschluessel))
          Werk = Trim(cls_StringCodierenEnkodieren.Decrypt(sWerk & "=", Softwareschluessel))

          ' Each option decodes to "dongle;option": the first part goes to DongleIDOption and the
          ' second replaces the slot in ZusatzOption. For example, "ABC;Opt1" gives "ABC" and
          ' "Opt1". A line with no semicolon makes the index (1) raise an exception.
          If Not IsNothing(ZusatzOption) Then

            For counter = 0 To ZusatzOption.Length - 1

              strOption = Trim(cls_StringCodierenEnkodieren.Decrypt(sZusatzOption(counter) & "=", Softwareschluessel))
              ReDim Preserve DongleIDOption(counter)
              DongleIDOption(counter) = Split(strOption, ";")(0)
              ZusatzOption(counter) = Split(strOption, ";")(1)

            Next

          End If

        Else

          InfoLizenzPasstNicht(Language_Strings_For_MessageBoxen_4, Language_Strings_For_MessageBoxen_5)
          LizenzVorhandern = CStr(False)
          Return CStr(False)

        End If

      Else
        ' List licenses take the caller's product code and version and PortlockID as DongleID, so
        ' the product, dongle and version checks below cannot reject them. Ablaufdatum keeps the
        ' date from the list file's first line.
        DemoDongleVerwendet = True

        Softwareschluessel = gintProductCode
        DongleID = PortlockID
        OrderNumber = "Demodongle"
        LizenzVersion = ProduktHauptversion
        LizenzArt = 1
        LizenzUmfang = 3
        Ablaufdatum = Ablaufdatum
        Kundenname = "Hexagon"
        Werk = "Hexagon"

      End If

#Region "Überprüfungen"

      ' The product code stored in the license must equal the caller's code exactly.
      If gintProductCode <> Softwareschluessel Then

        InfoLizenzPasstNicht(Language_Strings_For_MessageBoxen_4, Language_Strings_For_MessageBoxen_5)
        LizenzVorhandern = CStr(False)
        Return CStr(False)

      End If

      ' A dongle mismatch is tolerated only for list licenses, and in that branch DongleID already
      ' equals PortlockID.
      If PortlockID.ToLower <> DongleID.ToLower Then

        ' Hier wird überprüft ob die Lizenzdatei eine NEG-Lizenzdatei ist. Wenn ja, soll der Dongle nicht überprüft werden
        If blnLizenzNEGVorhanden = False Then
          InfoDonglePastNichtZuLizenz(Language_Strings_For_MessageBoxen_6, _
                                       Language_Strings_For_MessageBoxen_7)
          LizenzVorhandern = CStr(False)
          Return CStr(False)

        End If

      End If

      ' A license covers its own major version and every lower one. For example, license version 5
      ' accepts product versions 3 to 5 and rejects 6.
      If ProduktHauptversion > LizenzVersion Then

        InfoLizenzPasstNicht(Language_Strings_For_MessageBoxen_11, Language_Strings_For_MessageBoxen_5)
        LizenzVorhandern = CStr(False)
        Return CStr(False)

      End If

      ' "unbegrenzt" in any letter case means no expiry. Any other value must be in dd.MM.yyyy
      ' form, or ParseExact raises an exception.
      If Ablaufdatum.ToLower <> "unbegrenzt".ToLower Then

        Dim dblStartinAccessdatum As Double
        Dim dblJetztAccessdatum As Double
        ' OLE automation dates count days, so the difference gives the days remaining. For
        ' example, an expiry of 10.03 checked on 07.03 gives 3.
        dblStartinAccessdatum = DateTime.ParseExact(Ablaufdatum, "dd.MM.yyyy", Nothing).ToOADate()
        dblJetztAccessdatum = CType(Today, DateTime).ToOADate

        'Überprüfen ob die anrechruechnenden Tage Größer oder kliener als xx Tage sind.
        If CType(Today, DateTime).ToOADate > dblStartinAccessdatum Then

          InfoLizenzAbgelaufen((dblStartinAccessdatum - CType(Today, DateTime).ToOADate), Language_Strings_For_MessageBoxen_8, Language_Strings_For_MessageBoxen_9, Language_Strings_For_MessageBoxen_10)
          LizenzVorhandern = CStr(False)

        End If
        ' Warns during the last five days, including the expiry day itself (difference 0), without
        ' failing the check.
        If (dblStartinAccessdatum - CType(Today, DateTime).ToOADate >= 0 And dblStartinAccessdatum - CType(Today, DateTime).ToOADate <= 5) Then

          InfoLizenzAbgelaufen((dblStartinAccessdatum - CType(Today, DateTime).ToOADate), Language_Strings_For_MessageBoxen_8, Language_Strings_For_MessageBoxen_9, Language_Strings_For_MessageBoxen_10)

        End If

      End If

#End Region

    End If

    'Wenn alle Überprüfungen bestanden sind, dann wird allgemeine Information gesammelt für das LogFile.
    Adressentest = False
    Dim AllgemeineInfoLizenz As String = ""

    ' Captured before LizenzVorhandern is extended, because it decides which ID is written into
    ' field 1.
    blnLizenzMaxAnzeige = CBool(LizenzVorhandern)

    'Zum Anzeigen Wichtiger Infos im Logfie
    For intSicherung = 0 To 8

      Select Case intSicherung

        Case 0
          AllgemeineInfoLizenz = CStr(blnLizenzNEGVorhanden)

        Case 1
          ' A passing license reports the dongle ID from the license. Otherwise the ID read from
          ' the port lock is reported.
          If blnLizenzMaxAnzeige Then
            AllgemeineInfoLizenz = DongleID
          Else
            AllgemeineInfoLizenz = PortlockID
          End If

        Case 2
          AllgemeineInfoLizenz = OrderNumber

        Case 3
          AllgemeineInfoLizenz = CStr(LizenzVersion)

        Case 4
          AllgemeineInfoLizenz = CStr(LizenzArt)

        Case 5
          AllgemeineInfoLizenz = CStr(LizenzUmfang)

        Case 6
          AllgemeineInfoLizenz = Ablaufdatum

        Case 7
          AllgemeineInfoLizenz = Kundenname

        Case 8
          AllgemeineInfoLizenz = Werk

      End Select

      LizenzVorhandern = LizenzVorhandern & ";" & AllgemeineInfoLizenz

    Next

  ' Options follow the nine fixed fields, one per element, so the string has 10 fields plus the
  ' number of options.
  If Not IsNothing(ZusatzOption) Then

    'Zusatzoptionen
    For counterC = 0 To ZusatzOption.Length - 1

      LizenzVorhandern = LizenzVorhandern & ";" & ZusatzOption(counterC)

    Next

  End If

    Return LizenzVorhandern

#End Region

  End Function

  ''' <summary>
  ''' Accepts a major version above 4, or major version 4 with a minor version of 4 or more. Lower
  ''' versions show the message and return False.
  ''' </summary>
  Private Function VersionTest _
      (ByVal Language_Strings_For_MessageBoxen_2 As Object, ByVal Language_Strings_For_MessageBoxen_3 As Object) As Boolean

    Select Case PCD_App.MajorVersion

      Case Is < 4  ' Zu niedrig

        FalschePCDMISVersion _
            (Language_Strings_For_MessageBoxen_2, Language_Strings_For_MessageBoxen_3)

      Case Is = 4

        Select Case PCD_App.MinorVersion

          Case Is < 4  ' zu niedrig

            FalschePCDMISVersion _
                (Language_Strings_For_MessageBoxen_2, Language_Strings_For_MessageBoxen_3)

          Case Is >= 4  ' OK

            Return True

        End Select

      Case Is > 4  ' OK

        Return True

    End Select

    Return False

  End Function

End Class
End Namespace
