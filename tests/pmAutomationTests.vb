Imports pmStruct.pmData

Public Class pmAutomationTests
    Private Shared Function Parms(ByVal group As String, ByVal value As Double) As PortfolioParameterRecord()
        ' The group id (3) and strategy fields are the same in every record, and only the group
        ' name and value differ. That is why the loaded sheets can be told apart by
        ' SystemGroupName.
        Dim parm As New PortfolioParameterRecord With {.SystemGroupName = group, .SystemGroupId = 3, .StrategyName = "Breakout", .StrategyInstanceId = 7}
        parm.Parm.Name = "Length"
        parm.Parm.Value = value
        Return {parm}
    End Function

    Private Shared Function Results(ByVal netProfit As Double) As List(Of TradeResultRecord)
        Return New List(Of TradeResultRecord) From {New TradeResultRecord With {.NumTrades = 12, .NetProfit = netProfit, .AverageTrade = 8.5, .PercentProfitable = 50, .CommissionPaid = 24}}
    End Function

    Private Shared Function Period() As PeriodResult
        ' A new but equal value comes back on each call, so Assert.Equal(Period(), pr) compares
        ' saved and loaded fields.
        Return New PeriodResult With {.SharpeRatio = 1.25, .NumDays = 250, .MaxEquityDrawdown = -40, .MaxEquityDrawdownDate = #3/4/2020#}
    End Function

    ''' <summary>
    ''' Saves back-test 42 with parameters in all four sheets and two exclusions, and back-test 7
    ''' with none.
    ''' </summary>
    Private Shared Sub SaveTwoBaselines(ByVal auto As pmAutomation)
        Dim excluded As SystemGroupPriceRequest() = {New SystemGroupPriceRequest With {.SystemGroupID = 3, .InstrumentID = 11}, New SystemGroupPriceRequest With {.SystemGroupID = 3, .InstrumentID = 12}}
        ' The second argument is True for both baselines. The current-run test passes False for
        ' the same back-test, and that save is expected to write pmCurrentRun42.xls beside the
        ' baseline.
        auto.SaveAutomation(42, True, "Trend", "weekly run", 100000, 5, "Futures", #1/2/2020#, 1, 12, #12/31/2020#, Parms("Rank", 1), Parms("MM", 2), Parms("Strat", 20), Parms("Port", 4), excluded, Results(100), Period())
        auto.SaveAutomation(7, True, "Plain", "", 5000, 6, "Stocks", #2/3/2020#, 0, 0, #3/4/2020#, Nothing, Nothing, Nothing, Nothing, Nothing, Results(10), Period())
    End Sub

    <Fact>
    Public Sub SavedBaselinesAreListedAndLoadBack()
        ' Saves and loads run inside BehindLicences because they read and write spreadsheet files.
        ' Listing without it is expected to leave those files out.
        Using New BehindLicences()
            Dim root As String = TestFolder.Create()
            Dim auto As New pmAutomation(root)
            SaveTwoBaselines(auto)

            Dim list As DataTable = auto.GetAutomationList().Tables("TestList")
            Dim trend As DataRow = list.Select("AutomationID = 42").Single()
            ' Names and descriptions get the id padded to four digits: 42 gives "Trend-0042" and 7
            ' gives "Plain-0007".
            Assert.Equal("Trend-0042", trend("AutomationName"))
            Assert.Equal("Trend", trend("TestName"))
            Assert.Equal("Futures", trend("Portfolio"))
            Assert.Equal(5, trend("PortfolioID"))
            Assert.Equal(#1/2/2020#, trend("StartDate"))
            Assert.Equal(#12/31/2020#, trend("EndDate"))
            Assert.Equal(100000.0, trend("InitCapital"))
            Assert.Equal("weekly run-0042", trend("AutoDesc"))
            Assert.Equal("Plain-0007", list.Select("AutomationID = 7").Single()("AutomationName"))

            Dim name, desc, portfolio As String
            Dim capital As Double
            Dim portfolioID, rangeType, periods As Integer
            Dim startDate, endDate As Date
            Dim ranking, mm, strat, port As PortfolioParameterRecord()
            Dim excluded As SystemGroupPriceRequest() = Nothing
            Dim iv As List(Of TradeResultRecord) = Nothing
            Dim pr As PeriodResult
            ' The baseline file path is AutomationPath followed by "/pmBaseLine" and the id with
            ' ".xls". Every value after the path comes back through the ByRef parameters.
            auto.LoadAutomation(42, trend("AutomationPath") & "/pmBaseLine42.xls", name, desc, capital, portfolioID, portfolio, startDate, rangeType, periods, endDate, ranking, mm, strat, port, excluded, iv, pr)

            Assert.Equal({"Trend", "weekly run-0042", "Futures"}, {name, desc, portfolio})
            Assert.Equal({1, 12}, {rangeType, periods})
            Assert.Equal({"Rank", "MM", "Strat", "Port"}, {ranking(0).SystemGroupName, mm(0).SystemGroupName, strat(0).SystemGroupName, port(0).SystemGroupName})
            ' Comparing whole records checks that the Length parameter and its value 20 survived
            ' the save, not just the group name.
            Assert.Equal(Parms("Strat", 20)(0), strat(0))
            Assert.Equal({11, 12}, excluded.Select(Function(e) e.InstrumentID).ToArray())
            Assert.Equal(100.0, iv(0).NetProfit)
            Assert.Equal(12, iv(0).NumTrades)
            Assert.Equal(Period(), pr)

            ' The same variables again, for a back-test saved with no parameters or exclusions.
            auto.LoadAutomation(7, list.Select("AutomationID = 7").Single()("AutomationPath") & "/pmBaseLine7.xls", name, desc, capital, portfolioID, portfolio, startDate, rangeType, periods, endDate, ranking, mm, strat, port, excluded, iv, pr)

            ' Because these variables still hold the values from back-test 42, the Nothing checks
            ' show that loading 7 overwrites them rather than leaving them as they were.
            Assert.Equal("Plain", name)
            Assert.Null(ranking)
            Assert.Null(port)
            Assert.Null(excluded)
        End Using
    End Sub

    <Fact>
    Public Sub CurrentRunBecomesTheBaselineAndFolderIsDeleted()
        Using New BehindLicences()
            Dim auto As New pmAutomation(TestFolder.Create())
            SaveTwoBaselines(auto)
            ' This saves a current run for 42 with NetProfit 250, which the reset is then expected
            ' to make the baseline.
            auto.SaveAutomation(42, False, "Trend", "weekly run", 100000, 5, "Futures", #1/2/2020#, 1, 12, #12/31/2020#, Nothing, Nothing, Nothing, Nothing, Nothing, Results(250), Period())
            Dim folder As String = auto.GetAutomationList().Tables("TestList").Select("AutomationID = 42").Single()("AutomationPath")

            auto.ResetAutomationBaseline(folder, 42)

            Dim iv As List(Of TradeResultRecord) = Nothing
            ' Literals passed for ByRef parameters only take values that are discarded. Only iv is
            ' read afterwards, and it must show the 250 from the current run.
            auto.LoadAutomation(42, folder & "/pmBaseLine42.xls", "", "", 0, 0, "", Nothing, 0, 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, iv, Nothing)
            Assert.Equal(250.0, iv(0).NetProfit)
            Assert.False(File.Exists(folder & "/pmCurrentRun42.xls"))

            auto.DeleteAutomationResults(folder, 42)

            ' Deleting removes the whole folder for 42, so only back-test 7 remains in the list.
            Assert.False(Directory.Exists(folder))
            Assert.Equal(1, auto.GetAutomationList().Tables("TestList").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub GetAutomationListGivesNothingWithoutBaselinesAndLeavesOutFilesItCannotLoad()
        Dim root As String = TestFolder.Create()
        Dim auto As New pmAutomation(root)
        ' GetAutomationList returns Nothing both for an empty folder and for a root that does not
        ' exist.
        Assert.Null(auto.GetAutomationList())
        Assert.Null(New pmAutomation(Path.Combine(root, "missing")).GetAutomationList())

        Using New BehindLicences()
            SaveTwoBaselines(auto)
        End Using

        ' The baselines were saved with the licence flags set but are listed without them. The
        ' table is expected to exist but to have no rows.
        Assert.Empty(auto.GetAutomationList().Tables("TestList").Rows)
    End Sub

    <Fact>
    Public Sub CompareAutomationResultsReportsEachMetricBeyondTolerance()
        Dim auto As New pmAutomation(TestFolder.Create())
        Dim later As PeriodResult = Period()
        later.SharpeRatio += 0.0005
        ' A Sharpe change of 0.0005 and a net-profit change of 0.0004 are expected to fall within
        ' tolerance, so nothing is reported.
        Assert.Null(auto.CompareAutomationResults(Results(100), Period(), Results(100.0004), later))

        later.MaxEquityDrawdownDate = #3/5/2020#
        Dim more As List(Of TradeResultRecord) = Results(100.5)
        more(0).NumTrades = 13

        ' Differences are reported as "(old->new)" in the order trades, net profit, drawdown date.
        ' The small Sharpe change is still not reported.
        Assert.Equal({"Number of Trades Differs (12->13)", "Net Profit Differs (100->100.5)", "Max Drawdown Date Differs (" & #3/4/2020#.ToString & "->" & #3/5/2020#.ToString & ")"},
                     auto.CompareAutomationResults(Results(100), Period(), more, later))
    End Sub

    <Fact>
    Public Sub SavePositionListWritesKeyValueLinesOverAnOlderFile()
        Dim file As String = Path.Combine(TestFolder.Create(), "positions.txt")
        ' The old three-line file must be replaced, not appended to.
        IO.File.WriteAllText(file, "old line" & vbLf & "old line" & vbLf & "old line" & vbLf)

        Call New pmTradeExporter().SavePositionList(file, New Dictionary(Of String, Integer) From {{"ES", 2}, {"NQ", -1}})

        ' Each dictionary entry becomes a line of "key,value", in the dictionary's order.
        Assert.Equal({"ES,2", "NQ,-1"}, IO.File.ReadAllLines(file))
    End Sub

    <Fact>
    Public Sub SavePositionListShowsAnErrorBoxWhenTheFileCannotBeWritten()
        ' The "missing" folder is never created, so the write fails.
        Dim file As String = Path.Combine(TestFolder.Create(), "missing", "positions.txt")

        Using answer As New FormAnswer(AddressOf FormAnswer.CloseMessageBox)
            Call New pmTradeExporter().SavePositionList(file, New Dictionary(Of String, Integer) From {{"ES", 2}})
            ' CloseMessageBox closes the error box, and its title is expected to be the
            ' ERROR_IO_ERROR resource text.
            Assert.Equal({pmResources.Properties.Resources.ERROR_IO_ERROR}, answer.Titles)
        End Using
        Assert.False(IO.File.Exists(file))
    End Sub
End Class
