Imports PCDLRN
Imports Microsoft.Win32
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices


Namespace Lizenz
''' <summary>
''' Helpers for the license check: attaching to the running application, the version gate and the
''' info message boxes. Their results are stored in the LicenseSettings globals.
''' </summary>
Module mdl_Funktionen_Subs

  ''' <summary>
  ''' Attaches to the running PCDLRN application and stores its port lock ID as hex in PortlockID,
  ''' which the later checks compare against. Texts 2 and 3 are used for the version warning, and
  ''' texts 0 and 1 are not used here.
  ''' </summary>
  Sub GetDongleID(ByVal Language_Strings_For_MessageBoxen_0, _
                  ByVal Language_Strings_For_MessageBoxen_1, _
                  ByVal Language_Strings_For_MessageBoxen_2, _
                  ByVal Language_Strings_For_MessageBoxen_3)

    Dim gblnVersion5 As Boolean = True

    ' GetObject with an empty path and a class name returns the running instance and fails when
    ' none is running. This is why the caller checks for the process first.
    PCD_App = CType(GetObject("", "PCDLRN.Application"), PCDLRN.Application)

    PCD_Parts = PCD_App.PartPrograms

    Dim blnOKVersion As Boolean


    blnOKVersion = VersionTest(Language_Strings_For_MessageBoxen_2, Language_Strings_For_MessageBoxen_3)

    ' gblnVersion5 is always True, so the ElseIf branch runs whenever the version test passes.
    If blnOKVersion = False Then 'Med/Min
      Exit Sub
    ElseIf blnOKVersion = gblnVersion5 Then

      PCD_PortLock = PCD_App.PortLock

      If Not PCD_PortLock Is Nothing Then

        ' Hex produces uppercase digits, and the callers compare the ID case-insensitively.
        PortlockID = Hex(PCD_PortLock.LockID)

      End If
    End If

  End Sub

  ''' <summary>
  ''' For example, version 4.3 shows the warning and returns False, while 4.4 and 5.0 return True
  ''' without a message.
  ''' </summary>
  Private Function VersionTest _
      (ByVal Language_Strings_For_MessageBoxen_2, _
       ByVal Language_Strings_For_MessageBoxen_3) As Boolean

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

  ''' <summary>
  ''' Detects the application by process name only, with no extension. Any count above zero counts
  ''' as open.
  ''' </summary>
  Public Function PCDMISOffenPrueffen() As Boolean

    Dim Myproc As Boolean

    Dim neweComDialog As Process()

    ' Check, ob PC-DMIS offen ist 

    neweComDialog = Process.GetProcessesByName("PCDLRN")

    Myproc = True

    If neweComDialog Is Nothing Then
      Myproc = False
      Return Myproc
    ElseIf neweComDialog.Length = 0 Then
      Myproc = False
      Return Myproc
    Else

      Return Myproc

    End If

  End Function


  ''' <summary>
  ''' These info boxes are system-modal, so they stay on top until acknowledged. The button result
  ''' is stored in the shared Abfrage variable.
  ''' </summary>
  Sub InfoPCDMISNichtAktiv(Language_Strings_For_MessageBoxen_0, _
                     Language_Strings_For_MessageBoxen_1)

    Abfrage = MsgBox _
              (Language_Strings_For_MessageBoxen_0, MsgBoxStyle.Information + MsgBoxStyle.SystemModal, _
               Language_Strings_For_MessageBoxen_1)

  End Sub

  Sub FalschePCDMISVersion(ByVal Language_Strings_For_MessageBoxen_2, _
                           ByVal Language_Strings_For_MessageBoxen_3)

    Abfrage = MsgBox _
              (Language_Strings_For_MessageBoxen_2, MsgBoxStyle.Information + MsgBoxStyle.SystemModal, _
               Language_Strings_For_MessageBoxen_3)

  End Sub

  Sub InfoLizenzPasstNicht(Language_Strings_For_MessageBoxen_4, _
                           Language_Strings_For_MessageBoxen_5)

    Abfrage = MsgBox _
              (Language_Strings_For_MessageBoxen_4, MsgBoxStyle.Information + MsgBoxStyle.SystemModal, _
               Language_Strings_For_MessageBoxen_5)

  End Sub

  Sub InfoDonglePastNichtZuLizenz(Language_Strings_For_MessageBoxen_6, _
                                  Language_Strings_For_MessageBoxen_7)

    Abfrage = MsgBox _
              (Language_Strings_For_MessageBoxen_6, MsgBoxStyle.Information + MsgBoxStyle.SystemModal, _
               Language_Strings_For_MessageBoxen_7)

  End Sub

  ''' <summary>
  ''' The message is text 8, then the day count, then text 9, with text 10 as the caption. The day
  ''' count is negative after expiry, and unlike the other boxes this one is not system-modal.
  ''' </summary>
  Sub InfoLizenzAbgelaufen(ByVal VerbliebeneTage, _
                           ByVal Language_Strings_For_MessageBoxen_8, _
                           ByVal Language_Strings_For_MessageBoxen_9, _
                           ByVal Language_Strings_For_MessageBoxen_10)

    Abfrage = MsgBox _
            (Language_Strings_For_MessageBoxen_8 & " " & VerbliebeneTage & " " & Language_Strings_For_MessageBoxen_9, _
                                                                                                                                    MsgBoxStyle.Information, Language_Strings_For_MessageBoxen_10)

  End Sub


End Module
End Namespace
