''' <summary>
''' xUnit tests that drive a grid-styling helper and a screen and window helper against real, shown
''' WinForms windows, passing each call a fresh folder from NewFolder. xUnit builds a new DgvTests
''' instance for each test, so every grid test starts from its own shown form holding a two-column,
''' two-row grid, and Dispose closes that form afterwards. Calls expected to fail are wrapped in a
''' Boxes scope, and the tests count the message boxes it records. WindowsTests compares screen
''' results with Screen.AllScreens and looks up its own forms by title.
''' </summary>
Public Class DgvTests
    Implements IDisposable

    Private ReadOnly Folder As String = NewFolder()
    Private ReadOnly Styler As New DGV
    Private ReadOnly Window As New Form With {.Width = 400, .Height = 300}
    Private Grid As New DataGridView With {.Dock = DockStyle.Fill}

    ''' <summary>
    ''' The form is shown and messages are pumped so the grid has laid out its cells; without that,
    ''' GetCellDisplayRectangle in the hit test would return empty rectangles.
    ''' </summary>
    Public Sub New()
        Grid.Columns.Add("Feature", "Feature")
        Grid.Columns.Add("Value", "Value")
        Grid.Rows.Add("PNT1", "1.0")
        Grid.Rows.Add("PNT2", "2.0")
        Window.Controls.Add(Grid)
        Window.Show()
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub DgvFormatSetsColoursFontsAndTheAlternatingStyleOnlyWhereAsked()
        Dim Param As New DGV.DgvParam With {.MyDgv = Grid, .ForeColor = Color.Navy, .BackColor = Color.Gray, .DefaultCellBackColor = Color.White, .HeaderBackColor = Color.Silver, .AlternateBackColor = Color.Beige}
        Assert.True(Styler.DgvFormat(Folder, Param))
        Assert.Equal({Color.White, Color.Gray, Color.Silver, Color.Navy}, {Grid.DefaultCellStyle.BackColor, Grid.BackgroundColor, Grid.ColumnHeadersDefaultCellStyle.BackColor, Grid.RowsDefaultCellStyle.ForeColor})
        ' The expected font sizes are 8.25 points for cells and 9.75 points for column headers.
        Assert.Equal({8.25F, 9.75F}, {Grid.DefaultCellStyle.Font.Size, Grid.ColumnHeadersDefaultCellStyle.Font.Size})
        Assert.True(Grid.ColumnHeadersDefaultCellStyle.Font.Bold)
        ' The alternating style stays Color.Empty until UseAlternativeRowDefaultCellStyle is set,
        ' so rerunning the same Param checks that the alternating colour is opt-in.
        Assert.Equal(Color.Empty, Grid.AlternatingRowsDefaultCellStyle.BackColor)
        Param.UseAlternativeRowDefaultCellStyle = True
        Styler.DgvFormat(Folder, Param)
        Assert.Equal(Color.Beige, Grid.AlternatingRowsDefaultCellStyle.BackColor)
    End Sub

    <Fact>
    Public Sub IsDataGridViewCellTellsACellFromAHeaderOrOutside()
        ' Three pixels inside cell (1, 1) is a cell hit; y = 2 falls in the column header, and
        ' Grid.Height - 3 lies below the two rows in empty grid space.
        Dim Cell As Rectangle = Grid.GetCellDisplayRectangle(1, 1, False)
        Dim Hit = Styler.IsDataGridViewCell(Folder, New MouseEventArgs(MouseButtons.Left, 1, Cell.X + 3, Cell.Y + 3, 0), Grid)
        Assert.Equal({1, 1}, {Hit.RowIndex, Hit.ColumnIndex})
        Assert.True(Hit.IsDataGridViewCell)
        Assert.False(Styler.IsDataGridViewCell(Folder, New MouseEventArgs(MouseButtons.Left, 1, Cell.X + 3, 2, 0), Grid).IsDataGridViewCell)
        Assert.False(Styler.IsDataGridViewCell(Folder, New MouseEventArgs(MouseButtons.Left, 1, Cell.X + 3, Grid.Height - 3, 0), Grid).IsDataGridViewCell)
    End Sub

    <Fact>
    Public Sub BackgroundColoursLandWhereAskedAndAnIndexOutsideGivesFalse()
        Assert.True(Styler.SetCellBackRoundColor(Folder, Grid, 0, 1, Color.Red))
        Assert.True(Styler.SetRowBackRoundColor(Folder, Grid, 1, Color.Green))
        Assert.True(Styler.SetAllCellsBackRoundColor(Folder, Grid, Color.Yellow))
        Assert.Equal({Color.Red, Color.Green, Color.Yellow}, {Grid.Rows(0).Cells(1).Style.BackColor, Grid.Rows(1).DefaultCellStyle.BackColor, Grid.RowsDefaultCellStyle.BackColor})
        ' Column 5 and row 9 are both outside the 2 by 2 grid, and each failing call is expected
        ' to record one message box, giving a count of 2.
        Using Shown As New Boxes
            Assert.False(Styler.SetCellBackRoundColor(Folder, Grid, 0, 5, Color.Red))
            Assert.False(Styler.SetRowBackRoundColor(Folder, Grid, 9, Color.Red))
            Assert.Equal(2, Shown.Shown.Count)
        End Using
    End Sub

    <Fact>
    Public Sub SetRowHeaderTextWritesTheHeaderAndNothingGivesFalse()
        Assert.True(Styler.SetRowHeaderText(Folder, Grid, 1, "Second"))
        Assert.Equal("Second", Grid.Rows(1).HeaderCell.Value)
        Using Shown As New Boxes
            ' Nothing as the header text returns False and records exactly one box.
            Assert.False(Styler.SetRowHeaderText(Folder, Grid, 1, Nothing))
            Assert.Single(Shown.Shown)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Window.Dispose()
    End Sub

