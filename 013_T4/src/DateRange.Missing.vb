Partial Public Class DateRange

    ''' <summary>
    ''' The empty range, as Shared Empty holds it.
    ''' </summary>
    Public Sub New()
        mbIsEmpty = True
    End Sub

    ''' <summary>
    ''' Both ends are kept as calendar days; the order is kept as given, so a reversed range can
    ''' be built and later Normalized.
    ''' </summary>
    Public Sub New(ByVal pdtStartDate As Date, ByVal pdtEndDate As Date)
        mdtStartDate = GetDate(pdtStartDate)
        mdtEndDate = GetDate(pdtEndDate)
    End Sub

End Class
