Namespace pmStruct
    ''' <summary>
    ''' The program's data records.
    ''' </summary>
    Public Class pmData
        ''' <summary>
        ''' Bar intervals, numbered like the TradeStation compression codes.
        ''' </summary>
        Public Enum enumCompressionTypes
            Tick = 0
            Intra_Day = 1
            Daily = 2
            Weekly = 3
            Monthly = 4
        End Enum

        Public Structure InstrumentRecord
            Public Symbol As String
            Public PointValue As Double
        End Structure

        Public Structure ParameterRecord
            Public Name As String
            Public Value As Double
        End Structure

        ''' <summary>
        ''' One parameter of a strategy instance within a system group.
        ''' </summary>
        Public Structure PortfolioParameterRecord
            Public SystemGroupName As String
            Public SystemGroupId As Integer
            Public StrategyName As String
            Public StrategyInstanceId As Integer
            Public Parm As ParameterRecord
        End Structure

        ''' <summary>
        ''' An instrument's prices asked for by a system group.
        ''' </summary>
        Public Structure SystemGroupPriceRequest
            Public SystemGroupID As Integer
            Public InstrumentID As Integer
        End Structure

        ''' <summary>
        ''' The trade statistics of a back-test.
        ''' </summary>
        Public Class TradeResultRecord
            Public NumTrades As Integer
            Public NetProfit As Double
            Public AverageTrade As Double
            Public AverageTradePercent As Double
            Public PercentProfitable As Double
            Public OpenPositionProfit As Double
            Public CommissionPaid As Double
            Public StdDevTrade As Double
        End Class

        ''' <summary>
        ''' The equity statistics of a back-test period.
        ''' </summary>
        Public Structure PeriodResult
            Public CompoundMonthlyReturn As Double
            Public SharpeRatio As Double
            Public KRatio As Double
            Public AverageDailyReturn As Double
            Public NumDays As Integer
            Public RRR As Double
            Public MaxEquityDrawdown As Double
            Public MaxEquityDrawdownDate As Date
            Public MaxEquityPctDrawdown As Double
        End Structure
    End Class
End Namespace
