Imports System.Threading

Public Class CultureInfoTests

    <Fact>
    Public Sub SetCultureSetsTheThreadsCultures()
        ' Only CurrentCulture is saved, and it is put back into both cultures. Later tests on this
        ' thread then do not run under de-DE.
        Dim Before As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            ' SetCulture gives back the culture it set, and it sets the UI culture as well.
            Assert.Equal("de-DE", New CultureInfo().SetCulture("", "de-DE").Name)
            Assert.Equal("de-DE", Thread.CurrentThread.CurrentUICulture.Name)
        Finally
            Thread.CurrentThread.CurrentCulture = Before
            Thread.CurrentThread.CurrentUICulture = Before
        End Try
    End Sub

    <Fact>
    Public Sub AnUnknownCultureIsLoggedAndLeavesTheCultureAsItWas()
        Dim Folder As String = NewFolder()
        Dim Before As String = Thread.CurrentThread.CurrentCulture.Name
        Using Shown As New Boxes
            ' An unknown name leaves the culture as it was. It shows exactly one box titled "Error
            ' !", which Boxes closes so the call is not blocked.
            Assert.Equal(Before, New CultureInfo().SetCulture(Folder, "no-such-culture-xx").Name)
            Assert.Equal(1, Shown.Shown.Count)
            Assert.StartsWith("Error !|", Shown.Shown(0))
        End Using
        ' The failure also leaves a Debug.txt in the folder passed to SetCulture.
        Assert.True(IO.File.Exists(Folder & "Debug.txt"))
    End Sub

End Class
