' Stand-in for GemBox.Spreadsheet, which can't be had here. Workbooks are kept in memory and
' handed on to NPOI to be written and read: SaveXls and LoadXls use the .xls format,
' SaveXlsxToDirectory leaves the unpacked .xlsx package in a folder. No serial key is confirmed:
' loading and saving refuse with a licence error unless a test's own call has set
' LicenseConfirmedByTest. Only the members the program calls are here.
Imports System.IO.Compression
Imports NPOI.SS.UserModel
Imports SS = NPOI.SS.UserModel
Imports NPOI.HSSF.UserModel
Imports NPOI.XSSF.UserModel

Namespace GemBox.Spreadsheet
    Public NotInheritable Class SpreadsheetInfo
        ''' <summary>
        ''' Only the test assembly can set this, so that tests begin behind the licence check.
        ''' </summary>
        Friend Shared LicenseConfirmedByTest As Boolean = False

        Private Shared mLicenseKey As String

        ''' <summary>
        ''' The key is only stored and shown in the refusal message; any key is refused here unless
        ''' the test flag is set, whereas GemBox accepts a valid serial key.
        ''' </summary>
        Public Shared Sub SetLicense(ByVal serialKey As String)
            mLicenseKey = serialKey
        End Sub

        Friend Shared Sub CheckLicense()
            If Not LicenseConfirmedByTest Then
                Throw New Exception("License error: the serial key '" & mLicenseKey & "' could not be confirmed.")
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Only three line styles exist here; GemBox also has medium, thick, dashed and dotted lines,
    ''' among others.
    ''' </summary>
    Public Enum LineStyle
        None
        Thin
        Hair
    End Enum

    ''' <summary>
    ''' Only the right and bottom edges exist here, so borders can be set on no other side; GemBox's
    ''' MultipleBorders also has left, top and combined values.
    ''' </summary>
    <Flags()> Public Enum MultipleBorders
        None = 0
        Right = 1
        Bottom = 2
    End Enum

    Public Enum FillPatternStyle
        None
        Solid
    End Enum

    Public Enum HorizontalAlignmentStyle
        General
        Left
        Center
        Right
    End Enum

    Public Enum VerticalAlignmentStyle
        Bottom
        Center
        Top
    End Enum

    Public Enum UnderlineStyle
        None
        [Single]
    End Enum

    Public Class ExcelFont
        Public Const BoldWeight As Integer = 700
        Public Property Weight As Integer = 400
        Public Property Color As Color
        Public Property Italic As Boolean
        Public Property Strikeout As Boolean
        Public Property UnderlineStyle As UnderlineStyle
        Public Property Name As String = "Arial"
        ''' <summary>
        ''' In twentieths of a point.
        ''' </summary>
        Public Property Size As Integer = 200
    End Class

    Public Class FillPattern
        Public Property PatternStyle As FillPatternStyle
        Public Property PatternForegroundColor As Color

        ''' <summary>
        ''' The background colour is dropped here; GemBox keeps it as the pattern's background
        ''' colour.
        ''' </summary>
        Public Sub SetPattern(ByVal style As FillPatternStyle, ByVal foreground As Color, ByVal background As Color)
            PatternStyle = style
            PatternForegroundColor = foreground
        End Sub
    End Class

    Public Class CellStyle
        Public ReadOnly Property Font As New ExcelFont
        Public ReadOnly Property FillPattern As New FillPattern
        Public Property WrapText As Boolean
        Public Property NumberFormat As String = ""
        Public Property HorizontalAlignment As HorizontalAlignmentStyle
        Public Property VerticalAlignment As VerticalAlignmentStyle
        Friend ReadOnly Borders As New Dictionary(Of MultipleBorders, KeyValuePair(Of Color, LineStyle))
    End Class

    Public Class ExcelCell
        Public Property Value As Object
        Public ReadOnly Property Style As New CellStyle

        Public Sub SetBorders(ByVal borders As MultipleBorders, ByVal lineColor As Color, ByVal lineStyle As LineStyle)
            For Each side As MultipleBorders In {MultipleBorders.Right, MultipleBorders.Bottom}
                If (borders And side) = side Then Style.Borders(side) = New KeyValuePair(Of Color, LineStyle)(lineColor, lineStyle)
            Next
        End Sub
    End Class

    Public Class ExcelRow
        Friend ReadOnly Cells As New SortedDictionary(Of Integer, ExcelCell)
        ''' <summary>
        ''' In twentieths of a point; 0 leaves the default.
        ''' </summary>
        Public Property Height As Integer
    End Class

    Public Class ExcelColumn
        ''' <summary>
        ''' In 1/256 of a character; 0 leaves the default.
        ''' </summary>
        Public Property Width As Integer
        Public ReadOnly Property Style As New CellStyle
    End Class

    Public Class ExcelRowCollection
        Friend ReadOnly Rows As New SortedDictionary(Of Integer, ExcelRow)

        Default Public ReadOnly Property Item(ByVal index As Integer) As ExcelRow
            Get
                If Not Rows.ContainsKey(index) Then Rows(index) = New ExcelRow
                Return Rows(index)
            End Get
        End Property

        ''' <summary>
        ''' The rows in use: one more than the last row used, 0 for an empty sheet.
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                Return If(Rows.Count = 0, 0, Rows.Keys.Max() + 1)
            End Get
        End Property
    End Class

    Public Class ExcelColumnCollection
        Friend ReadOnly Columns As New SortedDictionary(Of Integer, ExcelColumn)

        Default Public ReadOnly Property Item(ByVal index As Integer) As ExcelColumn
            Get
                If Not Columns.ContainsKey(index) Then Columns(index) = New ExcelColumn
                Return Columns(index)
            End Get
        End Property
    End Class

    Public Class ExcelWorksheet
        Private mParent As ExcelWorksheetCollection

        Friend Sub New(ByVal parent As ExcelWorksheetCollection, ByVal name As String)
            mParent = parent
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Rows As New ExcelRowCollection
        Public ReadOnly Property Columns As New ExcelColumnCollection

        Public ReadOnly Property Cells(ByVal row As Integer, ByVal column As Integer) As ExcelCell
            Get
                Dim r As ExcelRow = Rows(row)
                If Not r.Cells.ContainsKey(column) Then r.Cells(column) = New ExcelCell
                Return r.Cells(column)
            End Get
        End Property

        Public Sub Delete()
            mParent.Remove(Me)
        End Sub
    End Class

    Public Class ExcelWorksheetCollection
        Inherits System.Collections.ObjectModel.Collection(Of ExcelWorksheet)

        Public Property ActiveWorksheet As ExcelWorksheet

        Public Overloads Function Add(ByVal name As String) As ExcelWorksheet
            Dim ws As New ExcelWorksheet(Me, name)
            MyBase.Add(ws)
            Return ws
        End Function

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As ExcelWorksheet
            Get
                Return Me.FirstOrDefault(Function(ws) ws.Name = name)
            End Get
        End Property
    End Class

    Public Class ExcelFile
        Public ReadOnly Property Worksheets As New ExcelWorksheetCollection

        Public Sub SaveXls(ByVal fileName As String)
            SpreadsheetInfo.CheckLicense()
            Dim book As New HSSFWorkbook
            Fill(book)
            Using fs As FileStream = File.Create(fileName)
                book.Write(fs)
            End Using
        End Sub

        ''' <summary>
        ''' Leaves the parts of the .xlsx package in the folder, under their paths in the package.
        ''' </summary>
        Public Sub SaveXlsxToDirectory(ByVal directoryName As String)
            SpreadsheetInfo.CheckLicense()
            Dim book As New XSSFWorkbook
            Fill(book)
            Dim ms As New MemoryStream
            book.Write(ms)
            Using package As New ZipArchive(New MemoryStream(ms.ToArray()))
                package.ExtractToDirectory(directoryName)
            End Using
        End Sub

        ''' <summary>
        ''' Adds the sheets of the .xls file with their values: text, numbers as Double, dates as
        ''' Date, and each cell's number format.
        ''' </summary>
        Public Sub LoadXls(ByVal fileName As String)
            SpreadsheetInfo.CheckLicense()
            Dim book As HSSFWorkbook
            Using fs As FileStream = File.OpenRead(fileName)
                book = New HSSFWorkbook(fs)
            End Using
            For s As Integer = 0 To book.NumberOfSheets - 1
                Dim sheet As ISheet = book.GetSheetAt(s)
                Dim ws As ExcelWorksheet = Worksheets.Add(sheet.SheetName)
                For Each row As IRow In sheet
                    ws.Rows(row.RowNum).Height = row.Height
                    For Each cell As ICell In row.Cells
                        Dim xc As ExcelCell = ws.Cells(row.RowNum, cell.ColumnIndex)
                        ' Formula, blank and error cells are left with no value here; GemBox also
                        ' loads the stored result of a formula cell.
                        Select Case cell.CellType
                            Case CellType.Numeric
                                If DateUtil.IsCellDateFormatted(cell) Then
                                    xc.Value = cell.DateCellValue
                                Else
                                    xc.Value = cell.NumericCellValue
                                End If
                            Case CellType.String
                                xc.Value = cell.StringCellValue
                            Case CellType.Boolean
                                xc.Value = cell.BooleanCellValue
                        End Select
                        Dim fmt As String = cell.CellStyle.GetDataFormatString()
                        If fmt <> "General" Then xc.Style.NumberFormat = fmt
                    Next
                Next
            Next
            If book.NumberOfSheets > 0 Then Worksheets.ActiveWorksheet = Worksheets(book.ActiveSheetIndex)
        End Sub

        Private Shared ReadOnly Palette As HSSFPalette = New HSSFWorkbook().GetCustomPalette()

        ''' <summary>
        ''' Colours become the nearest colour of the .xls palette, in the .xlsx package as well;
        ''' GemBox writes exact colours to .xlsx.
        ''' </summary>
        Private Shared Function ColorIndex(ByVal c As Color) As Short
            Return Palette.FindSimilarColor(c.R, c.G, c.B).Indexed
        End Function

        Private Sub Fill(ByVal book As IWorkbook)
            Dim styles As New Dictionary(Of String, ICellStyle)
            For Each ws As ExcelWorksheet In Worksheets
                Dim sheet As ISheet = book.CreateSheet(ws.Name)
                For Each col As KeyValuePair(Of Integer, ExcelColumn) In ws.Columns.Columns
                    If col.Value.Width > 0 Then sheet.SetColumnWidth(col.Key, Math.Min(col.Value.Width, 255 * 256))
                Next
                For Each r As KeyValuePair(Of Integer, ExcelRow) In ws.Rows.Rows
                    Dim row As IRow = sheet.CreateRow(r.Key)
                    If r.Value.Height > 0 Then row.Height = CShort(r.Value.Height)
                    For Each c As KeyValuePair(Of Integer, ExcelCell) In r.Value.Cells
                        Dim cell As ICell = row.CreateCell(c.Key)
                        Dim v As Object = c.Value.Value
                        Dim fmt As String = c.Value.Style.NumberFormat
                        If TypeOf v Is String Then
                            cell.SetCellValue(CStr(v))
                        ElseIf TypeOf v Is Date Then
                            cell.SetCellValue(CDate(v))
                            If fmt = "" Then fmt = "m/d/yy h:mm"
                        ElseIf TypeOf v Is Boolean Then
                            cell.SetCellValue(CBool(v))
                        ElseIf v IsNot Nothing AndAlso IsNumeric(v) Then
                            cell.SetCellValue(CDbl(v))
                        ElseIf v IsNot Nothing Then
                            cell.SetCellValue(v.ToString())
                        End If
                        ' Of a column's style, only its alignments reach its cells, and only cells
                        ' that were set; GemBox applies the whole column style, font and fill
                        ' included.
                        Dim colStyle As CellStyle = If(ws.Columns.Columns.ContainsKey(c.Key), ws.Columns(c.Key).Style, Nothing)
                        cell.CellStyle = GetStyle(book, styles, c.Value.Style, colStyle, fmt)
                    Next
                Next
            Next
            Dim active As Integer = Worksheets.IndexOf(Worksheets.ActiveWorksheet)
            If active >= 0 Then
                book.SetActiveSheet(active)
                book.SetSelectedTab(active)
            End If
        End Sub

        ''' <summary>
        ''' One NPOI style per distinct look; alignments the cell leaves unset come from its column.
        ''' </summary>
        Private Function GetStyle(ByVal book As IWorkbook, ByVal styles As Dictionary(Of String, ICellStyle), ByVal st As CellStyle, ByVal colStyle As CellStyle, ByVal fmt As String) As ICellStyle
            Dim hAlign As HorizontalAlignmentStyle = st.HorizontalAlignment
            Dim vAlign As VerticalAlignmentStyle = st.VerticalAlignment
            If colStyle IsNot Nothing Then
                If hAlign = HorizontalAlignmentStyle.General Then hAlign = colStyle.HorizontalAlignment
                If vAlign = VerticalAlignmentStyle.Bottom Then vAlign = colStyle.VerticalAlignment
            End If
            Dim f As ExcelFont = st.Font
            Dim key As String = String.Join("|", fmt, hAlign, vAlign, st.WrapText, f.Weight, f.Color.ToArgb, f.Italic, f.Strikeout, f.UnderlineStyle, f.Name, f.Size, st.FillPattern.PatternStyle, st.FillPattern.PatternForegroundColor.ToArgb, String.Join(";", st.Borders.Select(Function(b) b.Key & b.Value.Key.ToArgb & b.Value.Value)))
            If styles.ContainsKey(key) Then Return styles(key)

            Dim cs As ICellStyle = book.CreateCellStyle()
            If fmt <> "" Then cs.DataFormat = book.CreateDataFormat().GetFormat(fmt)
            cs.Alignment = CType([Enum].Parse(GetType(SS.HorizontalAlignment), hAlign.ToString), SS.HorizontalAlignment)
            cs.VerticalAlignment = CType([Enum].Parse(GetType(SS.VerticalAlignment), vAlign.ToString), SS.VerticalAlignment)
            cs.WrapText = st.WrapText
            Dim font As IFont = book.CreateFont()
            font.IsBold = f.Weight >= ExcelFont.BoldWeight
            font.IsItalic = f.Italic
            font.IsStrikeout = f.Strikeout
            If f.UnderlineStyle = UnderlineStyle.Single Then font.Underline = FontUnderlineType.Single
            font.FontName = f.Name
            font.FontHeight = f.Size
            If Not f.Color.IsEmpty Then font.Color = ColorIndex(f.Color)
            cs.SetFont(font)
            If st.FillPattern.PatternStyle = FillPatternStyle.Solid Then
                cs.FillPattern = SS.FillPattern.SolidForeground
                cs.FillForegroundColor = ColorIndex(st.FillPattern.PatternForegroundColor)
            End If
            For Each b As KeyValuePair(Of MultipleBorders, KeyValuePair(Of Color, LineStyle)) In st.Borders
                Dim line As SS.BorderStyle = If(b.Value.Value = LineStyle.Thin, SS.BorderStyle.Thin, If(b.Value.Value = LineStyle.Hair, SS.BorderStyle.Hair, SS.BorderStyle.None))
                If b.Key = MultipleBorders.Right Then
                    cs.BorderRight = line
                    cs.RightBorderColor = ColorIndex(b.Value.Key)
                Else
                    cs.BorderBottom = line
                    cs.BottomBorderColor = ColorIndex(b.Value.Key)
                End If
            Next
            styles(key) = cs
            Return cs
        End Function
    End Class
End Namespace
