Imports Janus.Windows.GridEX
Imports pmImportExport
Imports pmStruct.pmData

''' <summary>
''' Calls each job of the library once, on inputs it makes itself, as the larger program would,
''' and prints what each returned. It answers its dialogs as a user would: OK on the price layout
''' dialog, and closes message boxes. It sets no licence switch, so the Excel steps show the
''' licence refusal.
''' </summary>
Module Program
    ''' <summary>
    ''' A Windows Forms timer whose ticks still arrive while Main is blocked inside ShowDialog or a
    ''' message box, because those calls run their own message loop; every 300 ms it looks for a
    ''' dialog to answer.
    ''' </summary>
    Private WithEvents mAnswer As New Timer With {.Interval = 300}
    ''' <summary>
    ''' Forms already answered, so that a form still listed as open on the next tick is not clicked
    ''' or closed a second time.
    ''' </summary>
    Private ReadOnly mAnswered As New List(Of Form)

    Sub Main()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "pmImportExportExample")
        ' The folder is emptied and made again on each run, so files left by an earlier run, such
        ' as saved baselines, cannot change what this run lists, loads or compares.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        ' Started before the first dialog can open, so no modal call waits for an answer that
        ' never comes.
        mAnswer.Start()

        ' A small grid, exported to HTML and through the export dialog to .xls.
        Dim grid As New GridEX
        grid.RootTable.Key = "Positions"
        grid.RootTable.Columns.Add("Symbol", "Symbol")
        grid.RootTable.Columns.Add("Value", "Value")
        ' The values are text, one with a currency sign and one with a percent sign, so the
        ' exports are handed formatted strings rather than numbers.
        For Each position As String() In {New String() {"ES", "$12,500.00"}, New String() {"NQ", "12.5%"}}
            Dim row As New GridEXRow(grid.RootTable, RowType.Record)
            row.Cells("Symbol").Value = position(0)
            row.Cells("Value").Value = position(1)
            grid.Rows.Add(row)
        Next
        Dim htmlFile As String = Path.Combine(folder, "positions.htm")
        ' A statement cannot begin with New in Visual Basic, so Call is used to make and use the
        ' exporter in one statement.
        Call New GridExporter().ExportToHTML(grid, htmlFile, False)
        Console.WriteLine("ExportToHTML: " & htmlFile & ", " & New FileInfo(htmlFile).Length & " bytes")
        ' Shown modally; with no licence switch set, the .xls step is expected to end in the
        ' licence refusal, whose message box the timer closes.
        Using frm As New frmExport({New GridExporter.ExportableGrid("Positions", grid)}, Path.Combine(folder, "positions.xls"), New CultureInfo("en-US"), "Exporting positions")
            Console.WriteLine("frmExport: " & frm.ShowDialog().ToString())
        End Using

        ' TradeStation trades and prices.
        Dim ts As New TSXmlImporter(folder)
        ' The {0} is the compression code, numbered as enumCompressionTypes: 2 (Daily) for the
        ' trades file, 1 (Intra_Day) for the prices file.
        Dim systemInfo As String = "<SystemInfo><SysInfo><Symbol>ES</Symbol><PointValue>50</PointValue><Compression>{0}</Compression></SysInfo></SystemInfo>"
        Dim tradesFile As String = Path.Combine(folder, "trades.xml")
        ' The exit on day 3 is written before the buy on day 2, so the printed line shows the
        ' order in which the trades come back.
        File.WriteAllText(tradesFile, "<TSExport>" & String.Format(systemInfo, 2) & "<Trades>" & TradeXml("LExit", 3) & TradeXml("Buy", 2) & "</Trades></TSExport>")
        For Each entry As DictionaryEntry In ts.ImportTsXmlTrades({tradesFile})
            Dim trades As TSXmlImporter.TSTrade() = CType(entry.Value, TSXmlImporter.TSSymbolTrades).Trades
            Console.WriteLine("ImportTsXmlTrades: " & entry.Key & ": " & String.Join(", ", trades.Select(Function(t) t.Type & " " & t.TradeDate.ToShortDateString())))
        Next
        Dim pricesFile As String = Path.Combine(folder, "prices.xml")
        ' Two bars on the same day at 9:30 and 9:35, five minutes apart, with the same prices.
        File.WriteAllText(pricesFile, "<TSExport>" & String.Format(systemInfo, 1) & "<Prices>" & BarXml(30) & BarXml(35) & "</Prices></TSExport>")
        Console.WriteLine("ImportTsXmlMktPrices: " & ts.ImportTsXmlMktPrices(pricesFile))

        ' A price text file, through its layout dialog.
        Dim textFile As String = Path.Combine(folder, "SPY.txt")
        ' A header and 12 lines, one per day from 2020-01-02 onward: i = 0 gives "20200102,320"
        ' and i = 11 gives "20200113,331".
        File.WriteAllLines(textFile, {"Date,Close"}.Concat(Enumerable.Range(0, 12).Select(Function(i) #1/2/2020#.AddDays(i).ToString("yyyyMMdd") & "," & (320 + i))))
        Console.WriteLine("ImportTxtPrices: " & New PriceTextFileImporter(folder).ImportTxtPrices(textFile))

        ' A back-test saved, listed, loaded and compared.
        Dim auto As New pmAutomation(Path.Combine(folder, "Automation"))
        Dim results As New List(Of TradeResultRecord) From {New TradeResultRecord With {.NumTrades = 2, .NetProfit = 1250}}
        Dim period As New PeriodResult With {.NumDays = 2}
        ' Any exception from the save is printed, so the listing, loading and comparing steps
        ' still run.
        Try
            auto.SaveAutomation(1, True, "Example", "two trades", 100000, 1, "Futures", #1/2/2020#, 0, 0, #1/3/2020#, Nothing, Nothing, Nothing, Nothing, Nothing, results, period)
        Catch ex As Exception
            Console.WriteLine("SaveAutomation: " & ex.Message)
        End Try
        Dim list As DataSet = auto.GetAutomationList()
        Console.WriteLine("GetAutomationList: " & If(list Is Nothing, "no baselines", list.Tables("TestList").Rows.Count & " baselines"))
        Dim loaded As List(Of TradeResultRecord) = Nothing
        ' The path is built from the name "Example" and the test number 1 written as four digits;
        ' loaded stays Nothing when no baseline is read.
        auto.LoadAutomation(1, Path.Combine(folder, "Automation", "Example-0001", "pmBaseLine1.xls"), "", "", 0, 0, "", Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, loaded, Nothing)
        Console.WriteLine("LoadAutomation: " & If(loaded Is Nothing, "no baseline file", "net profit " & loaded(0).NetProfit))
        ' The rerun differs from the first results only in net profit, 1300 against 1250, so the
        ' comparison has one value that changed.
        Dim rerun As New List(Of TradeResultRecord) From {New TradeResultRecord With {.NumTrades = 2, .NetProfit = 1300}}
        Dim differences As String() = auto.CompareAutomationResults(results, period, rerun, period)
        Console.WriteLine("CompareAutomationResults: " & If(differences Is Nothing, "no differences", String.Join("; ", differences)))

        ' A position list.
        Dim positionFile As String = Path.Combine(folder, "positions.txt")
        ' ES is long 2 and NQ short 1; the file is then read back so its exact lines are printed.
        Call New pmTradeExporter().SavePositionList(positionFile, New Dictionary(Of String, Integer) From {{"ES", 2}, {"NQ", -1}})
        Console.WriteLine("SavePositionList: " & String.Join("; ", File.ReadAllLines(positionFile)))
    End Sub

    Private Function TradeXml(ByVal type As String, ByVal day As Integer) As String
        Return "<Trade><Type>" & type & "</Type><Profit>0</Profit><Quantity>1</Quantity><Price>3200</Price><Signal>Example</Signal><Date><Year>2020</Year><Month>1</Month><Day>" & day & "</Day></Date></Trade>"
    End Function

    Private Function BarXml(ByVal minute As Integer) As String
        Return "<Bar><Date><Year>2020</Year><Month>1</Month><Day>2</Day><Hour>9</Hour><Minute>" & minute & "</Minute></Date><Open>3200</Open><High>3205</High><Low>3198</Low><Close>3203</Close><Volume>1200</Volume></Bar>"
    End Function

    Private Sub mAnswer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mAnswer.Tick
        ' The open forms are copied first, because clicking OK or closing a box changes
        ' Application.OpenForms while the loop runs.
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If mAnswered.Contains(f) Then Continue For
            If f.Name = "frmImportTxtPrices" Then
                mAnswered.Add(f)
                ' Find searches nested containers too; indexing with (0) throws if the dialog has
                ' no control named btnOK.
                CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick()
            ElseIf f.GetType().Name = "MessageBoxForm" Then
                mAnswered.Add(f)
                Console.WriteLine("  message box: " & f.Text)
                f.Close()
            End If
        Next
    End Sub
End Module
