' Ranks an instrument by a Williams %R style value over a configurable number of bars: the
' percentage distance of the current close below the highest high, measured against the high-low
' range of that window. SetInitialValues registers the Period, PriceLimit and RankHighToLow
' parameters. RecalcControlVariables copies them into fields. GetRankingValue reads those fields,
' filters out instruments with no prices or a close at or below the price limit, and optionally
' writes a spreadsheet-ready trace to the QA log.
Imports pmInterface
Imports pmInterface.pmEnums
Imports pmInterface.pmExData
Public Class pmWillamsPctR
    Inherits pmRankingBase

    ' ********************************************************************************
    '
    ' Constructor for pmWillamsPctR
    '
    ' ********************************************************************************
    Public Sub New()
        MyBase.New()
    End Sub

    ' ********************************************************************************
    '
    ' Determine if the trade is allowed
    '
    ' ********************************************************************************
    Public Function AllowSymbolToBeTraded() As Boolean
        ' A close at or below the limit blocks trading, so with the default limit of 1.50 a close
        ' of 1.50 is rejected and 1.51 is allowed; any exception from PriceClose also blocks
        ' trading.
        Try
            If PriceClose() <= dPriceLimit Then Return False
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ' ********************************************************************************
    '
    ' Class and instance variables
    '
    ' ********************************************************************************
    Private iPeriod As Integer
    ''' <summary>
    ''' The lookback period and minimum tradeable close, both filled only from parameters in
    ''' RecalcControlVariables.
    ''' </summary>
    Private dPriceLimit As Double

    ' ********************************************************************************
    '
    ' Return the ranking value
    '
    ' ********************************************************************************
    Public Overrides Function GetRankingValue() As Double
        Dim HighestHigh As Decimal
        Dim LowestLow As Decimal
        Dim Range As Decimal
        ' With no price array, or when bAllowTrading is false, the method returns the worst
        ' possible value for the current sort direction, so such instruments sort to the bottom.
        If prc Is Nothing Then
            ' No price was found for this instrument
            TradingEnabled = False      ' We can't trade an instrument that return a null price array
            If HighValuesAreBetter Then Return Double.MinValue Else Return Double.MaxValue
        Else
            ' Make sure we can trade this stock.
            TradingEnabled = AllowSymbolToBeTraded()
            If Not bAllowTrading Then
                ' we don't want to consider trading this stock
                If HighValuesAreBetter Then Return Double.MinValue Else Return Double.MaxValue
            Else
                ' Stock availabe for trading, calculate the ranking and return
                HighestHigh = pmLib.Highest(Price, iPeriod, "HIGH", 0)
                LowestLow = pmLib.Lowest(Price, iPeriod, "LOW", 0)

                ' With high 12, low 10 and close 11 the value is (12 - 11) / 2 * 100 = 50; a close
                ' at the high gives 0 and a close at the low gives 100.
                Range = HighestHigh - LowestLow
                ' A flat window, where high equals low, would divide by zero, so it scores 0
                ' instead.
                If Range <> 0 Then
                    dRankValue = (((HighestHigh - PriceClose()) / Range) * 100)
                Else
                    dRankValue = 0
                End If

                If QALog Then
                    WriteToQALog("")
                    WriteToQALog("**** WilliamsR RankValue for " + InstRec.Symbol + "=" + dRankValue.ToString + " on bar " + BarNumber.ToString)
                    'debug information
                    WriteToQALog("Trading Enabled=" + bAllowTrading.ToString)
                    WriteToQALog("")
                    'debug information
                    WriteToQALog("High=" + _
                                 HighestHigh.ToString + _
                                 ", Low=" + _
                                 LowestLow.ToString + _
                                 ", Close=" & _
                                 PriceClose() & _
                                 ", Range=(High-Low)=" + _
                                 Range.ToString)

                    WriteToQALog("((High - Close)/(High - Low)) * 100 =  ((" + _
                                 HighestHigh.ToString + _
                                 " - " & _
                                 PriceClose() & _
                                 ") / " + _
                                 Range.ToString + _
                                 ") * 100")
                    'debug information
                    WriteToQALog("Prices:")
                    Dim textline As String = ""
                    ' StartRow is captured after the "Prices:" line, so it points at the row of
                    ' the first bar line written below.
                    Dim StartRow As Integer = QALogRow + 1
                    ' FirstBar is negative when there are fewer bars than the period, for example
                    ' 25 bars with a period of 30 gives -5, and the formula row is then replaced
                    ' by a message.
                    Dim FirstBar As Integer = prc.Count - iPeriod
                    If FirstBar >= 0 Then
                        For i As Integer = FirstBar To prc.Count - 1
                            ' Tab order puts date in column A, open in B, high in C, low in D and
                            ' close in E, which the formula letters below rely on.
                            textline = prc(i).PriceDate.ToString("yyyyMMdd HHmm") + vbTab + _
                                       prc(i).openPrice.ToString + vbTab + _
                                       prc(i).highPrice.ToString + vbTab + _
                                       prc(i).lowPrice.ToString + vbTab + _
                                       prc(i).closePrice.ToString
                            WriteToQALog(textline)
                        Next
                        ' QALogRow + 1 is the row this formula line itself occupies, so the last
                        ' formula reads the MAX, MIN and close cells written on the same row.
                        WriteToQALog("XL Williams R" + vbTab + vbTab + _
                                     "=MAX(C" + StartRow.ToString + ":C" + QALogRow.ToString + ")" + vbTab + _
                                     "=MIN(D" + StartRow.ToString + ":D" + QALogRow.ToString + ")" + vbTab + _
                                     "=E" + QALogRow.ToString + vbTab + _
                                     "=((C" + (QALogRow + 1).ToString + _
                                     "-E" + (QALogRow + 1).ToString + ")/(C" + _
                                     (QALogRow + 1).ToString + "-D" + (QALogRow + 1).ToString + "))*100")
                    Else
                        WriteToQALog("XL Williams R could not be calculated because there are not " + iPeriod.ToString + " bars.")
                    End If
                    WriteToQALog("PM Williams R" + vbTab + dRankValue.ToString)
                End If

                Return dRankValue
            End If
        End If
    End Function
    ' ********************************************************************************
    '
    ' Recalc the control variables only
    '
    ' ********************************************************************************
    Protected Overrides Sub RecalcControlVariables()
        iPeriod = GetParameterIntegerValue("Period")
        ' One bar more than the period is requested, so a period of 30 asks for 31 historical
        ' bars.
        HistoricalBars = iPeriod + 1
        dPriceLimit = GetParameterNumericValue("PriceLimit")
        RankHighToLow = GetParameterBooleanValue("RankHighToLow")
    End Sub
    ' ********************************************************************************
    '
    ' Set initial values
    '
    ' ********************************************************************************
    Protected Overrides Sub SetInitialValues()
        StrategyName = My.Resources.STR_STRATEGY_NAME_WILLIAMS_R
        StrategyDescription = My.Resources.STR_STRATEGY_DESC_WILLIAMS_R
        LogFileName = "psWilliamsRRanking.log"

        ' Some initial values
        AddParameter("Period", exParamType.FracDown, My.Resources.STR_PARAM_DESC_PERIOD, "30")
        ' These parameter names must match the strings read back in RecalcControlVariables, and
        ' the defaults give a 30-bar period, a 1.50 price limit and high-to-low ranking.
        AddParameter("PriceLimit", exParamType.FracDown, My.Resources.STR_PARAM_DESC_PRICE_LIMIT, "1.50")
        AddParameter("RankHighToLow", exParamType.Boolean, My.Resources.STR_PARAM_DESC_RANK_HIGH_TO_LOW, "True")
    End Sub
End Class
