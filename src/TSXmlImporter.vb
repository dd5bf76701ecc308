' Reads XML exports that hold a system-info section followed by either trade records or price
' bars, using one forward-only XmlReader that each parser leaves where the next one should start.
' For trades, ImportTsXmlTrades parses the system section with ParseSysMktXml, then ParseTradesXml
' reads the rest of the same stream, and the results are merged per symbol into TSSymbolTrades
' objects kept sorted by date and then file order. For prices, ImportTsXmlMktPrices finds or
' creates the instrument record and creates a price record, then ImportBarsFromTsXml streams every
' bar into a price file while measuring the spacing of the first two bars. The nested classes hold
' the parsed values, and SysMktInfo turns its compression code into a name only when Compression
' is read.
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml

Public Class TSXmlImporter
    Private mAppPath As String

    Public Sub New(ByVal applicationPath As String)
        mAppPath = applicationPath
    End Sub

    ''' <summary>
    ''' Returns a Hashtable keyed by symbol string with one TSSymbolTrades value per symbol. Files
    ''' that do not exist are skipped silently, so an empty or all-missing list gives an empty
    ''' table. Keys compare as ordinary strings, so symbols differing only in case become separate
    ''' entries.
    ''' </summary>
    Public Function ImportTsXmlTrades(ByVal filenames As String()) As Hashtable
        Dim imported As New Hashtable

        For Each filename As String In filenames
            Dim fi As New FileInfo(filename)
            If fi.Exists Then
                Dim fs As FileStream = fi.OpenRead
                Dim xmlrdr As New XmlTextReader(fs)

                Try
                    ' Order matters: ParseSysMktXml stops at the end of the system-info section,
                    ' and ParseTradesXml continues from that reader position to the end of the
                    ' file.
                    Dim sysMkt As SysMktInfo = ParseSysMktXml(xmlrdr)
                    Dim trades As TSTrade() = ParseTradesXml(xmlrdr, sysMkt.Symbol)
                    ' A later file for the same symbol only adds its trades; the entry keeps the
                    ' SysMktInfo of the first file read, and the later file's point value and
                    ' compression are not kept.
                    If imported.Contains(sysMkt.Symbol) Then
                        CType(imported.Item(sysMkt.Symbol), TSSymbolTrades).AddTrades(trades)
                    Else
                        Dim tsTrades As New TSSymbolTrades(sysMkt, trades)
                        imported.Add(sysMkt.Symbol, tsTrades)
                    End If
                Finally
                    ' Runs even when parsing throws, so the handle is released before the
                    ' exception leaves the loop; files after the failing one in the array are then
                    ' not processed.
                    fs.Close()
                    xmlrdr.Close()
                End Try

            End If
        Next

        Return imported
    End Function

    ''' <summary>
    ''' Returns the label "symbol (compression name)", or Nothing when the file does not exist. A
    ''' parse error, a point-value mismatch or an unknown compression code ends the import with the
    ''' exception propagated to the caller.
    ''' </summary>
    Public Function ImportTsXmlMktPrices(ByVal filename As String) As String

        Dim fi As New FileInfo(filename)
        If Not fi.Exists Then Return Nothing
        Dim fs As FileStream = fi.OpenRead
        Dim xmlrdr As New XmlTextReader(fs)

        ' The file is closed even when the import fails.
        Try
            Dim instrumentdsp As New pmDataSetProviders.dspInstrument



            ' -----------------------------------
            ' SYSTEM INFO - INSTRUMENT AND PRICES
            ' -----------------------------------
            Dim sysmkt As SysMktInfo = ParseSysMktXml(xmlrdr)
            Dim instrumentRecord As New pmStruct.pmData.InstrumentRecord
            ' A positive ID means a matching instrument is already stored; zero or a negative
            ' value is treated as not found.
            Dim instrumentID As Integer = instrumentdsp.GetInstrumentID(sysmkt.Symbol, 1, -1)
            If instrumentID > 0 Then
                ' Instrument already exists, load it
                instrumentdsp.LoadDetails(instrumentID, False, False)
                ' Check to be sure it has the same pointVal
                If instrumentdsp.PointValue <> sysmkt.PointValue Then
                    ' Thrown before any price record is created, so a mismatch adds no price
                    ' record.
                    Throw New Exception("Error importing: point value mismatch")
                End If
            Else
                ' INSTRUMENT DOES NOT EXIST
                instrumentRecord.Symbol = sysmkt.Symbol
                instrumentRecord.PointValue = sysmkt.PointValue
                ' The new instrument takes only the symbol and point value from the file; the
                ' parsed PriceConversion is not copied here.
                instrumentdsp.Add(instrumentRecord)
            End If

            ' ADD A PRICE
            Dim pricedsp As New pmDataSetProviders.dspPrice(True, 400, 250)
            ' sysmkt.Compression is evaluated here, so a compression code outside 0 to 4 throws at
            ' this point, before any bar is read. Both date arguments are the current time.
            Dim priceID As Integer = pricedsp.AddPrice(instrumentdsp.DetailId, Now, Now, pmDataSetProviders.dspBase.GetCompressionIDFromName(sysmkt.Compression), 0, 1, False)
            pricedsp.LoadDetails(priceID, False, False)


            ' Reads the rest of the stream, writing each bar to the price file of this price
            ' record, and returns the spacing in minutes of the first two bars, or 0.
            Dim minutes As Integer = ImportBarsFromTsXml(xmlrdr, instrumentdsp.Symbol, pricedsp)
            ' Only these compression names keep the measured spacing; for any other name the
            ' returned value is dropped.
            If sysmkt.Compression = "Intraday" Or _
                sysmkt.Compression = pmResources.Properties.Resources.GENERIC_UNITS_SECONDS Or _
                sysmkt.Compression = pmResources.Properties.Resources.GENERIC_UNITS_MINUTES Then
                pricedsp.Minutes = minutes
            End If
            pricedsp.SaveDetails(False, False)
            ' Example: symbol ABC with a CompressionName of Daily gives "ABC (Daily)".
            Return sysmkt.Symbol & " (" & pricedsp.CompressionName & ")"
        Finally
            fs.Close()
        End Try
    End Function

    ''' <summary>
    ''' Scans forward to a SysInfo element and builds a SysMktInfo from its Symbol, PointValue,
    ''' PriceConversion and Compression children, then keeps reading until an end tag whose name
    ''' starts with SystemInfo. Missing children keep their defaults: empty symbol, point value 1,
    ''' price conversion 1 and compression code 0. Returns Nothing if no SysInfo element appears
    ''' before that end tag or the end of the document.
    ''' </summary>
    Private Function ParseSysMktXml(ByVal xmlrdr As XmlReader) As SysMktInfo
        Dim sysMkt As SysMktInfo = Nothing
        Do
            If xmlrdr.NodeType = XmlNodeType.Element AndAlso xmlrdr.Name = "SysInfo" Then
                ' si - system info
                Dim siSymbol As String = ""
                Dim siPointValue As Integer = 1
                Dim siPriceConversion As Integer = 1
                Dim siCompression As Integer
                Dim advanceRead As Boolean = False
                ' ReadInnerXml already moves the reader past the element it read and onto the next
                ' node, so advanceRead skips the following Read and that node is examined instead
                ' of jumped over. Example: with Symbol followed by PointValue, after reading the
                ' symbol the reader sits on PointValue, and a plain Read would miss it.
                While advanceRead OrElse xmlrdr.Read
                    advanceRead = False
                    If xmlrdr.NodeType = XmlNodeType.EndElement And xmlrdr.Name = "SysInfo" Then Exit While
                    If xmlrdr.NodeType = XmlNodeType.Element Then
                        Select Case xmlrdr.Name
                            Case "Symbol"
                                siSymbol = xmlrdr.ReadInnerXml()
                                advanceRead = True
                            Case "PointValue"
                                ' Integer.Parse throws FormatException on text such as 12.5 or an
                                ' empty element, which aborts the whole file.
                                siPointValue = Integer.Parse(xmlrdr.ReadInnerXml)
                                advanceRead = True
                            Case "PriceConversion"
                                siPriceConversion = Integer.Parse(xmlrdr.ReadInnerXml)
                                advanceRead = True
                            Case "Compression"
                                siCompression = Integer.Parse(xmlrdr.ReadInnerXml)
                                advanceRead = True
                        End Select
                    End If
                End While
                sysMkt = New SysMktInfo(siSymbol, siPointValue, siPriceConversion, siCompression)
            End If
            ' StartsWith lets any end tag beginning with SystemInfo close the section; the SysInfo
            ' end tag does not match, so the scan goes on past it.
            If xmlrdr.NodeType = XmlNodeType.EndElement And xmlrdr.Name.StartsWith("SystemInfo") Then Exit Do
        Loop While xmlrdr.Read()
        Return sysMkt
    End Function

    ''' <summary>
    ''' Collects every Trade element from the current reader position to the end of the document, in
    ''' file order; there is no stop tag, so the stream is consumed entirely.
    ''' </summary>
    Private Function ParseTradesXml(ByVal xmlrdr As XmlReader, ByVal symbol As String) As TSTrade()
        Dim trades As ArrayList = New ArrayList
        Do

            If xmlrdr.NodeType = XmlNodeType.Element AndAlso xmlrdr.Name = "Trade" Then
                ' If a trade has no Date child, tdDate stays DateTime.MinValue, since Nothing is
                ' the default value of DateTime.
                Dim tdDate As DateTime = Nothing
                Dim tdType As String = ""
                Dim tdProfit As Double = 0
                Dim tdQty As Integer = 0
                Dim tdPrice As Double = 0
                Dim tdSignal As String = ""

                Dim advanceRead As Boolean = False
                While advanceRead OrElse xmlrdr.Read
                    advanceRead = False
                    If xmlrdr.NodeType = XmlNodeType.EndElement AndAlso xmlrdr.Name = "Trade" Then
                        ' trades.Count is read before Add, so the first trade gets Index 0, the
                        ' second 1, and so on; these indexes later break ties between equal dates.
                        trades.Add(New TSTrade(symbol, tdDate, tdType, tdProfit, tdQty, tdPrice, tdSignal, trades.Count()))
                        Exit While
                    End If
                    If xmlrdr.NodeType = XmlNodeType.Element Then
                        Select Case xmlrdr.Name
                            Case "Type"
                                tdType = xmlrdr.ReadInnerXml()
                                advanceRead = True
                            Case "Profit"
                                tdProfit = Double.Parse(xmlrdr.ReadInnerXml)
                                advanceRead = True
                            Case "Quantity"
                                ' Quantity is parsed as an Integer although TSTrade stores a
                                ' Double, so a fractional quantity fails to parse.
                                tdQty = Integer.Parse(xmlrdr.ReadInnerXml)
                                advanceRead = True
                            Case "Price"
                                tdPrice = Double.Parse(xmlrdr.ReadInnerXml)
                                advanceRead = True
                            Case "Signal"
                                tdSignal = xmlrdr.ReadInnerXml()
                                advanceRead = True
                            Case "Date"

                                Dim Y As Integer = 0
                                Dim M As Integer = 0
                                Dim D As Integer = 0
                                Dim H As Integer = 0
                                Dim Mi As Integer = 0
                                Dim S As Integer = 0

                                ' Same advance rule as the outer loop, one level deeper: each date
                                ' part is read with ReadInnerXml, and the DateTime is built when
                                ' the Date end tag is reached.
                                Dim advanceInnerRead As Boolean = False
                                While advanceInnerRead OrElse xmlrdr.Read
                                    advanceInnerRead = False
                                    If xmlrdr.NodeType = XmlNodeType.EndElement AndAlso xmlrdr.Name = "Date" Then
                                        ' Absent parts stay 0, and the DateTime constructor throws
                                        ' ArgumentOutOfRangeException when year, month or day is
                                        ' 0, so those three must be present. Example: Hour 9,
                                        ' Minute 30 and no Second give a time of 09:30:00.
                                        tdDate = New DateTime(Y, M, D, H, Mi, S)
                                        Exit While
                                    End If

                                    If xmlrdr.NodeType = XmlNodeType.Element Then
                                        Select Case xmlrdr.Name
                                            Case "Year"
                                                Y = Integer.Parse(xmlrdr.ReadInnerXml)
                                                advanceInnerRead = True
                                            Case "Month"
                                                M = Integer.Parse(xmlrdr.ReadInnerXml)
                                                advanceInnerRead = True
                                            Case "Day"
                                                D = Integer.Parse(xmlrdr.ReadInnerXml)
                                                advanceInnerRead = True
                                            Case "Hour"
                                                H = Integer.Parse(xmlrdr.ReadInnerXml)
                                                advanceInnerRead = True
                                            Case "Minute"
                                                Mi = Integer.Parse(xmlrdr.ReadInnerXml)
                                                advanceInnerRead = True
                                            Case "Second"
                                                S = Integer.Parse(xmlrdr.ReadInnerXml)
                                                advanceInnerRead = True
                                        End Select

                                    End If
                                End While

                        End Select
                    End If
                End While


            End If

        Loop While xmlrdr.Read()

        ' Gives a typed TSTrade array, empty when the rest of the file has no Trade elements.
        Return CType(trades.ToArray(GetType(TSTrade)), TSTrade())
    End Function

    ''' <summary>
    ''' Creates the price file for pricedsp's record, appends one bar per Bar element, and at the
    ''' first end tag whose name starts with Prices closes the file and returns the gap in minutes
    ''' between the first two bars. Returns 0 when fewer than two dated bars were seen, when the gap
    ''' rounds to more than 60, or when the document ends without that end tag.
    ''' </summary>
    Private Function ImportBarsFromTsXml(ByVal xmlrdr As XmlReader, ByVal symb As String, ByVal pricedsp As pmDataSetProviders.dspPrice) As Integer

        Dim firstDate As DateTime = Nothing
        Dim secondDate As DateTime = Nothing
        ' save things

        Dim pricebar As New pmDataSetProviders.PriceBar(pricedsp.DetailId, Nothing, Nothing)
        pricebar.CreatePriceFile()

        ' The price file is closed even when a bar fails to parse.
        Try
            Do
                If xmlrdr.NodeType = XmlNodeType.Element AndAlso xmlrdr.Name = "Bar" Then
                    Dim barDate As DateTime = Nothing
                    Dim barOpen As Double = 0
                    Dim barHigh As Double = 0
                    Dim barLow As Double = 0
                    Dim barClose As Double = 0
                    Dim barVolume As Double = 0
                    Dim barVolumen As Double = 0

                    Dim advanceRead As Boolean = False
                    While advanceRead OrElse xmlrdr.Read
                        advanceRead = False
                        If xmlrdr.NodeType = XmlNodeType.EndElement AndAlso xmlrdr.Name = "Bar" Then
                            pricebar.AppendBar(barDate, barOpen, barHigh, barLow, barClose, barVolume, barVolumen)

                            ' Comparing with Nothing means comparing with DateTime.MinValue, so a
                            ' bar with no Date child never fills the first or second slot; the
                            ' next dated bar fills it instead.
                            If firstDate = Nothing Then
                                firstDate = barDate
                            ElseIf secondDate = Nothing Then
                                secondDate = barDate
                            End If
                            Exit While
                        End If
                        If xmlrdr.NodeType = XmlNodeType.Element Then
                            Select Case xmlrdr.Name
                                Case "Open"
                                    barOpen = Double.Parse(xmlrdr.ReadInnerXml)
                                    advanceRead = True
                                Case "High"
                                    barHigh = Double.Parse(xmlrdr.ReadInnerXml)
                                    advanceRead = True
                                Case "Low"
                                    barLow = Double.Parse(xmlrdr.ReadInnerXml)
                                    advanceRead = True
                                Case "Close"
                                    barClose = Double.Parse(xmlrdr.ReadInnerXml)
                                    advanceRead = True
                                ' Both tag spellings fill barVolume.
                                Case "Volume", "Volumen"
                                    barVolume = Double.Parse(xmlrdr.ReadInnerXml)
                                    advanceRead = True
                                Case "Date"

                                    Dim Y As Integer = 0
                                    Dim M As Integer = 0
                                    Dim D As Integer = 0
                                    Dim H As Integer = 0
                                    Dim Mi As Integer = 0
                                    Dim S As Integer = 0

                                    Dim advanceInnerRead As Boolean = False
                                    While advanceInnerRead OrElse xmlrdr.Read
                                        advanceInnerRead = False
                                        If xmlrdr.NodeType = XmlNodeType.EndElement AndAlso xmlrdr.Name = "Date" Then
                                            barDate = New DateTime(Y, M, D, H, Mi, S)
                                            Exit While
                                        End If

                                        If xmlrdr.NodeType = XmlNodeType.Element Then
                                            Select Case xmlrdr.Name
                                                Case "Year"
                                                    Y = Integer.Parse(xmlrdr.ReadInnerXml)
                                                    advanceInnerRead = True
                                                Case "Month"
                                                    M = Integer.Parse(xmlrdr.ReadInnerXml)
                                                    advanceInnerRead = True
                                                Case "Day"
                                                    D = Integer.Parse(xmlrdr.ReadInnerXml)
                                                    advanceInnerRead = True
                                                Case "Hour"
                                                    H = Integer.Parse(xmlrdr.ReadInnerXml)
                                                    advanceInnerRead = True
                                                Case "Minute"
                                                    Mi = Integer.Parse(xmlrdr.ReadInnerXml)
                                                    advanceInnerRead = True
                                                Case "Second"
                                                    S = Integer.Parse(xmlrdr.ReadInnerXml)
                                                    advanceInnerRead = True
                                            End Select

                                        End If
                                    End While

                            End Select
                        End If
                    End While

                End If
                If xmlrdr.NodeType = XmlNodeType.EndElement And xmlrdr.Name.StartsWith("Prices") Then
                    pricebar.ClosePriceFile()
                    ' Get minutes
                    If firstDate = Nothing Or secondDate = Nothing Then
                        Return 0
                    Else
                        Dim difference As TimeSpan = secondDate.Subtract(firstDate)
                        ' CInt rounds to the nearest whole number, halves to even: a 90-second gap
                        ' gives 1.5 and returns 2, a 30-second gap gives 0.5 and returns 0.
                        ' Five-minute bars return 5, while bars two hours apart give 120 and
                        ' return 0.
                        If CInt(difference.TotalMinutes) > 60 Then
                            Return 0
                        Else
                            Return CInt(difference.TotalMinutes)
                        End If
                    End If

                End If

            Loop While xmlrdr.Read()
        Catch
            ' Closes the file before rethrowing; Throw without an argument keeps the original
            ' exception and its stack trace.
            pricebar.ClosePriceFile()
            Throw
        End Try

        ' Reached only when the reader runs out of nodes before a Prices end tag; no spacing is
        ' reported then, even if two bars were read.
        pricebar.ClosePriceFile()
        Return 0
    End Function