End Class

Public Class WindowsTests

    Private ReadOnly Folder As String = NewFolder()
    Private ReadOnly Screens As New Windows

    <Fact>
    Public Sub CurScreensSizeAndCurScreenForUsedFormFollowTheScreens()
        Dim Areas = Screens.CurScreensSize(Folder)
        ' Areas are expected to match each screen's working area, in the same order as
        ' Screen.AllScreens.
        Assert.Equal(Screen.AllScreens.Select(Function(s) s.WorkingArea), Areas.Select(Function(a) New Rectangle(a.Left, a.Top, a.Width, a.Height)))
        Assert.Equal(0, Screens.CurScreenForUsedForm(Folder, Areas(0).Left + 10, Areas(0).Top + 10))
        Assert.Null(Screens.CurScreenForUsedForm(Folder, -50000, -50000))
        ' Top + Height is one pixel past the bottom edge, so the point counts as off screen and
        ' the result is Nothing.
        Assert.Null(Screens.CurScreenForUsedForm(Folder, Areas(0).Left + 10, Areas(0).Top + Areas(0).Height))
    End Sub

    <Fact>
    Public Sub DialogIsOpenFindsAShownFormByItsTitle()
        Dim Title As String = "Measurement report " & Guid.NewGuid().ToString()
        Using Shown As New Form With {.Text = Title, .StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0), .Size = New Size(300, 200)},
              Hidden As New Form With {.Text = "Hidden report"}
            Shown.Show()
            ' Reading Handle creates the hidden form's window without showing it, so a search can
            ' still find it by title.
            Assert.NotEqual(IntPtr.Zero, Hidden.Handle)
            Application.DoEvents()
            ' Pumping messages, waiting, and pumping again gives the shown window time to appear
            ' before the title searches.
            Threading.Thread.Sleep(200)
            Application.DoEvents()
            Assert.True(Screens.DialogIsOpen(Folder, Title.ToUpper(), Shown, "Full text", True))
            Assert.True(Screens.DialogIsOpen(Folder, "report " & Title.Split(" "c)(2), Shown, "Inserted text", False))
            Assert.True(Screens.DialogIsOpen(Folder, Title, Shown, "Full text", True, True))
            ' The hidden form's title is found when the fifth argument is False but not when it is
            ' True.
            Assert.True(Screens.DialogIsOpen(Folder, "Hidden report", Shown, "Full text", False))
            Assert.False(Screens.DialogIsOpen(Folder, "Hidden report", Shown, "Full text", True))
            Assert.False(Screens.DialogIsOpen(Folder, "No window has this title", Shown, "Inserted text", False))
            Using Boxes As New Boxes
                ' The test expects Boxes to record a message box shown over the form as caption
                ' and text joined by a bar.
                MessageBox.Show(New WindowWrapper(Shown.Handle), "Found", "Report")
                Assert.Equal({"Report|Found"}, Boxes.Shown)
            End Using
        End Using
    End Sub

End Class
