Option Strict Off

Imports PCDLRN
Imports Microsoft.Win32
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices

Namespace Lizenz
''' <summary>
''' Shared state for the license check and its helpers. Values persist between calls, so each check
''' overwrites the fields it reads.
''' </summary>
Module LicenseSettings

  Public PCD_App As PCDLRN.Application
  Public PCD_Cmd As PCDLRN.Command             ' Einzelkommandos wie DataExt usw.
  Public PCD_Cmds As PCDLRN.Commands           ' Alle Kommandos im PartProgram
  Public PCD_Part As PCDLRN.PartProgram        ' Aktives PartProgram
  Public PCD_Parts As PCDLRN.PartPrograms      ' PartProgramme allgemein
  Public PCD_DimenCMD As PCDLRN.DimensionCmd   ' Aktives Dimension Kommando
  Public PCD_Com As PCDLRN.Comment             ' Aktueller Kommentar
  Public Pcd_FlowData As PCDLRN.FlowControlCmd ' Zugriff auf Doloop, Gobacl usw.
  Public Pcd_Trace As PCDLRN.TRACEFIELD        ' Zugriff auf Trace
  Public PCD_ExeCmds As PCDLRN.ExecutedCommands
  Public PCD_PortLock As PCDLRN.PortLock
  Public LanguageName As String

  ''' <summary>
  ''' Receives the result of the most recent message box. It is declared without a type, so it is an
  ''' Object.
  ''' </summary>
  Public Abfrage
  '************************************************************************************
  'Hier werden globale Variablen für PCDMILS deklariert
  '************************************************************************************

  'Globale Variablen für Lizenz

  Public DemoDongleVerwendet As Boolean

#Region "Variablen in denen die Zusatzoptionen gespeichert werden"
  ''' <summary>
  ''' Filled in parallel by index: sZusatzOption holds the encoded lines, and ZusatzOption and
  ''' DongleIDOption hold the decoded option and dongle parts.
  ''' </summary>
  Public ZusatzOption() As String
  Public DongleIDOption(), sZusatzOption() As String

#End Region

  Public LizenzAnfrageStartInfo As String = "Software Lizenzanfrage NET Version"
  ''' <summary>
  ''' The first license file line must decode to exactly this text, otherwise the file is rejected.
  ''' </summary>
  Public LizenzStartInfo As String = "Softwarelizenz NET Version"


  ''' <summary>
  ''' The fixed key for the license file's first two lines. The second line then supplies the key
  ''' for all the other fields.
  ''' </summary>
  Public Const KodiernummerFuerSchluessel As Integer = 100
  Public Const StringsLaenge As Integer = 50
  Public Const KodiernummerFuerAnfrageSchluessel As Integer = 10

  ''' <summary>
  ''' The port lock ID of the running application in hex, compared case-insensitively.
  ''' </summary>
  Public PortlockID As String

  ''' <summary>
  ''' Names with an s prefix hold the encoded file text, and the same name without the prefix holds
  ''' the decoded value.
  ''' </summary>
  Public sSoftwareschluessel As String
  Public Softwareschluessel As Integer

  Public DongleID As String
  Public sDongleID As String

  Public OrderNumber As String
  Public sOrderNumber As String

  Public LizenzVersion As Integer
  Public sLizenzVersion As String

  Public LizenzArt As Integer
  Public sLizenzArt As String

  Public LizenzUmfang As Integer
  Public sLizenzUmfang As String

  Public SchluesselDaten As String
  Public sSchluesselDaten As String

  Public Verschluesselt As String
  Public Entschluesselt As String

  Public Ablaufdatum As String
  Public sAblaufdatum As String

  Public Kundenname As String
  Public sKundenname As String

  Public Werk As String
  Public sWerk As String

  Public Laufzeit
  Public Datum As Date

  Public sLizenzAnfrageStartInfo As String
  ''' <summary>
  ''' The string the check returns: "True" or "False", followed by the semicolon-separated info
  ''' fields.
  ''' </summary>
  Public LizenzVorhandern As String
  Public sLizenzStartInfo As String

  Public Adressentest As Boolean
  ''' <summary>
  ''' The full path of the license file without an extension, while Adressentest records whether
  ''' that file exists.
  ''' </summary>
  Public GepruefterPfad As String
  Public APPAdresse As String

End Module
End Namespace