#Region "Nested Classes"
    ''' <summary>
    ''' Holds one parsed trade. Index orders trades that share a TradeDate; Integer.MaxValue is only
    ''' its initial value, since the constructor always overwrites it.
    ''' </summary>
    Public Class TSTrade


        Public TradeDate As DateTime
        Public Type As String
        Public Profit As Double
        Public Quantity As Double
        Public Price As Double
        Public Signal As String
        Public Symbol As String
        Public Index As Integer = Integer.MaxValue
        Public Sub New(ByVal Symb As String, ByVal TrdDate As DateTime, ByVal typ As String, ByVal pft As Double, ByVal qty As Double, ByVal prc As Double, ByVal sig As String, ByVal idx As Integer)
            Symbol = Symb
            TradeDate = TrdDate
            Type = typ
            Profit = pft
            Quantity = qty
            Price = prc
            Signal = sig
            Index = idx
        End Sub
        Public Enum TSTradeType
            LExit
            SExit
            Buy
            SellShort
        End Enum

        ''' <summary>
        ''' Mapped on every read, without regard to case: "buy" gives Buy and "Sell" gives
        ''' SellShort. Any other Type string, including the empty default left when the Type element
        ''' was missing, throws only when this property is read, not during parsing.
        ''' </summary>
        Public ReadOnly Property TSType() As TSTradeType
            Get
                Select Case Type.ToUpper
                    Case "BUY"
                        Return TSTradeType.Buy
                    Case "SELL"
                        Return TSTradeType.SellShort
                    Case "LEXIT"
                        Return TSTradeType.LExit
                    Case "SEXIT"
                        Return TSTradeType.SExit
                    Case Else
                        Throw New Exception("Unknown TradeStation Trade type")

                End Select
            End Get
        End Property
        ''' <summary>
        ''' Orders trades by TradeDate, then by Index, so trades at the same time follow their Index
        ''' order. ArrayList.Sort is not stable, so this tie-break is what keeps that order. A
        ''' non-TSTrade argument raises InvalidCastException, which the Catch rethrows unchanged.
        ''' </summary>
        Public Class TsTradeComparer
            Implements IComparer
            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Dim trdX, trdY As TSTrade
                Try
                    trdX = CType(x, TSTrade)
                    trdY = CType(y, TSTrade)
                    Dim rets As Integer = trdX.TradeDate.CompareTo(trdY.TradeDate)
                    If rets <> 0 Then Return rets
                    Return trdX.Index.CompareTo(trdY.Index)

                Catch ex As Exception
                    Throw
                End Try
            End Function
        End Class
    End Class
    ''' <summary>
    ''' Owns the merged, sorted trade list for one symbol plus the SysMktInfo given to the
    ''' constructor.
    ''' </summary>
    Public Class TSSymbolTrades
        Private mSysMktInfo As SysMktInfo
        Private tradeList As ArrayList
        Public Sub New(ByVal sysMkt As SysMktInfo, ByVal trades As TSTrade())
            mSysMktInfo = sysMkt
            ' The ArrayList copies the array's references, so later changes to the caller's array
            ' do not affect the list, but the TSTrade objects themselves are shared.
            tradeList = New ArrayList(trades)
            SortTrades()
        End Sub
        ''' <summary>
        ''' Builds a new array on each call, in sorted order, holding the stored TSTrade objects.
        ''' </summary>
        ReadOnly Property Trades() As TSTrade()
            Get
                Return CType(tradeList.ToArray(GetType(TSTrade)), TSTrade())
            End Get
        End Property
        ReadOnly Property SystemMarket() As SysMktInfo
            Get
                Return mSysMktInfo
            End Get
        End Property
        Public Sub AddTrades(ByVal trades As TSTrade())

            For Each trd As TSTrade In trades

                ' Overwrites the Index of the caller's trade objects with the list size at append
                ' time. Example: an entry built from one parsed file of 3 trades holds Index 0 to
                ' 2, so 2 added trades get 3 and 4 and sort after earlier trades with the same
                ' date.
                trd.Index = tradeList.Count
                tradeList.Add(trd)
            Next
            ' The whole list is re-sorted after each batch, so Trades always reflects date order.
            SortTrades()
        End Sub

        Public Sub SortTrades()
            tradeList.Sort(New TSTrade.TsTradeComparer())
        End Sub
    End Class
    ''' <summary>
    ''' Read-only holder for the system-info values of one file, with the compression kept as its
    ''' numeric code.
    ''' </summary>
    Public Class SysMktInfo
        Private mSymbol As String
        Private mPointVal As Integer
        Private mPriceConversion As Integer
        Private mCompressionCode As Integer
        Public Sub New(ByVal sym As String, ByVal pointval As Integer, ByVal priceConv As Integer, ByVal compressCode As Integer)
            mSymbol = sym
            mPointVal = pointval
            mPriceConversion = priceConv
            mCompressionCode = compressCode
        End Sub

        Public ReadOnly Property Symbol() As String
            Get
                Return mSymbol
            End Get
        End Property
        Public ReadOnly Property PointValue() As Integer
            Get
                Return mPointVal
            End Get
        End Property
        Public ReadOnly Property PriceConversion() As Integer
            Get
                Return mPriceConversion
            End Get
        End Property
        ''' <summary>
        ''' Converts the code on each read: 0 Tick, 1 Intraday, 2 Daily, 3 Weekly, 4 Monthly. Any
        ''' other code throws here rather than when the object is built, so the trade import, which
        ''' never reads this property, accepts any code.
        ''' </summary>
        Public ReadOnly Property Compression() As String
            Get
                Select Case mCompressionCode
                    Case 0
                        Return "Tick"
                    Case 1
                        Return "Intraday"
                    Case 2
                        Return "Daily"
                    Case 3
                        Return "Weekly"
                    Case 4
                        Return "Monthly"
                    Case Else
                        Throw New Exception("Invalid Compression Code")
                End Select
            End Get
        End Property
    End Class
#End Region

End Class
