Imports System.Text.RegularExpressions

Public Class LicenseTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test writes into its own
    ''' empty folder.
    ''' </summary>
    Private ReadOnly Folder As String = NewFolder()
    Private ReadOnly Comments As New License.MSGBoxComments With {.CommentTitle = "Licence"}

    <Fact>
    Public Sub WriteLicenseRequestFileWritesTenCodedLines()
        Dim Request As New License.LicenseInfos With {.SoftwareKey = "4711", .DongleID = "ABCDEF", .OrderNumber = "Order 12", .Version = 5, .Type = 1, .Volume = 3, .ExpiryDate = "31.12.2030", .CustomerName = "Kunde", .Plant = "Werk 2"}
        Using Shown As New Boxes
            Assert.True(New License().WriteLicenseRequestFile(Folder & "Request.dat", Folder, 33, Request))
            Assert.Single(Shown.Shown)
        End Using
        Dim Lines As String() = IO.File.ReadAllLines(Folder & "Request.dat")
        Dim Coder As New cString
        Assert.Equal(10, Lines.Length)
        ' The header and the software key decode with the key passed to the write, 33, while the
        ' eight lines after them decode with 4711, the request's SoftwareKey, in the field order
        ' asserted below; the numbers Version, Type and Volume come back as their decimal text.
        Assert.Equal("Software Lizenzanfrage NET Version", Coder.StringEncode(Folder, Lines(0), 33))
        Assert.Equal("4711", Coder.StringEncode(Folder, Lines(1), 33))
        Assert.Equal({"ABCDEF", "Order 12", "5", "1", "3", "31.12.2030", "Kunde", "Werk 2"}, Lines.Skip(2).Select(Function(Line) Coder.StringEncode(Folder, Line, 4711)))
    End Sub

    <Fact>
    Public Sub ReadLicenseOrLicenseRequestFileRefusesWithoutAValidLicence()
        Dim Licence As New License
        Using Shown As New Boxes
            ' No PCDLRN process is running yet, so the read is refused and exactly one box is
            ' shown.
            Assert.False(Licence.ReadLicenseOrLicenseRequestFile("Licence", Folder, Folder, 33, 4711, 5, Comments).Valid)
            Assert.Single(Shown.Shown)
        End Using

        Using New PcDmisProcess
            Dim Data = Licence.ReadLicenseOrLicenseRequestFile("Licence", Folder, Folder, 33, 4711, 5, Comments)
            Assert.False(Data.Valid)
            ' With PCDLRN running but no lock ID set, the dongle ID is built from the machine
            ' name, a number and -1, joined by bars.
            Assert.Matches("^" & Regex.Escape(Environment.MachineName) & "\|[0-9]+\|-1$", Data.DongleID)
        End Using

        Using New PcDmisProcess("305419896")
            Dim Data = Licence.ReadLicenseOrLicenseRequestFile("Licence", Folder, Folder, 33, 4711, 5, Comments)
            Assert.False(Data.Valid)
            ' Given a lock ID, the read reports 12345678 as the dongle ID, yet still finds no
            ' valid licence.
            Assert.Equal("12345678", Data.DongleID)
        End Using

        Using Running As New PcDmisProcess("11259375"), Shown As New Boxes
            ' A demo file of two lines, a date and a number, each encrypted twice, first with 21
            ' and then with &H9A, is not enough for a valid read.
            IO.File.WriteAllLines(Folder & "Demo.cdl", {"31.12.2030", "123456"}.Select(Function(Line) cls_StringCodierenEnkodieren.Encrypt(cls_StringCodierenEnkodieren.Encrypt(Line, 21), &H9A)))
            Assert.False(Licence.ReadLicenseOrLicenseRequestFile("Licence", Folder, Folder, 33, 4711, 5, Comments).Valid)
            ' A request file written as Licence.dat for the same dongle ID does not count as a
            ' licence either, and the three calls in this block show one box between them.
            Assert.True(Licence.WriteLicenseRequestFile(Folder & "Licence.dat", Folder, 33, New License.LicenseInfos With {.SoftwareKey = "4711", .DongleID = "ABCDEF", .ExpiryDate = "31.12.2030", .OrderNumber = "", .CustomerName = "", .Plant = ""}))
            Assert.False(Licence.ReadLicenseOrLicenseRequestFile("Licence", Folder, Folder, 33, 4711, 5, Comments).Valid)
            Assert.Single(Shown.Shown)
        End Using
    End Sub

    <Fact>
    Public Sub LizenzUeberpruefenRefusesWithoutPcDmisOrLicence()
        Dim Texts As String() = Enumerable.Range(0, 12).Select(Function(i) "Message " & i).ToArray()
        Using Shown As New Boxes
            Assert.Equal("False", Lizenz.cls_LizenzTest.Lizenz_ueberpruefen("Licence.dat", Folder, 4711, 5, Texts(0), Texts(1), Texts(2), Texts(3), Texts(4), Texts(5), Texts(6), Texts(7), Texts(8), Texts(9), Texts(10), Texts(11)))
            ' The single box shows the second text before the bar and the first after it, and the
            ' call answers the bare text False.
            Assert.Equal({"Message 1|Message 0"}, Shown.Shown)
        End Using
        Using New PcDmisProcess("11259375")
            ' Once a lock ID is set, the answer becomes a semicolon list whose third field is the
            ' dongle ID.
            Assert.StartsWith("False;False;ABCDEF;", Lizenz.cls_LizenzTest.Lizenz_ueberpruefen("Licence.dat", Folder, 4711, 5, Texts(0), Texts(1), Texts(2), Texts(3), Texts(4), Texts(5), Texts(6), Texts(7), Texts(8), Texts(9), Texts(10), Texts(11)))
        End Using
    End Sub

End Class
