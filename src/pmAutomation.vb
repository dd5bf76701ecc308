' Saves backtest runs as XLS workbooks through GemBox.Spreadsheet under one root folder, one
' subfolder per test, reads them back, lists them and compares their results. SaveAutomation
' writes a "Settings" sheet, four parameter sheets, an "Exclusions" sheet and a "Results" sheet at
' fixed cell positions. LoadAutomation finds those sheets by name and reads the same cells, so
' both methods must keep the same layout. GetAutomationList scans the baseline files and loads
' each one into a DataTable row. ResetAutomationBaseline turns a test's current-run file into its
' baseline, and CompareAutomationResults lists the metrics that differ between two loaded results.
Imports pmStruct.pmData
Imports GemBox.Spreadsheet
Imports System.IO
Public Class pmAutomation
    ''' <summary>
    ''' Root folder for every test. After the constructor it always ends with "\", and
    ''' GetAutomationList relies on that when it cuts this prefix off full directory paths.
    ''' </summary>
    Private mAutoPath As String = ""

    Public Sub New(ByVal sPath As String)
        ' The GemBox license has to be set before any ExcelFile is created, so it is set here
        ' ahead of every save or load.
        GemBox.Spreadsheet.SpreadsheetInfo.SetLicense("YOUR-LICENSE-KEY")
        mAutoPath = sPath
        ' Adds the trailing separator, so "D:\Tests" becomes "D:\Tests\". A path that already ends
        ' with "\" is left as it is.
        If Not mAutoPath.EndsWith("\") Then mAutoPath &= "\"
    End Sub
    ''' <summary>
    ''' Returns Nothing if the root folder is missing or holds no baseline files. Otherwise it
    ''' returns a DataSet named "Automation" with a single "TestList" table. That table can still
    ''' have zero rows if every file fails to load. Only "pmBaseLine" files are listed;
    ''' "pmCurrentRun" files are ignored.
    ''' </summary>
    Public Function GetAutomationList() As DataSet
        Dim sFiles() As String = Nothing

        Dim sName As String = ""
        Dim sDesc As String = ""
        Dim dCapital As Double = 0
        Dim iPortfolioID As Integer = 0
        Dim sPortfolioName As String = ""
        Dim dStart As Date = Nothing
        Dim iDateRangeType As Integer = 0
        Dim iNumPeriods As Integer = 0
        Dim dEnd As Date = Nothing
        Dim mmParms() As PortfolioParameterRecord = Nothing
        Dim rankingParms() As PortfolioParameterRecord = Nothing
        Dim stratParms() As PortfolioParameterRecord = Nothing
        Dim portParms() As PortfolioParameterRecord = Nothing
        Dim SymbolExclusions() As SystemGroupPriceRequest = Nothing
        ' These locals are shared by every loop pass and overwritten by each LoadAutomation call.
        ' The parameter arrays and results are loaded but never put into the table.
        Dim iv As New List(Of TradeResultRecord)
        Dim pr As New PeriodResult
        Dim retData As New DataSet("Automation")

        If Not System.IO.Directory.Exists(mAutoPath) Then Return Nothing

        ' Searches subfolders as well as the root, because SaveAutomation puts each test in its
        ' own subfolder.
        sFiles = System.IO.Directory.GetFiles(mAutoPath, "pmBaseLine*.xls", System.IO.SearchOption.AllDirectories)

        If sFiles.Length = 0 Then Return Nothing

        Dim dtAutomation As DataTable = retData.Tables.Add("TestList")
        dtAutomation.Columns.Add("AutomationID", GetType(Integer))
        dtAutomation.Columns.Add("AutomationName", GetType(String))
        dtAutomation.Columns.Add("AutomationPath", GetType(String))
        dtAutomation.Columns.Add("PortfolioID", GetType(Integer))
        dtAutomation.Columns.Add("TestName", GetType(String))
        dtAutomation.Columns.Add("Portfolio", GetType(String))
        dtAutomation.Columns.Add("StartDate", GetType(Date))
        dtAutomation.Columns.Add("DateRangeType", GetType(Integer))
        dtAutomation.Columns.Add("NumPeriods", GetType(Integer))
        dtAutomation.Columns.Add("EndDate", GetType(Date))
        dtAutomation.Columns.Add("InitCapital", GetType(Double))
        dtAutomation.Columns.Add("AutoDesc", GetType(String))
        dtAutomation.Columns.Add("Excluded", GetType(Boolean))

        ' Any exception in a pass (a bad ID, a missing sheet, a cell that will not convert) is
        ' swallowed, and that file gets no row.
        For Each sFile In sFiles
            Try
                Dim fInfo As New IO.FileInfo(sFile)
                Dim sFname As String = fInfo.Name
                ' Removes the 10-character "pmBaseLine" prefix and the 4-character ".xls" suffix.
                ' For "pmBaseLine42.xls" (16 characters) this is Substring(10, 2), giving "42". A
                ' name whose middle is not numeric makes CInt throw, and the file is skipped.
                Dim iID As Integer = CInt(sFname.Substring(10, sFname.Length - 14))
                ' This is the folder path relative to the root, with no leading "\" because
                ' mAutoPath ends with one. For "D:\Tests\Run-0042" it gives "Run-0042".
                Dim sPath As String = fInfo.DirectoryName.Substring(mAutoPath.Length)
                ' The file comes from GetFiles, so it exists and LoadAutomation fills every
                ' settings output. If a settings cell fails to convert, the exception reaches the
                ' Catch below before any row is added.
                LoadAutomation(iID, sFile, sName, sDesc, dCapital, iPortfolioID, sPortfolioName, _
                                 dStart, iDateRangeType, iNumPeriods, dEnd, _
                                   rankingParms, mmParms, stratParms, portParms, SymbolExclusions, iv, pr)
                Dim rNew As DataRow = dtAutomation.NewRow
                rNew("AutomationID") = iID
                rNew("AutomationName") = sPath
                rNew("AutomationPath") = fInfo.DirectoryName
                rNew("PortfolioID") = iPortfolioID
                rNew("TestName") = sName
                rNew("Portfolio") = sPortfolioName
                rNew("StartDate") = dStart
                rNew("DateRangeType") = iDateRangeType
                rNew("NumPeriods") = iNumPeriods
                rNew("EndDate") = dEnd
                rNew("InitCapital") = dCapital
                rNew("AutoDesc") = sDesc
                ' Every row starts out not excluded; this method never sets the flag to True.
                rNew("Excluded") = False
                dtAutomation.Rows.Add(rNew)
            Catch ex As Exception
            End Try
        Next
        Return retData
    End Function
    ''' <summary>
    ''' Needs iv to hold at least one element, because the Results sheet reads only iv(0). The
    ''' parameter and exclusion arrays may be Nothing, which leaves their sheets empty. An existing
    ''' file of the same kind is replaced.
    ''' </summary>
    Public Sub SaveAutomation(ByRef iAutomationID As Integer, ByRef bIsBaseLine As Boolean, ByRef sName As String, ByRef sDesc As String, ByRef dInitialCapital As Double, ByRef iPortfolioID As Integer, ByRef sPortfolioName As String, ByRef dStart As Date, ByRef iDateRangeType As Integer, ByRef iNumPeriods As Integer, ByRef dEnd As Date, ByRef rankingParms() As PortfolioParameterRecord, ByRef mmParms() As PortfolioParameterRecord, ByRef stratParms() As PortfolioParameterRecord, ByRef portParms() As PortfolioParameterRecord, ByRef excludedSymbols() As SystemGroupPriceRequest, ByRef iv As List(Of TradeResultRecord), ByRef pr As PeriodResult)
        ' The folder name pads the ID to at least four digits: 42 becomes "Run-0042" and 12345
        ' stays "Run-12345". The file name below uses the unpadded ID.
        Dim sPath As String = System.IO.Path.Combine(mAutoPath, sName & "-" & iAutomationID.ToString("000#"))
        If Not System.IO.Directory.Exists(sPath) Then System.IO.Directory.CreateDirectory(sPath)
        Dim sFile As String = "pmBaseLine"
        ' A baseline and a current run share one folder and differ only by prefix, for example
        ' "pmBaseLine42.xls" and "pmCurrentRun42.xls". ResetAutomationBaseline depends on that
        ' pairing.
        If Not bIsBaseLine Then sFile = "pmCurrentRun"
        sFile = System.IO.Path.Combine(sPath, sFile & iAutomationID.ToString() & ".xls")
        ' The file is deleted first so the SaveXls at the end writes a fresh workbook.
        If System.IO.File.Exists(sFile) Then System.IO.File.Delete(sFile)
        Dim backTestFile As New GemBox.Spreadsheet.ExcelFile
        Dim backtestFileTabs As GemBox.Spreadsheet.ExcelWorksheetCollection = backTestFile.Worksheets
        ' Settings are label/value pairs: column 0 holds the label and column 1 the value, one row
        ' per setting. LoadAutomation reads only column 1 of rows 0 to 8, so adding or reordering
        ' rows here means changing those reads too.
        Dim backTestSheet As ExcelWorksheet = backtestFileTabs.Add("Settings")
        backTestSheet.Cells(0, 0).Value = "Backtest"
        backTestSheet.Cells(0, 1).Value = sName
        backTestSheet.Cells(1, 0).Value = "Description"
        ' The ID is appended to the description as it is stored. LoadAutomation returns this cell
        ' unchanged, so the description it returns already carries the "-0042" style suffix.
        backTestSheet.Cells(1, 1).Value = sDesc & "-" & iAutomationID.ToString("000#")
        backTestSheet.Cells(2, 0).Value = "PortfolioID"
        backTestSheet.Cells(2, 1).Value = iPortfolioID
        backTestSheet.Cells(3, 0).Value = "Portfolio"
        backTestSheet.Cells(3, 1).Value = sPortfolioName
        backTestSheet.Cells(4, 0).Value = "InitialCapital"
        backTestSheet.Cells(4, 1).Value = dInitialCapital
        backTestSheet.Cells(5, 0).Value = "Starting Date"
        backTestSheet.Cells(5, 1).Value = dStart
        backTestSheet.Cells(6, 0).Value = "Date Range Type"
        backTestSheet.Cells(6, 1).Value = iDateRangeType
        backTestSheet.Cells(7, 0).Value = "Num Periods"
        backTestSheet.Cells(7, 1).Value = iNumPeriods
        backTestSheet.Cells(8, 0).Value = "Ending Date"
        backTestSheet.Cells(8, 1).Value = dEnd
        backTestSheet.Cells(9, 0).Value = "Created"
        ' The creation time in row 9 is written but never read back by LoadAutomation.
        backTestSheet.Cells(9, 1).Value = Now

        ' The parameter sheets have no header row. Record i goes to row i in six columns: group
        ' name, group ID, strategy name, strategy instance ID, parameter name, parameter value.
        ' LoadAutomation reads them from row 0 in the same column order.
        backTestSheet = backtestFileTabs.Add("MMParameters")
        If Not mmParms Is Nothing Then
            For i As Integer = 0 To mmParms.Length - 1
                backTestSheet.Cells(i, 0).Value = mmParms(i).SystemGroupName
                backTestSheet.Cells(i, 1).Value = mmParms(i).SystemGroupId
                backTestSheet.Cells(i, 2).Value = mmParms(i).StrategyName
                backTestSheet.Cells(i, 3).Value = mmParms(i).StrategyInstanceId
                backTestSheet.Cells(i, 4).Value = mmParms(i).Parm.Name
                backTestSheet.Cells(i, 5).Value = mmParms(i).Parm.Value
            Next
        End If

        backTestSheet = backtestFileTabs.Add("RankingParameters")
        If Not rankingParms Is Nothing Then
            For i As Integer = 0 To rankingParms.Length - 1
                backTestSheet.Cells(i, 0).Value = rankingParms(i).SystemGroupName
                backTestSheet.Cells(i, 1).Value = rankingParms(i).SystemGroupId
                backTestSheet.Cells(i, 2).Value = rankingParms(i).StrategyName
                backTestSheet.Cells(i, 3).Value = rankingParms(i).StrategyInstanceId
                backTestSheet.Cells(i, 4).Value = rankingParms(i).Parm.Name
                backTestSheet.Cells(i, 5).Value = rankingParms(i).Parm.Value
            Next
        End If

        backTestSheet = backtestFileTabs.Add("Parameters")
        If Not stratParms Is Nothing Then
            For i As Integer = 0 To stratParms.Length - 1
                backTestSheet.Cells(i, 0).Value = stratParms(i).SystemGroupName
                backTestSheet.Cells(i, 1).Value = stratParms(i).SystemGroupId
                backTestSheet.Cells(i, 2).Value = stratParms(i).StrategyName
                backTestSheet.Cells(i, 3).Value = stratParms(i).StrategyInstanceId
                backTestSheet.Cells(i, 4).Value = stratParms(i).Parm.Name
                backTestSheet.Cells(i, 5).Value = stratParms(i).Parm.Value
            Next
        End If
        backTestSheet = backtestFileTabs.Add("PortfolioParameters")
        If Not portParms Is Nothing Then
            For i As Integer = 0 To portParms.Length - 1
                backTestSheet.Cells(i, 0).Value = portParms(i).SystemGroupName
                backTestSheet.Cells(i, 1).Value = portParms(i).SystemGroupId
                backTestSheet.Cells(i, 2).Value = portParms(i).StrategyName
                backTestSheet.Cells(i, 3).Value = portParms(i).StrategyInstanceId
                backTestSheet.Cells(i, 4).Value = portParms(i).Parm.Name
                backTestSheet.Cells(i, 5).Value = portParms(i).Parm.Value
            Next
        End If
        ' Exclusions use only two columns, the group ID and then the instrument ID, one row per
        ' excluded symbol.
        backTestSheet = backtestFileTabs.Add("Exclusions")
        If Not excludedSymbols Is Nothing Then
            For i As Integer = 0 To excludedSymbols.Length - 1
                backTestSheet.Cells(i, 0).Value = excludedSymbols(i).SystemGroupID
                backTestSheet.Cells(i, 1).Value = excludedSymbols(i).InstrumentID
            Next
        End If
        ' Rows 0 to 7 come from the first trade-result record, and rows 8 to 16 come from the
        ' period result. LoadAutomation and CompareAutomationResults expect exactly these rows.
        backTestSheet = backtestFileTabs.Add("Results")
        backTestSheet.Cells(0, 0).Value = "Number of Trades"
        backTestSheet.Cells(0, 1).Value = iv(0).NumTrades
        backTestSheet.Cells(1, 0).Value = "Net Profit"
        backTestSheet.Cells(1, 1).Value = iv(0).NetProfit
        backTestSheet.Cells(2, 0).Value = "Average Trade"
        backTestSheet.Cells(2, 1).Value = iv(0).AverageTrade
        backTestSheet.Cells(3, 0).Value = "Average Trade %"
        backTestSheet.Cells(3, 1).Value = iv(0).AverageTradePercent
        backTestSheet.Cells(4, 0).Value = "Percent Profitable"
        backTestSheet.Cells(4, 1).Value = iv(0).PercentProfitable
        backTestSheet.Cells(5, 0).Value = "Open Position"
        backTestSheet.Cells(5, 1).Value = iv(0).OpenPositionProfit
        backTestSheet.Cells(6, 0).Value = "Commissions"
        backTestSheet.Cells(6, 1).Value = iv(0).CommissionPaid
        backTestSheet.Cells(7, 0).Value = "Std Dev Trade"
        backTestSheet.Cells(7, 1).Value = iv(0).StdDevTrade
        backTestSheet.Cells(8, 0).Value = "Compound Monthly Return"
        backTestSheet.Cells(8, 1).Value = pr.CompoundMonthlyReturn
        backTestSheet.Cells(9, 0).Value = "Sharpe Ratio"
        backTestSheet.Cells(9, 1).Value = pr.SharpeRatio
        backTestSheet.Cells(10, 0).Value = "K Ratio"
        backTestSheet.Cells(10, 1).Value = pr.KRatio
        backTestSheet.Cells(11, 0).Value = "Avg Daily Return"
        backTestSheet.Cells(11, 1).Value = pr.AverageDailyReturn
        backTestSheet.Cells(12, 0).Value = "Number of Days"
        backTestSheet.Cells(12, 1).Value = pr.NumDays
        backTestSheet.Cells(13, 0).Value = "Return Retracement Ratio"
        backTestSheet.Cells(13, 1).Value = pr.RRR
        backTestSheet.Cells(14, 0).Value = "Max Drawdown"
        backTestSheet.Cells(14, 1).Value = pr.MaxEquityDrawdown
        backTestSheet.Cells(15, 0).Value = "Max Drawdown Date"
        backTestSheet.Cells(15, 1).Value = pr.MaxEquityDrawdownDate
        backTestSheet.Cells(16, 0).Value = "Max Pct Drawdown"
        backTestSheet.Cells(16, 1).Value = pr.MaxEquityPctDrawdown
        ' Written in the legacy XLS format, which matches the "*.xls" pattern that
        ' GetAutomationList searches for.
        backTestFile.SaveXls(sFile)
    End Sub
    ''' <summary>
    ''' Removes every file under the folder, including files in subfolders, and then tries to remove
    ''' the folder itself. Directory.Delete without the recursive flag succeeds only when no
    ''' subfolders remain. All delete errors are ignored.
    ''' </summary>
    Public Sub DeleteAutomationResults(ByRef sAutomationPath As String, ByRef iAutomationID As Integer)
        'delete all of the files currently present
        Dim sCurrentFiles() As String = Directory.GetFiles(sAutomationPath, "*.*", IO.SearchOption.AllDirectories)
        If sCurrentFiles.Length = 0 Then Exit Sub
        For Each sF In sCurrentFiles
            Try
                File.Delete(sF)
            Catch ex As Exception

            End Try
        Next
        Try
            Directory.Delete(sAutomationPath)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Promotes the current run to be the new baseline. When no current-run file exists, nothing
    ''' changes and the old baseline stays.
    ''' </summary>
    Public Sub ResetAutomationBaseline(ByRef sAutomationPath As String, ByRef iAutomationID As Integer)
        Dim sBaselineFile As String = System.IO.Path.Combine(sAutomationPath, "pmBaseLine" & iAutomationID.ToString() & ".xls")
        Dim sCurrentRunFile As String = System.IO.Path.Combine(sAutomationPath, "pmCurrentRun" & iAutomationID.ToString() & ".xls")
        Try
            If System.IO.File.Exists(sCurrentRunFile) Then
                ' File.Move fails when the target already exists, so the old baseline must be
                ' deleted first. Any error along the way is swallowed.
                If System.IO.File.Exists(sBaselineFile) Then System.IO.File.Delete(sBaselineFile)
                System.IO.File.Move(sCurrentRunFile, sBaselineFile)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' When the file is missing, every ByRef output keeps the value it came in with. Otherwise the
    ''' outputs are replaced from the workbook. Settings and results cells that fail to convert
    ''' throw to the caller, while a bad parameter or exclusion row is only skipped.
    ''' </summary>
    Public Sub LoadAutomation(ByVal iAutomationID As Integer, ByRef sBaselineFile As String, ByRef sName As String, ByRef sDesc As String, ByRef dInitialCapital As Double, ByRef iPortfolioID As Integer, ByRef sPortfolioName As String, ByRef dStart As Date, ByRef iDateRangeType As Integer, ByRef iNumPeriods As Integer, ByRef dEnd As Date, ByRef rankingParms() As PortfolioParameterRecord, ByRef mmParms() As PortfolioParameterRecord, ByRef stratParms() As PortfolioParameterRecord, ByRef portParms() As PortfolioParameterRecord, ByRef excludedSymbols() As SystemGroupPriceRequest, ByRef iv As List(Of TradeResultRecord), ByRef pr As PeriodResult)

        ' Creates the root folder if it is missing, even though only sBaselineFile is read below.
        If Not System.IO.Directory.Exists(mAutoPath) Then System.IO.Directory.CreateDirectory(mAutoPath)
        Dim backTestFile As New GemBox.Spreadsheet.ExcelFile
        Dim sFile As String = sBaselineFile
        Dim iTemp As Integer = 0
        ' The sheets are looked up by name, so their order in the workbook does not matter, but
        ' all six names written by SaveAutomation must be present.
        If System.IO.File.Exists(sFile) Then
            backTestFile.LoadXls(sFile)
            Dim backtestFileTabs As GemBox.Spreadsheet.ExcelWorksheetCollection = backTestFile.Worksheets
            Dim settingsTab As ExcelWorksheet = backtestFileTabs.Item("Settings")
            ' Each cell value is converted implicitly to the type of its target. For example, a
            ' text cell read into iPortfolioID throws here.
            sName = settingsTab.Cells(0, 1).Value
            sDesc = settingsTab.Cells(1, 1).Value
            iPortfolioID = settingsTab.Cells(2, 1).Value
            sPortfolioName = settingsTab.Cells(3, 1).Value
            dInitialCapital = settingsTab.Cells(4, 1).Value
            dStart = settingsTab.Cells(5, 1).Value
            iDateRangeType = settingsTab.Cells(6, 1).Value
            iNumPeriods = settingsTab.Cells(7, 1).Value
            dEnd = settingsTab.Cells(8, 1).Value
            Dim iVal As Integer = 0
            Dim rankingsTab As ExcelWorksheet = backtestFileTabs.Item("RankingParameters")
            ' An empty sheet gives iVal = -1. ReDim then makes a zero-length array, the loop does
            ' not run, iTemp stays 0, and the array is set to Nothing rather than left empty.
            iVal = rankingsTab.Rows.Count - 1
            ReDim rankingParms(iVal)
            iTemp = 0
            For i As Integer = 0 To iVal
                ' A row that fails to convert is skipped without advancing iTemp, so the next
                ' good row overwrites that slot. The ReDim Preserve below trims any
                ' half-filled slot at the end.
                Try
                    rankingParms(iTemp).SystemGroupName = rankingsTab.Cells(i, 0).Value
                    rankingParms(iTemp).SystemGroupId = rankingsTab.Cells(i, 1).Value
                    rankingParms(iTemp).StrategyName = rankingsTab.Cells(i, 2).Value
                    rankingParms(iTemp).StrategyInstanceId = rankingsTab.Cells(i, 3).Value
                    rankingParms(iTemp).Parm.Name = rankingsTab.Cells(i, 4).Value
                    rankingParms(iTemp).Parm.Value = rankingsTab.Cells(i, 5).Value
                    iTemp += 1
                Catch ex As Exception
                End Try
            Next
            ' The caller cannot tell a sheet with no valid rows from one that was never written:
            ' both return Nothing.
            If iTemp = 0 Then
                rankingParms = Nothing
            Else
                ReDim Preserve rankingParms(iTemp - 1)
            End If

            ' The money-management, strategy and portfolio sheets below use the same skip-bad-row
            ' and trim steps as the ranking sheet.
            Dim mmTab As ExcelWorksheet = backtestFileTabs.Item("MMParameters")
            iVal = mmTab.Rows.Count - 1
            ReDim mmParms(iVal)
            iTemp = 0
            For i As Integer = 0 To iVal
                Try
                    mmParms(iTemp).SystemGroupName = mmTab.Cells(i, 0).Value
                    mmParms(iTemp).SystemGroupId = mmTab.Cells(i, 1).Value
                    mmParms(iTemp).StrategyName = mmTab.Cells(i, 2).Value
                    mmParms(iTemp).StrategyInstanceId = mmTab.Cells(i, 3).Value
                    mmParms(iTemp).Parm.Name = mmTab.Cells(i, 4).Value
                    mmParms(iTemp).Parm.Value = mmTab.Cells(i, 5).Value
                    iTemp += 1
                Catch ex As Exception
                End Try
            Next
            If iTemp = 0 Then
                mmParms = Nothing
            Else
                ReDim Preserve mmParms(iTemp - 1)
            End If

            Dim stratTab As ExcelWorksheet = backtestFileTabs.Item("Parameters")
            iVal = stratTab.Rows.Count - 1
            ReDim stratParms(iVal)
            iTemp = 0
            For i As Integer = 0 To iVal
                Try
                    stratParms(iTemp).SystemGroupName = stratTab.Cells(i, 0).Value
                    stratParms(iTemp).SystemGroupId = stratTab.Cells(i, 1).Value
                    stratParms(iTemp).StrategyName = stratTab.Cells(i, 2).Value
                    stratParms(iTemp).StrategyInstanceId = stratTab.Cells(i, 3).Value
                    stratParms(iTemp).Parm.Name = stratTab.Cells(i, 4).Value
                    stratParms(iTemp).Parm.Value = stratTab.Cells(i, 5).Value
                    iTemp += 1
                Catch ex As Exception
                End Try
            Next
            If iTemp = 0 Then
                stratParms = Nothing
            Else
                ReDim Preserve stratParms(iTemp - 1)
            End If


            Dim portTab As ExcelWorksheet = backtestFileTabs.Item("PortfolioParameters")
            iVal = portTab.Rows.Count - 1
            ReDim portParms(iVal)
            iTemp = 0
            For i As Integer = 0 To iVal
                Try
                    portParms(iTemp).SystemGroupName = portTab.Cells(i, 0).Value
                    portParms(iTemp).SystemGroupId = portTab.Cells(i, 1).Value
                    portParms(iTemp).StrategyName = portTab.Cells(i, 2).Value
                    portParms(iTemp).StrategyInstanceId = portTab.Cells(i, 3).Value
                    portParms(iTemp).Parm.Name = portTab.Cells(i, 4).Value
                    portParms(iTemp).Parm.Value = portTab.Cells(i, 5).Value
                    iTemp += 1
                Catch ex As Exception
                End Try
            Next
            If iTemp = 0 Then
                portParms = Nothing
            Else
                ReDim Preserve portParms(iTemp - 1)
            End If
            ' Same pattern for exclusions, with only two columns per row. A sheet with three rows
            ' where one fails to convert returns an array of two.
            Dim exclusionsTab As ExcelWorksheet = backtestFileTabs.Item("Exclusions")
            iVal = exclusionsTab.Rows.Count - 1
            ReDim excludedSymbols(iVal)
            iTemp = 0
            For i As Integer = 0 To iVal
                Try
                    excludedSymbols(iTemp).SystemGroupID = exclusionsTab.Cells(i, 0).Value
                    excludedSymbols(iTemp).InstrumentID = exclusionsTab.Cells(i, 1).Value
                    iTemp += 1
                Catch ex As Exception
                End Try
            Next
            If iTemp = 0 Then
                excludedSymbols = Nothing
            Else
                ReDim Preserve excludedSymbols(iTemp - 1)
            End If

            ' Results are rebuilt from scratch, so the list always holds exactly one record, the
            ' one SaveAutomation wrote from iv(0).
            Dim resultsTab As ExcelWorksheet = backtestFileTabs.Item("Results")
            iv = New List(Of TradeResultRecord)
            ' pr is cleared first and then filled field by field from rows 8 to 16, so no value
            ' from the caller's PeriodResult survives a load.
            pr = Nothing
            Dim trTemp As New TradeResultRecord
            trTemp.NumTrades = resultsTab.Cells(0, 1).Value
            trTemp.NetProfit = resultsTab.Cells(1, 1).Value
            trTemp.AverageTrade = resultsTab.Cells(2, 1).Value
            trTemp.AverageTradePercent = resultsTab.Cells(3, 1).Value
            trTemp.PercentProfitable = resultsTab.Cells(4, 1).Value
            trTemp.OpenPositionProfit = resultsTab.Cells(5, 1).Value
            trTemp.CommissionPaid = resultsTab.Cells(6, 1).Value
            ' Standard deviation per trade is restored here but is not one of the metrics
            ' CompareAutomationResults checks.
            trTemp.StdDevTrade = resultsTab.Cells(7, 1).Value
            iv.Add(trTemp)
            pr.CompoundMonthlyReturn = resultsTab.Cells(8, 1).Value
            pr.SharpeRatio = resultsTab.Cells(9, 1).Value
            pr.KRatio = resultsTab.Cells(10, 1).Value
            pr.AverageDailyReturn = resultsTab.Cells(11, 1).Value
            pr.NumDays = resultsTab.Cells(12, 1).Value
            pr.RRR = resultsTab.Cells(13, 1).Value
            pr.MaxEquityDrawdown = resultsTab.Cells(14, 1).Value
            pr.MaxEquityDrawdownDate = resultsTab.Cells(15, 1).Value
            pr.MaxEquityPctDrawdown = resultsTab.Cells(16, 1).Value
        End If
    End Sub
    ''' <summary>
    ''' Compares only element 0 of each trade list, together with the two period results, so both
    ''' lists must be non-empty. Returns one message per differing metric, in sheet order, or
    ''' Nothing when everything matches.
    ''' </summary>
    Public Function CompareAutomationResults(ByVal trOld As List(Of TradeResultRecord), ByVal prOld As PeriodResult, ByVal trNew As List(Of TradeResultRecord), ByVal prNew As PeriodResult) As String()
        Dim iIter As Integer = 0
        Dim retVal() As String = Nothing
        ' The 16 slots match the 16 checks below exactly, so iIter cannot run past the end of the
        ' array.
        ReDim retVal(15)
        ' Counts compare exactly. Floating-point metrics count as different only when they are
        ' more than 0.001 apart.
        If trOld(0).NumTrades <> trNew(0).NumTrades Then
            retVal(iIter) = "Number of Trades Differs (" & trOld(0).NumTrades.ToString & "->" & trNew(0).NumTrades.ToString & ")"
            iIter += 1
        End If
        ' For example, old 100.0 and new 100.0004 give no entry, while old 100.0 and new 100.002
        ' give "Net Profit Differs (100->100.002)".
        If Math.Abs(trOld(0).NetProfit - trNew(0).NetProfit) > 0.001 Then
            retVal(iIter) = "Net Profit Differs (" & trOld(0).NetProfit.ToString & "->" & trNew(0).NetProfit.ToString & ")"
            iIter += 1
        End If
        If Math.Abs(trOld(0).AverageTrade - trNew(0).AverageTrade) > 0.001 Then
            retVal(iIter) = "Average Trade Differs (" & trOld(0).AverageTrade.ToString & "->" & trNew(0).AverageTrade.ToString & ")"
            iIter += 1
        End If
        If Math.Abs(trOld(0).AverageTradePercent - trNew(0).AverageTradePercent) > 0.001 Then
            retVal(iIter) = "Average Trade % Differs (" & trOld(0).AverageTradePercent.ToString & "->" & trNew(0).AverageTradePercent.ToString & ")"
            iIter += 1
        End If
        If Math.Abs(trOld(0).PercentProfitable - trNew(0).PercentProfitable) > 0.001 Then
            retVal(iIter) = "Percent Profitable Differs (" & trOld(0).PercentProfitable.ToString & "->" & trNew(0).PercentProfitable.ToString & ")"
            iIter += 1
        End If
        If Math.Abs(trOld(0).OpenPositionProfit - trNew(0).OpenPositionProfit) > 0.001 Then
            retVal(iIter) = "Open Position Differs (" & trOld(0).OpenPositionProfit.ToString & "->" & trNew(0).OpenPositionProfit.ToString & ")"
            iIter += 1
        End If
        If Math.Abs(trOld(0).CommissionPaid - trNew(0).CommissionPaid) > 0.001 Then
            retVal(iIter) = "Commissions Differs (" & trOld(0).CommissionPaid.ToString & "->" & trNew(0).CommissionPaid.ToString & ")"
            iIter += 1
        End If
        If Math.Abs(prOld.CompoundMonthlyReturn - prNew.CompoundMonthlyReturn) > 0.001 Then
            retVal(iIter) = "Compound Monthly Return Differs (" & prOld.CompoundMonthlyReturn.ToString & "->" & prNew.CompoundMonthlyReturn.ToString & ")"
            iIter += 1
        End If
        If Math.Abs(prOld.SharpeRatio - prNew.SharpeRatio) > 0.001 Then
            retVal(iIter) = "Sharpe Ratio Differs (" & prOld.SharpeRatio.ToString & "->" & prNew.SharpeRatio.ToString & ")"
            iIter += 1
        End If
        If Math.Abs(prOld.KRatio - prNew.KRatio) > 0.001 Then
            retVal(iIter) = "K Ratio Differs (" & prOld.KRatio.ToString & "->" & prNew.KRatio.ToString & ")"
            iIter += 1
        End If
        If Math.Abs(prOld.AverageDailyReturn - prNew.AverageDailyReturn) > 0.001 Then
            retVal(iIter) = "Avg Daily Return Differs (" & prOld.AverageDailyReturn.ToString & "->" & prNew.AverageDailyReturn.ToString & ")"
            iIter += 1
        End If
        ' Day counts and the drawdown date below compare exactly, with no tolerance.
        If prOld.NumDays <> prNew.NumDays Then
            retVal(iIter) = "Number of Days Differs (" & prOld.NumDays.ToString & "->" & prNew.NumDays.ToString & ")"
            iIter += 1
        End If
        If Math.Abs(prOld.RRR - prNew.RRR) > 0.001 Then
            retVal(iIter) = "Return Retracement Ratio Differs (" & prOld.RRR.ToString & "->" & prNew.RRR.ToString & ")"
            iIter += 1
        End If
        If Math.Abs(prOld.MaxEquityDrawdown - prNew.MaxEquityDrawdown) > 0.001 Then
            retVal(iIter) = "Max Drawdown Differs (" & prOld.MaxEquityDrawdown.ToString & "->" & prNew.MaxEquityDrawdown.ToString & ")"
            iIter += 1
        End If
        ' Date inequality includes the time of day, so two drawdown dates on the same day but at
        ' different times are reported as different.
        If prOld.MaxEquityDrawdownDate <> prNew.MaxEquityDrawdownDate Then
            retVal(iIter) = "Max Drawdown Date Differs (" & prOld.MaxEquityDrawdownDate.ToString & "->" & prNew.MaxEquityDrawdownDate.ToString & ")"
            iIter += 1
        End If
        If Math.Abs(prOld.MaxEquityPctDrawdown - prNew.MaxEquityPctDrawdown) > 0.001 Then
            retVal(iIter) = "Max Pct Drawdown Differs (" & prOld.MaxEquityPctDrawdown.ToString & "->" & prNew.MaxEquityPctDrawdown.ToString & ")"
            iIter += 1
        End If
        If iIter = 0 Then
            retVal = Nothing
        Else
            ' Trims the array to the messages actually written, so the caller never sees Nothing
            ' entries. Three differences give an array of length 3.
            ReDim Preserve retVal(iIter - 1)
        End If
        Return retVal
    End Function
End Class
