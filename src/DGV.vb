''' <summary>
''' Applies a fixed look to a WinForms DataGridView and later recolours its cells, rows and headers.
''' DgvFormat takes a DgvParam bundle holding the grid and its colours, then sets borders, colours
''' and Open Sans fonts; the Set methods override single cells, rows or the row default afterwards.
''' IsDataGridViewCell hit-tests a mouse position and reuses one CellInformation field across calls.
''' Each method catches any exception and logs its stack trace through
''' DebugdateiSchreibenUndSchliessen with FolderAlleUserSettings; the Boolean methods then return
''' False.
''' </summary>
Public Class DGV
    ''' <summary>
    ''' Input to DgvFormat; AlternateBackColor is read only when UseAlternativeRowDefaultCellStyle
    ''' is True.
    ''' </summary>
    Structure DgvParam
        Dim MyDgv As DataGridView
        Dim ForeColor As Color
        Dim BackColor As Color
        Dim DefaultCellBackColor As Color
        Dim HeaderBackColor As Color
        Dim AlternateBackColor As Color  '//argh--> Column Alternativ color 
        Dim UseAlternativeRowDefaultCellStyle As Boolean
    End Structure
    Structure CellInformation
        Dim IsDataGridViewCell As Boolean
        Dim RowIndex As Integer
        Dim ColumnIndex As Integer

    End Structure
    ''' <summary>
    ''' Every IsDataGridViewCell call shares this field; because it is a structure, each call
    ''' returns a copy that later calls leave unchanged.
    ''' </summary>
    Private CellInformations As CellInformation

    Public Function DgvFormat(FolderAlleUserSettings As String, ByRef MyDGVParam As DgvParam) As Boolean
        Try
            Dim SetupDgv As DataGridView
            SetupDgv = MyDGVParam.MyDgv

            '//normeinstelling

            SetupDgv.CellBorderStyle = DataGridViewCellBorderStyle.Single
            ' Without this, visual styles draw the headers and the header BackColor set below does
            ' not show.
            SetupDgv.EnableHeadersVisualStyles = False
            SetupDgv.BorderStyle = BorderStyle.None
            SetupDgv.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
            SetupDgv.RowHeadersBorderStyle = DataGridViewHeaderBorderStyle.None


            SetupDgv.DefaultCellStyle.BackColor = MyDGVParam.DefaultCellBackColor
            SetupDgv.BackgroundColor = MyDGVParam.BackColor
            SetupDgv.ColumnHeadersDefaultCellStyle.BackColor = MyDGVParam.HeaderBackColor
            SetupDgv.RowHeadersDefaultCellStyle.BackColor = MyDGVParam.HeaderBackColor
            ' RowsDefaultCellStyle ranks above DefaultCellStyle, so both get the same colour to
            ' stay in step.
            SetupDgv.RowsDefaultCellStyle.BackColor = MyDGVParam.DefaultCellBackColor


            SetupDgv.DefaultCellStyle.ForeColor = MyDGVParam.ForeColor
            SetupDgv.ColumnHeadersDefaultCellStyle.ForeColor = MyDGVParam.ForeColor
            SetupDgv.RowHeadersDefaultCellStyle.ForeColor = MyDGVParam.ForeColor
            SetupDgv.RowsDefaultCellStyle.ForeColor = MyDGVParam.ForeColor
            SetupDgv.Font = New Drawing.Font("Open Sans", 8.25F, FontStyle.Regular)
            ' Column headers get 9.75 pt bold, cells get 8.25 pt regular and row headers get 9.75
            ' pt regular.
            SetupDgv.ColumnHeadersDefaultCellStyle.Font = New Drawing.Font("Open Sans", 9.75F, System.Drawing.FontStyle.Bold)
            SetupDgv.DefaultCellStyle.Font = New Drawing.Font("Open Sans", 8.25F, FontStyle.Regular)
            SetupDgv.RowHeadersDefaultCellStyle.Font = New Drawing.Font("Open Sans", 9.75F, System.Drawing.FontStyle.Regular)
            SetupDgv.RowsDefaultCellStyle.Font = New Drawing.Font("Open Sans", 8.25F, FontStyle.Regular)
            SetupDgv.RowTemplate.DefaultCellStyle.Font = New Drawing.Font("Open Sans", 8.25F, FontStyle.Regular)

            ' When False, the alternating style is left as it was, so odd-indexed rows keep
            ' whatever it already held.
            If MyDGVParam.UseAlternativeRowDefaultCellStyle = True Then
                SetupDgv.AlternatingRowsDefaultCellStyle.Font = New Drawing.Font("Open Sans", 8.25F, FontStyle.Regular)
                SetupDgv.AlternatingRowsDefaultCellStyle.BackColor = MyDGVParam.AlternateBackColor
                SetupDgv.AlternatingRowsDefaultCellStyle.ForeColor = MyDGVParam.ForeColor
            End If
            Return True
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' e is late-bound and needs a Location with X and Y, such as a MouseEventArgs.
    ''' </summary>
    Public Function IsDataGridViewCell(FolderAlleUserSettings As String, e As Object, ByRef DataGridView As DataGridView) As CellInformation
        Try
            Dim hti As Object
            hti = DataGridView.HitTest(e.Location.X, e.Location.Y)
            CellInformations.RowIndex = hti.RowIndex
            CellInformations.ColumnIndex = hti.ColumnIndex
            ' Headers and empty areas give -1, so a click on a column header (RowIndex -1) gives
            ' False.
            If hti.RowIndex > -1 And hti.ColumnIndex > -1 Then
                CellInformations.IsDataGridViewCell = True
            Else
                CellInformations.IsDataGridViewCell = False
            End If
            Return CellInformations
        Catch ex As Exception
            ' After logging, the function returns the default structure, with IsDataGridViewCell
            ' False.
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
        End Try
    End Function


    Public Function SetCellBackRoundColor(FolderAlleUserSettings As String, ByRef DataGridView As DataGridView, RowIndex As Integer, ColumnIndex As Integer, ByRef Color As Color) As Boolean
        Try
            ' A cell's own Style overrides the row, alternating and grid defaults; an out-of-range
            ' index throws, is logged, and gives False.
            DataGridView.Rows(RowIndex).Cells(ColumnIndex).Style.BackColor = Color
            DataGridView.Refresh()
            Return True
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
            Return False
        End Try
    End Function

    Public Function SetAllCellsBackRoundColor(FolderAlleUserSettings As String, ByRef DataGridView As DataGridView, ByRef Color As Color) As Boolean
        Try
            ' Alternating and per-row styles override this, so with alternating colours on, only
            ' rows 0, 2, 4 and so on show the new colour.
            DataGridView.RowsDefaultCellStyle.BackColor = Color
            DataGridView.Refresh()
            Return True
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
            Return False
        End Try
    End Function

    Public Function SetRowBackRoundColor(FolderAlleUserSettings As String, ByRef DataGridView As DataGridView, RowIndex As Integer, ByRef Color As Color) As Boolean
        Try
            ' This overrides both RowsDefaultCellStyle and the alternating style for this row, but
            ' not a colour set on a single cell.
            DataGridView.Rows(RowIndex).DefaultCellStyle.BackColor = Color
            DataGridView.Refresh()
            Return True
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
            Return False
        End Try
    End Function

    Public Function SetRowHeaderText(FolderAlleUserSettings As String, ByRef DataGridView As DataGridView, RowIndex As Integer, ByRef HeaderText As String) As Boolean
        Try
            ' If HeaderText is Nothing, this line throws and the function returns False.
            DataGridView.Rows(RowIndex).HeaderCell.Value = HeaderText.ToString
            DataGridView.Refresh()
            Return True
        Catch ex As Exception
            DebugdateiSchreibenUndSchliessen(ex.StackTrace, FolderAlleUserSettings)
            Return False
        End Try
    End Function


End Class
