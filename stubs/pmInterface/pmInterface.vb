' Stand-in for the plug-in interface (namespace pmInterface) of the trading program that loads ranking
' plug-ins, which cannot be had here. It holds only what the plug-in and the loading program's part call.

Imports pmInterface.pmExData

Namespace pmInterface.pmEnums
    Public Enum exParamType
        FracDown
        [Boolean]
    End Enum
End Namespace

Namespace pmInterface.pmExData
    Public Class PriceBar
        Public PriceDate As Date
        Public openPrice, highPrice, lowPrice, closePrice As Double
    End Class

    Public Class Instrument
        Public Symbol As String
    End Class

    Public Class Parameter
        Public Name, Description, Value As String
        Public ParamType As pmEnums.exParamType
    End Class
End Namespace

Namespace pmInterface
    Public Module pmLib
        ' ********************************************************************************
        '
        ' Highest and lowest of a field over the period bars that end offset bars before
        ' the last one, or over the bars there are
        '
        ' ********************************************************************************
        Public Function Highest(bars As List(Of PriceBar), period As Integer, field As String, offset As Integer) As Double
            Return Window(bars, period, field, offset).Max()
        End Function

        Public Function Lowest(bars As List(Of PriceBar), period As Integer, field As String, offset As Integer) As Double
            Return Window(bars, period, field, offset).Min()
        End Function

        Private Function Window(bars As List(Of PriceBar), period As Integer, field As String, offset As Integer) As IEnumerable(Of Double)
            Dim iEnd As Integer = bars.Count - offset
            Return From bar In bars.Take(iEnd).Skip(iEnd - period) Select If(field = "HIGH", bar.highPrice, bar.lowPrice)
        End Function
    End Module

    Public MustInherit Class pmRankingBase
        Public StrategyName, StrategyDescription, LogFileName As String
        Public HistoricalBars, BarNumber As Integer
        Public HighValuesAreBetter, QALog As Boolean
        Public ReadOnly Parameters As New List(Of Parameter)
        Public prc As List(Of PriceBar)
        Public InstRec As Instrument
        Protected QALogRow As Integer
        Protected bAllowTrading As Boolean
        Protected dRankValue As Double

        ' ********************************************************************************
        '
        ' A new plug-in stands ready with its default parameters
        '
        ' ********************************************************************************
        Public Sub New()
            SetInitialValues()
            RecalcControlVariables()
        End Sub

        Public MustOverride Function GetRankingValue() As Double
        Protected MustOverride Sub SetInitialValues()
        Protected MustOverride Sub RecalcControlVariables()

        ' ********************************************************************************
        '
        ' Names under which the plug-in and the loading program share one value
        '
        ' ********************************************************************************
        Public Property TradingEnabled As Boolean
            Get
                Return bAllowTrading
            End Get
            Set(value As Boolean)
                bAllowTrading = value
            End Set
        End Property

        Protected Property RankHighToLow As Boolean
            Get
                Return HighValuesAreBetter
            End Get
            Set(value As Boolean)
                HighValuesAreBetter = value
            End Set
        End Property

        Protected ReadOnly Property Price As List(Of PriceBar)
            Get
                Return prc
            End Get
        End Property

        Protected Function PriceClose() As Double
            Return prc(prc.Count - 1).closePrice
        End Function

        ' ********************************************************************************
        '
        ' Parameters: added by the plug-in, set by the loading program
        '
        ' ********************************************************************************
        Protected Sub AddParameter(name As String, paramType As pmEnums.exParamType, description As String, value As String)
            Parameters.Add(New Parameter With {.Name = name, .ParamType = paramType, .Description = description, .Value = value})
        End Sub

        Public Sub SetParameterValue(name As String, value As String)
            Parameters.Find(Function(p) p.Name = name).Value = value
            RecalcControlVariables()
        End Sub

        Protected Function GetParameterNumericValue(name As String) As Double
            Return Val(Parameters.Find(Function(p) p.Name = name).Value)
        End Function

        Protected Function GetParameterIntegerValue(name As String) As Integer
            Return CInt(GetParameterNumericValue(name))
        End Function

        Protected Function GetParameterBooleanValue(name As String) As Boolean
            Return CBool(Parameters.Find(Function(p) p.Name = name).Value)
        End Function

        ' ********************************************************************************
        '
        ' Write one line, one spreadsheet row, to the QA log
        '
        ' ********************************************************************************
        Protected Sub WriteToQALog(line As String)
            Using writer As New IO.StreamWriter(LogFileName, QALogRow > 0)
                writer.WriteLine(line)
            End Using
            QALogRow += 1
        End Sub
    End Class
End Namespace
