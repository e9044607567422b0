Imports System.Text
Imports System.Xml.Linq

Public Class FilesTests

    ''' <summary>
    ''' One Files object and one new folder for each test instance.
    ''' </summary>
    Private ReadOnly MyFiles As New Files
    Private ReadOnly Folder As String = NewFolder()

    <Fact>
    Public Sub FileCodeThenFileEncodeGivesTheTextBackAndAMissingFileGivesFalse()
        IO.File.WriteAllText(Folder & "a.txt", "Probe=T1A0B0")
        ' FileCode rewrites the text in place and FileEncode restores it.
        Assert.True(MyFiles.FileCode(Folder, Folder & "a.txt"))
        Assert.NotEqual("Probe=T1A0B0", IO.File.ReadAllText(Folder & "a.txt"))
        Assert.True(MyFiles.FileEncode(Folder, Folder & "a.txt"))
        Assert.Equal("Probe=T1A0B0", IO.File.ReadAllText(Folder & "a.txt"))
        Using Shown As New Boxes
            ' A missing file gives False and shows exactly one box.
            Assert.False(MyFiles.FileCode(Folder, Folder & "missing.txt"))
            Assert.Single(Shown.Shown)
        End Using
    End Sub

    <Fact>
    Public Sub ListOfFilesFindsByWildcardOnTheTopLevelOrBelow()
        IO.Directory.CreateDirectory(Folder & "sub")
        IO.File.WriteAllText(Folder & "a.ini", "")
        IO.File.WriteAllText(Folder & "b.txt", "")
        IO.File.WriteAllText(Folder & "sub/c.ini", "")
        ' True searches only the top folder, and False searches below it too. The second result is
        ' sorted because its order is not fixed. A missing folder gives an empty list.
        Assert.Equal({Folder & "a.ini"}, MyFiles.ListOfFiles(Folder, Folder, "*.ini", True))
        Assert.Equal({Folder & "a.ini", Folder & "sub/c.ini"}, MyFiles.ListOfFiles(Folder, Folder, "*.ini", False).OrderBy(Function(f) f))
        Assert.Empty(MyFiles.ListOfFiles(Folder & "missing", Folder, "*.ini", True))
    End Sub

    <Fact>
    Public Sub GetPathFromFullPartNameKeepsTheTrailingBackslash()
        ' The directory part keeps its trailing backslash, even for a Windows-style path on this
        ' platform.
        Assert.Equal("C:\Data\", MyFiles.GetPathFromFullPartName(Folder, "C:\Data\a.ini"))
    End Sub

    <Fact>
    Public Sub WriteASCIIFileReplacesTheFileInTheGivenCodePageAndReadUTF8FileReadsIt()
        IO.File.WriteAllText(Folder & "a.ini", "old text that is longer")
        ' By default each line is written in UTF-8 with a byte-order mark and ends in CRLF. The
        ' longer old content is replaced entirely, with no tail left over.
        Assert.True(MyFiles.WriteASCIIFile(Folder, Folder & "a.ini", New List(Of String) From {"[Größe]", "Maß=1"}))
        Assert.Equal(New UTF8Encoding(True).GetPreamble().Concat(Encoding.UTF8.GetBytes("[Größe]" & vbCrLf & "Maß=1" & vbCrLf)), IO.File.ReadAllBytes(Folder & "a.ini"))
        ' ReadUTF8File gives the text without the byte-order mark.
        Assert.Equal("[Größe]" & vbCrLf & "Maß=1" & vbCrLf, MyFiles.ReadUTF8File(Folder, Folder & "a.ini"))
        ' Code page 1252 writes "Maß" as 4D 61 DF, then CRLF, with no mark.
        Assert.True(MyFiles.WriteASCIIFile(Folder, Folder & "a.ini", New List(Of String) From {"Maß"}, 1252))
        Assert.Equal({&H4D, &H61, &HDF, 13, 10}, IO.File.ReadAllBytes(Folder & "a.ini").Select(Function(b) CInt(b)))
    End Sub

    <Fact>
    Public Sub WritingAnIniSettingAddsOrReplacesKeysAndSections()
        Dim File As String = Folder & "Settings.ini"
        Assert.True(MyFiles.Write_INI_Setting_Into_FormatedFile(Folder, File, "Meas", "Port", "5"))
        Assert.Equal("[Meas]" & vbCrLf & "Port=5" & vbCrLf, IO.File.ReadAllText(File))
        MyFiles.Write_INI_Setting_Into_FormatedFile(Folder, File, "Meas", "Host", "cmm")
        ' "port" replaces "Port" without regard to case and takes the new spelling. A new key is
        ' put directly after its section line, so the final order is Mode, Host, port. The section
        ' "meas" matches "[Meas]", and a new section is added at the end.
        MyFiles.Write_INI_Setting_Into_FormatedFile(Folder, File, "Meas", "port", "6")
        MyFiles.Write_INI_Setting_Into_FormatedFile(Folder, File, "Robot", "Active", "True")
        Assert.True(MyFiles.Write_INI_Setting_Into_FormatedFile(Folder, File, "meas", "Mode", "auto"))
        Assert.Equal("auto", MyFiles.Read_INI_Setting_UTF8File(Folder, File, "Meas", "Mode"))
        ' The file ends in CRLF, so the split ends with "".
        Assert.Equal({"[Meas]", "Mode=auto", "Host=cmm", "port=6", "[Robot]", "Active=True", ""}, IO.File.ReadAllText(File).Split({vbCrLf}, StringSplitOptions.None))
        Assert.True(MyFiles.IsUTF8File(Folder, File))
        Assert.False(MyFiles.IsXMLFile(Folder, File))
        Assert.Equal({"[Meas]", "Mode=auto", "Host=cmm", "port=6", "[Robot]", "Active=True", ""}, MyFiles.Get_Setting_List_From_INI_UTF8File(Folder, File))
        ' While another stream has the file open for writing, the write gives False and the
        ' content stays as it was.
        Using Writer As New IO.FileStream(File, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.Write)
            Assert.False(MyFiles.Write_INI_Setting_Into_FormatedFile(Folder, File, "Meas", "Port", "7"))
        End Using
        Assert.Equal({"[Meas]", "Mode=auto", "Host=cmm", "port=6", "[Robot]", "Active=True", ""}, MyFiles.Get_Setting_List_From_INI_UTF8File(Folder, File))
        ' A missing folder gives False. The call runs on a task with a 20 s limit, so a hang fails
        ' the test instead of blocking it.
        Dim Writing = Task.Run(Function() MyFiles.Write_INI_Setting_Into_FormatedFile(Folder, Folder & "missing/Settings.ini", "Meas", "Port", "5"))
        Assert.True(Writing.Wait(20000))
        Assert.False(Writing.Result)
    End Sub

    <Fact>
    Public Sub ReadingAnIniSettingGivesTheValueABooleanOrTheDefault()
        Dim File As String = Folder & "Settings.ini"
        IO.File.WriteAllText(File, "[Measurement]" & vbCrLf & "Name=Other" & vbCrLf & "[Meas]" & vbCrLf & "Name=Abc" & vbCrLf & "Active= true" & vbCrLf, New UTF8Encoding(True))
        ' The key is matched without regard to case. The section must match whole, so
        ' "Measurement" is skipped. " true" comes back as "True".
        Assert.Equal("Abc", MyFiles.Read_INI_Setting_UTF8File(Folder, File, "Meas", "name"))
        Assert.Equal("True", MyFiles.Read_INI_Setting_UTF8File(Folder, File, "MEAS", "Active"))
        ' A missing key or a missing section gives the default.
        Assert.Equal("none", MyFiles.Read_INI_Setting_UTF8File(Folder, File, "Meas", "Port", "none"))
        Assert.Equal("none", MyFiles.Read_INI_Setting_UTF8File(Folder, File, "Robot", "Name", "none"))
    End Sub

    <Fact>
    Public Sub XmlSettingsAreWrittenReplacedAndRead()
        Dim File As String = Folder & "Settings.xml"
        Assert.True(MyFiles.Write_INI_Setting_Into_FormatedFile(Folder, File, "LastJob", "Name", "A&B", WriteXMLFormat:=True))
        Assert.True(MyFiles.IsXMLFile(Folder, File))
        Assert.Equal("A&B", MyFiles.Read_INI_Setting_UTF8File(Folder, File, "LastJob", "Name"))
        MyFiles.Write_INI_Setting_Into_FormatedFile(Folder, File, "LastJob", "Port", "5", WriteXMLFormat:=True)
        MyFiles.Write_INI_Setting_Into_FormatedFile(Folder, File, "LastJob", "Name", "C", WriteXMLFormat:=True)
        Dim Document = XDocument.Load(File)
        ' Writing Name again replaces its element in place, and Port is added after it, all within
        ' one section element.
        Assert.Equal("<LastJob><Name>C</Name><Port>5</Port></LastJob>", Document.Root.Elements().Single().ToString(SaveOptions.DisableFormatting))
        ' "Last Job" finds the element LastJob. Spaces in section and key names are left out of
        ' the XML names without any box.
        Assert.Equal("C", MyFiles.Read_INI_Setting_UTF8File(Folder, File, "Last Job", "Name"))
        Assert.Equal("none", MyFiles.Read_INI_Setting_UTF8File(Folder, File, "LastJob", "Host", "none"))
        Using Writer As New IO.FileStream(File, IO.FileMode.Open, IO.FileAccess.Write, IO.FileShare.Write)
            ' A locked file gives False and keeps the old value.
            Assert.False(MyFiles.Write_INI_Setting_Into_FormatedFile(Folder, File, "LastJob", "Port", "6", WriteXMLFormat:=True))
        End Using
        Assert.Equal("C", MyFiles.Read_INI_Setting_UTF8File(Folder, File, "LastJob", "Name"))
        Using Shown As New Boxes
            Assert.True(MyFiles.Write_INI_Setting_Into_FormatedFile(Folder, File, "Machine", "Serial No", "CMM 1", WriteXMLFormat:=True))
            Assert.Equal("CMM 1", MyFiles.Read_INI_Setting_UTF8File(Folder, File, "Machine", "Serial No"))
            MyFiles.Write_INI_Setting_Into_FormatedFile(Folder, Folder & "New.xml", "Last Job", "Part No", "P7", WriteXMLFormat:=True)
            Assert.Equal("P7", MyFiles.Read_INI_Setting_UTF8File(Folder, Folder & "New.xml", "Last Job", "Part No"))
            Assert.Empty(Shown.Shown)
        End Using

        Dim IniFile As String = Folder & "Old.ini"
        IO.File.WriteAllText(IniFile, "[Meas]" & vbCrLf & "Port=5" & vbCrLf)
        ' XML written into a plain INI file replaces it with a new document whose root holds only
        ' the new setting. The [Meas] section is lost.
        MyFiles.Write_INI_Setting_Into_FormatedFile(Folder, IniFile, "Robot", "Active", "1", WriteXMLFormat:=True)
        Assert.Equal("<ApplicationSettings><Robot><Active>1</Active></Robot></ApplicationSettings>", XDocument.Load(IniFile).Root.ToString(SaveOptions.DisableFormatting))
    End Sub

    <Fact>
    Public Sub WaitUntilFileNotInUseWaitsForALockedFileAndThenGivesUp()
        IO.File.WriteAllText(Folder & "a.txt", "")
        ' An unlocked file gives True.
        Assert.True(MyFiles.WaitUntilFileNotInUse(Folder & "a.txt"))
        Using Lock As New IO.FileStream(Folder & "a.txt", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None), Shown As New Boxes
            ' With the file held under FileShare.None, the wait gives False and shows one "File
            ' busy" box.
            Assert.False(MyFiles.WaitUntilFileNotInUse(Folder & "a.txt"))
            Assert.StartsWith("File busy|The file do you try to open or delete is busy.", Shown.Shown.Single())
        End Using
    End Sub

End Class
