''' <summary>
''' Describes a chart-data request. Callers read its ID, status and status text, the market, and the
''' requested versus processed date and time ranges. They also read the resulting MarketChartData,
''' the count of processed trade days and the total processing time, and can subscribe to
''' ChartDataComplete.
''' </summary>
Public Interface IChartDataRequest

    ''' <summary>
    ''' Request has completed or errored.
    ''' </summary>
    ''' <param name="poRequest">The instance of the request.</param>
    Event ChartDataComplete(ByVal poRequest As IChartDataRequest)

    ReadOnly Property Status() As ChartDataRequestStatus

    ReadOnly Property RequestedDataType As ChartDataType

    ReadOnly Property RequestID() As String

    ReadOnly Property StatusMessage As String

    ReadOnly Property Market() As Market

    ReadOnly Property TradeDatesRequested() As DateRange

    ReadOnly Property TradeDatesProcessed() As DateRange

    Function GetMarket(ByVal psMarketID As String) As Market

    ReadOnly Property RequestedStartTime() As DateTime

    ReadOnly Property RequestedEndTime() As DateTime

    ReadOnly Property Data() As MarketChartData

    ReadOnly Property TradeDaysProcessed() As Integer

    ReadOnly Property TotalProcessTime() As Decimal

End Interface
