Imports T4.Messages

''' <summary>
''' A chart data request whose data arrives over several trading days. ChartDataComplete fires once
''' all days have been returned.
''' </summary>
Public Interface IChartDataRequest

#Region "Events"

    'Occurs when all the data (collected over a number of trading days) has been returned for a chart data request
    Event ChartDataComplete(ByVal poRequest As IChartDataRequest)

#End Region

    ReadOnly Property Status() As ChartDataRequestStatus
    ReadOnly Property RequestedDataType() As ChartDataType
    ReadOnly Property RequestID() As String
    ReadOnly Property StatusMessage() As String

    'Details of original request
    ReadOnly Property TradeDatesRequested() As DateRange
    ''' <summary>
    ''' Compare this with TradeDatesRequested to see how far the request has progressed.
    ''' </summary>
    ReadOnly Property TradeDatesProcessed() As DateRange
    ReadOnly Property RequestedStartTime() As DateTime
    ReadOnly Property RequestedEndTime() As DateTime

    'Chart Data
    ReadOnly Property Data() As MarketChartData
    ReadOnly Property TradeDaysProcessed() As Integer

    'Performance Data
    ReadOnly Property TotalProcessTime() As Decimal

    Function GetMarket(ByVal psMarketID As String) As Market

End Interface
