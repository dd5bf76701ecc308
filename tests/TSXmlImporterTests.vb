''' <summary>
''' Checks the importer that reads TSExport XML, one path for trade lists and another for bar
''' prices. Trades from several files of one symbol are expected to be merged into a single list,
''' sorted by date with ties kept in file order. Files that do not exist are expected to be skipped.
''' Price imports go into the same Instrument and Price tables and bar files as the text importer.
''' An instrument is reused only when its point value matches; otherwise nothing is stored.
''' </summary>
Public Class TSXmlImporterTests
    Private Shared Function TradeXml(ByVal symbol As String, ByVal ParamArray trades() As String) As String
        ' Every trade file made here has point value 50 and Compression 2. The trades are
        ' concatenated in the order given.
        Return "<TSExport><SystemInfo><SysInfo><Symbol>" & symbol & "</Symbol><PointValue>50</PointValue><PriceConversion>1</PriceConversion><Compression>2</Compression></SysInfo></SystemInfo><Trades>" & String.Join("", trades) & "</Trades></TSExport>"
    End Function

    Private Shared Function Trade(ByVal signal As String, ByVal day As Integer, ByVal type As String) As String
        ' Every trade is at 09:30 on a day in January 2020. Only type, signal and day differ.
        Return "<Trade><Type>" & type & "</Type><Profit>10</Profit><Quantity>1</Quantity><Price>3000</Price><Signal>" & signal & "</Signal><Date><Year>2020</Year><Month>1</Month><Day>" & day & "</Day><Hour>9</Hour><Minute>30</Minute><Second>0</Second></Date></Trade>"
    End Function

    <Fact>
    Public Sub ImportTsXmlTrades_MergesFilesOfOneSymbolSortedByDateThenFileOrder()
        Dim folder As String = TestFolder.Create()
        Dim first As String = Path.Combine(folder, "first.xml")
        Dim second As String = Path.Combine(folder, "second.xml")
        ' Trades A (day 3) and B (day 1) are in the first file; D (day 1) and C (day 2) are in the
        ' second. Sorted by date with ties in file order, this gives B, D, C, A.
        File.WriteAllText(first, TradeXml("ES", Trade("A", 3, "Buy"), Trade("B", 1, "Sell")))
        File.WriteAllText(second, TradeXml("ES", Trade("D", 1, "SExit"), Trade("C", 2, "LExit")))

        ' The missing third file is expected to be passed over without an exception. Results are
        ' keyed by symbol, so both files merge into one entry.
        Dim imported As Hashtable = New TSXmlImporter(folder).ImportTsXmlTrades({first, second, Path.Combine(folder, "missing.xml")})

        Assert.Equal(1, imported.Count)
        Dim es As TSXmlImporter.TSSymbolTrades = imported("ES")
        Assert.Equal(50, es.SystemMarket.PointValue)
        Assert.Equal("Daily", es.SystemMarket.Compression)
        Assert.Equal({"B", "D", "C", "A"}, es.Trades.Select(Function(t) t.Signal).ToArray())
        ' A trade of Type "Sell" is expected to come back as SellShort.
        Assert.Equal(TSXmlImporter.TSTrade.TSTradeType.SellShort, es.Trades(0).TSType)
        ' Trades(2) is C, which is dated day 2.
        Assert.Equal(New DateTime(2020, 1, 2, 9, 30, 0), es.Trades(2).TradeDate)
    End Sub

    Private Shared Function PriceFile(ByVal folder As String, ByVal name As String, ByVal symbol As String, ByVal pointValue As Integer) As String
        ' This builds three bars five minutes apart from 09:30, with closes 11, 12 and 13. The
        ' point value varies so that instrument reuse can be tested.
        Dim bars As New Text.StringBuilder
        For i As Integer = 0 To 2
            bars.Append("<Bar><Date><Year>2020</Year><Month>1</Month><Day>2</Day><Hour>9</Hour><Minute>" & (30 + 5 * i) & "</Minute><Second>0</Second></Date><Open>10</Open><High>12</High><Low>9</Low><Close>" & (11 + i) & "</Close><Volume>100</Volume></Bar>")
        Next
        Dim file As String = Path.Combine(folder, name)
        IO.File.WriteAllText(file, "<TSExport><SystemInfo><SysInfo><Symbol>" & symbol & "</Symbol><PointValue>" & pointValue & "</PointValue><Compression>1</Compression></SysInfo></SystemInfo><Prices>" & bars.ToString() & "</Prices></TSExport>")
        Return file
    End Function

    <Fact>
    Public Sub ImportTsXmlMktPrices_AddsInstrumentAndIntradayPriceSeries()
        ProgramData.Clear()
        Dim folder As String = TestFolder.Create()

        Dim imported As String = New TSXmlImporter(folder).ImportTsXmlMktPrices(PriceFile(folder, "es.xml", "ES", 50))

        Assert.Equal("ES (Intraday)", imported)
        Dim instrument As DataRow = ProgramData.Table("Instrument").Rows(0)
        Assert.Equal("ES", instrument("Symbol"))
        Assert.Equal(50.0, instrument("PointValue"))
        Dim price As DataRow = ProgramData.Table("Price").Rows(0)
        Assert.Equal(instrument("InstrumentID"), price("InstrumentID"))
        Assert.Equal(5, price("Minutes"))
        ' Each bar line holds date and time, open, high, low, close, volume and then 0.
        Assert.Equal({"2020-01-02 09:30:00,10,12,9,11,100,0", "2020-01-02 09:35:00,10,12,9,12,100,0", "2020-01-02 09:40:00,10,12,9,13,100,0"}, ProgramData.Bars(price("PriceID")))
    End Sub

    <Fact>
    Public Sub ImportTsXmlMktPrices_ReusesInstrumentOfSamePointValueAndRefusesAnother()
        ProgramData.Clear()
        Dim folder As String = TestFolder.Create()
        Dim importer As New TSXmlImporter(folder)
        ' This first import creates the ES instrument with point value 50.
        importer.ImportTsXmlMktPrices(PriceFile(folder, "first.xml", "ES", 50))

        Assert.Equal("ES (Intraday)", importer.ImportTsXmlMktPrices(PriceFile(folder, "second.xml", "ES", 50)))
        ' The second file has the same point value, so it reuses the instrument and adds a second
        ' series. The third has point value 20 and is expected to throw without adding a row,
        ' leaving 1 instrument and 2 series. A missing file returns Nothing.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() importer.ImportTsXmlMktPrices(PriceFile(folder, "third.xml", "ES", 20)))

        Assert.Equal("Error importing: point value mismatch", ex.Message)
        Assert.Equal(1, ProgramData.Table("Instrument").Rows.Count)
        Assert.Equal(2, ProgramData.Table("Price").Rows.Count)
        Assert.Null(importer.ImportTsXmlMktPrices(Path.Combine(folder, "missing.xml")))
    End Sub
End Class
