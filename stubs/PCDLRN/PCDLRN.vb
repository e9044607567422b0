' Stand-in for PC-DMIS's automation library (PCDLRN). PC-DMIS is a host program and is not rebuilt:
' this holds only the members that Engine calls. Run as "mono PCDLRN.exe" it is "PC-DMIS running"
' (the process is named PCDLRN) until it is ended.
'
' A part program is a plain text file, one command a line, fields separated by ",":
'   LOADPROBE,<probe name>
'   FEATURE,<ID>,<nominal X,Y,Z>,<nominal I,J,K>,<actual X,Y,Z>,<actual I,J,K>
' Its probes are the "*.prb" files in its folder: the file name is the probe's name, each
' non-empty line is a tip's ID.
Imports System.IO

Module Host
    Sub Main()
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

Public Enum UNITTYPE
    INCH = 0
    MM = 1
End Enum

Public Enum ENUM_FIELD_TYPES
    FILE_NAME = 7
End Enum

Public Enum FPOINT_TYPES
    PROBE_POINT = 1
End Enum

Public Enum FVECTOR_TYPES
    PROBE_VECTOR = 1
End Enum

Public Enum FDATA_DATASET
    NOMINAL = 0
    ACTUAL = 1
End Enum

Public Class Application
    Public Visible As Boolean
    Public DefaultProbeFile As String = ""
    Public ActivePartProgram As PartProgram
    Public ReadOnly PartPrograms As New PartPrograms(Me)
    Public ReadOnly PortLock As New PortLock

    Public Function WaitUntilReady(ByVal Seconds As Integer) As Boolean
        Return True
    End Function

    Public ReadOnly Property MajorVersion As Integer
        Get
            Return GetType(Application).Assembly.GetName().Version.Major
        End Get
    End Property

    Public ReadOnly Property MinorVersion As Integer
        Get
            Return GetType(Application).Assembly.GetName().Version.Minor
        End Get
    End Property
End Class

Public Class PortLock
    ''' <summary>The number in PCDLRN_LOCKID; 0 (no dongle) where it is unset.</summary>
    Public ReadOnly Property LockID As Integer
        Get
            Dim Value As String = Environment.GetEnvironmentVariable("PCDLRN_LOCKID")
            If String.IsNullOrEmpty(Value) Then Return 0
            Return Integer.Parse(Value)
        End Get
    End Property
End Class

Public Class PartPrograms
    Private ReadOnly Owner As Application

    Friend Sub New(ByVal App As Application)
        Owner = App
    End Sub

    ''' <summary>Loads the part program where the file exists, else creates it empty.</summary>
    Public Function Add(ByVal FileName As String, ByVal Units As UNITTYPE, ByVal MachineName As String, ByVal ProbeFile As String) As PartProgram
        FileName = FileName.Replace("\"c, Path.DirectorySeparatorChar)
        If Not File.Exists(FileName) Then File.WriteAllText(FileName, "")
        Owner.ActivePartProgram = New PartProgram(FileName)
        Return Owner.ActivePartProgram
    End Function
End Class

Public Class PartProgram
    Public ReadOnly Commands As New Commands
    Public ReadOnly Probes As New Probes

    Friend Sub New(ByVal FileName As String)
        For Each Line As String In File.ReadAllLines(FileName)
            If Line.Trim() <> "" Then Commands.List.Add(New Command(Line.Split(","c)))
        Next
        Dim ProbeFiles As String() = Directory.GetFiles(Path.GetDirectoryName(Path.GetFullPath(FileName)), "*.prb")
        Array.Sort(ProbeFiles)
        For Each ProbeFile As String In ProbeFiles
            Probes.List.Add(New Probe(ProbeFile))
        Next
    End Sub
End Class

''' <summary>A collection counted from 1, as PC-DMIS's collections are.</summary>
Public Class Items(Of T)
    Friend ReadOnly List As New List(Of T)

    Public ReadOnly Property Count As Integer
        Get
            Return List.Count
        End Get
    End Property

    Public Function Item(ByVal Index As Integer) As T
        Return List(Index - 1)
    End Function
End Class

Public Class Commands
    Inherits Items(Of Command)
End Class

Public Class Command
    Private ReadOnly Fields As String()
    Public ReadOnly FeatureCommand As FeatCmd

    Friend Sub New(ByVal LineFields As String())
        Fields = LineFields
        If Not IsLoadProbe Then FeatureCommand = New FeatCmd(Fields)
    End Sub

    Public ReadOnly Property IsLoadProbe As Boolean
        Get
            Return Fields(0).Trim().ToUpper() = "LOADPROBE"
        End Get
    End Property

    Public ReadOnly Property ID As String
        Get
            If IsLoadProbe Then Return ""
            Return Fields(1).Trim()
        End Get
    End Property

    ''' <summary>The probe of a load-probe line for FILE_NAME; "" otherwise.</summary>
    Public Function GetText(ByVal FieldType As ENUM_FIELD_TYPES, ByVal TypeIndex As Integer) As String
        If IsLoadProbe And FieldType = ENUM_FIELD_TYPES.FILE_NAME Then Return Fields(1).Trim()
        Return ""
    End Function
End Class

Public Class FeatCmd
    Private ReadOnly Values(11) As Double

    Friend Sub New(ByVal Fields As String())
        For n As Integer = 0 To 11
            Values(n) = Double.Parse(Fields(n + 2), Globalization.CultureInfo.InvariantCulture)
        Next
    End Sub

    Public Function GetPoint(ByVal PointType As FPOINT_TYPES, ByVal DataSet As FDATA_DATASET, ByRef X As Double, ByRef Y As Double, ByRef Z As Double) As Boolean
        Return Read(If(DataSet = FDATA_DATASET.ACTUAL, 6, 0), X, Y, Z)
    End Function

    Public Function GetVector(ByVal VectorType As FVECTOR_TYPES, ByVal DataSet As FDATA_DATASET, ByRef I As Double, ByRef J As Double, ByRef K As Double) As Boolean
        Return Read(If(DataSet = FDATA_DATASET.ACTUAL, 9, 3), I, J, K)
    End Function

    Private Function Read(ByVal First As Integer, ByRef A As Double, ByRef B As Double, ByRef C As Double) As Boolean
        A = Values(First) : B = Values(First + 1) : C = Values(First + 2)
        Return True
    End Function
End Class

Public Class Probes
    Inherits Items(Of Probe)
    Public Visible As Boolean = True
End Class

Public Class Probe
    Public ReadOnly Name As String
    Public ReadOnly Tips As New Tips

    Friend Sub New(ByVal ProbeFile As String)
        Name = Path.GetFileNameWithoutExtension(ProbeFile)
        For Each Line As String In File.ReadAllLines(ProbeFile)
            If Line.Trim() <> "" Then Tips.List.Add(New Tip With {.ID = Line.Trim()})
        Next
    End Sub
End Class

Public Class Tips
    Inherits Items(Of Tip)
End Class

Public Class Tip
    Public ID As String
End Class

Public Class PointData
    Public X, Y, Z, I, J, K As Double
End Class

' Types that Engine only declares fields of.
Public Class DimensionCmd
End Class
Public Class Comment
End Class
Public Class FlowControlCmd
End Class
Public Class TRACEFIELD
End Class
Public Class ExecutedCommands
End Class
