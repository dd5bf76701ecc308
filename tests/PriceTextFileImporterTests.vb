Imports pmImportExport.PriceTextFileImporter

''' <summary>
''' Each test writes a small price file, runs the importer while a FormAnswer works its layout
''' dialog, and then reads back what was stored through ProgramData. The stored data is the Price
''' and Instrument tables and each series' bar file.
''' </summary>
Public Class PriceTextFileImporterTests
    ''' <summary>
    ''' Lines of "date{delim}close" (or the fields given) from 2 January 2020 on, one step apart.
    ''' </summary>
    Private Shared Function Series(ByVal start As DateTime, ByVal stepMinutes As Integer, ByVal count As Integer, ByVal dateFormat As String, ByVal lineFormat As String) As String()
        Return Enumerable.Range(0, count).Select(Function(i) String.Format(lineFormat, start.AddMinutes(stepMinutes * i).ToString(dateFormat), 100 + i)).ToArray()
    End Function

    Private Shared Function WriteFile(ByVal folder As String, ByVal name As String, ByVal lines As IEnumerable(Of String)) As String
        ' Returns the full path that the importer is given. WriteAllLines replaces any file
        ' already there.
        Dim file As String = Path.Combine(folder, name)
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    ''' <summary>
    ''' The list buttons act on the selected entry, so the selection has to be made before the
    ''' click.
    ''' </summary>
    Private Shared Sub Choose(ByVal list As ListBox, ByVal item As String, ByVal button As Button)
        list.SelectedItem = item
        button.PerformClick()
    End Sub

    <Fact>
    Public Sub ImportTxtPrices_DailyCommaFileWithHeaderLineTheUserSkips()
        ' Deleting the data folder first makes Rows(0) and ProgramData.Bars refer only to this
        ' import.
        ProgramData.Clear()
        Dim folder As String = TestFolder.Create()
        ' There is one header line and then 12 daily lines. The test expects exactly 12 bars, so
        ' the header line must produce no bar.
        Dim file As String = WriteFile(folder, "SPY.txt", {"Date,Close"}.Concat(Series(#1/2/2020#, 1440, 12, "yyyyMMdd", "{0},{1}")))

        Dim imported As String
        ' The answer is set up before ImportTxtPrices runs, because the dialog appears during that
        ' call. Its timer then clicks OK, which accepts the layout that was offered.
        Using answer As New FormAnswer(Sub(f) CType(f, frmImportTxtPrices).btnOK.PerformClick())
            imported = New PriceTextFileImporter(folder).ImportTxtPrices(file)
        End Using

        Assert.Equal("SPY (Daily)", imported)
        Dim price As DataRow = ProgramData.Table("Price").Rows(0)
        Dim bars As String() = ProgramData.Bars(price("PriceID"))
        Assert.Equal(12, bars.Length)
        ' With only Date and Close in the file, the open, high and low of the bar all repeat the
        ' close of 100. The last two fields are 0.
        Assert.Equal("2020-01-02 00:00:00,100,100,100,100,0,0", bars(0))
        ' The confirmed layout is written to ImportTxtPrices.xml in the folder given to the
        ' importer. The layout test further down relies on this file being read back.
        Assert.Contains("<fields>Date,Close</fields><delim>Comma</delim><skip>False</skip>", IO.File.ReadAllText(Path.Combine(folder, "ImportTxtPrices.xml")))
    End Sub

    <Fact>
    Public Sub ImportTxtPrices_FiveMinuteTabFileOfTwoSymbolsAfterTheUserSetsTheLayout()
        ProgramData.Clear()
        Dim folder As String = TestFolder.Create()
        ' This builds two blocks of 12 lines with the same times, one for ES and one for NQ. The
        ' third field is "9" or "8" followed by 100 + i, so the first ES close is 9100 and the
        ' first NQ close is 8100.
        Dim lines As IEnumerable(Of String) = Series(#1/2/2020 9:30:00 AM#, 5, 12, "yyyyMMddHHmm", "{0}" & vbTab & "ES" & vbTab & "9{1}").Concat(Series(#1/2/2020 9:30:00 AM#, 5, 12, "yyyyMMddHHmm", "{0}" & vbTab & "NQ" & vbTab & "8{1}"))
        Dim file As String = WriteFile(folder, "futures.txt", lines)

        Dim imported As String
        Using answer As New FormAnswer(Sub(f)
                                           Dim frm As frmImportTxtPrices = CType(f, frmImportTxtPrices)
                                           ' Fields are added in the file's column order: Date,
                                           ' Symbol, Close. The order of lstFields is the order
                                           ' the columns are read in.
                                           Choose(frm.lstAvailableFields, "Date", frm.btnAdd)
                                           Choose(frm.lstAvailableFields, "Symbol", frm.btnAdd)
                                           Choose(frm.lstAvailableFields, "Close", frm.btnAdd)
                                           ' The delimiter and date format are set to match the
                                           ' tab-separated, 12-digit dates written above.
                                           frm.cmbDelimiter.SelectedValue = DelimType.Tab
                                           frm.cmbDateFormat.SelectedValue = "yyyyMMddHHmm"
                                           frm.btnOK.PerformClick()
                                       End Sub)
            imported = New PriceTextFileImporter(folder).ImportTxtPrices(file)
        End Using

        ' One series is made per symbol, and their names are joined with ", " in file order. Steps
        ' of five minutes give Intraday, and the test expects Minutes 5 on both rows.
        Assert.Equal("ES (Intraday), NQ (Intraday)", imported)
        Dim prices As DataTable = ProgramData.Table("Price")
        Assert.Equal({5, 5}, prices.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Minutes"))).ToArray())
        ' Rows(1) is NQ's series, so its first bar is 8100 at 09:30.
        Assert.Equal("2020-01-02 09:30:00,8100,8100,8100,8100,0,0", ProgramData.Bars(prices.Rows(1)("PriceID"))(0))
        ' Each symbol gets its own instrument row.
        Assert.Equal({"ES", "NQ"}, ProgramData.Table("Instrument").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Symbol"))).ToArray())
    End Sub

    ''' <summary>
    ''' The dialog offers the layout GuessFields gives, none where it guesses nothing; a cancel
    ''' stores nothing. Lines are split at "|", and "~" stands for a tab.
    ''' </summary>
    <Theory>
    <InlineData("Date,Close|20200102,100|20200103,101", "Date,Close Comma False")>
    <InlineData("Prices|Date;Open;High;Low;Close|20200102;1;2;0;1", "Date,Open,High,Low,Close Semicolon True")>
    <InlineData("20200102~100|20200103~101|20200106~102", "Date,Close Tab False")>
    <InlineData("Date|20200102,1;5|20200103,1;5", " Comma False")>
    <InlineData("Date|20200102,1,2|20200103,1,2", " Comma False")>
    <InlineData("Date,Close|20200102,100", " Comma False")>
    Public Sub ImportTxtPrices_DialogOffersGuessedLayoutAndCancelStoresNothing(ByVal content As String, ByVal layout As String)
        ' Clearing first means that the Directory.Exists check at the end can only see a folder
        ' this call created.
        ProgramData.Clear()
        Dim folder As String = TestFolder.Create()
        ' For example, "20200102~100|20200103~101" becomes two tab-separated lines.
        Dim file As String = WriteFile(folder, "prices.txt", content.Replace("~", vbTab).Split("|"c))
        Dim offered As String = Nothing

        Dim imported As String
        Using answer As New FormAnswer(Sub(f)
                                           Dim frm As frmImportTxtPrices = CType(f, frmImportTxtPrices)
                                           ' This captures what the dialog offers as "fields
                                           ' delimiter skip". In the second case a title line
                                           ' "Prices" comes before the header, so the expected
                                           ' skip is True. A lone data line under a header, as in
                                           ' the last case, is expected to give no fields, with
                                           ' Comma left as the delimiter.
                                           offered = String.Join(",", frm.lstFields.Items.Cast(Of String)) & " " & frm.cmbDelimiter.SelectedValue.ToString() & " " & frm.chkIgnoreFirstLine.Checked
                                           frm.btnCancel.PerformClick()
                                       End Sub)
            imported = New PriceTextFileImporter(folder).ImportTxtPrices(file)
        End Using

        Assert.Equal(layout, offered)
        ' Cancel makes ImportTxtPrices return Nothing. It writes neither the settings file nor any
        ' data.
        Assert.Null(imported)
        Assert.False(IO.File.Exists(Path.Combine(folder, "ImportTxtPrices.xml")))
        Assert.False(Directory.Exists(pmDataSetProviders.dspBase.DataFolder))
    End Sub

    <Fact>
    Public Sub ImportTxtPrices_OffersTheLayoutLastConfirmedWhenNothingIsGuessed()
        Dim folder As String = TestFolder.Create()
        ' This stands in as a layout that an earlier run confirmed. It is written where the
        ' importer looks for it: ImportTxtPrices.xml in the importer's folder.
        Dim saved As New ParseInfo With {.fields = {FieldType.DateField, FieldType.SymbolField, FieldType.CloseField}, .delim = DelimType.Semicolon}
        IO.File.WriteAllText(Path.Combine(folder, "ImportTxtPrices.xml"), saved.ToXML())
        Dim offered As String = Nothing

        Using answer As New FormAnswer(Sub(f)
                                           Dim frm As frmImportTxtPrices = CType(f, frmImportTxtPrices)
                                           offered = String.Join(",", frm.lstFields.Items.Cast(Of String)) & " " & frm.cmbDelimiter.SelectedValue.ToString()
                                           frm.btnCancel.PerformClick()
                                       End Sub)
            ' The two semicolon lines are expected to give no guess, so the dialog should show
            ' Date,Symbol,Close with Semicolon from the saved file. Call is needed to run a method
            ' on a new object as a statement, and the result is not used.
            Call New PriceTextFileImporter(folder).ImportTxtPrices(WriteFile(folder, "p.txt", {"20200102;ES;1", "20200103;ES;2"}))
        End Using

        Assert.Equal("Date,Symbol,Close Semicolon", offered)
    End Sub

    <Theory>
    <InlineData(1440 * 7, "Weekly", 0)>
    <InlineData(1440 * 30, "Monthly", 0)>
    <InlineData(15, "Intraday", 15)>
    Public Sub ImportTxtPrices_GuessesTheIntervalFromTheDates(ByVal stepMinutes As Integer, ByVal compression As String, ByVal minutes As Integer)
        ProgramData.Clear()
        Dim folder As String = TestFolder.Create()
        ' The format keeps hours and minutes so that 15-minute steps remain visible. Weekly and
        ' Monthly series get Minutes 0, while Intraday keeps the step of 15.
        Dim file As String = WriteFile(folder, "X.txt", Series(#1/2/2020#, stepMinutes, 12, "yyyyMMddHHmm", "{0},{1}"))

        Dim imported As String
        Using answer As New FormAnswer(Sub(f) CType(f, frmImportTxtPrices).btnOK.PerformClick())
            imported = New PriceTextFileImporter(folder).ImportTxtPrices(file)
        End Using

        Assert.Equal("X (" & compression & ")", imported)
        Assert.Equal(minutes, ProgramData.Table("Price").Rows(0)("Minutes"))
    End Sub

    <Fact>
    Public Sub ImportTxtPrices_TooFewDatesForAnIntervalGiveDaily()
        ProgramData.Clear()
        Dim folder As String = TestFolder.Create()
        ' Six lines at 15-minute steps are expected to give Daily. The same step with 12 lines
        ' gives Intraday in the case above.
        Dim file As String = WriteFile(folder, "X.txt", Series(#1/2/2020#, 15, 6, "yyyyMMddHHmm", "{0},{1}"))

        Using answer As New FormAnswer(Sub(f) CType(f, frmImportTxtPrices).btnOK.PerformClick())
            Assert.Equal("X (Daily)", New PriceTextFileImporter(folder).ImportTxtPrices(file))
        End Using
    End Sub

    <Fact>
    Public Sub ParseInfo_ReadsBackWhatToXMLWrites()
        Dim info As New ParseInfo With {.fields = {FieldType.DateField, FieldType.OpenField, FieldType.CloseField}, .delim = DelimType.Tab, .skipFirstLine = True, .dateFormat = "dd.MM.yyyy"}

        ' This round-trips the info through its XML text via the constructor that reads it. All
        ' four settings have to survive.
        Dim back As New ParseInfo(info.ToXML())

        Assert.Equal(info.fields, back.fields)
        Assert.Equal(DelimType.Tab, back.delim)
        Assert.True(back.skipFirstLine)
        Assert.Equal("dd.MM.yyyy", back.dateFormat)
    End Sub

    <Fact>
    Public Sub FrmImportTxtPrices_FieldOrderButtonsAndCustomDateFormat()
        ' The form is shown so that its list and button handlers run as they would for a user. It
        ' starts from a layout of Date, Close.
        Using frm As New frmImportTxtPrices(New ParseInfo With {.fields = {FieldType.DateField, FieldType.CloseField}})
            frm.Show()
            ' Tracing the steps: Add gives Date, Close, High. Up on High gives Date, High, Close.
            ' Down on Date gives High, Date, Close. Remove on Close leaves High, Date and puts
            ' Close back among the available fields.
            Choose(frm.lstAvailableFields, "High", frm.btnAdd)
            Choose(frm.lstFields, "High", frm.btnUp)
            Choose(frm.lstFields, "Date", frm.btnDown)
            Choose(frm.lstFields, "Close", frm.btnRemove)
            Assert.True(frm.cmbDateFormat.Items.Count > 2)
            ' Choosing "Custom" shows txtCustomDate, and its text then becomes the dateFormat of
            ' the ParseInfo.
            frm.cmbDateFormat.SelectedValue = "Custom"
            Assert.True(frm.txtCustomDate.Visible)
            frm.txtCustomDate.Text = "yyyy/MM/dd"

            Dim info As ParseInfo = frm.ParseInfo

            Assert.Equal({FieldType.HighField, FieldType.DateField}, info.fields)
            Assert.Contains("Close", frm.lstAvailableFields.Items.Cast(Of String))
            Assert.Equal("yyyy/MM/dd", info.dateFormat)
        End Using
    End Sub
End Class
