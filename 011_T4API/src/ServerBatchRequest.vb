Imports T4.Core

''' <summary>
''' Used to match chartdata responses from the server with the original request
''' </summary>
''' <remarks></remarks>
Friend Class ServerBatchRequest

    ''' <summary>
    ''' These fields are ReadOnly and set only in the constructor, so a request's ID and dates never
    ''' change once it is created.
    ''' </summary>
    Public ReadOnly RequestID As String
    Public ReadOnly RequestDates As DateRange
    Public ReadOnly Timer As PerformanceTimer

    Public Sub New(ByVal psReqID As String, ByVal poReqDates As DateRange)
        Me.RequestID = psReqID
        Me.RequestDates = poReqDates
        Timer = New PerformanceTimer(True)
    End Sub

End Class
