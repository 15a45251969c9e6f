''' <summary>
''' What the chart data readers and writers share: the trade attribute flags of the binary format,
''' the TPO entry the writers collect per price, the line tags of the T4C text format and the bar
''' start of a bar known only by its close time.
''' </summary>
Public Class ChartFormat

    ''' <summary>
    ''' Bits of a trade's attribute value; a spread trade may also carry a side.
    ''' </summary>
    <Flags>
    Public Enum TradeAttributes
        None = 0
        DueToSpread = 1
        AtBid = 2
        AtOffer = 4
    End Enum

    ''' <summary>
    ''' A class, not a structure, so that an entry found in the pending set is updated in place.
    ''' </summary>
    Public Class TPOValue
        Public Ticks As Integer
        Public Volume As Integer
        Public BidVolume As Integer
        Public OfferVolume As Integer
    End Class

    Public Const CR As Char = ChrW(13)
    Public Const LF As Char = ChrW(10)
    Public Const TAB As Char = ChrW(9)

    ''' <summary>
    ''' T4C line tags. A trade line starts with its base-224 time, whose characters are 31 and up,
    ''' so the tags are control characters below that, apart from TAB, LF, CR and the reset marker
    ''' ChrW(14).
    ''' </summary>
    Public Const Definition As String = ChrW(1)
    Public Const Mode As String = ChrW(2)
    Public Const Quote As String = ChrW(3)
    Public Const Settlement As String = ChrW(4)
    Public Const TradeTick As String = ChrW(5)
    Public Const TPO_Ticks As String = ChrW(16)
    Public Const TPOO_Ticks As String = ChrW(17)
    Public Const TPOC_Ticks As String = ChrW(18)
    Public Const TPOOC_Ticks As String = ChrW(19)

    ''' <summary>
    ''' The start of the bar that closes at pdtCloseTime, truncated as the writers do: to the
    ''' second, minute (also TPO) or hour, the trade date for Day bars, and the time itself for
    ''' tick data.
    ''' </summary>
    Public Shared Function GetBarStartTime(ByVal pdtCloseTime As Date, ByVal pdtTradeDate As Date, ByVal penDataType As ChartDataType) As Date
        Select Case penDataType
            Case ChartDataType.Second
                Return New Date(pdtCloseTime.Year, pdtCloseTime.Month, pdtCloseTime.Day, pdtCloseTime.Hour, pdtCloseTime.Minute, pdtCloseTime.Second)
            Case ChartDataType.Minute, ChartDataType.TPO
                Return New Date(pdtCloseTime.Year, pdtCloseTime.Month, pdtCloseTime.Day, pdtCloseTime.Hour, pdtCloseTime.Minute, 0)
            Case ChartDataType.Hour
                Return New Date(pdtCloseTime.Year, pdtCloseTime.Month, pdtCloseTime.Day, pdtCloseTime.Hour, 0, 0)
            Case ChartDataType.Day
                Return pdtTradeDate.Date
            Case Else
                Return pdtCloseTime
        End Select
    End Function

End Class
