Imports System.IO
Imports System.IO.Path
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports Microsoft.VisualBasic.FileIO
''' <summary>
''' Reads and writes settings either as INI text or as an XML document with the root
''' ApplicationSettings. Methods report failure through return values instead of throwing.
''' </summary>
Public Class Files

    Public Structure INISetting
        Dim Section As String
        Dim Key As String
        Dim Value As String
    End Structure

    ''' <summary>
    ''' Result of EintragGefundenUndErsetzt: AreaExists means the section was found, and KeyExists
    ''' that a key line in it was replaced.
    ''' </summary>
    Structure NewFileData
        Dim AreaExists As Boolean
        Dim KeyExists As Boolean
        Dim NewFileStringList As List(Of String)
    End Structure

    ''' <summary>
    ''' Shared by all retrying methods of this instance. Each of them resets it to 0 on success or
    ''' once the limit is hit.
    ''' </summary>
    Dim OnErrorCounter As Integer = 0 'Variable for the number of Errors in a function
    ''' <summary>
    ''' A failing call repeats itself by recursion until the counter reaches this value, so one
    ''' failure can nest up to 1000 calls deep before giving up.
    ''' </summary>
    Dim NumberOfAttemptsAtErrors As Integer = 1000 ' Maximum number of errors that cause operation repetition.
    ''' <summary>
    ''' FileData is a field, not a local. EintragGefundenUndErsetzt gives it a new list on every
    ''' call and returns a copy of the structure, and that copy still refers to the same list
    ''' object.
    ''' </summary>
    Dim FileData As NewFileData

    ''' <summary>
    ''' This function codes a file.
    ''' </summary>
    ''' <param name="FolderAlleUserSettings">Folder where stay the AlleUserSettings.ini file</param>
    ''' <param name="File">Path and name of file.</param>
    ''' <returns>Returns the result as a boolean.</returns>
    Public Function FileCode(ByVal FolderAlleUserSettings As String, ByVal File As String) As Boolean

        Try
            ' False covers both a failed CodeFile and an exception; only the exception is logged.
            If FileCodierenEnkodieren.CodeFile(FolderAlleUserSettings, File) Then Return True

        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try

        Return False 'If its error.

    End Function

    ''' <summary>
    ''' This function encode a file.
    ''' </summary>
    ''' <param name="FolderAlleUserSettings">Folder where stay the AlleUserSettings.ini file</param>
    ''' <param name="File">Path and name of file.</param>
    ''' <returns>Returns the result as a boolean.</returns>
    Public Function FileEncode(ByVal FolderAlleUserSettings As String, ByVal File As String) As Boolean

        Try
            If FileCodierenEnkodieren.EncodeFile(FolderAlleUserSettings, File) Then Return True

        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try

        Return False 'If its error

    End Function

    ''' <summary>
    ''' Function for read all files from a directory.
    ''' </summary>
    ''' <param name="Path">Directory.</param>
    ''' <param name="FolderAlleUserSettings">Folder where stay the AlleUserSettings.ini file.</param>
    ''' <param name="Extension">Extension.</param>
    ''' <param name="TopLevelOnly">If True, this function only looked for in TopLevelDirectory, if false the function look in this directory and subdirectories.</param>
    ''' <returns>Returns the result as a list of strings.</returns>
    Public Function ListOfFiles(ByVal Path As String, ByVal FolderAlleUserSettings As String, ByVal Extension As String, ByVal TopLevelOnly As Boolean) As System.Collections.Generic.List(Of String)

        ' https://docs.microsoft.com/de-de/dotnet/api/microsoft.visualbasic.filesystem.searchoption?view=netframework-4.7.2
        ' SearchOption.
        '       ===============

        Try
            ' Field for the list with the files 
            Dim GetListOfFiles As New List(Of String)

            Try
                ' Extension is passed to GetFiles as a wildcard pattern such as "*.ini".
                Select Case TopLevelOnly

                    Case False
                        ' This instruction write into the list all files in the subdirectories too.
                        For Each f As String In My.Computer.FileSystem.GetFiles(Path, Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, Extension)
                            GetListOfFiles.Add(f)
                        Next

                    Case True
                        ' This instruction write into the list only the files of the top lever directory.
                        For Each f As String In My.Computer.FileSystem.GetFiles(Path, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, Extension)
                            GetListOfFiles.Add(f)
                        Next

                End Select

                Return GetListOfFiles
            Catch ex As Exception

                ' Errors while listing return an empty list without a log entry, so a missing
                ' folder looks the same as an empty one.
                Return New List(Of String) 'If there are a problem during read of files.
            End Try

        Catch ex As Exception

            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings) 'Error writing and closing the debug file

        End Try

        Return New List(Of String) 'If it is not possible to read files. This function return a empty list.

    End Function

    ''' <summary>
    ''' Function for get the path from a file full name
    ''' </summary>
    ''' <param name="FolderAlleUserSettings">Folder where stay the AlleUserSettings.ini file.</param>
    ''' <param name="File">File full name.</param>
    ''' <returns>string</returns>
    Public Function GetPathFromFullPartName(ByVal FolderAlleUserSettings As String, ByVal File As String) As String

        Try
            ' Splits on "\" and keeps what comes before the last path part.
            ' "C:\Data\a.ini" gives "C:\Data\" with the trailing backslash; a name without "\"
            ' gives an empty string.
            Dim FileName() As String = Split(File, "\", -1, CompareMethod.Binary)
            Dim Path As String = Left(File, File.Length - FileName(FileName.Length - 1).Length)

            Return Path

        Catch ex As Exception

            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Function that read a UTF8 file.
    ''' </summary>
    ''' <param name="FolderAlleUserSettings">Folder where stay the AlleUserSettings.ini file.</param>
    ''' <param name="File">UTF8 file, which shall be read.</param>
    ''' <returns>string</returns>
    Public Function ReadUTF8File(ByVal FolderAlleUserSettings As String, ByVal File As String) As String

        Try
            ' Use ADODB.Stream object
            Dim oADOStream As ADODB.Stream = New ADODB.Stream
            Dim myString As String

            With oADOStream
                .Charset = "UTF-8"
                .Open()
                .LoadFromFile(File)
                myString = .ReadText()
                .Close()
            End With

            oADOStream = Nothing 'Clear oADOStream

            Return myString 'Return the readed file.

        Catch ex As Exception

            ' Any failure, a missing file included, gives Nothing without a log entry.
            Return Nothing 'If there are error during file reading.
        End Try

    End Function

    ''' <summary>
    ''' Function for write a ASCII file.
    ''' </summary>
    ''' <param name="FolderAlleUserSettings">Folder where stay the AlleUserSettings.ini file.</param>
    ''' <param name="File">File which shall be write.</param>
    ''' <param name="MyString">List of strings, which shall be write</param>
    ''' <param name="CodeNumber">Page code for write.</param>
    ''' <returns>Returns the result as a boolean.</returns>
    Public Function WriteASCIIFile(ByVal FolderAlleUserSettings As String, ByVal File As String, ByVal MyString As List(Of String), Optional ByVal CodeNumber As Integer = 65001) As Boolean

        Try

            ' The file is deleted first because the writer below appends. Without this the new
            ' lines would follow the old content.
            If IO.File.Exists(File) Then
                Kill(File)
            End If

            ' Code page 65001 is UTF-8. With it, a new file starts with the UTF-8 byte order mark.
            Dim MyEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(CodeNumber)
            Dim IniStreamWriter As IO.StreamWriter
            IniStreamWriter = New IO.StreamWriter(File, True, MyEncoding)

            ' Every line, the last one included, ends with CRLF.
            For MyCounter As Integer = 0 To MyString.Count - 1
                IniStreamWriter.Write(MyString(MyCounter) & vbCrLf)
            Next

            IniStreamWriter.Close()
            Return True 'Write the file succes.

        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try

        Return False 'Can't write the file.
    End Function

    ''' <summary>
    ''' Function for find a entry in the list of strings.
    ''' </summary>
    ''' <param name="FolderAlleUserSettings">Folder where stay the AlleUserSettings.ini file.</param>
    ''' <param name="FileStringList">List of string, read from file.</param>
    ''' <param name="Section">String for the section in the file.</param>
    ''' <param name="Key">Variable name in file.</param>
    ''' <param name="Value">Value for the variable in file.</param>
    ''' <returns>Returns the result as a NewFileStringList</returns>
    Private Function EintragGefundenUndErsetzt(ByVal FolderAlleUserSettings As String, ByVal FileStringList As List(Of String), ByVal Section As String, ByVal Key As String, ByVal Value As String) As NewFileData

        ' Copies FileStringList line by line into FileData.NewFileStringList, replacing the value
        ' of Key inside the matching section. Nothing is appended here; the caller adds a missing
        ' section or key.
        Try
            Dim MySectionLine As String = Nothing
            Dim SectionFound As Boolean = False
            Dim MySection As String = Nothing
            Dim SectionExists As Boolean = False
            Dim KeyExists As Boolean = False

            ' Field for the list with the oldfile data and new data 
            FileData.NewFileStringList = New List(Of String)

            For FileStringCounter As Integer = 0 To FileStringList.Count - 1

                ' A line starting with "[" and holding "]" counts as a header and ends the current
                ' section; "Path=[x]" is a key line.
                Select Case FileStringList(FileStringCounter).TrimStart.StartsWith("[") And FileStringList(FileStringCounter).Contains("]")

                    Case True

                        MySectionLine = FileStringList(FileStringCounter)
                        ' Takes the text between the first "[" and the next "]": "[Meas]" gives
                        ' "Meas".
                        MySection = Split(Split(MySectionLine, "[", -1, CompareMethod.Binary)(1), "]", -1, CompareMethod.Binary)(0)
                        SectionFound = False

                        ' Section names match ignoring case. A section that appears twice is
                        ' processed both times.
                        If Section.ToUpper = MySection.ToUpper Then
                            SectionFound = True
                            SectionExists = True
                        End If

                        FileData.NewFileStringList.Add(FileStringList(FileStringCounter))

                        Continue For

                    Case False

                        ' Nothing

                End Select

                If SectionFound Then
                    If FileStringList(FileStringCounter).Contains("=") Then
                        ' The key is compared, ignoring case and without trimming, with the text
                        ' before the first "=". Every matching line in every matching section is
                        ' replaced and written without spaces: Key "Port" and Value "5" give
                        ' "Port=5".
                        If Split(FileStringList(FileStringCounter), "=", -1, CompareMethod.Binary)(0).ToUpper = Key.ToUpper Then
                            ' Den neuen Wert speichern
                            FileData.NewFileStringList.Add(Key & "=" & Value)
                            KeyExists = True
                        Else
                            FileData.NewFileStringList.Add(FileStringList(FileStringCounter))
                        End If
                    Else
                        FileData.NewFileStringList.Add(FileStringList(FileStringCounter))
                    End If
                Else
                    FileData.NewFileStringList.Add(FileStringList(FileStringCounter))
                End If

            Next

            FileData.AreaExists = SectionExists
            FileData.KeyExists = KeyExists

            OnErrorCounter = 0

            Return FileData
        Catch ex As Exception

            ' Retries the same call recursively. After NumberOfAttemptsAtErrors failures the
            ' counter is cleared and Nothing is returned. For this structure that is its default
            ' value: both flags False and NewFileStringList Nothing.
            OnErrorCounter += 1

            If OnErrorCounter = NumberOfAttemptsAtErrors Then
                OnErrorCounter = 0
            Else
                Return EintragGefundenUndErsetzt(FolderAlleUserSettings, FileStringList, Section, Key, Value)
            End If

        End Try

        OnErrorCounter = 0
        Return Nothing
    End Function

    ''' <summary>
    ''' Function for create a node with the key and value in a file.
    ''' </summary>
    ''' <param name="Key">Variable name in file.</param>
    ''' <param name="Value">Value for the variable in file.</param>
    ''' <param name="XMLWriter">Xml file, where key and value shall be write.</param>
    ''' <returns>Returns the result as a boolean.</returns>
    Public Function CreateNode(Key As String, Value As String, XMLWriter As System.Xml.XmlTextWriter) As Boolean

        Try

            With XMLWriter
                .WriteStartElement(Key)
                ' WriteString escapes markup characters in Value, such as "<" and "&".
                .WriteString(Value)
                .WriteEndElement()
            End With

            Return True

        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Function that set a xml value.
    ''' </summary>
    ''' <param name="Section">String for the section in the file.</param>
    ''' <param name="Key">Variable name in file.</param>
    ''' <param name="Value">Value for the variable in file.</param>
    ''' <param name="File">File which shall be write.</param>
    ''' <returns>Returns the result as a boolean.</returns>
    Private Function xmlSetValue(ByVal Section As String, ByVal Key As String, ByVal Value As String, ByVal File As String) As Boolean

        Try
            Dim XMLDocument As New XmlDocument
            With XMLDocument
                .Load(File)

                ' Item returns the first child element with that name, or Nothing. A missing section
                ' becomes the last child of the root, and the key is added to it below.
                If IsNothing(.DocumentElement.Item(Section)) Then
                    .DocumentElement.AppendChild(.CreateNode(Xml.XmlNodeType.Element, Section, ""))
                End If

                ' Check Section for Key
                For Each n As XmlNode In .DocumentElement.Item(Section)

                    ' Names compare case-sensitively, and only direct children of the section
                    ' are searched. The first match is saved and the method returns, so later
                    ' duplicates stay unchanged.
                    If n.Name = Key Then
                        ' Wenn Key vorhanden, Value ergänzen
                        n.InnerText = Value.ToString
                        .Save(File)
                        Return True
                    End If

                Next

                ' Falls Key nicht vorhanden diesen und Value ergänzen
                Dim newNode As XmlNode
                ' A missing key becomes the last child of the section, with no namespace.
                newNode = .CreateNode(Xml.XmlNodeType.Element, Key, "")
                newNode.InnerText = Value
                .DocumentElement.Item(Section).AppendChild(newNode)
                .Save(File)
                Return True

            End With

        Catch ex As Exception

            DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")

        End Try

        Return False
    End Function

    ''' <summary>
    ''' Function that write a ini file
    ''' </summary>
    ''' <param name="FolderAlleUserSettings">Folder where stay the AlleUserSettings.ini file</param>
    ''' <param name="File">File which shall be write.</param>
    ''' <param name="Section">String for the section in the file.</param>
    ''' <param name="Key">Variable name in file.</param>
    ''' <param name="Value">Value for the variable in file.</param>
    ''' <param name="CodeNumber">Page code for write.</param>
    ''' <param name="WriteXMLFormat">If true, the file shall be in xml format.</param>
    ''' <returns>Return the result as a boolean.</returns>
    Public Function Write_INI_Setting_Into_FormatedFile(ByVal FolderAlleUserSettings As String, ByVal File As String, ByVal Section As String, ByVal Key As String, ByVal Value As String, Optional ByVal CodeNumber As Integer = 65001, Optional ByVal WriteXMLFormat As Boolean = False) As Boolean

        ' The INI path rewrites the whole file, while the XML path edits the file in place or
        ' creates it. True is returned whenever no exception reaches the outer Catch and an INI
        ' file could be read and written.
        Try

            Select Case WriteXMLFormat

                Case False
                    Dim OldFileStringList As List(Of String) = New List(Of String)
                    Dim MyUTF8 As String = Nothing
                    Dim NewFileData As New NewFileData

                    Select Case IO.File.Exists(File)

                        Case False ' Neue Datei anlegen

                            ' A new file gets only the two lines "[Section]" and "Key=Value".
                            OldFileStringList.Add("[" & Section & "]")
                            OldFileStringList.Add(Key & "=" & Value)
                            NewFileData.NewFileStringList = OldFileStringList
                            ' Falls nötig das Encoding ändern
                            Dim MyEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(CodeNumber)

                            Dim NotReadyForNewWrite As Boolean = True
                            Dim WriteAttempts As Integer = 0
                            ' Daten schreiben
                            While NotReadyForNewWrite

                                Dim IniStreamWriter As IO.StreamWriter = Nothing
                                Try
                                    IniStreamWriter = New IO.StreamWriter(File, True, MyEncoding)

                                    For MyCounter As Integer = 0 To NewFileData.NewFileStringList.Count - 1
                                        IniStreamWriter.Write(NewFileData.NewFileStringList(MyCounter) & vbCrLf)
                                    Next

                                    IniStreamWriter.Close()
                                    NotReadyForNewWrite = False

                                Catch ex As Exception
                                    ' A writer that did open is closed again. After ten failed
                                    ' attempts, a tenth of a second apart, the setting is not written.
                                    If Not IsNothing(IniStreamWriter) Then IniStreamWriter.Close()
                                    WriteAttempts += 1
                                    If WriteAttempts = 10 Then Return False
                                    System.Threading.Thread.Sleep(100)
                                    NotReadyForNewWrite = True
                                End Try

                            End While

                        Case True ' Eintrag vorhanden ersetzen oder neu anlegen
                            MyUTF8 = ReadUTF8File(FolderAlleUserSettings, File)
                            ' Nothing means the file could not be read. It is then left as it is,
                            ' instead of being rewritten without its other settings.
                            If IsNothing(MyUTF8) Then Return False
                            ' Nun die gelesenen Daten zum Suchen nach dem SetionsEintrag vorbereiten
                            Dim FileStringList As List(Of String) = New List(Of String)

                            ' Lines are separated on CRLF only, which is the line ending this
                            ' class writes.
                            Dim Lines() As String = Split(MyUTF8, vbCrLf, -1, CompareMethod.Binary)
                            For LineString As Integer = 0 To Lines.Length - 1
                                Dim MyLine As String = Lines(LineString)
                                ' Every line is kept, comment and blank lines included, but for
                                ' the empty part after the last CRLF.
                                If MyLine <> "" Or LineString < Lines.Length - 1 Then
                                    ' In die StringListe laden
                                    FileStringList.Add(MyLine)
                                End If
                            Next

                            ' Nach dem Den SectionEintrag suchen und einsetzen
                            NewFileData = EintragGefundenUndErsetzt(FolderAlleUserSettings, FileStringList, Section, Key, Value)


                            ' KeyExists is only set inside a matching section, so KeyExists
                            ' without AreaExists cannot occur. These three cases cover every
                            ' result.
                            Select Case True
                                Case (NewFileData.KeyExists And NewFileData.AreaExists)
                                    ' Kein Neuer Section / Key eintrag notwendig
                                    OldFileStringList = NewFileData.NewFileStringList

                                ' The new key goes directly below each line that contains "[" &
                                ' Section & "]" ignoring case, e.g. "[Meas]" followed by "Port=5".
                                Case (Not NewFileData.KeyExists And NewFileData.AreaExists)
                                    ' Neuer Key notwendig
                                    For NewFileStringCounter As Integer = 0 To NewFileData.NewFileStringList.Count - 1
                                        ' Find in oder Datei Section
                                        If NewFileData.NewFileStringList(NewFileStringCounter).ToUpper.Contains(("[" & Section & "]").ToUpper) Then
                                            ' Old
                                            OldFileStringList.Add(NewFileData.NewFileStringList(NewFileStringCounter))
                                            ' Neuer key
                                            OldFileStringList.Add(Key & "=" & Value)
                                        Else
                                            ' Sonst alles schreiben
                                            OldFileStringList.Add(NewFileData.NewFileStringList(NewFileStringCounter))
                                        End If
                                    Next

                                ' The new section and key are appended at the end of the file.
                                Case (Not NewFileData.KeyExists And Not NewFileData.AreaExists)
                                    ' Neue Section und neuer Key notwendig
                                    For NewFileStringCounter As Integer = 0 To NewFileData.NewFileStringList.Count - 1
                                        OldFileStringList.Add(NewFileData.NewFileStringList(NewFileStringCounter))
                                    Next
                                    ' Nun mit allen zurückgelesenen Daten neue Daten anfügen.
                                    OldFileStringList.Add("[" & Section & "]")
                                    OldFileStringList.Add(Key & "=" & Value)
                            End Select

                            NewFileData.NewFileStringList = OldFileStringList

                            ' Die Datei kill
                            If IO.File.Exists(File) Then

                                ' The Data file will be close, if it's open
                                TryToCloseFile(File)

                                ' A failed delete is ignored here: the writer below replaces the
                                ' old content.
                                Try
                                    Kill(File)
                                    System.Threading.Thread.Sleep(10)
                                Catch ex As Exception

                                End Try

                            End If

                            ' Falls nötig das Encoding ändern
                            Dim MyEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(CodeNumber)

                            Dim NotReadyForNewWrite As Boolean = True
                            Dim WriteAttempts As Integer = 0
                            ' Daten schreiben
                            While NotReadyForNewWrite

                                Dim IniStreamWriter As IO.StreamWriter = Nothing
                                Try
                                    IniStreamWriter = New IO.StreamWriter(File, False, MyEncoding)

                                    For MyCounter As Integer = 0 To NewFileData.NewFileStringList.Count - 1
                                        IniStreamWriter.Write(NewFileData.NewFileStringList(MyCounter) & vbCrLf)
                                    Next

                                    IniStreamWriter.Close()
                                    NotReadyForNewWrite = False

                                Catch ex As Exception
                                    ' A writer that did open is closed again. After ten failed
                                    ' attempts, a tenth of a second apart, the setting is not written.
                                    If Not IsNothing(IniStreamWriter) Then IniStreamWriter.Close()
                                    WriteAttempts += 1
                                    If WriteAttempts = 10 Then Return False
                                    System.Threading.Thread.Sleep(100)
                                    NotReadyForNewWrite = True
                                End Try

                            End While

                    End Select

                    OnErrorCounter = 0

                Case True ' Write a file in XML format.

                    ' Spaces are removed from both names, as the reader does: Section "Last Job"
                    ' gives <LastJob>.
                    Section = Section.Replace(" ", "")
                    Key = Key.Replace(" ", "")
                    Dim XMLFileExists As Boolean = False

                    If IO.File.Exists(File) Then

                        ' An existing file that is not one of these XML settings files, for
                        ' example an INI file, is replaced by a fresh XML document holding only
                        ' this one key. Its old contents are not carried over.
                        If Not IsXMLFile(FolderAlleUserSettings, File) Then

                            ' A file that cannot be read at the moment is left as it is.
                            If IsNothing(ReadUTF8File(FolderAlleUserSettings, File)) Then Return False

                            Dim XMLWriter As New XmlTextWriter(File, System.Text.Encoding.UTF8)

                            With XMLWriter

                                .Formatting = System.Xml.Formatting.Indented
                                .Indentation = 4

                                ' WriteStartDocument(True) writes standalone="yes" in the
                                ' declaration.
                                .WriteStartDocument(True)
                                ' IsXMLFile recognises a settings file only by this root name. The
                                ' name must stay identical in both places, or written files would
                                ' be read as INI.
                                .WriteStartElement("ApplicationSettings")
                                .WriteStartElement(Section)
                                XMLFileExists = CreateNode(Key, Value, XMLWriter)
                                .WriteEndElement()
                                ' WriteEndDocument closes the root element that is still open.
                                .WriteEndDocument()
                                .Close()

                            End With

                        Else

                            XMLFileExists = xmlSetValue(Section, Key, Value, File)

                        End If

                    Else

                        Dim XMLWriter As New XmlTextWriter(File, System.Text.Encoding.UTF8)

                        With XMLWriter

                            .Formatting = System.Xml.Formatting.Indented
                            .Indentation = 4

                            .WriteStartDocument(True)
                            .WriteStartElement("ApplicationSettings")
                            .WriteStartElement(Section)
                            XMLFileExists = CreateNode(Key, Value, XMLWriter)
                            .WriteEndElement()
                            .WriteEndDocument()
                            .Close()

                        End With

                    End If


            End Select

            Return True

        Catch ex As Exception

            ' Any exception repeats the whole call recursively, file rewrite included. False is
            ' returned only after NumberOfAttemptsAtErrors failures.
            OnErrorCounter += 1

            If OnErrorCounter = NumberOfAttemptsAtErrors Then
                OnErrorCounter = 0
            Else
                Return Write_INI_Setting_Into_FormatedFile(FolderAlleUserSettings, File, Section, Key, Value, CodeNumber, WriteXMLFormat)
            End If

        End Try

        OnErrorCounter = 0
        Return False

    End Function

    ''' <summary>
    ''' This function tryied to close a file.
    ''' </summary>
    ''' <param name="MyFileName">Path and name of file.</param>
    ''' <returns>Returns the result as a boolean.</returns>
    Private Function TryToCloseFile(ByVal MyFileName As String) As Boolean

        Try

            FileClose(MyFileName)
            Return True

        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' This function check if a file is a xml file.
    ''' </summary>
    ''' <param name="FolderAlleUserSettings">Folder where stay the AlleUserSettings.ini file.</param>
    ''' <param name="File">Path and name of file.</param>
    ''' <returns>Returns the result as a boolean.</returns>
    Public Function IsXMLFile(ByVal FolderAlleUserSettings As String, ByVal File As String) As Boolean

        ' True only for a file that loads as XML and whose root element is exactly
        ' "ApplicationSettings", compared case-sensitively. Any other XML counts as INI here.
        Try
            If IO.File.Exists(File) Then

                Dim xmlInfo As New XmlDocument
                Try
                    ' Teste ob Datei XML-Format hat
                    xmlInfo.Load(File)
                    '  nun rootelement abfragen
                    Return xmlInfo.DocumentElement.Name = "ApplicationSettings"
                Catch
                    ' A load failure is how INI text is told apart from XML.
                    Return False
                End Try

            Else

                Return False

            End If

        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' This function wait until a file is not in use.
    ''' </summary>
    ''' <param name="sFile">Path and name of file.</param>
    ''' <returns>Returns the result as a boolean.</returns>
    Public Function WaitUntilFileNotInUse(ByVal sFile As String) As Boolean

        ' Tries an exclusive open once a second. After 10 failures, about 10 seconds, it shows a
        ' system-modal message and returns False. A missing file counts as not in use.
        Dim ErrorCounter As Integer = 0

        Try

            If System.IO.File.Exists(sFile) Then

                Dim FileIsOpen As Boolean = True

                While FileIsOpen

                    Try

                        'Try to open the file to see if it is unlocked
                        Dim iFileNumber As Short = FreeFile()
                        ' The exclusive ReadWrite open fails while another handle is open. It also
                        ' fails for a read-only file, which therefore counts as busy.
                        FileOpen(iFileNumber, sFile, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.LockReadWrite)
                        FileClose(iFileNumber)
                        FileIsOpen = False

                    Catch

                        'wait one second before the next attempt
                        'to open and lock the file
                        FileIsOpen = True
                        System.Threading.Thread.Sleep(1000)
                        ErrorCounter += 1

                        If ErrorCounter = 10 Then
                            MsgBox("The file do you try to open or delete is busy. Make sure, that the file:" & vbCrLf & sFile & vbCrLf & "can be use, and start the measurement job again!!!", MsgBoxStyle.Information + MsgBoxStyle.SystemModal, "File busy")
                            Return False
                        End If

                    End Try

                End While

                'If we got here the file must be unlocked
                'and we can stop calling Sleep, so return
                Return True

            Else

                Return True

            End If

        Catch ex As Exception

            DebugdateiSchreibenUndSchliessen(ex.StackTrace, "")

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Function to read a INI Setting from UTF8 file.
    ''' </summary>
    ''' <param name="FolderAlleUserSettings">Folder where stay the AlleUserSettings.ini file.</param>
    ''' <param name="File">Path and name of file.</param>
    ''' <param name="Section">String for the section in the file.</param>
    ''' <param name="Key">Variable name in file.</param>
    ''' <param name="DefaultValue">Value for the variable in file as a string.</param>
    ''' <returns>Returns the result as a string.</returns>
    Public Function Read_INI_Setting_UTF8File(ByVal FolderAlleUserSettings As String, ByVal File As String, ByVal Section As String, ByVal Key As String, Optional ByVal DefaultValue As String = "") As String

        Try

            Dim MyUTF8 As String = String.Empty

            If IO.File.Exists(File) Then

                Select Case IsXMLFile(FolderAlleUserSettings, File)

                    Case False

                        Dim oADOStream As ADODB.Stream = New ADODB.Stream
                        Dim myString As String

                        With oADOStream
                            .Charset = "UTF-8"
                            .Open()
                            .LoadFromFile(File)
                            MyUTF8 = .ReadText()
                            .Close()
                        End With

                        oADOStream = Nothing

                        Dim SectionFound As Boolean = False

                        For LineString As Integer = 0 To Split(MyUTF8, vbCrLf, -1, CompareMethod.Binary).Length - 1

                            ' Lines are trimmed before matching here, unlike in the writer.
                            myString = Trim(Split(MyUTF8, vbCrLf, -1, CompareMethod.Binary)(LineString))

                            Select Case (myString.StartsWith("[") And myString.Contains("]"))

                                Case True

                                    SectionFound = False

                                    ' The whole name in brackets must match, ignoring case, so
                                    ' Section "Meas" does not hit "[Measurement]". The first
                                    ' matching key line in file order wins.
                                    If myString.ToUpper.Contains(("[" & Section & "]").ToUpper) Then SectionFound = True

                                    Continue For

                                Case False

                                    ' nichts, keine Section gefunden

                            End Select

                            If SectionFound Then

                                ' A key matches only when the line holds Key & "=" in any case and
                                ' the text before the first "=" is exactly as long as Key.
                                ' "Port=5" matches Key "Port". "Port = 5" does not, because of the
                                ' spaces around "=".
                                If myString.ToUpper.Contains(Key.ToUpper & "=") And Split(myString, "=", -1, CompareMethod.Binary)(0).Length = Key.Length Then

                                    ' The value is cut from an upper-cased copy only to learn its
                                    ' length. Right then takes that many characters from the
                                    ' original line, so the case is kept. Example: "Name=Abc"
                                    ' gives Wert "ABC", length 3, and the method returns "Abc".
                                    Dim Wert As String = Split(myString.ToUpper, (Key & "=").ToUpper, -1, CompareMethod.Binary)(1)
                                    Dim WertLenght As Integer = Wert.Length
                                    ' Values recognised as Boolean come back as "True" or "False"
                                    ' in that spelling. Everything else is returned as written.
                                    Select Case IsBooleanValue(Wert)

                                        Case False
                                            OnErrorCounter = 0
                                            Return Microsoft.VisualBasic.Right(myString, WertLenght)

                                        Case True

                                            Select Case True

                                                Case Wert.ToUpper.Contains("TRUE")
                                                    OnErrorCounter = 0
                                                    Return True

                                                Case Wert.ToUpper.Contains("FALSE")
                                                    OnErrorCounter = 0
                                                    Return False

                                            End Select

                                    End Select

                                End If

                            End If

                        Next

                        OnErrorCounter = 0
                        ' Reached only when no matching key line is found. An empty value such as
                        ' "Port=" does not get here: IsBooleanValue("") is False, so an empty
                        ' string is returned instead of DefaultValue.
                        Return DefaultValue

                    Case True

                        Dim xmlInfo As New XmlDocument
                        xmlInfo.Load(File)

                        Dim Key_ As String
                        With xmlInfo

                            ' Spaces are removed from both names for the lookup: Section "Last
                            ' Job" looks up <LastJob>. Element names compare case-sensitively.
                            If Not IsNothing(.DocumentElement.Item(Section.Replace(" ", ""))) Then

                                ' Durchgehe die Untergeordneten Section ob Key vorhanden
                                For Each xn As XmlNode In .DocumentElement.Item(Section.Replace(" ", ""))

                                    Key_ = xn.Name
                                    'Falls Schlüssal vohanden.
                                    If Key_ = Key.Replace(" ", "") Then

                                        MyUTF8 = xn.InnerText

                                        ' An empty element compares equal to vbNullString in
                                        ' Visual Basic, so an empty value gives DefaultValue here.
                                        ' The INI path returns an empty string in the same case.
                                        Select Case MyUTF8

                                            Case vbNullString

                                                Return DefaultValue

                                            Case Else

                                                Return MyUTF8

                                        End Select

                                    End If
                                Next
                            End If
                        End With
                        ' Key not found.
                        Return DefaultValue
                End Select

            Else

                Return DefaultValue

            End If

        Catch ex As Exception

            OnErrorCounter += 1

            If OnErrorCounter = NumberOfAttemptsAtErrors Then
                OnErrorCounter = 0
            Else
                Return Read_INI_Setting_UTF8File(FolderAlleUserSettings, File, Section, Key, DefaultValue)
            End If

        End Try

        OnErrorCounter = 0
        Return DefaultValue

    End Function

    ''' <summary>
    ''' Function to get a ini file setting
    ''' </summary>
    ''' <param name="FolderAlleUserSettings">Folder where stay the AlleUserSettings.ini file.</param>
    ''' <param name="File">Path and name of file.</param>
    ''' <returns>Returns the result as a list.</returns>
    Public Function Get_Setting_List_From_INI_UTF8File(ByVal FolderAlleUserSettings As String, ByVal File As String) As List(Of String)

        Try

            Dim oADOStream As ADODB.Stream = New ADODB.Stream
            Dim MyUTF8 As String

            With oADOStream
                .Charset = "UTF-8"
                .Open()
                .LoadFromFile(File)
                MyUTF8 = .ReadText()
                .Close()
            End With

            oADOStream = Nothing

            Dim IniStringList As New List(Of String)

            ' Every line split on CRLF is returned, blank lines included. A file ending with CRLF
            ' yields a trailing empty entry.
            For LineString As Integer = 0 To Split(MyUTF8, vbCrLf, -1, CompareMethod.Binary).Length - 1

                IniStringList.Add(Split(MyUTF8, vbCrLf, -1, CompareMethod.Binary)(LineString))

            Next

            OnErrorCounter = 0
            Return IniStringList

        Catch ex As Exception
            ' Return nothing
            OnErrorCounter += 1
            If OnErrorCounter < NumberOfAttemptsAtErrors Then
                Return Get_Setting_List_From_INI_UTF8File(FolderAlleUserSettings, File)
            End If
            OnErrorCounter = 0
        End Try

        ' An empty list is returned when every attempt fails.
        Return New List(Of String)

    End Function

    ''' <summary>
    ''' Internal function to check if a string is a boolean.
    ''' </summary>
    ''' <param name="MyString">String which shall be check.</param>
    ''' <returns>Returns the result as a boolean.</returns>
    Private Function IsBooleanValue(ByVal MyString) As Boolean

        ' True only for non-numeric text that CBool accepts, i.e. "True" or "False" in any case,
        ' with surrounding spaces ignored. Numeric text like "1" gives False even though CBool
        ' would take it.
        Dim Dummy As Boolean

        Try

            Select Case IsNumeric(MyString.ToString.Trim)

                Case False

                    Dummy = CBool(MyString.ToString.Trim)

                    Return True

                Case True

                    Return False

                Case Else

            End Select

        Catch ex As Exception

            Return False 'If there were a error during parsing this function return false.

        End Try

        Return False
    End Function

    ''' <summary>
    ''' This function check it a file is a UTF8 file.
    ''' </summary>
    ''' <param name="FolderAlleUserSettings">Folder where stay the AlleUserSettings.ini file.</param>
    ''' <param name="File">The path and filename of file, which shall be check.</param>
    ''' <returns>Returns the result as a boolean.</returns>
    Public Function IsUTF8File(ByVal FolderAlleUserSettings As String, ByVal File As String)

        ' FreeFile is taken before the Try so the Catch can close the same number.
        Dim FileNum As Integer = FreeFile()

        Try

            If IO.File.Exists(File) Then

                FileOpen(FileNum, File, OpenMode.Binary, OpenAccess.Default, OpenShare.Default)
                Dim Buff(2) As Byte
                FileGet(FileNum, Buff)
                FileClose(FileNum)

                ' 239, 187, 191 is the UTF-8 byte order mark.
                If Buff(0) = 239 And Buff(1) = 187 And Buff(2) = 191 Then Return True
                ' A second three-byte start signature is also accepted.
                Return Buff(0) = 58 And Buff(1) = 91 And Buff(2) = 77

            Else
                Return False
            End If

        Catch ex As Exception

            FileClose(FileNum)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Operation with files and folders.
    ''' </summary>
    ''' <param name="FolderAlleUserSettings">Folder where stay the AlleUserSettings.ini file.</param>
    ''' <param name="FileOrPath">File or Folder which shall be processed.</param>
    ''' <param name="Operation">Operation as a string.</param>
    ''' <param name="DestinationFileOrPath">Copy or move operation need that target folder or file.</param>
    ''' <returns>Returns the result als a boolean.</returns>
    Public Function FileFolderOperations(ByVal FolderAlleUserSettings As String, ByVal FileOrPath As String, ByVal Operation As String, Optional ByVal DestinationFileOrPath As String = Nothing) As Boolean

        ' Operation must be one of the exact, case-sensitive names below; any other value returns
        ' False. The same name is passed on to DirectoryPermissionsExist.
        Try

            Select Case Operation

                Case "FileDelete"

                    ' Files only.

                    ' Als erstes die Zugriffsrechte des Users prüfen
                    If System.IO.File.Exists(FileOrPath) Then

                        ' Die Zugriffsrechte des Users checken
                        Dim UsersAccessRights As UserAccessRights = New UserAccessRights(FolderAlleUserSettings)
                        If UsersAccessRights.DirectoryPermissionsExist(FolderAlleUserSettings, FileOrPath, Operation, Nothing) Then

                            ' Datei kann gelöscht werden.
                            IO.File.Delete(FileOrPath)

                            Return True 'File write OK

                        Else

                            Return False 'File write VERBOTEN

                        End If

                    Else

                        Return False 'File doesn't exist.

                    End If

                Case "FileCopy"

                    ' Files only.

                    ' Als erstes die Zugriffsrechte des Users prüfen
                    If System.IO.File.Exists(FileOrPath) Then

                        ' Die Zugriffsrechte des Users checken
                        Dim UsersAccessRights As UserAccessRights = New UserAccessRights(FolderAlleUserSettings)

                        If System.IO.Directory.Exists(Path.GetDirectoryName(DestinationFileOrPath)) Then

                            ' Die Zugriffsrechte checken
                            If UsersAccessRights.DirectoryPermissionsExist(FolderAlleUserSettings, DestinationFileOrPath, Operation, Nothing) Then

                                ' Identical paths, compared ignoring case, skip the copy and still
                                ' count as success. An existing destination file is overwritten.
                                If FileOrPath.ToUpper <> DestinationFileOrPath.ToUpper Then IO.File.Copy(FileOrPath, DestinationFileOrPath, True)

                                Return True 'Copy OK

                            Else

                                Return False 'Copy VERBOTEN

                            End If
                        Else

                            ' A missing destination folder is created by a recursive MkDir call
                            ' before the rights check.
                            If FileFolderOperations(FolderAlleUserSettings, Path.GetDirectoryName(DestinationFileOrPath), "MkDir") Then

                                ' Die Zugriffsrechte checken
                                If UsersAccessRights.DirectoryPermissionsExist(FolderAlleUserSettings, DestinationFileOrPath, Operation, Nothing) Then

                                    If FileOrPath.ToUpper <> DestinationFileOrPath.ToUpper Then IO.File.Copy(FileOrPath, DestinationFileOrPath, True)

                                    Return True 'Copy OK

                                Else

                                    Return False 'Copy VERBOTEN

                                End If
                            Else

                                Return False

                            End If

                        End If

                    Else

                        Return False 'File doesn't exist.

                    End If

                ' FileRead and FileWrite only check rights and do no reading or writing
                ' themselves.
                Case "FileRead"

                    ' Files only.

                    ' Als erstes die Zugriffsrechte des Users prüfen
                    If System.IO.File.Exists(FileOrPath) Then

                        ' Die Zugriffsrechte des Users checken
                        Dim UsersAccessRights As UserAccessRights = New UserAccessRights(FolderAlleUserSettings)
                        If UsersAccessRights.DirectoryPermissionsExist(FolderAlleUserSettings, FileOrPath, Operation, Nothing) Then

                            Return True 'OK Read

                        Else

                            Return False 'Read VERBOTEN

                        End If

                    Else

                        Return False 'Nothing to read

                    End If

                Case "FileWrite"

                    ' Files only.

                    ' Die Zugriffsrechte des Users checken
                    Dim UsersAccessRights As UserAccessRights = New UserAccessRights(FolderAlleUserSettings)
                    ' Unlike FileRead, FileWrite does not require the file to exist.
                    If UsersAccessRights.DirectoryPermissionsExist(FolderAlleUserSettings, FileOrPath, Operation, Nothing) Then

                        Return True 'OK Write

                    Else

                        Return False 'Write VERBOTEN

                    End If

                Case "MkDir"

                    ' Folders only.

                    Dim BestehendesLaufwerk As String = IO.Directory.GetDirectoryRoot(FileOrPath)

                    Select Case IO.Directory.Exists(BestehendesLaufwerk)

                        Case False

                            MsgBox("The directory:" & vbCrLf & FileOrPath & vbCrLf & "can't be created!" & vbCrLf & "the root <" & BestehendesLaufwerk & "> doesn't exist.", MsgBoxStyle.Critical + MsgBoxStyle.SystemModal, "root doesn't exist")

                            Return False

                        Case True

                            If IO.Directory.Exists(FileOrPath) = False Then

                                Dim UsersAccessRights As UserAccessRights = New UserAccessRights(FolderAlleUserSettings)

                                ' Builds the parent folder, because rights are checked there while
                                ' the new folder does not exist yet. "D:\Data\Run" splits into
                                ' {"D:", "Data", "Run"}, MyTrailer is 1, and MyPath becomes
                                ' "D:\Data\". With a trailing "\" the extra empty part is left out
                                ' by using Length - 3.
                                Dim SplitFolder() = Split(FileOrPath, "\", -1, CompareMethod.Binary)
                                Dim MyPath As String = String.Empty
                                Dim MyTrailer As Integer = -1

                                Select Case Microsoft.VisualBasic.Right(FileOrPath, 1) = "\"

                                    Case True
                                        MyTrailer = SplitFolder.Length - 3

                                    Case False
                                        MyTrailer = SplitFolder.Length - 2

                                End Select

                                For MyCounter As Integer = 0 To MyTrailer

                                    If Not SplitFolder(MyCounter) = String.Empty Then MyPath &= SplitFolder(MyCounter) & "\"

                                Next

                                If UsersAccessRights.DirectoryPermissionsExist(FolderAlleUserSettings, MyPath, Operation, Nothing) = True Then

                                    ' CreateDirectory also creates any missing folders in between,
                                    ' while rights were checked only on the computed parent.
                                    System.IO.Directory.CreateDirectory(FileOrPath)
                                    Return True 'OK Setup

                                Else
                                    Return False ' Verboten
                                End If
                            Else
                                ' An existing folder also returns False.
                                Return False 'Directory exists
                            End If
                    End Select

            End Select


        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try

        Return False

    End Function

End Class
