Imports System.Xml
Imports System.IO
Imports pmStruct


Public Class PriceTextFileImporter

    Public Enum DelimType
        Comma
        Semicolon
        Tab
    End Enum

#Region "Guess Formats"
    Public Shared ReadOnly Property DateFormats() As String()
        Get

            ' Each pattern is one ParseDate reads exactly. None begins with DETECT or CUSTOM, the
            ' prefixes of the dialog's own two entries.
            Return {"yyyyMMdd", "yyyy-MM-dd", "MM/dd/yyyy", "dd/MM/yyyy", "dd.MM.yyyy", "yyyyMMddHHmm", "yyyy-MM-dd HH:mm", "MM/dd/yyyy HH:mm"}

        End Get

    End Property

    Friend Class ParseInfo
        Public fields As FieldType()
        Public delim As DelimType
        Public skipFirstLine As Boolean = False
        Public dateFormat As String = Nothing

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Missing or empty elements leave the defaults: fields Nothing, delim Comma, skipFirstLine
        ''' False and dateFormat Nothing.
        ''' </summary>
        Public Sub New(xmlString As String)
            Dim stringReader As New StringReader(xmlString)
            Dim reader As New XmlTextReader(stringReader)
            ' ReadInnerXml already moves the reader onto the next element, so advanceRead skips
            ' the next Read, as in TSXmlImporter.
            Dim advanceRead As Boolean = False
            While advanceRead OrElse reader.Read()
                advanceRead = False
                reader.MoveToContent()
                If (reader.NodeType = System.Xml.XmlNodeType.Element) Then

                    Select Case reader.Name

                        Case "fields"
                            Dim s As String = reader.ReadInnerXml.Trim
                            advanceRead = True
                            If s Is Nothing OrElse s.Length <= 0 Then
                                Continue While 'they didn't say anything...
                            End If
                            Dim strList As String() = s.Split(","c)
                            Dim fieldList As New List(Of FieldType)
                            For Each item As String In strList
                                ' Field names are case-sensitive, and an unknown name throws
                                ' IndexOutOfRangeException.
                                fieldList.Add(PriceTextFileImporter.StringToFieldType(item))
                            Next item
                            Me.fields = fieldList.ToArray()

                        Case "delim"
                            Dim delimText As String = reader.ReadInnerXml.Trim
                            advanceRead = True
                            If delimText Is Nothing OrElse delimText.Trim.Length <= 0 Then
                                Continue While 'they didn't say anything...
                            End If
                            ' Enum.Parse is case-sensitive here and throws for any name other than
                            ' Comma, Semicolon and Tab.
                            Me.delim = System.Enum.Parse(GetType(DelimType), delimText.Trim)
                        Case "skip"
                            Dim skipText As String = reader.ReadInnerXml()
                            advanceRead = True
                            If skipText Is Nothing OrElse skipText.Length <= 0 Then
                                Continue While 'they didn't say anything...
                            End If
                            ' Text that is not True or False leaves skipFirstLine at False.
                            Try
                                Me.skipFirstLine = Boolean.Parse(skipText)
                            Catch e As Exception
                                'it's already set to false
                            End Try

                        Case "date"
                            Dim s As String
                            s = reader.ReadInnerXml.Trim
                            advanceRead = True
                            If s.Length > 0 Then
                                Me.dateFormat = s
                            Else
                                Me.dateFormat = Nothing
                            End If

                    End Select
                End If
            End While
        End Sub

        ''' <summary>
        ''' Produces, for example,
        ''' &lt;ParseInfo&gt;&lt;fields&gt;Date,Close&lt;/fields&gt;&lt;delim&gt;Tab&lt;/delim&gt;&lt;skip&gt;True&lt;/skip&gt;&lt;date&gt;&lt;/date&gt;&lt;/ParseInfo&gt;,
        ''' the shape the XML constructor reads back. fields must be set before calling.
        ''' </summary>
        Public Function ToXML() As String
            Dim produced As New Text.StringBuilder
            produced.Append("<ParseInfo>")
            produced.Append("<fields>")
            Dim delimiter As String = ""
            For Each val As FieldType In Me.fields
                produced.Append(delimiter)
                produced.Append(FieldTypeToString(val))
                delimiter = ","
            Next val
            produced.Append("</fields>")
            produced.Append("<delim>")
            produced.Append(System.Enum.GetName(GetType(DelimType), Me.delim))
            produced.Append("</delim>")
            produced.Append("<skip>")
            produced.Append(Me.skipFirstLine.ToString())
            produced.Append("</skip>")
            produced.Append("<date>")
            produced.Append(Me.dateFormat)
            produced.Append("</date>")
            produced.Append("</ParseInfo>")
            Return produced.ToString()
        End Function
    End Class
    Private mAppPath As String

    Public Sub New(ByVal apppath As String)
        MyBase.New()
        Me.mAppPath = apppath
    End Sub

#End Region

    ''' <summary>
    ''' Imports a price text file: the guessed layout (or, when nothing can be guessed, the one
    ''' last confirmed) is shown in frmImportTxtPrices for the user to confirm, then each symbol's
    ''' bars are stored in a new price record of its instrument. Returns "SYMBOL (Compression)"
    ''' per symbol, joined by ", ", or Nothing when the user cancels.
    ''' </summary>
    Public Function ImportTxtPrices(ByVal filename As String) As String
        ' The layout the user confirmed last is kept here for the next import.
        Dim layoutFile As String = Path.Combine(mAppPath, "ImportTxtPrices.xml")

        Dim guesses As ParseInfo = GuessFields(filename)
        If guesses Is Nothing AndAlso File.Exists(layoutFile) Then
            guesses = New ParseInfo(File.ReadAllText(layoutFile))
        End If

        Dim info As ParseInfo
        Using frm As New frmImportTxtPrices(guesses)
            If frm.ShowDialog() <> DialogResult.OK Then Return Nothing
            info = frm.ParseInfo
        End Using
        File.WriteAllText(layoutFile, info.ToXML())

        ' Daily unless the dates show another interval.
        Dim compression As pmData.enumCompressionTypes = pmData.enumCompressionTypes.Daily
        Dim minutes As Integer = 0
        GuessCompression(info, filename, compression, minutes)

        ' All lines are read before anything is stored, so a line that fails to parse stores
        ' nothing.
        Dim bars As New Dictionary(Of String, List(Of Tuple(Of DateTime, Double())))
        ' As in the guesses, the first line is taken for a header, and skipFirstLine drops the next.
        Dim lines As String() = File.ReadAllLines(filename)
        For i As Integer = If(info.skipFirstLine, 2, 1) To lines.Length - 1
            If lines(i).Trim = "" Then Continue For
            Dim parts As String() = lines(i).Split(DelimTypeToString(info.delim)(0))
            Dim symbol As String = Path.GetFileNameWithoutExtension(filename)
            Dim barDate As DateTime = Nothing
            ' Open, High, Low and Close; NaN until the line gives them.
            Dim ohlc As Double() = {Double.NaN, Double.NaN, Double.NaN, Double.NaN}
            For f As Integer = 0 To info.fields.Length - 1
                Select Case info.fields(f)
                    Case FieldType.DateField
                        barDate = ParseDate(parts(f).Trim, info.dateFormat)
                    Case FieldType.SymbolField
                        symbol = parts(f).Trim
                    Case FieldType.OpenField
                        ohlc(0) = Double.Parse(parts(f))
                    Case FieldType.HighField
                        ohlc(1) = Double.Parse(parts(f))
                    Case FieldType.LowField
                        ohlc(2) = Double.Parse(parts(f))
                    Case FieldType.CloseField
                        ohlc(3) = Double.Parse(parts(f))
                End Select
            Next f
            ' A missing Open, High or Low takes the Close.
            For p As Integer = 0 To 2
                If Double.IsNaN(ohlc(p)) Then ohlc(p) = ohlc(3)
            Next p
            If Not bars.ContainsKey(symbol) Then bars.Add(symbol, New List(Of Tuple(Of DateTime, Double())))
            bars(symbol).Add(Tuple.Create(barDate, ohlc))
        Next i

        Dim imported As New List(Of String)
        For Each symbol As String In bars.Keys
            ' The instrument is found or added with point value 1, and gets a new price record.
            Dim instrumentdsp As New pmDataSetProviders.dspInstrument
            Dim instrumentID As Integer = instrumentdsp.GetInstrumentID(symbol, 1, -1)
            If instrumentID > 0 Then
                instrumentdsp.LoadDetails(instrumentID, False, False)
            Else
                Dim instrumentRecord As New pmData.InstrumentRecord
                instrumentRecord.Symbol = symbol
                instrumentRecord.PointValue = 1
                instrumentdsp.Add(instrumentRecord)
            End If

            Dim pricedsp As New pmDataSetProviders.dspPrice(True, 400, 250)
            Dim priceID As Integer = pricedsp.AddPrice(instrumentdsp.DetailId, Now, Now, compression, 0, 1, False)
            pricedsp.LoadDetails(priceID, False, False)

            Dim pricebar As New pmDataSetProviders.PriceBar(pricedsp.DetailId, Nothing, Nothing)
            pricebar.CreatePriceFile()
            For Each bar As Tuple(Of DateTime, Double()) In bars(symbol)
                pricebar.AppendBar(bar.Item1, bar.Item2(0), bar.Item2(1), bar.Item2(2), bar.Item2(3), 0, 0)
            Next bar
            pricebar.ClosePriceFile()

            ' Minutes is only stored for intraday compressions.
            If compression = pmData.enumCompressionTypes.Intra_Day Then
                pricedsp.Minutes = minutes
            End If
            pricedsp.SaveDetails(False, False)
            imported.Add(symbol & " (" & pricedsp.CompressionName & ")")
        Next symbol

        Return String.Join(", ", imported)
    End Function

    ''' <summary>
    ''' Parses exactly with the invariant culture. Without a format it tries the fixed list,
    ''' including the compact forms yyyyMMdd and yyyyMMddHHmm; with a format, only that one is
    ''' accepted. Parse failures propagate to the caller.
    ''' </summary>
    Private Shared Function ParseDate(dateStr As String, Optional formatStr As String = Nothing) As DateTime
        Try
            Dim di As System.Globalization.DateTimeFormatInfo = System.Globalization.DateTimeFormatInfo.InvariantInfo
            Dim formats As String()
            If formatStr Is Nothing Then
                formats = {"G", "g", "f", "F", "d", "D", "yyyyMMdd", "yyyyMMddHHmm"}
            Else
                formats = {formatStr}
            End If
            Return DateTime.ParseExact(dateStr, formats, di, Globalization.DateTimeStyles.None)
        Catch e As Exception
            Throw
        End Try
    End Function

    Public Enum FieldType
        DateField
        SymbolField
        OpenField
        HighField
        LowField
        CloseField
    End Enum

    ''' <summary>
    ''' Names must match FieldTypeToString exactly so that saved settings read back.
    ''' </summary>
    Friend Shared Function StringToFieldType(ByVal str As String) As FieldType
        Select Case str
            Case "Date"
                Return FieldType.DateField
            Case "Symbol"
                Return FieldType.SymbolField
            Case "Open"
                Return FieldType.OpenField
            Case "High"
                Return FieldType.HighField
            Case "Low"
                Return FieldType.LowField
            Case "Close"
                Return FieldType.CloseField
            Case Else
                Throw New IndexOutOfRangeException("StringToFieldType - unknown index: " & str)
        End Select
    End Function

    Friend Shared Function FieldTypeToString(ByVal ft As FieldType) As String
        Select Case ft
            Case FieldType.DateField
                Return "Date"
            Case FieldType.SymbolField
                Return "Symbol"
            Case FieldType.OpenField
                Return "Open"
            Case FieldType.HighField
                Return "High"
            Case FieldType.LowField
                Return "Low"
            Case FieldType.CloseField
                Return "Close"
            Case Else
                Throw New IndexOutOfRangeException("FieldTypeToString - unknown index: " & Convert.ToString(CInt(ft)))
        End Select
    End Function

    ''' <summary>
    ''' Anything other than a comma or a semicolon, including an empty string, maps to Tab.
    ''' </summary>
    Friend Shared Function StringToDelimType(ByVal str As String) As DelimType
        Select Case str
            Case ","
                Return DelimType.Comma
            Case ";"
                Return DelimType.Semicolon
            Case Else
                Return DelimType.Tab
        End Select
    End Function

    ''' <summary>
    ''' Returns an empty string for values outside the three named delimiters.
    ''' </summary>
    Friend Shared Function DelimTypeToString(ByVal dt As DelimType) As String
        Select Case dt
            Case DelimType.Comma
                Return ","
            Case DelimType.Semicolon
                Return ";"
            Case DelimType.Tab
                Return vbTab
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Guesses the bar interval from the gaps between consecutive dates. Each gap is counted under
    ''' its TimeSpan text, and the first gap seen ten times that is under a day, exactly one day,
    ''' seven days or 26 to 34 days decides. Returns False when there is no date column or no data
    ''' line, when a line cannot be read, or when the file ends first.
    ''' </summary>
    Private Function GuessCompression(ByVal guesses As ParseInfo, ByVal filename As String, ByRef compression As pmData.enumCompressionTypes, ByRef minutes As Integer) As Boolean
        'This function attempts to guess the compression from the date
        '  difference between consecutive lines.  The first difference
        '  that appears 10 times decides: less than a day is intraday,
        '  one day is daily, seven days is weekly and about a month is
        '  monthly.
        'The function returns false if no compression could be guessed.

        Dim iDateIndex As Integer = -1
        For i As Integer = 0 To guesses.fields.Length - 1
            If guesses.fields(i) = FieldType.DateField Then
                iDateIndex = i
                Exit For
            End If
        Next

        If iDateIndex < 0 Then
            Return False
        End If

        Dim reader As StreamReader = Nothing
        Try
            Dim fi As New FileInfo(filename)
            If Not fi.Exists Then
                Throw New Exception("No such file")
            End If
            reader = fi.OpenText()

            'drop the first line, since that's the header
            reader.ReadLine()

            ' The first line is always dropped here, whatever guesses.skipFirstLine says, and
            ' blank lines are passed over.
            Dim line As String = Nothing
            Do
                line = reader.ReadLine
            Loop While line IsNot Nothing AndAlso line.Trim = ""
            If line Is Nothing Then
                Return False
            End If

            Dim compressMap As New Dictionary(Of String, Integer)

            Dim dPrevious As DateTime = Nothing

            While line IsNot Nothing

                ' Only the first character of the delimiter string is used for splitting.
                Dim sValue As String = line.Split(DelimTypeToString(guesses.delim)(0))(iDateIndex)
                Dim d As DateTime = ParseDate(sValue, guesses.dateFormat)
                ' A DateTime set to Nothing equals DateTime.MinValue, so the first data row only
                ' seeds dPrevious and starts no count.
                If Not dPrevious = Nothing Then
                    Dim span As TimeSpan = d.Subtract(dPrevious)
                    Dim spanAsString As String = span.ToString
                    If compressMap.ContainsKey(spanAsString) Then
                        Dim value As Integer = compressMap(spanAsString)
                        value = value + 1
                        If value >= 10 Then
                            'this one has appeared so many times, we'll trust it
                            If span.Days = 0 Then
                                'less than one day -> intraday
                                compression = pmData.enumCompressionTypes.Intra_Day
                                ' A five-minute series gives the span "00:05:00", so minutes = 5.
                                minutes = CInt(span.TotalMinutes)
                                Return True
                            ElseIf span.Days = 1 Then
                                'day, that was easy...
                                compression = pmData.enumCompressionTypes.Daily
                                minutes = 0
                                Return True
                            ElseIf span.Days = 7 Then
                                'assume weekly
                                compression = pmData.enumCompressionTypes.Weekly
                                minutes = 0
                                Return True
                            ElseIf (span.Days > 25 And span.Days < 35) Then
                                'assume monthly
                                compression = pmData.enumCompressionTypes.Monthly
                                minutes = 0
                                Return True
                            End If
                        End If
                        ' A gap that has been counted ten times but matches none of the intervals
                        ' is still stored. It keeps being checked on every repeat but can never
                        ' decide.
                        compressMap(spanAsString) = value
                    Else
                        compressMap.Add(spanAsString, 1)
                    End If
                End If
                dPrevious = d
                line = reader.ReadLine
            End While

            Return False
        Catch e As Exception
        Finally
            Try
                reader.Close()
            Catch e As Exception
                'do nothing
            End Try
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Guesses the delimiter and column layout from the second non-blank line after the first line.
    ''' The non-blank line before it decides skipFirstLine. Returns Nothing when fewer than two such
    ''' lines exist, when the delimiter is ambiguous, or when the line is not 2 or 5 parseable
    ''' columns.
    ''' </summary>
    Private Function GuessFields(ByVal fname As String) As ParseInfo
        Dim reader As StreamReader = Nothing


        Try

            Dim fi As New FileInfo(fname)
            If Not fi.Exists Then
                Throw New Exception("No such file")
            End If
            reader = fi.OpenText

            reader.ReadLine() 'drop the first line -- it is usually a header

            Dim line As String = Nothing
            Do
                line = reader.ReadLine()
            Loop While line IsNot Nothing AndAlso line.Trim = ""

            If line Is Nothing Then
                Return Nothing
            End If

            'save this for the case that we don't drop the first line after all...
            Dim saveline As String = line

            'if there is another seperate line, use it to determine what's in this one
            Do
                line = reader.ReadLine()
            Loop While line IsNot Nothing AndAlso line.Trim = ""

            If line Is Nothing Then
                Return Nothing 'don't count it as a date file
            End If

            ' Each count is a number of pieces, one more than the separators. The winner must be
            ' strictly largest, so "a,b;c" ties commas and semicolons at 2 and returns Nothing, as
            ' does a line with no separator at all.
            Dim commas As Integer = line.Split(",").Length
            Dim semicolons As Integer = line.Split(";").Length
            Dim tabs As Integer = line.Split(vbTab).Length

            Dim delim As String
            If commas > semicolons And commas > tabs Then
                'use commas
                delim = ","
            ElseIf semicolons > commas And semicolons > tabs Then
                'use semicolons
                delim = ";"
            ElseIf tabs > commas And tabs > semicolons Then
                'use tabs
                delim = vbTab
            Else
                'can't tell
                Return Nothing
            End If

            Dim parts As String() = line.Split(delim)
            ' Only two columns (Date, Close) or five (Date, Open, High, Low, Close) are
            ' recognised, and only in that fixed order.
            Select Case parts.Length
                Case 2
                    'the only thing we can guess is that this is date + value
                    Try
                        ParseDate(parts(0))
                        ' Double.Parse uses the current culture, so the decimal separator follows
                        ' the machine's regional settings.
                        Double.Parse(parts(1))
                    Catch e As Exception
                        Return Nothing
                    End Try
                    Dim pi As New ParseInfo
                    pi.fields = New FieldType() {FieldType.DateField, FieldType.CloseField}
                    pi.delim = StringToDelimType(delim)
                    'go back to the line after the first line, and try the first two parts... 
                    '   if they fail to read, then skip the first line...
                    Try
                        ' The saved line is tested with the same layout. If it fails, including by
                        ' having too few columns, it is taken as a header and skipFirstLine is
                        ' set.
                        Dim splitLine As String() = saveline.Split(delim)
                        ParseDate(splitLine(0))
                        Double.Parse(splitLine(1))
                    Catch e As Exception
                        pi.skipFirstLine = True
                    End Try
                    Return pi
                Case 5
                    'we understand date + ohlc...
                    Try
                        ParseDate(parts(0))
                        Double.Parse(parts(1))
                        Double.Parse(parts(2))
                        Double.Parse(parts(3))
                        Double.Parse(parts(4))
                        Dim pi As New ParseInfo
                        pi.fields = New FieldType() {FieldType.DateField, FieldType.OpenField, FieldType.HighField, FieldType.LowField, FieldType.CloseField}
                        pi.delim = StringToDelimType(delim)
                        Try
                            Dim splitLine As String() = saveline.Split(delim)
                            ParseDate(splitLine(0))
                            Double.Parse(splitLine(1))
                            Double.Parse(splitLine(2))
                            Double.Parse(splitLine(3))
                            Double.Parse(splitLine(4))
                        Catch e As Exception
                            pi.skipFirstLine = True
                        End Try
                        Return pi
                    Catch e As Exception
                        Return Nothing
                    End Try
                Case Else
                    'can't tell
                    Return Nothing
            End Select

        Catch ex As Exception
            Throw
        Finally
            Try
                reader.Close()
            Catch e As Exception
            End Try
        End Try
    End Function

End Class
