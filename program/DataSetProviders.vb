Namespace pmDataSetProviders
    ''' <summary>
    ''' Base of the program's data set providers. Each keeps one table of the program's data,
    ''' stored as XML in the data folder, and one record of it, the detail, to read and change.
    ''' Arguments whose use no caller shows are kept and left unused.
    ''' </summary>
    Public MustInherit Class dspBase
        ''' <summary>
        ''' The compression names by compression ID, as pmData.enumCompressionTypes numbers them.
        ''' </summary>
        Protected Shared ReadOnly CompressionNames As String() = {"Tick", "Intraday", "Daily", "Weekly", "Monthly"}

        Protected mTable As DataTable
        Protected mDetail As DataRow

        ''' <summary>
        ''' Loads the table stored by earlier runs, if there is one. The first column is the ID.
        ''' </summary>
        Protected Sub New(ByVal table As DataTable)
            mTable = table
            mTable.PrimaryKey = {mTable.Columns(0)}
            If File.Exists(TableFile) Then mTable.ReadXml(TableFile)
        End Sub

        ''' <summary>
        ''' The DataFolder setting, else the Data folder beside the program.
        ''' </summary>
        Public Shared ReadOnly Property DataFolder As String
            Get
                Return If(ConfigurationManager.AppSettings("DataFolder"), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data"))
            End Get
        End Property

        Private ReadOnly Property TableFile As String
            Get
                Return Path.Combine(DataFolder, mTable.TableName & ".xml")
            End Get
        End Property

        ''' <summary>
        ''' Gives -1 for an unknown name.
        ''' </summary>
        Public Shared Function GetCompressionIDFromName(ByVal name As String) As Integer
            Return Array.IndexOf(CompressionNames, name)
        End Function

        ''' <summary>
        ''' The ID of the detail record, -1 when there is none.
        ''' </summary>
        Public ReadOnly Property DetailId As Integer
            Get
                Return If(mDetail Is Nothing, -1, CInt(mDetail(0)))
            End Get
        End Property

        Public Sub LoadDetails(ByVal id As Integer, ByVal lockRecord As Boolean, ByVal loadChildren As Boolean)
            mDetail = mTable.Rows.Find(id)
        End Sub

        Public Sub SaveDetails(ByVal unlockRecord As Boolean, ByVal saveChildren As Boolean)
            Directory.CreateDirectory(DataFolder)
            mTable.WriteXml(TableFile, XmlWriteMode.WriteSchema)
        End Sub

        ''' <summary>
        ''' Adds a record with the next free ID, stores the table and makes the record the detail.
        ''' </summary>
        Protected Function AddRecord(ByVal ParamArray values() As Object) As Integer
            Dim id As Integer = 1
            For Each row As DataRow In mTable.Rows
                id = Math.Max(id, CInt(row(0)) + 1)
            Next
            Dim all As New List(Of Object)(values)
            all.Insert(0, id)
            mDetail = mTable.Rows.Add(all.ToArray())
            SaveDetails(False, False)
            Return id
        End Function
    End Class

    ''' <summary>
    ''' The instruments: symbol and point value.
    ''' </summary>
    Public Class dspInstrument
        Inherits dspBase

        Public Sub New()
            MyBase.New(NewTable())
        End Sub

        Private Shared Function NewTable() As DataTable
            Dim table As New DataTable("Instrument")
            table.Columns.Add("InstrumentID", GetType(Integer))
            table.Columns.Add("Symbol", GetType(String))
            table.Columns.Add("PointValue", GetType(Double))
            Return table
        End Function

        ''' <summary>
        ''' The ID of the instrument with the symbol, -1 when there is none.
        ''' </summary>
        Public Function GetInstrumentID(ByVal symbol As String, ByVal exchangeId As Integer, ByVal defaultId As Integer) As Integer
            For Each row As DataRow In mTable.Rows
                If CStr(row("Symbol")) = symbol Then Return CInt(row("InstrumentID"))
            Next
            Return -1
        End Function

        Public Sub Add(ByVal record As pmStruct.pmData.InstrumentRecord)
            AddRecord(record.Symbol, record.PointValue)
        End Sub

        Public ReadOnly Property Symbol As String
            Get
                Return CStr(mDetail("Symbol"))
            End Get
        End Property

        Public ReadOnly Property PointValue As Double
            Get
                Return CDbl(mDetail("PointValue"))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The price series of the instruments: compression, and minutes per bar for intraday.
    ''' </summary>
    Public Class dspPrice
        Inherits dspBase

        Public Sub New(ByVal readOnlyAccess As Boolean, ByVal cacheSize As Integer, ByVal pageSize As Integer)
            MyBase.New(NewTable())
        End Sub

        Private Shared Function NewTable() As DataTable
            Dim table As New DataTable("Price")
            table.Columns.Add("PriceID", GetType(Integer))
            table.Columns.Add("InstrumentID", GetType(Integer))
            table.Columns.Add("StartDate", GetType(Date))
            table.Columns.Add("EndDate", GetType(Date))
            table.Columns.Add("CompressionID", GetType(Integer))
            table.Columns.Add("Minutes", GetType(Integer))
            Return table
        End Function

        Public Function AddPrice(ByVal instrumentID As Integer, ByVal startDate As Date, ByVal endDate As Date, ByVal compressionID As Integer, ByVal sessionId As Integer, ByVal priceConversion As Integer, ByVal isSynthetic As Boolean) As Integer
            Return AddRecord(instrumentID, startDate, endDate, compressionID, 0)
        End Function

        Public Property Minutes As Integer
            Get
                Return CInt(mDetail("Minutes"))
            End Get
            Set(ByVal value As Integer)
                mDetail("Minutes") = value
            End Set
        End Property

        Public ReadOnly Property CompressionName As String
            Get
                Return CompressionNames(CInt(mDetail("CompressionID")))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Writes the bars of one price series to its file in the data folder, a line per bar:
    ''' date, open, high, low, close, volume, volumen.
    ''' </summary>
    Public Class PriceBar
        Private mPriceID As Integer
        Private mWriter As StreamWriter

        Public Sub New(ByVal priceID As Integer, ByVal startDate As Object, ByVal endDate As Object)
            mPriceID = priceID
        End Sub

        Public Sub CreatePriceFile()
            Directory.CreateDirectory(dspBase.DataFolder)
            mWriter = New StreamWriter(Path.Combine(dspBase.DataFolder, "Price" & mPriceID & ".csv"), False)
        End Sub

        Public Sub AppendBar(ByVal barDate As Date, ByVal open As Double, ByVal high As Double, ByVal low As Double, ByVal close As Double, ByVal volume As Double, ByVal volumen As Double)
            mWriter.WriteLine(String.Join(",", barDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), open.ToString(CultureInfo.InvariantCulture), high.ToString(CultureInfo.InvariantCulture), low.ToString(CultureInfo.InvariantCulture), close.ToString(CultureInfo.InvariantCulture), volume.ToString(CultureInfo.InvariantCulture), volumen.ToString(CultureInfo.InvariantCulture)))
        End Sub

        Public Sub ClosePriceFile()
            If mWriter IsNot Nothing Then mWriter.Close()
            mWriter = Nothing
        End Sub
    End Class

    Public Class dspCurrency
        ''' <summary>
        ''' ISO currency code to currency symbol, from the cultures .NET knows.
        ''' </summary>
        Public Shared ReadOnly Property CurrencyCodeToSymbolMap As IDictionary(Of String, String)
            Get
                Dim map As New Dictionary(Of String, String)
                For Each culture As CultureInfo In CultureInfo.GetCultures(CultureTypes.SpecificCultures)
                    Try
                        Dim code As String = New RegionInfo(culture.Name).ISOCurrencySymbol
                        If Not map.ContainsKey(code) Then map.Add(code, culture.NumberFormat.CurrencySymbol)
                    Catch ex As ArgumentException
                    End Try
                Next
                Return map
            End Get
        End Property
    End Class
End Namespace
