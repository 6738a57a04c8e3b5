Imports System.Data
Imports System.IO
Imports System.Text.RegularExpressions
Imports example
Imports pmInterface.pmExData
Imports pmWilliamsRRank
Imports Xunit

' The tests drive the plug-in as the loading program does, so they run one at a time in one class.
Public Class pmWillamsPctRTests
    ''' <summary>
    ''' Each three numbers make one bar (high, low, close); the integer division drops any leftover
    ''' one or two numbers.
    ''' </summary>
    Private Shared Function Bars(ParamArray highLowClose As Double()) As List(Of PriceBar)
        Return Enumerable.Range(0, highLowClose.Length \ 3).Select(Function(i) New PriceBar With {
            .highPrice = highLowClose(3 * i), .lowPrice = highLowClose(3 * i + 1), .closePrice = highLowClose(3 * i + 2)}).ToList()
    End Function

    ''' <summary>
    ''' prc is set directly, so the plug-in sees every bar given, with no trimming to HistoricalBars
    ''' as Program does.
    ''' </summary>
    Private Shared Function Rank(plugin As pmWillamsPctR, prices As List(Of PriceBar)) As Double
        plugin.prc = prices
        plugin.InstRec = New Instrument With {.Symbol = "AAA"}
        Return plugin.GetRankingValue()
    End Function

    ' A cell of the QA log opened as a tab-separated sheet: a number, or a formula worked out
    Private Shared Function Cell(rows As String()(), column As String, row As String) As Double
        ' The column letter becomes a zero-based index from A, and the row number is one-based.
        Dim text As String = rows(CInt(row) - 1)(Asc(column) - Asc("A"))
        ' A range formula such as =MAX(C3:C5) becomes Range(3, 3), rows 3 to 5 of the first
        ' reference's column, each resolved recursively.
        Dim m As Match = Regex.Match(text, "^=(MAX|MIN)\((\w)(\d+):\w(\d+)\)$")
        If m.Success Then
            Dim range = Enumerable.Range(CInt(m.Groups(3).Value), CInt(m.Groups(4).Value) - CInt(m.Groups(3).Value) + 1).Select(Function(r) Cell(rows, m.Groups(2).Value, r))
            Return If(m.Groups(1).Value = "MAX", range.Max(), range.Min())
        End If
        If Not text.StartsWith("=") Then Return CDbl(text)
        ' Any other formula has each cell reference replaced by its value in round-trip form, then
        ' DataTable.Compute evaluates the arithmetic.
        Return CDbl(New DataTable().Compute(Regex.Replace(text.Substring(1), "([A-Z])(\d+)", Function(r) Cell(rows, r.Groups(1).Value, r.Groups(2).Value).ToString("R")), ""))
    End Function

    Private Shared Function RankedSymbols(ParamArray args As String()) As String
        Dim output As New StringWriter
        Console.SetOut(output)
        ' The relative path is resolved against the test run's working folder.
        Program.Main({"../../../../example/prices.csv"}.Concat(args).ToArray())
        ' Five header lines (name, description, three parameters) are skipped and the symbol
        ' fields of the ranking lines are joined.
        Return String.Concat(output.ToString().Split(vbLf).Skip(5).Select(Function(line) line.Split(vbTab)(0)))
    End Function

    <Fact>
    Public Sub DescribesTheStrategy()
        Dim plugin As New pmWillamsPctR
        Assert.Equal("Williams %R", plugin.StrategyName)
        Assert.Contains("lowest low", plugin.StrategyDescription)
        Assert.Equal("psWilliamsRRanking.log", plugin.LogFileName)
        Assert.Equal({"Period FracDown 30", "PriceLimit FracDown 1.50", "RankHighToLow Boolean True"},
                     plugin.Parameters.Select(Function(p) p.Name + " " + p.ParamType.ToString + " " + p.Value))
    End Sub

    <Fact>
    Public Sub SettingsChangeWindowLimitAndOrder()
        Dim plugin As New pmWillamsPctR
        ' Bars (60,40,45), (52,48,50), (51,49,51): with the default period there are too few bars,
        ' so all three are used: (60−51)/(60−40)×100 = 45; at period 2, (52−51)/(52−48)×100 = 25.
        Dim prices As List(Of PriceBar) = Bars(60, 40, 45, 52, 48, 50, 51, 49, 51)
        Assert.Equal(31, plugin.HistoricalBars)
        Assert.Equal(45, Rank(plugin, prices), 9)
        plugin.SetParameterValue("Period", "2")
        Assert.Equal(3, plugin.HistoricalBars)
        Assert.Equal(25, Rank(plugin, prices), 9)
        plugin.SetParameterValue("PriceLimit", "51")
        ' A last close of 51 against a limit of 51 is enough to stop trading.
        Rank(plugin, prices)
        Assert.False(plugin.TradingEnabled)
        ' RankedSymbols runs its own plug-in inside Program, so the settings made above do not
        ' carry into it.
        Assert.Equal("CCCAAABBBDDD", RankedSymbols("Period=5", "RankHighToLow=False"))
    End Sub

    <Fact>
    Public Sub RanksInstrumentsBestFirst()
        Assert.Equal("AAACCCBBBDDD", RankedSymbols("Period=5"))
    End Sub

    <Fact>
    Public Sub UntradableInstrumentsRankWorst()
        Dim plugin As New pmWillamsPctR
        Assert.Equal(Double.MinValue, Rank(plugin, Bars(2, 1, 1.5)))
        Assert.False(plugin.TradingEnabled)
        ' A tradable call comes first so the False below is caused by the Nothing series, not
        ' carried over.
        Rank(plugin, Bars(2, 1, 1.51))
        Assert.Equal(Double.MinValue, Rank(plugin, Nothing))
        Assert.False(plugin.TradingEnabled)
        plugin.SetParameterValue("RankHighToLow", "False")
        ' Low values being better, the unrankable value flips to Double.MaxValue so it still sorts
        ' last.
        Assert.Equal(Double.MaxValue, Rank(plugin, Nothing))
        Assert.Equal(Double.MaxValue, Rank(plugin, New List(Of PriceBar)))
    End Sub

    <Fact>
    Public Sub FlatWindowScoresZeroAndShortHistoryUsesTheBarsThereAre()
        Dim plugin As New pmWillamsPctR With {.QALog = True}
        ' Equal highest and lowest give 0 rather than a division by zero.
        Assert.Equal(0, Rank(plugin, Bars(5, 5, 5, 5, 5, 5)))
        ' Only two bars against a period of 30: (10−9)/(10−6)×100 = 25 over both.
        Assert.Equal(25, Rank(plugin, Bars(10, 6, 8, 9, 7, 9)), 9)
        Assert.Contains("XL Williams R could not be calculated because there are not 30 bars.", File.ReadAllText("psWilliamsRRanking.log"))
    End Sub

    <Fact>
    Public Sub QALogFormulaRowGivesTheRankValue()
        Dim plugin As New pmWillamsPctR With {.QALog = True}
        plugin.SetParameterValue("Period", "2")
        ' The first bar's 90 and 1 lie outside the two-bar window: (60−45)/(60−40)×100 = 75; the
        ' next call gives (16−14)/(16−8)×100 = 25.
        Rank(plugin, Bars(90, 1, 5, 60, 40, 50, 50, 44, 45))
        Rank(plugin, Bars(16, 8, 9, 15, 9, 14))
        Dim rows As String()() = File.ReadAllLines("psWilliamsRRanking.log").Select(Function(line) line.Split(vbTab)).ToArray()
        Dim formulas = Enumerable.Range(1, rows.Length).Where(Function(r) rows(r - 1)(0) = "XL Williams R").Select(Function(r) Cell(rows, "F", r))
        ' Exactly two rows of each kind means the log holds only this plug-in's two calls, not
        ' those of earlier tests.
        Assert.Equal({75.0, 25.0}, rows.Where(Function(row) row(0) = "PM Williams R").Select(Function(row) CDbl(row(1))))
        Assert.Equal({75.0, 25.0}, formulas)
    End Sub
End Class
