Public Class TSXmlImporterTests
    Private Shared Function TradeXml(ByVal symbol As String, ByVal ParamArray trades() As String) As String
        Return "<TSExport><SystemInfo><SysInfo><Symbol>" & symbol & "</Symbol><PointValue>50</PointValue><PriceConversion>1</PriceConversion><Compression>2</Compression></SysInfo></SystemInfo><Trades>" & String.Join("", trades) & "</Trades></TSExport>"
    End Function

    Private Shared Function Trade(ByVal signal As String, ByVal day As Integer, ByVal type As String) As String
        Return "<Trade><Type>" & type & "</Type><Profit>10</Profit><Quantity>1</Quantity><Price>3000</Price><Signal>" & signal & "</Signal><Date><Year>2020</Year><Month>1</Month><Day>" & day & "</Day><Hour>9</Hour><Minute>30</Minute><Second>0</Second></Date></Trade>"
    End Function

    <Fact>
    Public Sub ImportTsXmlTrades_MergesFilesOfOneSymbolSortedByDateThenFileOrder()
        Dim folder As String = TestFolder.Create()
        Dim first As String = Path.Combine(folder, "first.xml")
        Dim second As String = Path.Combine(folder, "second.xml")
        File.WriteAllText(first, TradeXml("ES", Trade("A", 3, "Buy"), Trade("B", 1, "Sell")))
        File.WriteAllText(second, TradeXml("ES", Trade("D", 1, "SExit"), Trade("C", 2, "LExit")))

        Dim imported As Hashtable = New TSXmlImporter(folder).ImportTsXmlTrades({first, second, Path.Combine(folder, "missing.xml")})

        Assert.Equal(1, imported.Count)
        Dim es As TSXmlImporter.TSSymbolTrades = imported("ES")
        Assert.Equal(50, es.SystemMarket.PointValue)
        Assert.Equal("Daily", es.SystemMarket.Compression)
        Assert.Equal({"B", "D", "C", "A"}, es.Trades.Select(Function(t) t.Signal).ToArray())
        Assert.Equal(TSXmlImporter.TSTrade.TSTradeType.SellShort, es.Trades(0).TSType)
        Assert.Equal(New DateTime(2020, 1, 2, 9, 30, 0), es.Trades(2).TradeDate)
    End Sub
End Class
