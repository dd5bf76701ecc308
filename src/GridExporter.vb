' Turns the rows shown in a GridEX control into either an HTML table file or a workbook file with
' one worksheet per grid. The HTML path opens the output file, lets BuildColumnLayout or
' BuildColumnSetLayout write the whole document into a StringBuilder, and writes it out in one
' call. Each cell comes from a Get...Style helper, which merges the grid's layered format styles
' through ExtractStyle into a TableCell. The workbook path, QuickExportToExcel, builds
' culture-based number formats from ExportCulture, fills each worksheet with QuickBuildByColumns,
' and saves as xls, or as xlsx through a temporary directory that is then zipped. ExportCulture
' must be set before the workbook export, and CancelExport is checked between its stages.
Imports Microsoft.Win32

Imports GemBox.Spreadsheet

Imports System.Windows.Forms
Imports System.IO
Imports System.IO.Compression
Imports System.Web
Imports System.Text
Imports System.Globalization

Imports Janus.Windows.GridEX

Imports pmStruct
Imports pmMessageBoxes
Imports pmDataSetProviders

''' <summary>
''' Settings live as instance state: a culture, a cancel flag and a string dictionary, each exposed
''' through a property. An instance is configured first and then used for exports. The HTML and
''' workbook paths share only the style and null-handling helpers.
''' </summary>
Public Class GridExporter
       ' This class uses HTML Table Tags extensively to build an html representation
       ' of the information displayed on a GridEX control.  This is a key resource for
       ' interchangeability and is, thus, well documented at the page 
       ' http://www.w3schools.com

       ' General Declarations
       Const OpenRow As String = vbTab & vbTab & vbTab & "<TR>" & vbCrLf
       Const CloseRow As String = vbTab & vbTab & vbTab & "</TR>" & vbCrLf

       ''' <summary>
       ''' Culture used to build the number, currency and percent formats and to parse cell text in
       ''' the workbook export. It must be assigned through ExportCulture before QuickExportToExcel
       ''' runs, because both GetExcelFormatStrings and QuickBuildByColumns read its NumberFormat.
       ''' </summary>
       Private expCulture As CultureInfo
       ''' <summary>
       ''' Checked between the stages of QuickExportToExcel. That method calls Application.DoEvents,
       ''' so a UI handler can set CancelExport mid-export and the method exits at the next check
       ''' without saving. It is also set when the user declines to continue after an out-of-memory
       ''' failure. The export never resets it, so it stays set until the property is cleared.
       ''' </summary>
       Private bCancelExport As Boolean = False
       ''' <summary>
       ''' Only stored and returned by the Currencies property in this class.
       ''' </summary>
       Private curr As IDictionary(Of String, String) = Nothing

	''' <summary>
	''' Grid is passed ByRef but only read. When OutputFile is Nothing the user picks a path, and
	''' cancelling that dialog ends the method with no file written. SelectionOnly limits output to
	''' selected rows. LaunchBrowser opens the result in the program registered for HTML files.
	''' </summary>
	Public Sub ExportToHTML(ByRef Grid As GridEX, Optional ByVal OutputFile As String = Nothing, Optional ByVal LaunchBrowser As Boolean = True, Optional ByVal SelectionOnly As Boolean = False)
		Dim FNum As Integer
		Dim HTMLStream As StringBuilder
		Dim dlgGrid As SaveFileDialog

		' Only Nothing triggers the dialog, whereas QuickExportToExcel tests for an empty string
		' instead.
		If IsNothing(OutputFile) Then
			dlgGrid = New SaveFileDialog
			dlgGrid.Filter = pmResources.Properties.Resources.STR_FILE_EXTENSION_HTML
			dlgGrid.DefaultExt = "htm"
			dlgGrid.AddExtension = True
			If dlgGrid.ShowDialog <> DialogResult.OK Then GoTo ExitRoutine
			OutputFile = dlgGrid.FileName
		End If

		' Binary mode opens an existing file without truncating it, so a shorter export would
		' leave the old file's trailing bytes behind; deleting first prevents that.
		If System.IO.File.Exists(OutputFile) Then System.IO.File.Delete(OutputFile)

		' FreeFile returns the next unused file number; FilePut and FileClose must be given the
		' same number.
		FNum = FreeFile()
		Try
			' An open failure, such as a locked file or a bad path, is shown in a message box, and
			' the method returns without building any HTML.
			FileOpen(FNum, OutputFile, OpenMode.Binary)
		Catch Ex As Exception
			MsgBox(Ex.Message, MsgBoxStyle.Critical, pmResources.Properties.Resources.STR_EXPORT_TITLE)
			GoTo ExitRoutine
		End Try

		' The whole document is built in memory and written with a single FilePut, so memory use
		' grows with the row count.
		HTMLStream = New StringBuilder

		' The file is closed even when building the HTML fails.
		Try
			With Grid
	               ' Only these two layout modes are handled. For any other CellLayoutMode nothing
	               ' is appended, and the file is written empty.
	               Select Case Grid.RootTable.CellLayoutMode
	                   Case CellLayoutMode.UseColumns
	                       BuildColumnLayout(.RootTable, HTMLStream, SelectionOnly)
	                   Case CellLayoutMode.UseColumnSets
	                       BuildColumnSetLayout(.RootTable, HTMLStream, SelectionOnly)
	               End Select
			End With

			FilePut(FNum, HTMLStream.ToString)
		Finally
			' Closing in Finally frees the file number even if a Build method throws. The
			' exception still reaches the caller, and the browser is not launched.
			FileClose(FNum)
		End Try

		If LaunchBrowser Then
			' GetLauncherPath returns the registered open command with its %1 placeholder removed.
			' The output path is appended in quotes, so a path with spaces stays one argument.
			Shell(GetLauncherPath("htmlfile") + " """ + OutputFile + """", AppWinStyle.MaximizedFocus)
		End If

ExitRoutine:
	End Sub


       ''' <summary>
       ''' Writes a complete HTML document for a table in plain column layout: the head, an optional
       ''' header row, then rows chosen by each grid row's type. Every emitted row keeps the same
       ''' total width, lngVisibleColumns plus one leading column per group, so columns line up.
       ''' Header and total rows widen their first cell by the group count, record rows prepend one
       ''' blank cell per group, and group captions span whatever the earlier group cells leave.
       ''' With 2 groups and 5 visible columns, every row spans 7 columns.
       ''' </summary>
       Private Sub BuildColumnLayout(ByRef tbl As GridEXTable, ByRef HTMLStream As StringBuilder, Optional ByVal SelectionOnly As Boolean = False)
           Dim col As GridEXColumn
           Dim cell As GridEXCell
           Dim row As GridEXRow
           Dim group As GridEXGroup
           Dim lngCol As Integer
           Dim lngRow As Integer
           Dim lngVisibleColumns As Integer = 0
           Dim FirstColumn As Boolean

           ' Counts columns that are both visible and positioned. This is the same test used
           ' wherever cells are emitted, so the count matches the cells written per row.
           For Each col In tbl.Columns
               If Not IsNothing(col) Then
                   If col.Visible And col.Position >= 0 Then
                       lngVisibleColumns += 1
                   End If
               End If
           Next col

           'add table header beginning
           HTMLStream.Append(String.Format("<HTML>{0}{1}<HEAD>{0}", vbCrLf, vbTab))
           HTMLStream.Append(String.Format("{2}{2}<TITLE>HTML Export of {0}</TITLE>{1}", tbl.Key, vbCrLf, vbTab))
           HTMLStream.Append(String.Format("{1}</HEAD>{0}{1}<BODY>{0}", vbCrLf, vbTab))
           ' The border color comes from the grid's GridLineColor. BORDER-COLLAPSE merges adjacent
           ' borders, so the per-cell BORDER-RIGHT and BORDER-BOTTOM entries added later, painted
           ' in the cell's own background color, cover the grid line at that edge.
           HTMLStream.Append(String.Format("{2}{2}<TABLE CELLSPACING=0 CELLPADDING=2 BORDER=1PX BORDERCOLOR={0} STYLE=""BORDER-COLLAPSE: COLLAPSE;"">{1}", ExtractColorString(tbl.GridEX.GridLineColor), vbCrLf, vbTab))

           ' Headers are written only when ColumnHeaders is explicitly True. Any other value
           ' leaves out both the header row and the white spacer row.
           If tbl.GridEX.ColumnHeaders = InheritableBoolean.True Then
               HTMLStream.Append(OpenRow)

               ' Only the first visible header absorbs the group columns, so the header row spans
               ' as many columns as a record row.
               FirstColumn = True

               ' Walking by position writes columns in their display order rather than collection
               ' order. A Nothing result for a position is skipped.
               For lngCol = 0 To tbl.Columns.Count - 1
                   col = tbl.Columns.GetColumnInPosition(lngCol)
                   If Not IsNothing(col) Then
                       If col.Visible And col.Position >= 0 Then
                           HTMLStream.Append(GetHeaderStyle(col, FirstColumn).HTMLOutput)
                           FirstColumn = False
                       End If
                   End If
               Next lngCol

               HTMLStream.Append(CloseRow)
               ' A thin white row spanning every column (visible columns plus one per group)
               ' separates the headers from the data.
               HTMLStream.Append(String.Format("{2}{2}{2}<TR>{1}{2}{2}{2}{2}<TD COLSPAN={0} HEIGHT=2 BGCOLOR=#FFFFFF></TD>{1}{2}{2}{2}</TR>{1}", lngVisibleColumns + tbl.Groups.Count, vbCrLf, vbTab))
           End If

           ' Rows are fetched by index through GetRow and dispatched on RowType, so group headers,
           ' footers and the total row appear in the same sequence as data rows.
           For lngRow = 0 To tbl.GridEX.RowCount - 1
               row = tbl.GridEX.GetRow(lngRow)

               ' With SelectionOnly False every row passes. With it True, only rows whose Selected
               ' flag is set are exported, and that applies to group header, footer and total rows
               ' too.
               If Not (SelectionOnly) Or (SelectionOnly And row.Selected) Then
                   'If row belongs to the Current table, add it to the
                   '     output (nested tables can make things tricky)
                   If (row.Table.Key = tbl.Key) Then
                       ' Other row types produce no output.
                       Select Case row.RowType
                           Case RowType.GroupHeader
                               '<GROUP HEADER ROWS>
                               HTMLStream.Append(OpenRow)

                               '       Append blank TD cells for previous groups
                               For Each group In row.Table.Groups
                                   ' Outer groups (lower Index) get one bottom-bordered blank cell
                                   ' each, indenting the caption one cell per nesting level. Next
                                   ' come a bordered blank cell and a caption spanning
                                   ' Groups.Count - Index - 1 + visible columns. With 2 groups, 5
                                   ' columns and a header for group 1, that is 1 + 1 + 5 = 7
                                   ' columns.
                                   If group.Index < row.Group.Index Then
                                       HTMLStream.Append(GetGroupStyle(group, "&nbsp;", True).HTMLOutput)
                                   End If
                               Next group

                               '       Groups are represented by a row with a caption.
                               HTMLStream.Append(GetGroupStyle(row.Group, "&nbsp;", True, True).HTMLOutput)

                               'Export with the group title (grouped column name)
                               HTMLStream.Append(GetGroupStyle(row.Group, HttpUtility.HtmlEncode(row.Group.HeaderCaption + ": " + row.GroupCaption), False, False, row.Table.Groups.Count - row.Group.Index - 1 + lngVisibleColumns).HTMLOutput)
                               HTMLStream.Append(CloseRow)
                               '</GROUP HEADER ROWS>
                           Case RowType.Record
                               '<RECORD ROWS>
                               HTMLStream.Append(OpenRow)

                               '       Append blank TD cells for previous grouping headers/footers
                               For Each group In row.Table.Groups
                                   ' Record rows indent by one blank cell per group whatever the
                                   ' nesting depth, so data cells sit under the header cells,
                                   ' whose first cell spans the same group columns.
                                   HTMLStream.Append(GetGroupStyle(group, "&nbsp;", True).HTMLOutput)
                               Next group

                               '       For each field requested, pick up the appropriate field data
                               For lngCol = 0 To row.Table.Columns.Count - 1
                                   ' Cells are looked up through the column found at each
                                   ' position, so record cells follow the header row's order.
                                   cell = row.Cells(row.Table.Columns.GetColumnInPosition(lngCol))

                                   If Not (IsNothing(cell)) Then
                                       ' Same visibility test as the header loop. Keeping the two
                                       ' identical is what keeps each record cell under its
                                       ' header.
                                       If cell.Column.Visible And cell.Column.Position >= 0 Then
                                           HTMLStream.Append(GetRecordStyle(cell).HTMLOutput)
                                       End If
                                   End If
                               Next lngCol

                               HTMLStream.Append(CloseRow)

                               ' ADD A PREVIEW ROW
                               If row.PreviewRowVisible Then
                                   ' The preview row sits under its record, indented by the group
                                   ' cells, with one cell spanning all visible columns.
                                   HTMLStream.Append(OpenRow)

                                   For Each group In row.Table.Groups
                                       HTMLStream.Append(GetGroupStyle(group, "&nbsp;", True).HTMLOutput)
                                   Next

                                   HTMLStream.Append(GetPreviewRowStyle(row, lngVisibleColumns).HTMLOutput)

                                   HTMLStream.Append(CloseRow)
                               End If
                               '</RECORD ROWS>

                           Case RowType.GroupFooter
                               '<GROUP FOOTER RECORD ROWS>
                               HTMLStream.Append(OpenRow)

                               '       Append blank TD cells for previous grouping headers/footers
                               For Each group In row.Table.Groups
                                   ' For a footer of group n, groups 0..n get group-styled blank
                                   ' cells, with a bottom border only on the outer ones (Index <
                                   ' n). Deeper groups get an empty total-styled cell. For groups
                                   ' 0, 1, 2 and a footer of group 1, the cells are: bordered
                                   ' blank, unbordered blank, empty total cell.
                                   If (group.Index <= row.Group.Index) Then
                                       HTMLStream.Append(GetGroupStyle(group, "&nbsp;", (group.Index < row.Group.Index), False).HTMLOutput())
                                   Else
                                       'For initial rendition, we will not add borders to this side of the group.
                                       HTMLStream.Append(GetGroupTotalStyle(row.Cells(0), True).HTMLOutput())
                                   End If
                               Next group

                               '       For each field requested, pick up the appropriate field data
                               For lngCol = 0 To row.Table.Columns.Count - 1
                                   cell = row.Cells(row.Table.Columns.GetColumnInPosition(lngCol))

                                   If Not (IsNothing(cell)) Then
                                       If cell.Column.Visible And cell.Column.Position >= 0 Then
                                           ' Footer cells show the values the grid holds for the
                                           ' group footer row and are styled by
                                           ' GetGroupTotalStyle, which always adds a right border.
                                           HTMLStream.Append(GetGroupTotalStyle(cell).HTMLOutput)
                                       End If
                                   End If
                               Next lngCol

                               HTMLStream.Append(CloseRow)
                               '</GROUP FOOTER RECORD ROWS>
                           Case RowType.TotalRow
                               '<GROUP TOTALS ROW>
                               ' add an extra row for border purposes here
                               HTMLStream.Append(String.Format("{2}{2}{2}<TR>{1}{2}{2}{2}{2}<TD COLSPAN={0} HEIGHT=4 BGCOLOR=#C0C0C0></TD>{1}{2}{2}{2}</TR>{1}", lngVisibleColumns + row.Table.Groups.Count, vbCrLf, vbTab))

                               ' The total row follows a 4-pixel grey band. It has no leading
                               ' group cells, so its first visible cell spans the group columns
                               ' instead.
                               HTMLStream.Append(OpenRow)

                               ' Reset for each total row, so only its first visible cell gets the
                               ' extra group span.
                               FirstColumn = True

                               '<ROW TOTALS>
                               For lngCol = 0 To row.Table.Columns.Count - 1
                                   cell = row.Cells(row.Table.Columns.GetColumnInPosition(lngCol))

                                   If Not (IsNothing(cell)) Then
                                       If cell.Column.Visible And cell.Column.Position >= 0 Then
                                           HTMLStream.Append(GetTotalStyle(cell, FirstColumn).HTMLOutput)
                                           FirstColumn = False

                                       End If
                                   End If
                               Next lngCol
                               '</ROW TOTALS>

                               HTMLStream.Append(CloseRow)
                               '</GROUP TOTALS ROW>
                       End Select
                   End If
               End If
           Next lngRow

           HTMLStream.Append(vbTab & vbTab & "</TABLE>" & vbCrLf)
           HTMLStream.Append(String.Format("{1}{1}<BR>{0}{1}{1}<FONT FACE=""ARIAL"" SIZE=""2"">", vbCrLf, vbTab))
           ' The closing line stamps the export time from Now. DayOfWeek is written as the enum
           ' name, and the long date and time strings follow the current thread culture, not
           ' ExportCulture.
           HTMLStream.Append(String.Format("Exported on {0}, {1} at {2}", Now.DayOfWeek, Now.ToLongDateString, Now.ToLongTimeString))

           HTMLStream.Append(String.Format("{0}{1}</BODY>{0}</HTML>", vbCrLf, vbTab))
           '</TABLE ITSELF>


       End Sub

       ''' <summary>
       ''' Produces the same document shape as BuildColumnLayout, but for column-set layout. Each
       ''' column set is a small grid of ColumnSetRowCount rows by ColumnCount slots, and one column
       ''' may cover several slots. Every grid row therefore becomes ColumnSetRowCount TR rows. A
       ''' column is written only at its top-left slot, and its COLSPAN and ROWSPAN let the browser
       ''' cover the rest. Table width is the sum of the visible sets' ColumnCount plus one column
       ''' per group.
       ''' </summary>
       Private Sub BuildColumnSetLayout(ByRef tbl As GridEXTable, ByRef HTMLStream As StringBuilder, Optional ByVal SelectionOnly As Boolean = False)
           Dim cs As GridEXColumnSet = Nothing
           Dim col As GridEXColumn
           Dim cell As GridEXCell
           Dim row As GridEXRow
           Dim group As GridEXGroup
           Dim lngCS As Integer
           Dim lngCol As Integer
           Dim lngRow As Integer
           Dim lngUnderline As Integer
           Dim HeaderStyle As Boolean
           Dim lngVisibleColumns As Integer = 0

           ' cs is declared at method level, so it keeps a value after each loop. The Record,
           ' GroupFooter and TotalRow cases read cs.Table.ColumnSetRowCount from whichever set it
           ' last held.
           For Each cs In tbl.ColumnSets
               If Not IsNothing(cs) Then
                   If cs.Visible And cs.Position >= 0 Then
                       ' Each visible set adds its slot count, not its number of distinct columns,
                       ' because spanning columns share slots.
                       lngVisibleColumns += cs.ColumnCount
                   End If
               End If
           Next cs

           'add table header beginning
           HTMLStream.Append(String.Format("<HTML>{0}{1}<HEAD>{0}", vbCrLf, vbTab))
           HTMLStream.Append(String.Format("{2}{2}<TITLE>HTML Export of {0}</TITLE>{1}", tbl.Key, vbCrLf, vbTab))
           HTMLStream.Append(String.Format("{1}</HEAD>{0}{1}<BODY>{0}", vbCrLf, vbTab))
           HTMLStream.Append(String.Format("{2}{2}<TABLE CELLSPACING=0 CELLPADDING=2 BORDER=1PX BORDERCOLOR={0} STYLE=""BORDER-COLLAPSE: COLLAPSE;"">{1}", ExtractColorString(tbl.GridEX.GridLineColor), vbCrLf, vbTab))

           If tbl.GridEX.ColumnHeaders = InheritableBoolean.True Then
               ' HeaderStyle plays the role of FirstColumn: the first cell written in each header
               ' row widens by the group count.
               HeaderStyle = True

               ' column set header
               HTMLStream.Append(OpenRow)

               ' The first header row holds one caption cell per visible column set, each spanning
               ' its ColumnCount.
               For lngCS = 0 To tbl.ColumnSets.Count - 1
                   cs = tbl.ColumnSets.GetColumnSetInPosition(lngCS)
                   If Not IsNothing(cs) Then
                       If cs.Visible And cs.Position >= 0 Then
                           HTMLStream.Append(GetColumnSetHeaderStyle(cs, HeaderStyle).HTMLOutput)
                           HeaderStyle = False
                       End If
                   End If
               Next lngCS

               HTMLStream.Append(CloseRow)

               ' Then one header row is written per column-set row. The checks below skip any slot
               ' whose column matches the slot to its left or the slot above, that is, slots
               ' covered by a column already emitted. A column on slots (0,0) and (0,1) is written
               ' at (0,0) with COLSPAN 2 and skipped at (0,1). One on (0,0) and (1,0) is skipped
               ' in the second row and covered by ROWSPAN.
               For lngUnderline = 0 To tbl.ColumnSetRowCount - 1
                   HeaderStyle = True
                   HTMLStream.Append(OpenRow)

                   For lngCS = 0 To tbl.ColumnSets.Count - 1
                       cs = tbl.ColumnSets.GetColumnSetInPosition(lngCS)
                       If Not IsNothing(cs) Then
                           If cs.Visible And cs.Position >= 0 Then
                               For lngCol = 0 To cs.ColumnCount - 1
                                   col = cs(lngUnderline, lngCol)
                                   If lngCol = 0 OrElse Not (col Is cs(lngUnderline, lngCol - 1)) Then
                                       If lngUnderline = 0 OrElse Not (col Is cs(lngUnderline - 1, lngCol)) Then
                                           HTMLStream.Append(GetHeaderStyle(col, HeaderStyle).HTMLOutput)
                                           HeaderStyle = False
                                       End If
                                   End If
                               Next
                           End If
                       End If
                   Next lngCS

                   HTMLStream.Append(CloseRow)
               Next lngUnderline

               ' Same white spacer as the column layout, spanning visible slots plus group
               ' columns.
               HTMLStream.Append(String.Format("{2}{2}{2}<TR>{1}{2}{2}{2}{2}<TD COLSPAN={0} HEIGHT=2 BGCOLOR=#FFFFFF></TD>{1}{2}{2}{2}</TR>{1}", lngVisibleColumns + tbl.Groups.Count, vbCrLf, vbTab))

           End If

           For lngRow = 0 To tbl.GridEX.RowCount - 1
               row = tbl.GridEX.GetRow(lngRow)

               If Not (SelectionOnly) Or (SelectionOnly And row.Selected) Then
                   'If row belongs to the Current table, add it to the
                   '     output (nested tables can make things tricky)
                   If (row.Table.Key = tbl.Key) Then
                       Select Case row.RowType
                           Case RowType.GroupHeader
                               '<GROUP HEADER ROWS>
                               HTMLStream.Append(OpenRow)

                               '       Append blank TD cells for previous groups
                               For Each group In row.Table.Groups
                                   If group.Index < row.Group.Index Then
                                       HTMLStream.Append(GetGroupStyle(group, "&nbsp;", True).HTMLOutput)
                                   End If
                               Next group

                               '       Groups are represented by a row with a caption.
                               HTMLStream.Append(GetGroupStyle(row.Group, "&nbsp;", True, True).HTMLOutput)

                               ' The caption spans Groups.Count - Index - 1 + visible slots. With
                               ' 3 groups, 6 slots and a header for group 0, that is no leading
                               ' cells, one bordered cell and a caption spanning 3 - 0 - 1 + 6 =
                               ' 8, a total of 9 = 6 + 3.
                               HTMLStream.Append(GetGroupStyle(row.Group, HttpUtility.HtmlEncode(row.Group.HeaderCaption + ": " + row.GroupCaption), False, False, row.Table.Groups.Count - row.Group.Index - 1 + lngVisibleColumns).HTMLOutput)
                               HTMLStream.Append(CloseRow)
                               '</GROUP HEADER ROWS>
                           Case RowType.Record
                               '<RECORD ROWS>

                               'one table row for each row of the column sets
                               For lngUnderline = 0 To cs.Table.ColumnSetRowCount - 1
                                   ' Each record becomes one TR per column-set row, and every TR
                                   ' repeats the group indent cells.
                                   HTMLStream.Append(OpenRow)

                                   '       Append blank TD cells for previous grouping headers/footers
                                   For Each group In row.Table.Groups
                                       HTMLStream.Append(GetGroupStyle(group, "&nbsp;", True).HTMLOutput)
                                   Next group

                                   For lngCS = 0 To row.Table.ColumnSets.Count - 1
                                       cs = row.Table.ColumnSets.GetColumnSetInPosition(lngCS)
                                       If Not IsNothing(cs) Then
                                           If cs.Visible And cs.Position >= 0 Then
                                               '       For each field requested, pick up the appropriate field data
                                               For lngCol = 0 To cs.ColumnCount - 1
                                                   col = cs(lngUnderline, lngCol)
                                                   ' The cell is fetched for every slot, including
                                                   ' slots that the skip test below then passes over.
                                                   cell = row.Cells(col)
                                                   ' Same covered-slot test as the header rows, so each
                                                   ' record cell lands under its own header cell.
                                                   If lngCol = 0 OrElse Not (col Is cs(lngUnderline, lngCol - 1)) Then
                                                       If lngUnderline = 0 OrElse Not (col Is cs(lngUnderline - 1, lngCol)) Then
                                                           HTMLStream.Append(GetRecordStyle(cell).HTMLOutput)
                                                       End If
                                                   End If
                                               Next lngCol
                                           End If
                                       End If
                                   Next
                                   HTMLStream.Append(CloseRow)

                               Next

                               ' ADD A PREVIEW ROW
                               If row.PreviewRowVisible Then
                                   HTMLStream.Append(OpenRow)

                                   For Each group In row.Table.Groups
                                       HTMLStream.Append(GetGroupStyle(group, "&nbsp;", True).HTMLOutput)
                                   Next

                                   ' The preview cell spans only the visible slots; the group
                                   ' cells before it make up the rest of the width.
                                   HTMLStream.Append(GetPreviewRowStyle(row, lngVisibleColumns).HTMLOutput)

                                   HTMLStream.Append(CloseRow)
                               End If
                               '</RECORD ROWS>

                           Case RowType.GroupFooter

                               '<GROUP FOOTER RECORD ROWS>

                               'one table row for each row of the column sets
                               For lngUnderline = 0 To cs.Table.ColumnSetRowCount - 1
                                   ' Footer rows are also written once per column-set row.
                                   HTMLStream.Append(OpenRow)

                                   '       Append blank TD cells for previous grouping headers/footers
                                   For Each group In row.Table.Groups
                                       If (group.Index <= row.Group.Index) Then
                                           ' Outer group cells always get a bottom border. The
                                           ' footer's own group cell gets one on every TR except
                                           ' the last, so its inner row edges are covered and only
                                           ' its lower edge shows the grid line.
                                           HTMLStream.Append(GetGroupStyle(group, "&nbsp;", (group.Index < row.Group.Index) Or (lngUnderline < row.Table.ColumnSetRowCount - 1), False).HTMLOutput())
                                       Else
                                           'For initial rendition, we will not add borders to this side of the group.
                                           HTMLStream.Append(GetGroupTotalStyle(row.Cells(0), True, (lngUnderline < row.Table.ColumnSetRowCount - 1)).HTMLOutput())
                                       End If
                                   Next group

                                   '       For each field requested, pick up the appropriate field data
                                   For lngCS = 0 To row.Table.ColumnSets.Count - 1
                                       cs = row.Table.ColumnSets.GetColumnSetInPosition(lngCS)
                                       If Not IsNothing(cs) Then
                                           If cs.Visible And cs.Position >= 0 Then
                                               For lngCol = 0 To cs.ColumnCount - 1
                                                   col = cs(lngUnderline, lngCol)
                                                   cell = row.Cells(col)
                                                   If lngCol = 0 OrElse Not (col Is cs(lngUnderline, lngCol - 1)) Then
                                                       If lngUnderline = 0 OrElse Not (col Is cs(lngUnderline - 1, lngCol)) Then
                                                           ' A footer cell gets a bottom border only when its
                                                           ' column ends above the last column-set row, that
                                                           ' is, when ColumnSetRow + RowSpan <
                                                           ' ColumnSetRowCount. With 3 rows, a column at row 0
                                                           ' spanning 2 ends at 2 < 3 and is bordered; one at
                                                           ' row 1 spanning 2 ends at 3 and is not.
                                                           HTMLStream.Append(GetGroupTotalStyle(cell, False, col.ColumnSetRow + col.RowSpan < col.Table.ColumnSetRowCount).HTMLOutput)
                                                       End If
                                                   End If
                                               Next
                                           End If
                                       End If
                                   Next

                                   HTMLStream.Append(CloseRow)

                               Next

                               '</GROUP FOOTER RECORD ROWS>
                           Case RowType.TotalRow
                               '<GROUP TOTALS ROW>
                               ' add an extra row for border purposes here
                               HTMLStream.Append(String.Format("{2}{2}{2}<TR>{1}{2}{2}{2}{2}<TD COLSPAN={0} HEIGHT=4 BGCOLOR=#C0C0C0></TD>{1}{2}{2}{2}</TR>{1}", lngVisibleColumns + row.Table.Groups.Count, vbCrLf, vbTab))

                               ' After the grey band, one TR is written per column-set row.
                               ' HeaderStyle is reset on each, so the first cell of every TR
                               ' widens by the group count, since total rows have no group indent
                               ' cells.
                               For lngUnderline = 0 To cs.Table.ColumnSetRowCount - 1
                                   HeaderStyle = True
                                   HTMLStream.Append(OpenRow)

                                   '<ROW TOTALS>
                                   For lngCS = 0 To row.Table.ColumnSets.Count - 1
                                       cs = row.Table.ColumnSets.GetColumnSetInPosition(lngCS)
                                       If Not IsNothing(cs) Then
                                           If cs.Visible And cs.Position >= 0 Then
                                               For lngCol = 0 To cs.ColumnCount - 1
                                                   col = cs(lngUnderline, lngCol)
                                                   cell = row.Cells(col)
                                                   If lngCol = 0 OrElse Not (col Is cs(lngUnderline, lngCol - 1)) Then
                                                       If lngUnderline = 0 OrElse Not (col Is cs(lngUnderline - 1, lngCol)) Then
                                                           HTMLStream.Append(GetTotalStyle(cell, HeaderStyle).HTMLOutput)
                                                           HeaderStyle = False
                                                       End If
                                                   End If
                                               Next
                                           End If
                                       End If
                                   Next
                                   '</ROW TOTALS>
                                   HTMLStream.Append(CloseRow)
                               Next
                               '</GROUP TOTALS ROW>
                       End Select
                   End If

               End If
           Next lngRow

           ' Closing markup and the export timestamp match BuildColumnLayout.
           HTMLStream.Append(vbTab & vbTab & "</TABLE>" & vbCrLf)
           HTMLStream.Append(String.Format("{1}{1}<BR>{0}{1}{1}<FONT FACE=""ARIAL"" SIZE=""2"">", vbCrLf, vbTab))
           HTMLStream.Append(String.Format("Exported on {0}, {1} at {2}", Now.DayOfWeek, Now.ToLongDateString, Now.ToLongTimeString))

           HTMLStream.Append(String.Format("{0}{1}</BODY>{0}</HTML>", vbCrLf, vbTab))
           '</TABLE ITSELF>


       End Sub

       ''' <summary>
       ''' Produces #RRGGBB for HTML attributes, dropping alpha. A color whose ARGB is 0, as
       ''' Color.Empty has, becomes white. Hex gives no leading zero, hence the padding: R=255, G=8,
       ''' B=0 gives FF, 08, 00, so #FF0800.
       ''' </summary>
       Private Function ExtractColorString(ByVal c As Color) As String
           If c.ToArgb = 0 Then
               ExtractColorString = "#FFFFFF"
           Else
               ExtractColorString = "#" & Hex(c.R).ToString.PadLeft(2, "0"c) & Hex(c.G).ToString.PadLeft(2, "0"c) & Hex(c.B).ToString.PadLeft(2, "0"c)
           End If
       End Function

       ''' <summary>
       ''' Maps GridEX alignment to an HTML ALIGN value. Near and Far are logical sides, so they
       ''' swap under RightToLeft.Yes, and Empty (general) follows Near. Any other value yields an
       ''' empty string.
       ''' </summary>
       Private Function SetAlignment(ByVal algn As Janus.Windows.GridEX.TextAlignment, ByVal rl As RightToLeft) As String
           Select Case algn
               Case Janus.Windows.GridEX.TextAlignment.Center
                   SetAlignment = "CENTER"
               Case Janus.Windows.GridEX.TextAlignment.Far
                   SetAlignment = IIf(rl = RightToLeft.Yes, _
                                      "LEFT", _
                                      "RIGHT")
               Case Janus.Windows.GridEX.TextAlignment.Near
                   SetAlignment = IIf(rl = RightToLeft.Yes, _
                                      "RIGHT", _
                                      "LEFT")
               Case Janus.Windows.GridEX.TextAlignment.Empty 'General
                   SetAlignment = IIf(rl = RightToLeft.Yes, _
                                      "RIGHT", _
                                      "LEFT")
               Case Else
                   SetAlignment = ""
           End Select
       End Function

       ''' <summary>
       ''' Builds the caption cell for a column set. The first visible set also spans the group
       ''' columns. Height is RowHeight times HeaderLines, and a RowHeight of -1 means 15 per line,
       ''' so 2 header lines give 30.
       ''' </summary>
       Private Function GetColumnSetHeaderStyle(ByRef cs As GridEXColumnSet, Optional ByVal FirstColumnSet As Boolean = False) As TableCell
           Dim tc As New TableCell(HttpUtility.HtmlEncode(cs.Caption))

           ' Header styles are layered grid, then table, then the set's own, so the most specific
           ' non-empty property wins. False gives unset backgrounds the default control color
           ' rather than white.
           ExtractStyle(cs.Table.GridEX, tc, False, cs.Table.GridEX.HeaderFormatStyle, cs.Table.HeaderFormatStyle, cs.HeaderStyle)
           tc.Align = SetAlignment(cs.HeaderAlignment, cs.Table.GridEX.RightToLeft)

           With tc
               If FirstColumnSet Then
                   .ColSpan = cs.ColumnCount + cs.Table.Groups.Count
               Else
                   .ColSpan = cs.ColumnCount
               End If

               .NoWrap = False
               If (cs.Table.RowHeight = -1) Then
                   .Height = (15 * (cs.Table.HeaderLines)).ToString
               Else
                   .Height = (cs.Table.RowHeight * (cs.Table.HeaderLines)).ToString
               End If
           End With

           Return tc
       End Function

       ''' <summary>
       ''' Builds the header cell for one column. A ColSpan or RowSpan of -1 counts as 1. The first
       ''' column grows by one span and 20 pixels per group, matching the indent cells of the data
       ''' rows: with 2 groups and width 100, it gets COLSPAN 3 and WIDTH 140.
       ''' </summary>
       Private Function GetHeaderStyle(ByRef col As GridEXColumn, Optional ByVal FirstColumn As Boolean = False) As TableCell
           Dim tc As New TableCell(HttpUtility.HtmlEncode(col.Caption))

           ExtractStyle(col.GridEX, tc, False, col.GridEX.HeaderFormatStyle, col.Table.HeaderFormatStyle, col.HeaderStyle)
           tc.Align = SetAlignment(col.HeaderAlignment, col.GridEX.RightToLeft)

           'multiple header column span
           With tc
               If col.ColSpan = -1 Then
                   .ColSpan = 1
               Else
                   .ColSpan = col.ColSpan
               End If

               If FirstColumn Then
                   .ColSpan += col.Table.Groups.Count
               End If

               If col.RowSpan = -1 Then
                   .RowSpan = 1
               Else
                   .RowSpan = col.RowSpan
               End If

               .NoWrap = False
               If FirstColumn Then
                   .Width = (col.Width + 20 * col.Table.Groups.Count).ToString
               Else
                   .Width = col.Width.ToString
               End If
               If (col.Table.RowHeight = -1) Then
                   .Height = (15 * (col.Table.HeaderLines)).ToString
               Else
                   .Height = (col.Table.RowHeight * (col.Table.HeaderLines)).ToString
               End If
           End With

           Return tc
       End Function

       ''' <summary>
       ''' Builds a data cell. Styles are layered grid row style, table row style, matching format
       ''' condition, the column's CellStyle, then the cell's own FormatStyle, with later ones
       ''' winning property by property. The returned computed style supplies the color of the
       ''' bottom border below.
       ''' </summary>
       Private Function GetRecordStyle(ByRef cell As GridEXCell) As TableCell
           ' A null or DBNull value becomes &nbsp;, so the cell is never empty. All other values
           ' are HTML-encoded.
           Dim tc As New TableCell(NVLHtml(cell.Value, "&nbsp;"))
           Dim fs As GridEXFormatStyle

           fs = ExtractStyle(cell.Row.GridEX, tc, True, cell.Row.GridEX.RowFormatStyle, cell.Row.Table.RowFormatStyle, GetConditionFormatStyle(cell), cell.Column.CellStyle, cell.FormatStyle)

           tc.Align = SetAlignment(cell.Column.TextAlignment, cell.Row.GridEX.RightToLeft)
           With tc

               ' Height is set only for an explicit RowHeight; -1 leaves it to the browser.
               If (cell.Row.Table.RowHeight > -1) Then
                   .Height = cell.Row.Table.RowHeight.ToString
               End If

               .NoWrap = Not (cell.Column.WordWrap)
               ' NVL turns Nothing or DBNull into "1". If the conversion to Integer throws, the
               ' span falls back to 1.
               Try
                   .ColSpan = CInt(NVL(cell.Column.ColSpan, "1"))
               Catch ex As Exception
                   .ColSpan = 1
               End Try
               Try
                   .RowSpan = CInt(NVL(cell.Column.RowSpan, "1"))
               Catch ex As Exception
                   .RowSpan = 1
               End Try

               ' In column layout, a record followed by a preview row gets a bottom border in its
               ' own background color, covering the grid line between record and preview.
               ' Column-set layout is left out.
               If (cell.Row.PreviewRowVisible And cell.Row.Table.CellLayoutMode = CellLayoutMode.UseColumns) Then
                   .Style.Add("BORDER-BOTTOM", ExtractColorString(fs.BackColor) + " 1px solid")
               End If
           End With

           Return tc
       End Function

       ''' <summary>
       ''' The preview text is HTML-encoded or replaced by &amp;nbsp;. The condition style comes
       ''' first, so the grid and table preview styles override it property by property. ColSpan is
       ''' the visible count the caller passes in.
       ''' </summary>
       Private Function GetPreviewRowStyle(ByRef row As GridEXRow, Optional ByVal VisibleColumnCount As Integer = 1) As TableCell
           Dim tc As New TableCell(NVLHtml(row.PreviewRowText, "&nbsp;"))

           ' row.Cells(0) only carries the row into GetConditionFormatStyle. With isPreviewRow
           ' True, the scan stops at the first condition that has a TargetColumn.
           ExtractStyle(row.GridEX, tc, True, GetConditionFormatStyle(row.Cells(0), True), row.GridEX.PreviewRowFormatStyle, row.Table.PreviewRowFormatStyle)

           With tc
               If (row.Table.RowHeight > -1) Then
                   .Height = row.Table.RowHeight.ToString
               End If

               .ColSpan = VisibleColumnCount

               .NoWrap = False
           End With

           Return tc

       End Function

       ''' <summary>
       ''' Builds a cell in group-row style holding InnerText as given, so callers pass either
       ''' &amp;nbsp; or text they have already encoded. The optional borders use the computed
       ''' background color, so stacked indent cells show no line between them. NoWrap keeps
       ''' captions on one line.
       ''' </summary>
       Private Function GetGroupStyle(ByRef grp As GridEXGroup, ByVal InnerText As String, Optional ByVal BorderBottom As Boolean = False, Optional ByVal BorderRight As Boolean = False, Optional ByVal ColSpan As Integer = 1) As TableCell
           Dim fs As GridEXFormatStyle

           Dim tc As New TableCell(InnerText)

           ' The group column's GroupRowStyle is the most specific layer, applied after the
           ' grid-level and table-level group row styles.
           fs = ExtractStyle(grp.Table.GridEX, tc, False, grp.Table.GridEX.GroupRowFormatStyle, grp.Table.GroupRowFormatStyle, grp.Column.GroupRowStyle)

           With tc
               .ColSpan = ColSpan

               If (grp.Table.RowHeight > -1) Then
                   .Height = grp.Table.RowHeight.ToString
               End If

               .NoWrap = True
               If BorderBottom Then
                   tc.Style.Add("BORDER-BOTTOM", ExtractColorString(fs.BackColor) + " 1px solid")
               End If
               If BorderRight Then
                   tc.Style.Add("BORDER-RIGHT", ExtractColorString(fs.BackColor) + " 1px solid")
               End If
           End With


           Return tc
       End Function

       ''' <summary>
       ''' Builds a cell for a group footer row. NoData writes &amp;nbsp; instead of the value, for
       ''' the padding cells of deeper groups. Styles include the footer group's column
       ''' GroupRowStyle, so cell.Row must be a group footer whose Group is set. A right border in
       ''' the background color is always added, and BorderBottom adds one underneath.
       ''' </summary>
       Private Function GetGroupTotalStyle(ByRef cell As GridEXCell, Optional ByVal NoData As Boolean = False, Optional ByVal BorderBottom As Boolean = False) As TableCell
           Dim vl As String
           If NoData Then
               vl = "&nbsp;"
           Else
               vl = NVLHtml(cell.Value, "&nbsp;")
           End If

           Dim tc As New TableCell(vl)
           Dim fs As GridEXFormatStyle
           ' format styles are processed in the same order as GridEX does
           fs = ExtractStyle(cell.Row.GridEX, tc, False, cell.Row.GridEX.GroupTotalRowFormatStyle, cell.Row.Table.GroupTotalRowFormatStyle, cell.Row.Group.Column.GroupRowStyle)
           tc.Align = SetAlignment(cell.Column.TextAlignment, cell.Row.GridEX.RightToLeft)

           With tc
               If (cell.Row.Table.RowHeight > -1) Then
                   .Height = cell.Row.Table.RowHeight.ToString
               End If

               .NoWrap = Not (cell.Column.WordWrap)
               Try
                   .ColSpan = CInt(NVL(cell.Column.ColSpan, "1"))
               Catch ex As Exception
                   .ColSpan = 1
               End Try
               Try
                   .RowSpan = CInt(NVL(cell.Column.RowSpan, "1"))
               Catch ex As Exception
                   .RowSpan = 1
               End Try

           End With


           tc.Style.Add("BORDER-RIGHT", ExtractColorString(fs.BackColor) + " 1px solid")
           If BorderBottom Then
               tc.Style.Add("BORDER-BOTTOM", ExtractColorString(fs.BackColor) + " 1px solid")
           End If

           Return tc
       End Function

       ''' <summary>
       ''' Builds a cell of the grand total row, white-backed and styled from the grid and table
       ''' total row styles. Spans follow GetHeaderStyle: -1 counts as 1, and the first cell widens
       ''' by the group count so the row covers the indent columns.
       ''' </summary>
       Private Function GetTotalStyle(ByRef cell As GridEXCell, Optional ByVal FirstColumn As Boolean = False) As TableCell
           Dim tc As New TableCell(NVLHtml(cell.Value, "&nbsp;"))

           ExtractStyle(cell.Row.GridEX, tc, True, cell.Row.GridEX.TotalRowFormatStyle, cell.Row.Table.TotalRowFormatStyle)
           tc.Align = SetAlignment(cell.Column.TextAlignment, cell.Row.GridEX.RightToLeft)

           With tc
               If (cell.Row.Table.RowHeight > -1) Then
                   .Height = cell.Row.Table.RowHeight.ToString
               End If

               If cell.Column.ColSpan = -1 Then
                   .ColSpan = 1
               Else
                   .ColSpan = cell.Column.ColSpan
               End If
               If FirstColumn Then
                   .ColSpan += cell.Column.Table.Groups.Count
               End If

               If cell.Column.RowSpan = -1 Then
                   .RowSpan = 1
               Else
                   .RowSpan = cell.Column.RowSpan
               End If


               .NoWrap = Not (cell.Column.WordWrap)
           End With


           Return tc

       End Function

       'returns the actual computed style
       Private Function ExtractStyle(ByRef Grid As GridEX, ByRef tc As TableCell, ByVal UseWhiteBackColor As Boolean, ByVal ParamArray Styles() As GridEXFormatStyle) As GridEXFormatStyle
           ' Merges Styles left to right into a fresh style. A later style overrides only the
           ' properties it actually sets (non-zero color, non-Empty TriState, positive size,
           ' non-Nothing font), and Nothing entries are skipped. If the grid BackColor is blue,
           ' the table's is unset and the column's is red, the result is red. A bold grid style
           ' followed by one with FontBold Empty stays bold.
           Dim fs As New GridEXFormatStyle


           For Each s As GridEXFormatStyle In Styles
               If Not IsNothing(s) Then
                   If s.BackColor.ToArgb <> 0 Then
                       fs.BackColor = s.BackColor
                   End If
                   If s.ForeColor.ToArgb <> 0 Then
                       fs.ForeColor = s.ForeColor
                   End If
                   If s.FontItalic <> Janus.Windows.GridEX.TriState.Empty Then
                       fs.FontItalic = s.FontItalic
                   End If
                   If s.FontBold <> Janus.Windows.GridEX.TriState.Empty Then
                       fs.FontBold = s.FontBold
                   End If
                   If s.FontStrikeout <> Janus.Windows.GridEX.TriState.Empty Then
                       fs.FontStrikeout = s.FontStrikeout
                   End If
                   If s.FontUnderline <> Janus.Windows.GridEX.TriState.Empty Then
                       fs.FontUnderline = s.FontUnderline
                   End If
                   If s.FontSize > 0 Then
                       fs.FontSize = s.FontSize
                   End If
                   If Not IsNothing(s.Font) Then
                       fs.Font = s.Font
                   End If
               End If
           Next s

           ' Unset values get defaults. Background is white or the default control color depending
           ' on UseWhiteBackColor: record, preview and total cells pass True, while header, group
           ' and group-total cells pass False. Fonts default to non-bold, non-italic, and the
           ' default control font size and name.
           If fs.BackColor.ToArgb = 0 Then
               If UseWhiteBackColor Then
                   fs.BackColor = Color.White
               Else
                   fs.BackColor = Control.DefaultBackColor
               End If
           End If
           If fs.ForeColor.ToArgb = 0 Then
               'black shouldn't be the default for HTML export
               fs.ForeColor = Control.DefaultForeColor
           End If
           If fs.FontItalic = Janus.Windows.GridEX.TriState.Empty Then
               fs.FontItalic = Janus.Windows.GridEX.TriState.False
           End If
           If fs.FontBold = Janus.Windows.GridEX.TriState.Empty Then
               fs.FontBold = Janus.Windows.GridEX.TriState.False
           End If
           If fs.FontStrikeout = Janus.Windows.GridEX.TriState.Empty Then
               fs.FontStrikeout = Janus.Windows.GridEX.TriState.False
           End If
           If fs.FontUnderline = Janus.Windows.GridEX.TriState.Empty Then
               fs.FontUnderline = Janus.Windows.GridEX.TriState.False
           End If
           If fs.FontSize <= 0 Then
               fs.FontSize = Control.DefaultFont.Size
           End If
           If fs.FontName = "" Then
               fs.FontName = Control.DefaultFont.Name
           End If

           ' The computed style is then written out: a BGCOLOR attribute plus CSS entries in
           ' tc.Style for color, weight, style, decoration, family and size.
           tc.BgColor = ExtractColorString(fs.BackColor)
           tc.Style.Add("COLOR", ExtractColorString(fs.ForeColor))
           If fs.FontBold = Janus.Windows.GridEX.TriState.True Then
               tc.Style.Add("FONT-WEIGHT", "BOLD")
           End If
           If fs.FontItalic = Janus.Windows.GridEX.TriState.True Then
               tc.Style.Add("FONT-STYLE", "ITALIC")
           End If
           If fs.FontStrikeout = Janus.Windows.GridEX.TriState.True Then
               tc.Style.Add("TEXT-DECORATION", "LINE-THROUGH")
           End If
           If fs.FontUnderline = Janus.Windows.GridEX.TriState.True Then
               tc.Style.Add("TEXT-DECORATION", "UNDERLINE")
           End If
           tc.Style.Add("FONT-FAMILY", "'" + fs.FontName + "'")
           ' Size is written in points with a '.' decimal separator whatever the current culture,
           ' so 8.25 formatted as "8,25" becomes "8.25pt".
           tc.Style.Add("FONT-SIZE", (fs.FontSize.ToString.Replace(",", ".") + "pt"))

           ' Callers that draw borders use the returned BackColor, which the defaults above
           ' guarantee is set.
           Return fs
       End Function

       ''' <summary>
       ''' Fills one worksheet column by column. Row 0 gets bold, grey-filled captions with a thin
       ''' right border. Rows 1..RowCount get each grid row's cell text, stored as a number when it
       ''' parses under ExportCulture. Only visible, positioned columns are written, packed to the
       ''' left through intCol. Every row index returned by GetRow is written, whatever its RowType.
       ''' </summary>
       Private Sub QuickBuildByColumns(ByRef tbl As GridEXTable, ByRef ws As ExcelWorksheet, ByRef sNumberFormat As String, ByRef sCurrencyFormat As String, ByRef sPercentFormat As String)
           Dim grdCol As GridEXColumn
           Dim grdCell As GridEXCell
           Dim lngCol As Integer
           Dim intRow As Integer
           Dim intCol As Integer = 0
           Dim xlCell As ExcelCell
           Dim dblValue As Double
           Dim iCurMaxWidth As Integer
           Dim sValue As String
           Dim bIsPercentSign As Boolean

           ' A missing root table surfaces as an exception, which QuickExportToExcel records as
           ' its error message.
           If tbl Is Nothing Then
               Throw New Exception("The export to Excel can not be completed.  There is no data to export.")
           End If

           'add table header beginning
           For lngCol = 0 To tbl.Columns.Count - 1
               grdCol = tbl.Columns.GetColumnInPosition(lngCol)

               If Not IsNothing(grdCol) Then
                   If grdCol.Visible And grdCol.Position >= 0 Then
                       'Column Header
                       intRow = 0
                       ' ws.Cells takes zero-based row and column indexes, so the header is row 0
                       ' and grid row i lands on worksheet row i + 1.
                       xlCell = ws.Cells(intRow, intCol)
                       xlCell.Value = grdCol.Caption
                       ' The column width starts at caption length plus 2 characters and grows
                       ' with the longest cell text below it.
                       iCurMaxWidth = grdCol.Caption.Length + 2
                       xlCell.Style.Font.Weight = ExcelFont.BoldWeight

                       xlCell.SetBorders(MultipleBorders.Right, Drawing.Color.Black, LineStyle.Thin)
                       xlCell.Style.FillPattern.SetPattern(FillPatternStyle.Solid, System.Drawing.Color.LightGray, System.Drawing.Color.White)

                       'Column Cell
                       For intRow = 1 To tbl.GridEX.RowCount
                           Try
                               xlCell = ws.Cells(intRow, intCol)
                               ' Cells are taken by grdCol.Index, the column's collection index,
                               ' while the worksheet column follows display position through
                               ' intCol.
                               grdCell = tbl.GridEX.GetRow(intRow - 1).Cells(grdCol.Index)

                               ' NVBoolean maps Nothing or DBNull to False; otherwise the column's
                               ' WordWrap decides whether text wraps.
                               xlCell.Style.WrapText = NVBoolean(grdCell.Column.WordWrap, "")

                               ' Instead of directly setting cell.Value, detect numbers here,
                               ' which should be stored as numeric, not as strings.  This also
                               ' sets the proper cell NumberFormat for amounts and percentages.

                               sValue = grdCell.Text
                               Dim sConvValue As String = sValue
                               bIsPercentSign = False

                               ' Currency is tried first and needs the culture's currency symbol
                               ' in the text. With en-US, "$1,234.50" parses to 1234.5. The
                               ' currency format is applied only when the text shows exactly
                               ' CurrencyDecimalDigits decimals (2 here); otherwise the number
                               ' keeps the default format.
                               If sValue.Contains(expCulture.NumberFormat.CurrencySymbol) AndAlso Double.TryParse(sValue, NumberStyles.Currency, expCulture, dblValue) Then
                                   'this cell contains an amount value
                                   Dim currDecimalPlaces As Integer = GetCellDecimalPlaces(sValue, expCulture.NumberFormat.CurrencyDecimalSeparator)
                                   If currDecimalPlaces = expCulture.NumberFormat.CurrencyDecimalDigits Then
                                       xlCell.Style.NumberFormat = sCurrencyFormat
                                   End If
                                   xlCell.Value = dblValue
                               Else
                                   ' Otherwise a '%' anywhere marks a percentage. It is removed
                                   ' before parsing and the value is divided by 100, because a
                                   ' percent format multiplies back, so "12.5%" is stored as 0.125
                                   ' and shown as 12.50%.
                                   If sConvValue.Contains("%") Then
                                       sConvValue = sConvValue.Replace("%", "")
                                       bIsPercentSign = True
                                   End If
                                   If Double.TryParse(sConvValue, NumberStyles.Number, expCulture, dblValue) Then
                                       'this cell contains a percentage or numeric value
                                       If bIsPercentSign Then
                                           xlCell.Style.NumberFormat = sPercentFormat
                                           xlCell.Value = dblValue / 100
                                       Else
                                           ' Whole numbers are stored as Integer and others as
                                           ' Double. For "42", Int32.TryParse succeeds and 42
                                           ' equals 42.0, so 42 is stored. For "3.7" it fails, the
                                           ' MinValue sentinel differs from 3.7, and the Double is
                                           ' stored. Values outside Int32 range also stay Double.
                                           Dim intValue As Integer = Int32.MinValue
                                           If Not Int32.TryParse(sConvValue, NumberStyles.Number, expCulture, intValue) Then
                                               intValue = Int32.MinValue
                                           End If
                                           If intValue = dblValue Then
                                               xlCell.Value = intValue
                                           Else
                                               xlCell.Value = dblValue
                                           End If
                                       End If
                                   Else
                                       ' Text that parses neither way is stored as the original
                                       ' string, any percent sign included.
                                       xlCell.Value = sValue
                                   End If
                               End If

                               If grdCell.Text.Length > iCurMaxWidth Then
                                   iCurMaxWidth = grdCell.Text.Length
                               End If

                               'Adjust Row Height only on first Column (intCol = 0)
                               'Overrides Normal Auto-fit that doesn't respect Row Height when Format Style is applied
                               If intCol = 0 Then
                                   ' Row height is copied once per worksheet row, on the first
                                   ' exported column, and only when the table has an explicit
                                   ' RowHeight.
                                   If grdCell.Row.Table.RowHeight > -1 Then
                                       ws.Rows(intRow).Height = grdCell.Row.Table.RowHeight
                                   End If
                               End If

                           Catch xEx As Exception
                               ' Any failure in one cell ends this worksheet's build, and
                               ' QuickExportToExcel decides how to react.
                               Throw xEx
                           End Try

                       Next intRow

                       ' Horizontal and vertical alignment are set on the whole worksheet column
                       ' rather than on each cell.
                       ws.Columns(intCol).Style.HorizontalAlignment = GetExcelLiteHorizAlign(grdCol.TextAlignment)

                       ws.Columns(intCol).Style.VerticalAlignment = VerticalAlignmentStyle.Center

                       ' The widest character count is scaled by 250, so a longest text of 10
                       ' characters gives a width of 2500.
                       ws.Columns(intCol).Width = iCurMaxWidth * 250
                       intCol += 1
                   End If
               End If
           Next lngCol
       End Sub

       ''' <summary>
       ''' Counts the digits after the last occurrence of the decimal separator, scanning from the
       ''' end. Non-digits such as a trailing currency symbol are not counted, and the result is 0
       ''' when no separator appears. With '.': "$1,234.50" gives 2, "1.5 $" gives 1, and "$1,234"
       ''' gives 0. Each character is compared to the whole separator string, so a multi-character
       ''' separator never matches.
       ''' </summary>
       Private Function GetCellDecimalPlaces(ByRef sValue As String, ByRef sCurrencyDecimalSeparator As String) As Integer
           Dim intDecimalPlaces As Integer = 0
           Dim bFoundDecimalSeparator As Boolean = False
           Dim tmpInt As Integer = 0

           ' loop from last char to first char, and count chars until one is the decimal separator
           ' then return count as decimal places

           For n As Integer = sValue.Length - 1 To 0 Step -1
               Dim sChar As String = sValue.Substring(n, 1)

               If sChar = sCurrencyDecimalSeparator Then
                   bFoundDecimalSeparator = True
                   Exit For
               Else
                   ' test to make sure character is a (digit) number character
                   If Integer.TryParse(sChar, tmpInt) Then
                       ' increment decimal places
                       intDecimalPlaces += 1
                   End If
               End If
           Next

           If Not bFoundDecimalSeparator Then
               Return 0
           Else
               Return intDecimalPlaces
           End If
       End Function

       ''' <summary>
       ''' Translates an "N&lt;digits&gt;" format into a spreadsheet pattern: "N2" or "n2" becomes
       ''' "#0.00" and "N0" becomes "#0.". Any other format comes back unchanged. So does "N" or
       ''' "Nx", because the conversion throws before sFormat is reassigned.
       ''' </summary>
       Private Function ConvertGridNumbFormat(ByVal grdFmt As String) As String
           Dim sFormat As String = grdFmt

           Try

               'Only "N" formats are translated
               Dim iPlaces As Integer
               If (sFormat.ToUpper.StartsWith("N")) Then
                   iPlaces = CType(sFormat.Substring(1), Integer)
                   sFormat = "#0."
                   For i As Integer = 1 To iPlaces
                       sFormat = sFormat & "0"
                   Next
               End If
           Catch xEx As Exception

           End Try

           Return sFormat
       End Function

       ''' <summary>
       ''' Applies a format style to a worksheet cell. After defaults are filled in, the cell gets a
       ''' solid fill, a font color, the font flags, name and size, and hair-line bottom and right
       ''' borders in GridLineColor according to the grid's GridLines setting.
       ''' </summary>
       Private Function ExtractExcelStyle(ByRef Grid As GridEX, ByRef xc As ExcelCell, ByVal UseWhiteBackColor As Boolean, ByVal ParamArray Styles() As GridEXFormatStyle) As GridEXFormatStyle
           Dim fs As New GridEXFormatStyle

           For Each s As GridEXFormatStyle In Styles
               If Not IsNothing(s) Then
                   If s.BackColor.ToArgb <> 0 Then
                       fs.BackColor = s.BackColor

                   End If
                   If s.ForeColor.ToArgb <> 0 Then
                       fs.ForeColor = s.ForeColor
                   End If
                   If s.FontItalic <> Janus.Windows.GridEX.TriState.Empty Then
                       fs.FontItalic = Janus.Windows.GridEX.TriState.False
                   End If
                   If s.FontBold <> Janus.Windows.GridEX.TriState.Empty Then
                       fs.FontBold = Janus.Windows.GridEX.TriState.False
                   End If
                   If s.FontStrikeout <> Janus.Windows.GridEX.TriState.Empty Then
                       fs.FontStrikeout = Janus.Windows.GridEX.TriState.False
                   End If
                   If s.FontUnderline <> Janus.Windows.GridEX.TriState.Empty Then
                       fs.FontUnderline = Janus.Windows.GridEX.TriState.False
                   End If
                   If s.FontSize > 0 Then
                       fs.FontSize = s.FontSize
                   End If
                   If Not IsNothing(s.Font) Then
                       fs.Font = s.Font
                   End If
                   ' Exit For stops after the first non-Nothing style, so later entries in Styles
                   ' are never read.
                   Exit For
               End If
           Next s

           ' A background equal to Color.Black is replaced. With UseWhiteBackColor it becomes
           ' white, and ForeColor is also reset to the default control text color; otherwise it
           ' becomes the default control background.
           If fs.BackColor = Color.Black Then
               If UseWhiteBackColor Then
                   fs.BackColor = Color.White
                   'black shouldn't be the default for export
                   fs.ForeColor = Control.DefaultForeColor
               Else
                   fs.BackColor = Control.DefaultBackColor
               End If
           End If
           If fs.ForeColor.ToArgb = 0 Then
               'black shouldn't be the default for export
               fs.ForeColor = Control.DefaultForeColor
           End If
           If fs.FontItalic = Janus.Windows.GridEX.TriState.Empty Then
               fs.FontItalic = Janus.Windows.GridEX.TriState.False
           End If
           If fs.FontBold = Janus.Windows.GridEX.TriState.Empty Then
               fs.FontBold = Janus.Windows.GridEX.TriState.False
           End If
           If fs.FontStrikeout = Janus.Windows.GridEX.TriState.Empty Then
               fs.FontStrikeout = Janus.Windows.GridEX.TriState.False
           End If
           If fs.FontUnderline = Janus.Windows.GridEX.TriState.Empty Then
               fs.FontUnderline = Janus.Windows.GridEX.TriState.False
           End If
           If fs.FontSize <= 0 Then
               fs.FontSize = Control.DefaultFont.Size
           End If
           If fs.FontName = "" Then
               fs.FontName = Control.DefaultFont.Name
           End If

           ' Colors are rebuilt from R, G and B only, so alpha is dropped. The fill is a solid
           ' pattern in the background color.
           xc.Style.FillPattern.SetPattern(FillPatternStyle.Solid, System.Drawing.Color.FromArgb(fs.BackColor.R, fs.BackColor.G, fs.BackColor.B), System.Drawing.Color.White)
           xc.Style.Font.Color = System.Drawing.Color.FromArgb(fs.ForeColor.R, fs.ForeColor.G, fs.ForeColor.B)
           If fs.FontBold = Janus.Windows.GridEX.TriState.True Then
               xc.Style.Font.Weight = ExcelFont.BoldWeight
           End If
           If fs.FontItalic = Janus.Windows.GridEX.TriState.True Then
               xc.Style.Font.Italic = True
           End If
           If fs.FontStrikeout = Janus.Windows.GridEX.TriState.True Then
               xc.Style.Font.Strikeout = True
           End If
           If fs.FontUnderline = Janus.Windows.GridEX.TriState.True Then
               xc.Style.Font.UnderlineStyle = UnderlineStyle.Single
           End If
           xc.Style.Font.Name = fs.FontName
           ' Font size is converted to twentieths of a point. CInt rounds first, so 8.25 becomes 8
           ' and then 160.
           xc.Style.Font.Size = (CInt(fs.FontSize) * 20)

           ' Default counts as both directions, so it draws the same borders as Both.
           If Grid.GridLines = GridLines.Both Or Grid.GridLines = GridLines.Default Or Grid.GridLines = GridLines.Horizontal Then
               xc.SetBorders(MultipleBorders.Bottom, Drawing.Color.FromArgb(Grid.GridLineColor.R, Grid.GridLineColor.G, Grid.GridLineColor.B), LineStyle.Hair)
           End If

           If Grid.GridLines = GridLines.Both Or Grid.GridLines = GridLines.Default Or Grid.GridLines = GridLines.Vertical Then
               xc.SetBorders(MultipleBorders.Right, Drawing.Color.FromArgb(Grid.GridLineColor.R, Grid.GridLineColor.G, Grid.GridLineColor.B), LineStyle.Hair)
           End If

           Return fs
       End Function

       ''' <summary>
       ''' Scans all of the table's format conditions and returns the FormatStyle of the last one
       ''' that matches, or Nothing. Later matches replace earlier ones rather than merging. The
       ''' relational cases compare the Object Value against Value1 and Value2 with late-bound
       ''' operators, so both must be comparable types. The string cases cast Value to String.
       ''' </summary>
       Private Function GetConditionFormatStyle(ByRef cell As GridEXCell, Optional ByVal isPreviewRow As Boolean = False) As GridEXFormatStyle
           Dim fc As GridEXFormatCondition
           Dim conditionCell As GridEXCell

           GetConditionFormatStyle = Nothing
           For Each fc In cell.Row.Table.FormatConditions
               ' A condition with a TargetColumn formats only the cells of that column. For a
               ' preview row, the first such condition ends the scan. Each condition is tested
               ' against the cell in its own Column in the same row.
               If Not IsNothing(fc.TargetColumn) And isPreviewRow Then
                   Exit For
               ElseIf Not IsNothing(fc.TargetColumn) AndAlso cell.Column IsNot fc.TargetColumn Then
                   Continue For
               Else

                   ' The condition is evaluated on the cell of fc.Column, which can differ from
                   ' the cell being styled. A condition without a TargetColumn can therefore color
                   ' every cell of the row based on one column's value.
                   conditionCell = cell.Row.Cells(fc.Column.Key)
                   With fc
                       ' A null or DBNull value can only match WasNull, IsNull and IsBlank. All other
                       ' operators are skipped for it.
                       If IsNothing(conditionCell.Value) Or IsDBNull(conditionCell.Value) Then
                           Select Case .ConditionOperator
                               Case ConditionOperator.WasNull, ConditionOperator.IsNull, ConditionOperator.IsBlank
                                   GetConditionFormatStyle = fc.FormatStyle
                               Case Else
                           End Select
                       Else
                           Select Case .ConditionOperator
                               Case ConditionOperator.Equal
                                   ' Equal and NotEqual use Object.Equals, which is
                                   ' type-sensitive: an Integer 5 does not equal a Decimal 5 or
                                   ' the string "5".
                                   If conditionCell.Value.Equals(fc.Value1) Then
                                       GetConditionFormatStyle = fc.FormatStyle
                                   End If
                               Case ConditionOperator.NotEqual
                                   If Not conditionCell.Value.Equals(fc.Value1) Then
                                       GetConditionFormatStyle = fc.FormatStyle
                                   End If
                               Case ConditionOperator.GreaterThan
                                   If conditionCell.Value > fc.Value1 Then
                                       GetConditionFormatStyle = fc.FormatStyle
                                   End If
                               Case ConditionOperator.LessThan
                                   If conditionCell.Value < fc.Value1 Then
                                       GetConditionFormatStyle = fc.FormatStyle
                                   End If
                               Case ConditionOperator.GreaterThanOrEqualTo
                                   If conditionCell.Value >= fc.Value1 Then
                                       GetConditionFormatStyle = fc.FormatStyle
                                   End If
                               Case ConditionOperator.LessThanOrEqualTo
                                   If conditionCell.Value <= fc.Value1 Then
                                       GetConditionFormatStyle = fc.FormatStyle
                                   End If
                               Case ConditionOperator.Between
                                   ' Between includes both ends: with Value1 10 and Value2 20,
                                   ' both 10 and 20 match and 21 does not.
                                   If conditionCell.Value >= fc.Value1 And conditionCell.Value <= fc.Value2 Then
                                       GetConditionFormatStyle = fc.FormatStyle
                                   End If
                               Case ConditionOperator.NotBetween
                                   If Not (conditionCell.Value >= fc.Value1 And conditionCell.Value <= fc.Value2) Then
                                       GetConditionFormatStyle = fc.FormatStyle
                                   End If
                               Case ConditionOperator.Contains
                                   If CType(conditionCell.Value, String).IndexOf(fc.Value1) > -1 Then
                                       GetConditionFormatStyle = fc.FormatStyle
                                   End If
                               Case ConditionOperator.NotContains
                                   If CType(conditionCell.Value, String).IndexOf(fc.Value1) = -1 Then
                                       GetConditionFormatStyle = fc.FormatStyle
                                   End If
                               Case ConditionOperator.BeginsWith
                                   If CType(conditionCell.Value, String).StartsWith(fc.Value1) Then
                                       GetConditionFormatStyle = fc.FormatStyle
                                   End If
                               Case ConditionOperator.EndsWith
                                   If CType(conditionCell.Value, String).EndsWith(fc.Value1) Then
                                       GetConditionFormatStyle = fc.FormatStyle
                                   End If
                               Case ConditionOperator.IsBlank
                                   ' For a non-null value, IsBlank matches only an empty string;
                                   ' null values were handled in the branch above.
                                   If CType(conditionCell.Value, String).Length = 0 Then
                                       GetConditionFormatStyle = fc.FormatStyle
                                   End If
                               Case ConditionOperator.IsNotBlank
                                   If CType(conditionCell.Value, String).Length > 0 Then
                                       GetConditionFormatStyle = fc.FormatStyle
                                   End If
                               Case Else
                           End Select

                       End If
                   End With
               End If
           Next fc
       End Function

       ''' <summary>
       ''' Unlike SetAlignment, RightToLeft is not considered: Far is always Right and Near always
       ''' Left. Empty and any other value map to General, which lets the spreadsheet align each
       ''' value by its type.
       ''' </summary>
       Private Function GetExcelLiteHorizAlign(ByRef ta As Janus.Windows.GridEX.TextAlignment) As HorizontalAlignmentStyle
           Select Case ta
               Case Janus.Windows.GridEX.TextAlignment.Center
                   Return HorizontalAlignmentStyle.Center
               Case Janus.Windows.GridEX.TextAlignment.Far
                   Return HorizontalAlignmentStyle.Right
               Case Janus.Windows.GridEX.TextAlignment.Near
                   Return HorizontalAlignmentStyle.Left
               Case Else
                   Return HorizontalAlignmentStyle.General
           End Select
       End Function

       ''' <summary>
       ''' Reads the default value of HKEY_CLASSES_ROOT\&lt;ClassName&gt;\shell\open\command, the
       ''' command the shell uses to open that file class. The key is opened read-only and closed
       ''' after reading. The %1 placeholder is removed so the caller can append its own argument.
       ''' </summary>
       Private Function GetLauncherPath(ByVal ClassName As String) As String
           Dim RK As RegistryKey

           'Attempt to open the registry key here
           RK = Registry.ClassesRoot.OpenSubKey(ClassName + "\shell\open\command", False)

           'Get the default value
           GetLauncherPath = CStr(RK.GetValue(""))

           'Trim out the %1 parameter placeholder
           GetLauncherPath = GetLauncherPath.Replace("%1", "")

           RK.Close()
       End Function

       ''' <summary>
       ''' Returns ValueIfNull for Nothing or DBNull, otherwise CStr of the value without encoding.
       ''' It is used where the result is converted to a number, not written into HTML.
       ''' </summary>
       Private Function NVL(ByVal Expression As Object, Optional ByVal ValueIfNull As String = "") As String
           If IsDBNull(Expression) Or IsNothing(Expression) Then
               NVL = ValueIfNull
           Else
               NVL = CStr(Expression)
           End If
       End Function

       ''' <summary>
       ''' Only real values are encoded; the placeholder is returned as given, so "&amp;nbsp;" stays
       ''' markup. A value of "&lt;b&gt;" becomes "&amp;lt;b&amp;gt;".
       ''' </summary>
       Private Function NVLHtml(ByVal Expression As Object, Optional ByVal ValueIfNull As String = "") As String
           If IsDBNull(Expression) Or IsNothing(Expression) Then
               Return ValueIfNull
           End If
           Return HttpUtility.HtmlEncode(CStr(Expression))
       End Function

       ''' <summary>
       ''' Nothing or DBNull gives False. Anything else goes through CBool, which throws for text
       ''' such as "yes".
       ''' </summary>
       Private Function NVBoolean(ByVal Expression As Object, Optional ByVal ValueIfNull As String = "") As Boolean
           If IsDBNull(Expression) Or IsNothing(Expression) Then
               NVBoolean = False
           Else
               NVBoolean = CBool(Expression)
           End If
       End Function

	''' <summary>
	''' Must be set before QuickExportToExcel; the HTML export does not read it.
	''' </summary>
	Public Property ExportCulture As CultureInfo
		Get
			Return expCulture
		End Get
		Set(ByVal value As CultureInfo)
			expCulture = value
		End Set
	End Property

	''' <summary>
	''' Set it while an export is running, from a handler reached through DoEvents, to stop
	''' QuickExportToExcel before it saves. The HTML export ignores it.
	''' </summary>
	Public Property CancelExport As Boolean
		Get
			Return bCancelExport
		End Get
		Set(ByVal value As Boolean)
			bCancelExport = value
		End Set
	End Property

       ''' <summary>
       ''' The dictionary reference is stored as given and handed back unchanged.
       ''' </summary>
       Public Property Currencies As IDictionary(Of String, String)
           Get
               Return curr
           End Get
           Set(ByVal value As IDictionary(Of String, String))
               curr = value
           End Set
       End Property

       ''' <summary>
       ''' Used to export GridEX(s) to Excel (xls or xlsx), one worksheet per grid
       ''' </summary>
       ''' <param name="grids">Array of ExportableGrid objects</param>
       ''' <param name="OutputFile">if not provided, standard File Save dialog will be presented to user</param>
       Public Sub QuickExportToExcel(ByRef grids() As GridExporter.ExportableGrid, Optional ByVal OutputFile As String = "")
           ' The workbook is built in memory and saved once at the end. Apart from deleting an
           ' existing file, nothing touches OutputFile until every grid has been processed.
           Dim excelFile As New ExcelFile
           Dim xlWorksheets As ExcelWorksheetCollection = excelFile.Worksheets
           Dim xlWorksheet As ExcelWorksheet

           Dim sExportType As String = "xls"
           Dim sNumberFormat As String = ""
           Dim sCurrencyFormat As String = ""
           Dim sPercentFormat As String = ""

           Dim sErrMessage As String
           Dim bSuccess As Boolean

           ' Format strings are derived from ExportCulture once and shared by every worksheet.
           GetExcelFormatStrings(sNumberFormat, sCurrencyFormat, sPercentFormat)

           If OutputFile = "" Then
               Dim dlgXL As New SaveFileDialog

               With dlgXL
                   .Filter = "Excel Files (*.xls)|*.xls|Open XML Format (*.xlsx)|*.xlsx"
                   .DefaultExt = "xls"
                   .AddExtension = True
                   ' The user confirms overwriting here, and the existing file is deleted below,
                   ' so the new workbook replaces it.
                   .OverwritePrompt = True

                   Call .ShowDialog()

               End With

               ' Cancelling the dialog leaves FileName empty, which ends the export without
               ' touching any file.
               If dlgXL.FileName = "" Then
                   Exit Sub
               Else
                   OutputFile = dlgXL.FileName
               End If
           End If

           ' An existing file is removed before building, so a locked file stops the export early
           ' with a message rather than at save time.
           If File.Exists(OutputFile) Then
               Try
                   File.Delete(OutputFile)
               Catch xEx As Exception
                   MessageBox.Show("Unable to delete " + OutputFile, "Portfolio Maestro")
                   Exit Sub
               End Try
           End If

           ' A cancel requested before this point stops the export before any worksheet is built.
           If bCancelExport Then Exit Sub

           sErrMessage = ""
           bSuccess = False

           ' Grids are exported in array order, one worksheet each, named by WorksheetName.
           ' Nothing entries are skipped.
           For iGrid As Integer = 0 To grids.Length - 1
               If Not grids(iGrid) Is Nothing Then
                   With grids(iGrid)
                       ' DoEvents keeps the UI responsive and lets a cancel request arrive between
                       ' grids. The check comes after the Add, so cancelling leaves an unsaved
                       ' sheet in memory but writes no file.
                       Application.DoEvents()
                       xlWorksheet = xlWorksheets.Add(.WorksheetName)

                       Application.DoEvents()
                       If bCancelExport Then Exit Sub

                       Try
                           QuickBuildByColumns(.ExportGrid.RootTable, xlWorksheet, sNumberFormat, sCurrencyFormat, sPercentFormat)
                           ' Once any grid has succeeded, errors recorded for other grids are not
                           ' raised at the end.
                           bSuccess = True
                       Catch xEx As Exception
                           ' Out-of-memory is handled per grid. The user can continue without this
                           ' worksheet, which is deleted from the workbook, or cancel the export.
                           ' Any other error just records its message, and the loop moves on to
                           ' the next grid.
                           If xEx.GetType() Is GetType(OutOfMemoryException) Then
                               If DialogMgr.Instance().ContinueCancelBox("Export Failed", _
                                                                   .WorksheetName + " worksheet cannot be exported: The size is too large." + vbCrLf + "Do you want to continue?") = Windows.Forms.DialogResult.OK Then
                                   excelFile.Worksheets(.WorksheetName).Delete()
                               Else
                                   bCancelExport = True
                               End If
                           Else
                               sErrMessage = xEx.Message
                           End If
                       End Try
                   End With
               End If
           Next iGrid

           ' An error is raised only when no grid succeeded, and only the last recorded message is
           ' kept.
           If (Not bSuccess) AndAlso sErrMessage <> "" Then
               Throw New Exception(sErrMessage)
           End If
           Application.DoEvents()

           If bCancelExport Then Exit Sub

           ' When every grid's worksheet was dropped, there is nothing to save.
           If xlWorksheets.Count = 0 Then Throw New Exception("No worksheet was exported.")
           ' The first sheet is made active so the workbook opens on it.
           xlWorksheets.ActiveWorksheet = xlWorksheets(0)
           Application.DoEvents()

           ' Cancellation is rechecked after each DoEvents; exiting here skips saving, so no file
           ' is produced.
           If bCancelExport Then Exit Sub
           ' The format follows the chosen name: any path containing ".xlsx" in any letter case is
           ' saved as xlsx, and everything else as xls.
           If OutputFile.ToLower.Contains(".xlsx") Then sExportType = "xlsx"
           Select Case sExportType
               Case "xls" : excelFile.SaveXls(OutputFile)
               Case "xlsx"
                   'The .xlsx file is written to a temporary directory and then zipped,
                   'so that it can be opened with Excel 2003 as well

                   Dim sTempFile As String = Path.GetTempFileName
                   ' GetTempFileName creates an empty .tmp file, and the same name without ".tmp"
                   ' serves as a scratch directory. Both are removed in the Finally below, where
                   ' cleanup errors are swallowed so they cannot replace the save result.
                   Dim sTempFilename As String = sTempFile.Replace(".tmp", "")
                   If Not Directory.Exists(sTempFilename) Then Call Directory.CreateDirectory(sTempFilename)

                   Try
                       excelFile.SaveXlsxToDirectory(sTempFilename)

                       ' The saved directory contents are zipped into OutputFile, which produces
                       ' the xlsx package.
                       ZipDirectory(sTempFilename, OutputFile)
                   Catch ex As Exception
                       Throw ex
                   Finally
                       Try
                           Call Directory.Delete(sTempFilename, True)
                           Call File.Delete(sTempFile)
                       Catch ex As Exception
                       End Try
                   End Try

           End Select

           If Not bCancelExport Then
               ' The finished file is opened with its associated program; any failure there is
               ' ignored.
               TryToDisplayGeneratedFile(OutputFile)
           End If

       End Sub

       ''' <summary>
       ''' Builds three two-section formats (positive;negative) from ExportCulture's number,
       ''' currency and percent settings, using only the first group size. For en-US the results are
       ''' "#,##0.00;-#,##0.00", "$#,##0.00;-$#,##0.00" and "#,##0.00%;-#,##0.00%". The culture's
       ''' own separator characters are written into the patterns.
       ''' </summary>
       Private Sub GetExcelFormatStrings(ByRef sNumberFormat As String, ByRef sCurrencyFormat As String, ByRef sPercentFormat As String)
           ' NUMBER FORMAT
           sNumberFormat = "" ' clear string
           ' first create string for X.00 (or X.00;X.00 for negative numbers)
           sNumberFormat = "#" + expCulture.NumberFormat.NumberGroupSeparator
           ' A group size of 3 adds two '#' after the separator, giving #,##0; a size of 1 adds
           ' none.
           For n As Integer = 1 To (expCulture.NumberFormat.NumberGroupSizes(0) - 1)
               sNumberFormat += "#"
           Next
           sNumberFormat += "0"
           ' With 0 decimal digits the decimal separator is left out entirely, giving #,##0.
           If expCulture.NumberFormat.NumberDecimalDigits > 0 Then
               sNumberFormat += expCulture.NumberFormat.NumberDecimalSeparator
               For n As Integer = 1 To expCulture.NumberFormat.NumberDecimalDigits
                   sNumberFormat += "0"
               Next
           End If
           ' add ; and separate strings for 0 or positive numbers and for negative numbers
           sNumberFormat += ";" + expCulture.NumberFormat.NegativeSign + "#" + expCulture.NumberFormat.NumberGroupSeparator
           For n As Integer = 1 To (expCulture.NumberFormat.NumberGroupSizes(0) - 1)
               sNumberFormat += "#"
           Next
           sNumberFormat += "0"
           If expCulture.NumberFormat.NumberDecimalDigits > 0 Then
               sNumberFormat += expCulture.NumberFormat.NumberDecimalSeparator
               For n As Integer = 1 To expCulture.NumberFormat.NumberDecimalDigits
                   sNumberFormat += "0"
               Next
           End If


           ' CURRENCY FORMAT
           sCurrencyFormat = "" ' clear string
           ' first create string for X.00 (or X.00;X.00 for negative numbers)
           sCurrencyFormat = expCulture.NumberFormat.CurrencySymbol + "#" + expCulture.NumberFormat.CurrencyGroupSeparator
           For n As Integer = 1 To (expCulture.NumberFormat.CurrencyGroupSizes(0) - 1)
               sCurrencyFormat += "#"
           Next
           sCurrencyFormat += "0"
           If expCulture.NumberFormat.CurrencyDecimalDigits > 0 Then
               sCurrencyFormat += expCulture.NumberFormat.CurrencyDecimalSeparator
               For n As Integer = 1 To expCulture.NumberFormat.CurrencyDecimalDigits
                   sCurrencyFormat += "0"
               Next
           End If
           ' add ; and separate strings for 0 or positive numbers and for negative numbers
           sCurrencyFormat += ";" + expCulture.NumberFormat.NegativeSign + expCulture.NumberFormat.CurrencySymbol + "#" + expCulture.NumberFormat.CurrencyGroupSeparator
           For n As Integer = 1 To (expCulture.NumberFormat.CurrencyGroupSizes(0) - 1)
               sCurrencyFormat += "#"
           Next
           sCurrencyFormat += "0"
           If expCulture.NumberFormat.CurrencyDecimalDigits > 0 Then
               sCurrencyFormat += expCulture.NumberFormat.CurrencyDecimalSeparator
               For n As Integer = 1 To expCulture.NumberFormat.CurrencyDecimalDigits
                   sCurrencyFormat += "0"
               Next
           End If


           ' PERCENT FORMAT
           sPercentFormat = "" ' clear string
           ' first create string for X.00 (or X.00;X.00 for negative numbers)
           sPercentFormat = "#" + expCulture.NumberFormat.PercentGroupSeparator
           For n As Integer = 1 To (expCulture.NumberFormat.PercentGroupSizes(0) - 1)
               sPercentFormat += "#"
           Next
           sPercentFormat += "0"
           If expCulture.NumberFormat.PercentDecimalDigits > 0 Then
               sPercentFormat += expCulture.NumberFormat.PercentDecimalSeparator
               For n As Integer = 1 To expCulture.NumberFormat.PercentDecimalDigits
                   sPercentFormat += "0"
               Next
           End If
           ' The percent symbol closes each section, which makes the spreadsheet show the stored
           ' fraction multiplied by 100.
           sPercentFormat += expCulture.NumberFormat.PercentSymbol
           sPercentFormat += ";" + expCulture.NumberFormat.NegativeSign + "#" + expCulture.NumberFormat.PercentGroupSeparator
           For n As Integer = 1 To (expCulture.NumberFormat.PercentGroupSizes(0) - 1)
               sPercentFormat += "#"
           Next
           sPercentFormat += "0"
           If expCulture.NumberFormat.PercentDecimalDigits > 0 Then
               sPercentFormat += expCulture.NumberFormat.PercentDecimalSeparator
               For n As Integer = 1 To expCulture.NumberFormat.PercentDecimalDigits
                   sPercentFormat += "0"
               Next
           End If
           sPercentFormat += expCulture.NumberFormat.PercentSymbol
       End Sub

       ''' <summary>
       ''' Creates sZipFile from every file under sInputPath, recursing into subdirectories, using
       ''' the Chilkat Zip component, which must be unlocked first. Each step reports failure by
       ''' returning False, which is turned here into an exception naming the path. Using disposes
       ''' the component on every exit.
       ''' </summary>
       Private Sub ZipDirectory(ByVal sInputPath As String, ByVal sZipFile As String)
           Using zip As New Chilkat.Zip
               If Not zip.UnlockComponent(tsiCustomization.Instance().ZipLicenseKey) Then
                   Throw New Exception("Unable to Process Feedback - zip component could not be initiated")
               End If

               If Not zip.NewZip(sZipFile) Then
                   Throw New Exception("Unable to Process Feedback - Unable to create zipped feedback file: " _
                                       & vbCrLf & sZipFile)
               End If

               If Not zip.AppendFiles(sInputPath, True) Then
                   Throw New Exception("Unable to Process Feedback - Unable to zip feedback files from " _
                                       & vbCrLf & sInputPath)
               End If

               If Not zip.WriteZipAndClose() Then
                   Throw New Exception("Unable to Process Feedback - Unable to write feedback files to zip archive: " _
                                       & vbCrLf & sZipFile)
               End If

           End Using

       End Sub

       ''' <summary>
       ''' Process.Start with a file name opens it in the program associated with its extension. Any
       ''' failure, such as a missing association, is swallowed, and the export still counts as
       ''' done.
       ''' </summary>
       Public Sub TryToDisplayGeneratedFile(ByVal fileName As String)
           Try
               System.Diagnostics.Process.Start(fileName)
           Catch
               ' ignore, just don't show the file
           End Try
       End Sub

       ''' <summary>
       ''' Read-only pair of a grid and the worksheet name it is exported under, as consumed by
       ''' QuickExportToExcel. The grid reference is stored, not the grid's contents.
       ''' </summary>
       Public Class ExportableGrid

           Private mExportGrid As GridEX
           Private mWorksheetName As String

           Public Sub New(ByVal wksheetName As String, ByVal grd As GridEX)
               mExportGrid = grd
               mWorksheetName = wksheetName
           End Sub

           Public ReadOnly Property ExportGrid As GridEX
               Get
                   Return mExportGrid
               End Get
           End Property

           Public ReadOnly Property WorksheetName As String
               Get
                   Return mWorksheetName
               End Get
           End Property

       End Class

End Class
