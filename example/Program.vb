' The loading program's part: runs the plug-in on a file of prices and prints its ranking.
Imports System.Globalization
Imports System.IO
Imports pmInterface.pmExData
Imports pmWilliamsRRank

Public Module Program
    ' ********************************************************************************
    '
    ' Usage: PRICES [Name=Value ...] [QALog]
    '
    ' ********************************************************************************
    Public Sub Main(args As String())
        Dim plugin As New pmWillamsPctR
        ' args(0) names the price file; each later argument is QALog or Name=Value, and one
        ' without '=' throws because its split has no index 1.
        For Each arg As String In args.Skip(1)
            If arg = "QALog" Then
                plugin.QALog = True
            Else
                plugin.SetParameterValue(arg.Split("="c)(0), arg.Split("="c)(1))
            End If
        Next

        Console.WriteLine(plugin.StrategyName)
        Console.WriteLine(plugin.StrategyDescription)
        ' Name, description and one line per parameter come before the ranking, and RankedSymbols
        ' in the tests skips exactly five lines, so it counts on three parameters.
        For Each param As Parameter In plugin.Parameters
            Console.WriteLine(param.Name + "=" + param.Value + vbTab + param.Description)
        Next

        ' Each symbol's bars, oldest first, in the order the symbols first appear
        Dim bars As New Dictionary(Of String, List(Of PriceBar))
        For Each line As String In File.ReadAllLines(args(0))
            Dim fields As String() = line.Split(","c)
            ' A symbol gets its list even when its line lacks six fields, so a symbol with no full
            ' line is still ranked, with prc set to Nothing.
            If Not bars.ContainsKey(fields(0)) Then bars(fields(0)) = New List(Of PriceBar)
            If fields.Length = 6 Then
                ' Val reads the leading number with a period as the decimal sign and gives 0 for
                ' text that is not a number.
                bars(fields(0)).Add(New PriceBar With {.PriceDate = Date.Parse(fields(1), CultureInfo.InvariantCulture),
                                    .openPrice = Val(fields(2)), .highPrice = Val(fields(3)), .lowPrice = Val(fields(4)), .closePrice = Val(fields(5))})
            End If
        Next

        Dim ranks As New List(Of (Symbol As String, Value As Double, Tradable As Boolean))
        For Each symbol As String In bars.Keys
            Dim series As List(Of PriceBar) = bars(symbol)
            ' Only the newest HistoricalBars bars are passed: with 40 bars and 31 wanted, Skip(9)
            ' keeps the last 31, and with fewer bars the negative count skips nothing.
            plugin.prc = If(series.Count = 0, Nothing, series.Skip(series.Count - plugin.HistoricalBars).ToList())
            plugin.InstRec = New Instrument With {.Symbol = symbol}
            plugin.BarNumber = series.Count
            ' One plug-in serves every symbol, so TradingEnabled is read straight after the call
            ' for the symbol it belongs to.
            ranks.Add((symbol, plugin.GetRankingValue(), plugin.TradingEnabled))
        Next

        ' Both sorts are stable, so equal values keep the order in which the symbols first
        ' appeared in the file.
        For Each rank In If(plugin.HighValuesAreBetter, ranks.OrderByDescending(Function(r) r.Value), ranks.OrderBy(Function(r) r.Value))
            Console.WriteLine(rank.Symbol + vbTab + rank.Value.ToString + vbTab + rank.Tradable.ToString)
        Next
    End Sub
End Module
