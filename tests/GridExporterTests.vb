Imports System.Globalization
Imports System.Text.RegularExpressions
Imports GemBox.Spreadsheet
Imports Janus.Windows.GridEX
Imports Microsoft.Win32

Public Class GridExporterTests
    ''' <summary>
    ''' Trades grouped by symbol: a group header, two records (the first with a preview row), a
    ''' group footer and a total row. Qty above 5 turns the Price cell red. With column sets, Symbol
    ''' spans two columns over Qty and Price, and a Note set spans both set rows.
    ''' </summary>
    Private Shared Function TradesGrid(ByVal useColumnSets As Boolean) As GridEX
        Dim grid As New GridEX
        Dim tbl As GridEXTable = grid.RootTable
        tbl.Key = "Trades"
        Dim symbol As GridEXColumn = tbl.Columns.Add("Symbol", "Symbol")
        Dim qty As GridEXColumn = tbl.Columns.Add("Qty", "Qty")
        Dim price As GridEXColumn = tbl.Columns.Add("Price", "Price")
        qty.WordWrap = True
        If useColumnSets Then
            tbl.CellLayoutMode = CellLayoutMode.UseColumnSets
            tbl.ColumnSetRowCount = 2
            Dim note As GridEXColumn = tbl.Columns.Add("Note", "Note")
            ' The spans must be set before the ColumnSet.Add calls below, because Add reads
            ' ColSpan and RowSpan to decide which slots a column covers. Symbol then fills slots
            ' (0,0) and (0,1) of Trade, and Note fills rows 0 and 1 of Remarks.
            symbol.ColSpan = 2
            note.RowSpan = 2
            Dim trade As GridEXColumnSet = tbl.ColumnSets.Add("Trade", 2)
            trade.Add(symbol, 0, 0)
            trade.Add(qty, 1, 0)
            trade.Add(price, 1, 1)
            tbl.ColumnSets.Add("Remarks", 1).Add(note, 0, 0)
        End If
        tbl.Groups.Add(symbol)
        ' The test reads Qty but colors Price. The second record has Qty 7, which is above 5, so
        ' its Price cell 50 turns red. The first record has Qty 2, so its cells stay uncolored.
        Dim condition As New GridEXFormatCondition With {.Column = qty, .TargetColumn = price, .ConditionOperator = ConditionOperator.GreaterThan, .Value1 = 5}
        condition.FormatStyle.ForeColor = Color.Red
        tbl.FormatConditions.Add(condition)

        ' The header row gets no cell values, only its group and caption. The HTML test expects it
        ' exported as "Symbol: ES", the group column's caption followed by this caption.
        Dim header As New GridEXRow(tbl, RowType.GroupHeader) With {.Group = tbl.Groups(0), .GroupCaption = "ES"}
        Dim first As New GridEXRow(tbl, RowType.Record) With {.PreviewRowVisible = True, .PreviewRowText = "opening trade"}
        Dim second As New GridEXRow(tbl, RowType.Record)
        Dim footer As New GridEXRow(tbl, RowType.GroupFooter) With {.Group = tbl.Groups(0)}
        Dim total As New GridEXRow(tbl, RowType.TotalRow)
        ' Each array holds the row, then its Symbol, Qty and Price values. The Note column, which
        ' exists only in the column-set layout, is left without values.
        For Each r As Object() In {New Object() {first, "ES", 2, 101}, New Object() {second, "ES", 7, 50}, New Object() {footer, "", 9, 151}, New Object() {total, "All", 9, 151}}
            r(0).Cells("Symbol").Value = r(1)
            r(0).Cells("Qty").Value = r(2)
            r(0).Cells("Price").Value = r(3)
        Next
        ' The rows are added in display order. GetRow(1) is therefore the first record and
        ' GetRow(2) the second, which the tests below rely on.
        grid.Rows.AddRange({header, first, second, footer, total})
        Return grid
    End Function

    Private Shared Function ExportHtml(ByVal grid As GridEX, Optional ByVal selectionOnly As Boolean = False) As String
        Dim file As String = Path.Combine(TestFolder.Create(), "grid.htm")
        ' The third argument is False, so no browser is started. The launch test passes True for
        ' it instead.
        Call New GridExporter().ExportToHTML(grid, file, False, selectionOnly)
        Return IO.File.ReadAllText(file)
    End Function

    ''' <summary>
    ''' The width of each table row in cells, counting the cells that reach down from rows above.
    ''' </summary>
    Private Shared Function RowWidths(ByVal html As String) As List(Of Integer)
        Dim widths As New List(Of Integer)
        Dim reaching As New List(Of Integer())
        For Each tr As Match In Regex.Matches(html, "<TR>(.*?)</TR>", RegexOptions.Singleline)
            ' Each reaching entry holds {rows still to cover, columns wide}. A row's width starts
            ' with the columns of all cells that reach down into it from rows above.
            Dim width As Integer = reaching.Sum(Function(c) c(1))
            ' After counting them, entries with one row left are dropped and the others count down
            ' by one. For example, a ROWSPAN=3 COLSPAN=2 cell adds {2,2}. That adds 2 to the next
            ' row, becomes {1,2}, adds 2 to the row after, and is then dropped.
            reaching = reaching.Where(Function(c) c(0) > 1).Select(Function(c) New Integer() {c(0) - 1, c(1)}).ToList()
            For Each td As Match In Regex.Matches(tr.Groups(1).Value, "<TD([^>]*)>")
                Dim colSpan As Match = Regex.Match(td.Value, "COLSPAN=(\d+)")
                Dim rowSpan As Match = Regex.Match(td.Value, "ROWSPAN=(\d+)")
                Dim cols As Integer = If(colSpan.Success, CInt(colSpan.Groups(1).Value), 1)
                width += cols
                ' One row is subtracted because the current row has already counted this cell's
                ' columns.
                If rowSpan.Success Then reaching.Add({CInt(rowSpan.Groups(1).Value) - 1, cols})
            Next
            widths.Add(width)
        Next
        Return widths
    End Function

    Private Shared Function CellTag(ByVal html As String, ByVal text As String) As String
        ' Regex.Escape keeps texts such as "$1,234.50" literal. Only the first cell whose whole
        ' content equals the text is returned.
        Return Regex.Match(html, "<TD[^>]*>" & Regex.Escape(text) & "</TD>").Value
    End Function

    <Fact>
    Public Sub ExportToHTML_WritesWholeTableInColumnLayout()
        Dim html As String = ExportHtml(TradesGrid(False))

        Assert.StartsWith("<HTML>", html)
        Assert.Contains("<TITLE>HTML Export of Trades</TITLE>", html)
        Assert.Contains(">Symbol: ES</TD>", html)
        Assert.Contains(">opening trade</TD>", html)
        Assert.Contains(">All</TD>", html)
        Assert.EndsWith("</HTML>", html)
        ' Header, spacer, group header, record, preview, record, footer, border row and total.
        Assert.Equal(Enumerable.Repeat(4, 9), RowWidths(html))
    End Sub

    <Fact>
    Public Sub ExportToHTML_WritesWholeTableInColumnSetLayout()
        Dim html As String = ExportHtml(TradesGrid(True))

        Assert.Contains(">Trade</TD>", html)
        Assert.Contains(">Remarks</TD>", html)
        Assert.Contains(">Symbol: ES</TD>", html)
        ' Set headers, two column header rows, spacer, group header, two rows for each record
        ' and the preview, two footer rows, border row and two total rows.
        Assert.Equal(Enumerable.Repeat(4, 15), RowWidths(html))
    End Sub

    <Fact>
    Public Sub ExportToHTML_ConditionWithTargetColumnFormatsOnlyThatColumnsCell()
        Dim html As String = ExportHtml(TradesGrid(False))

        Assert.Contains("COLOR: #FF0000", CellTag(html, "50"))
        ' 7 is the Qty cell that meets the condition, not its target, so it must stay uncolored.
        ' 101 is the Price of the first record, whose Qty of 2 fails the condition.
        Assert.DoesNotContain("COLOR: #FF0000", CellTag(html, "7"))
        Assert.DoesNotContain("COLOR: #FF0000", CellTag(html, "101"))
    End Sub

    <Fact>
    Public Sub ExportToHTML_TotalCellsWrapLikeTheirColumn()
        Dim html As String = ExportHtml(TradesGrid(False))

        ' Qty is the only column with WordWrap set. The Symbol cell "All" is therefore expected to
        ' carry NOWRAP, and a Qty cell showing 9 is not.
        Assert.Contains(" NOWRAP", CellTag(html, "All"))
        Assert.DoesNotContain(" NOWRAP", CellTag(html, "9"))
    End Sub

    <Fact>
    Public Sub ExportToHTML_WritesCaptionsAndCellTextAsHtmlText()
        Dim grid As GridEX = TradesGrid(True)
        grid.RootTable.ColumnSets(0).Caption = "<Trade>"
        grid.RootTable.Columns("Price").Caption = "P&L"
        ' Row 1 is the first record, so its Symbol cell changes from "ES" to "S&P". The ampersand
        ' in that value and the one in the P&L caption must both be escaped in the output.
        grid.GetRow(1).Cells("Symbol").Value = "S&P"

        Dim html As String = ExportHtml(grid)

        Assert.Contains(">&lt;Trade&gt;</TD>", html)
        Assert.Contains(">P&amp;L</TD>", html)
        Assert.Contains(">S&amp;P</TD>", html)
    End Sub

    <Fact>
    Public Sub ExportToHTML_FileThatCannotBeOpenedIsReportedAndNothingWritten()
        ' The "missing" folder is never created, so the file cannot be opened. FormAnswer closes
        ' the message box and records its title.
        Dim file As String = Path.Combine(TestFolder.Create(), "missing", "grid.htm")

        Using answer As New FormAnswer(AddressOf FormAnswer.CloseMessageBox)
            Call New GridExporter().ExportToHTML(TradesGrid(False), file, False)
            Assert.Equal({pmResources.Properties.Resources.STR_EXPORT_TITLE}, answer.Titles)
        End Using
        Assert.False(IO.File.Exists(file))
    End Sub

    <Fact>
    Public Sub ExportToHTML_SelectionOnlyWritesSelectedRows()
        Dim grid As GridEX = TradesGrid(False)
        ' Only the second record, with Qty 7, is selected. The first record, the group header and
        ' the total row must all be left out.
        grid.GetRow(2).Selected = True

        Dim html As String = ExportHtml(grid, True)

        Assert.Contains(">7</TD>", html)
        Assert.DoesNotContain(">101</TD>", html)
        Assert.DoesNotContain("Symbol: ES", html)
        Assert.DoesNotContain(">All</TD>", html)
    End Sub

    <Fact>
    Public Sub ExportToHTML_WithoutFileAsksAndCancelWritesNothing()
        Dim folder As String = TestFolder.Create()
        Dim before As String = Environment.CurrentDirectory
        ' The current directory is pointed at the empty folder, so a file written to a default
        ' location would land there. Cancelling the form must leave the folder empty.
        Environment.CurrentDirectory = folder
        Try
            Using answer As New FormAnswer(Sub(f) f.Close())
                Call New GridExporter().ExportToHTML(TradesGrid(False), Nothing, False)
                Assert.Equal(1, answer.Titles.Count)
            End Using
        Finally
            Environment.CurrentDirectory = before
        End Try
        Assert.Empty(Directory.GetFileSystemEntries(folder))
    End Sub

    <Fact>
    Public Sub ExportToHTML_LaunchBrowserStartsTheProgramRegisteredForHtmlFiles()
        Dim folder As String = TestFolder.Create()
        Dim launcher As String = Path.Combine(folder, "launch.sh")
        Dim launched As String = Path.Combine(folder, "launched.txt")
        ' The script writes its first argument to launched.txt. The registered open command below
        ' passes the file path as %1, so launched.txt ends up holding the path the exporter
        ' opened.
        IO.File.WriteAllText(launcher, "echo ""$1"" > " & launched & vbLf)
        Dim command As String = "htmlfile\shell\open\command"
        Dim registered As Object = Nothing
        Using key As RegistryKey = Registry.ClassesRoot.CreateSubKey(command)
            registered = key.GetValue("")
            key.SetValue("", "/bin/sh " & launcher & " %1")
        End Using
        Try
            Dim file As String = Path.Combine(folder, "grid.htm")
            Call New GridExporter().ExportToHTML(TradesGrid(False), file, True)

            Dim waited As Integer = 0
            ' The launched program runs separately from the test, so the test polls every 100 ms
            ' for up to 10 seconds before reading the file.
            While Not IO.File.Exists(launched) AndAlso waited < 10000
                Threading.Thread.Sleep(100)
                waited += 100
            End While
            Assert.Equal(file, IO.File.ReadAllText(launched).Trim())
        Finally
            Using key As RegistryKey = Registry.ClassesRoot.CreateSubKey(command)
                ' The command's previous default value is put back. If there was none, the value
                ' this test added is deleted.
                If registered Is Nothing Then key.DeleteValue("") Else key.SetValue("", registered)
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' One column of the texts given, under the caption.
    ''' </summary>
    Private Shared Function TextGrid(ByVal caption As String, ByVal ParamArray texts() As String) As GridEX
        Dim grid As New GridEX
        grid.RootTable.Columns.Add(caption, caption)
        For Each text As String In texts
            Dim row As New GridEXRow(grid.RootTable, RowType.Record)
            row.Cells(caption).Value = text
            grid.Rows.Add(row)
        Next
        Return grid
    End Function

    Private Shared Function TwoGrids() As GridExporter.ExportableGrid()
        ' The Values texts cover each parse case. "1,234" and "1,234.5" become plain numbers.
        ' "12.5%" becomes 0.125 with a percent format, "$1,234.50" becomes 1234.5 with a currency
        ' format, and "abc" stays text.
        Return {New GridExporter.ExportableGrid("Values", TextGrid("Value", "1,234", "1,234.5", "12.5%", "$1,234.50", "abc")),
                New GridExporter.ExportableGrid("Notes", TextGrid("Note", "first"))}
    End Function

    ''' <summary>
    ''' The culture is writable: Mono's currency parsing throws on a read-only one.
    ''' </summary>
    Private Shared Function NewExporter() As GridExporter
        Return New GridExporter With {.ExportCulture = New CultureInfo("en-US")}
    End Function

    <Fact>
    Public Sub QuickExportToExcel_WritesOneWorksheetPerGridWithTypedValues()
        ' The licence-refusal test below runs without BehindLicences and gets an error message and
        ' Cancel instead of an export.
        Using New BehindLicences()
            Dim file As String = Path.Combine(TestFolder.Create(), "grids.xls")
            NewExporter().QuickExportToExcel(TwoGrids(), file)

            Dim book As New ExcelFile
            book.LoadXls(file)
            Assert.Equal({"Values", "Notes"}, book.Worksheets.Select(Function(ws) ws.Name).ToArray())
            Dim values As ExcelWorksheet = book.Worksheets("Values")
            ' Row 0 holds the column caption, so the five Values texts land in rows 1 to 5.
            Assert.Equal("Value", values.Cells(0, 0).Value)
            Assert.Equal("Note", book.Worksheets("Notes").Cells(0, 0).Value)
            Assert.Equal("first", book.Worksheets("Notes").Cells(1, 0).Value)
            ' Assert.Equal(Of Object) compares the boxed Double from the cell with the expected
            ' number as objects.
            Assert.Equal(Of Object)(1234.0, values.Cells(1, 0).Value)
            Assert.Equal(Of Object)(1234.5, values.Cells(2, 0).Value)
            Assert.Equal("", values.Cells(2, 0).Style.NumberFormat)
            Assert.Equal(Of Object)(0.125, values.Cells(3, 0).Value)
            Assert.Equal("#,##0.00%;-#,##0.00%", values.Cells(3, 0).Style.NumberFormat)
            Assert.Equal(Of Object)(1234.5, values.Cells(4, 0).Value)
            Assert.Equal("$#,##0.00;-$#,##0.00", values.Cells(4, 0).Style.NumberFormat)
            Assert.Equal("abc", values.Cells(5, 0).Value)
        End Using
    End Sub

    <Fact>
    Public Sub QuickExportToExcel_WritesXlsxPackage()
        Using New BehindLicences()
            Dim file As String = Path.Combine(TestFolder.Create(), "grids.xlsx")
            NewExporter().QuickExportToExcel(TwoGrids(), file)

            Using fs As FileStream = IO.File.OpenRead(file)
                ' Reading the .xlsx with NPOI checks that the file is a real package carrying the
                ' same sheets and numeric values.
                Dim book As New NPOI.XSSF.UserModel.XSSFWorkbook(fs)
                Assert.Equal(2, book.NumberOfSheets)
                Assert.Equal("Value", book.GetSheet("Values").GetRow(0).GetCell(0).StringCellValue)
                Assert.Equal(0.125, book.GetSheet("Values").GetRow(3).GetCell(0).NumericCellValue)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub QuickExportToExcel_CancelledBeforeHandWritesNothing()
        Using New BehindLicences()
            Dim file As String = Path.Combine(TestFolder.Create(), "grids.xls")
            Dim exporter As GridExporter = NewExporter()
            ' CancelExport is set before the export starts, so no file may be created at all.
            exporter.CancelExport = True

            exporter.QuickExportToExcel(TwoGrids(), file)

            Assert.False(IO.File.Exists(file))
        End Using
    End Sub

    <Fact>
    Public Sub FrmExport_ExportsOnLoadAndReturnsOK()
        Using New BehindLicences()
            Dim file As String = Path.Combine(TestFolder.Create(), "grids.xls")
            ' The form runs the export when it loads and closes with OK. The last argument is a
            ' text passed in for the form to show.
            Using frm As New frmExport(TwoGrids(), file, New CultureInfo("en-US"), "Exporting trades")
                Assert.Equal(DialogResult.OK, frm.ShowDialog())
            End Using
            Assert.True(IO.File.Exists(file))
        End Using
    End Sub

    <Fact>
    Public Sub FrmExport_ShowsLicenceRefusalAndReturnsCancel()
        Dim file As String = Path.Combine(TestFolder.Create(), "grids.xls")
        Using answer As New FormAnswer(AddressOf FormAnswer.CloseMessageBox)
            ' Without BehindLicences the export is refused. The form shows an error titled
            ' STR_EXPORT_ERROR_TITLE, returns Cancel and writes no file.
            Using frm As New frmExport(TwoGrids(), file, New CultureInfo("en-US"))
                Assert.Equal(DialogResult.Cancel, frm.ShowDialog())
            End Using
            Assert.Contains(pmResources.Properties.Resources.STR_EXPORT_ERROR_TITLE, answer.Titles)
        End Using
        Assert.False(IO.File.Exists(file))
    End Sub
End Class
