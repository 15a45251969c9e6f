' Wraps the latest contract-details message and exposes its fields as read-only properties, so
' every getter reads from whichever message ProcessContractDetails last stored. ContractList
' creates each Contract and feeds it detail messages; each message replaces the stored one,
' refreshes the relation list, then raises ContractUpdate. Market lists are built and refreshed on
' first access and cached after that. Chart-data requests are queued on the thread pool and the
' request object is returned at once; volume results come back through
' ProcessMarketTradeVolumeData, which raises either ChartDataResponse or ChartDataRequestFailed.
' Locking uses either this instance's own monitor or the host's, chosen by the host's locking
' mode.
Imports System.Threading
Imports T4.Messages

Public Class Contract
    Public Delegate Sub ContractUpdateEventHandler(ByVal poContract As Contract)
    Public Delegate Sub ChartDataResponseEventHandler(ByVal poContract As Contract, ByVal poContractData As ContractChartData)
    Public Delegate Sub ChartDataRequestFailedEventHandler(ByVal poContract As Contract, ByVal psRequestID As String)

    Public Event ContractUpdate As ContractUpdateEventHandler
    Public Event ChartDataResponse As ChartDataResponseEventHandler
    Public Event ChartDataRequestFailed As ChartDataRequestFailedEventHandler

    Private moList As ContractList
    Private moData As MarketData
    ''' <summary>
    ''' Starts as a new, empty message so the getters have an object to read before the first
    ''' details arrive.
    ''' </summary>
    Private moDetails As New MsgContractDetails2
    ''' <summary>
    ''' Both market lists stay Nothing until Markets or ExpiredMarkets is first read.
    ''' </summary>
    Private moMarkets As MarketList
    Private moExpiredMarkets As MarketList
    Private moRelations As ContractRelationList
    Private moExchange As Exchange

    ''' <summary>Get the trade date for the specified tiem using the day change settings for this contract.</summary>
    Public Function GetTradeDate() As Date
        ' Uses the host's RemoteTime as "now", so the trade date follows that clock rather than
        ' the local one.
        Return MarketUtil.GetTradeDate(moDetails.DayChangeTime, moDetails.DayChangeTimeExceptions, Me.Host.RemoteTime)
    End Function

    ''' <summary>Get the trade date for the specified tiem using the day change settings for this contract.</summary>
    Public Function GetTradeDate(ByVal pdTime As Date) As Date
        ' Applies the same day-change rules to a caller-supplied time instead of the host's
        ' RemoteTime.
        Return MarketUtil.GetTradeDate(moDetails.DayChangeTime, moDetails.DayChangeTimeExceptions, pdTime)
    End Function

    Public ReadOnly Property DayChangeTime() As Date
        Get
            Return moDetails.DayChangeTime
        End Get
    End Property
    Public ReadOnly Property DayChangeTimeExceptions() As String
        Get
            Return moDetails.DayChangeTimeExceptions
        End Get
    End Property

    Public ReadOnly Property Currency() As String
        Get
            Return moDetails.Currency
        End Get
    End Property

    Public ReadOnly Property Category() As CategoryType
        Get
            Return moDetails.Category
        End Get
    End Property

    Public ReadOnly Property YieldYears() As Integer
        Get
            Return moDetails.YieldYears
        End Get
    End Property
    Public ReadOnly Property YieldParValue() As Double
        Get
            Return moDetails.YieldParValue
        End Get
    End Property
    Public ReadOnly Property YieldRate() As Double
        Get
            Return moDetails.YieldRate
        End Get
    End Property
    Public ReadOnly Property YieldValueDenominator() As Integer
        Get
            Return moDetails.YieldValueDenominator
        End Get
    End Property
    Public ReadOnly Property YieldRedemption() As Double
        Get
            Return moDetails.YieldRedemption
        End Get
    End Property
    Public ReadOnly Property YieldPaymentsPerYear() As Double
        Get
            Return moDetails.YieldPaymentsPerYear
        End Get
    End Property
    Public ReadOnly Property YieldBasis() As Integer
        Get
            Return moDetails.YieldBasis
        End Get
    End Property

    Friend Sub New(ByVal poList As ContractList, _
                   ByVal poData As MarketData, _
                   ByVal poExchange As Exchange)
        moList = poList
        moData = poData
        moExchange = poExchange
        ' The relation list is created once and kept for the contract's lifetime;
        ' ProcessContractDetails updates this same object, so callers holding Relations keep a
        ' live reference.
        moRelations = New ContractRelationList(moData.Host, Me)
    End Sub

    Friend Sub ProcessContractDetails(ByVal poMessage As MsgContractDetails2)
        ' The lock is taken only in TreeBeneath mode. The Finally checks the mode again, so the
        ' mode must not change between entry and exit, or the Enter and Exit calls would not pair
        ' up.
        Try
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("Contract::ProcessContractDetails")
            End If

            ' The whole message replaces the stored details and nothing is merged, so every
            ' property reflects only this latest message.
            moDetails = poMessage

            ' Runs after the details are stored and before the event, so handlers see the new
            ' details and the new relations together.
            moRelations.ProcessContractRelationDetails(poMessage)

            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Contract::ProcessContractDetails raising ContractUpdate", "API")
            ' In TreeBeneath mode this is raised while the lock is still held, so handlers run
            ' inside it.
            RaiseEvent ContractUpdate(Me) 'Whole contract changed
        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("Contract::ProcessContractDetails")
            End If
        End Try
    End Sub

    Friend Sub SendMessage(ByVal poMessage As T4.Messages.Message)
        moData.SendMessage(poMessage)
    End Sub

    Public ReadOnly Property Host() As Host
        Get
            Return moData.Host
        End Get
    End Property

    Public ReadOnly Property ExchangeID() As String
        Get
            Return moDetails.ExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID() As String
        Get
            Return moDetails.ContractID
        End Get
    End Property

    Public ReadOnly Property ContractType() As ContractType
        Get
            Return moDetails.ContractType
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return moDetails.Description
        End Get
    End Property

    Public ReadOnly Property Markets() As MarketList
        Get
            ' Built once and cached; later reads return the same list without calling Refresh
            ' again.
            If moMarkets Is Nothing Then
                ' Uses the exchange and contract IDs held at first access. The only difference
                ' from ExpiredMarkets is the last argument, False here and True there.
                moMarkets = New MarketList(moData, moDetails.ExchangeID, moDetails.ContractID, 0, -1, -1, False)
                moMarkets.Refresh()
            End If
            Return moMarkets
        End Get
    End Property
    Public ReadOnly Property ExpiredMarkets() As MarketList
        Get
            If moExpiredMarkets Is Nothing Then
                moExpiredMarkets = New MarketList(moData, moDetails.ExchangeID, moDetails.ContractID, 0, -1, -1, True)
                moExpiredMarkets.Refresh()
            End If
            Return moExpiredMarkets
        End Get
    End Property

    Public ReadOnly Property Relations() As ContractRelationList
        Get
            Return moRelations
        End Get
    End Property

    Public ReadOnly Property Enabled() As Boolean
        Get
            Return Not moDetails.Disabled
        End Get
    End Property


    Public ReadOnly Property Exchange() As Exchange
        Get
            Return moExchange
        End Get
    End Property

#Region " Locking "
    ''' <summary>
    ''' Private monitor used in every locking mode except Host.
    ''' </summary>
    Private ReadOnly moSyncRoot As New Object
    ''' <summary>Get an object suitable for performing SyncLock's with. NOTE: May actually be the host's SyncLock, depending on the locking scheme in use.</summary>
    Public ReadOnly Property SyncRoot() As Object
        Get
            ' In Host mode all contracts share the host's lock, so locking one contract also
            ' blocks anything else that uses the host lock.
            If moData.Host.Locking = Host.LockingMode.Host Then
                Return moData.Host.SyncRoot
            Else
                Return moSyncRoot
            End If
        End Get
    End Property
    ''' <summary>
    ''' EnterLock and ExitLock must be paired on the same thread, because Monitor.Exit requires the
    ''' calling thread to own the lock.
    ''' </summary>
    Public Sub EnterLock()
        EnterLock("")
    End Sub
    Public Sub EnterLock(ByVal psTag As String)
        ' With verbose lock tracing, the wait to acquire the lock is timed. A wait over 1 ms is
        ' logged under the "Warning" category instead of "API".
        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("Conract::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag), "API")
            Dim oTimer As New PerformanceTimer(True)
            System.Threading.Monitor.Enter(SyncRoot)
            Trace.WriteLine(String.Format("Contract::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, Convert.ToInt32(oTimer.StopMilliseconds)), IIf(Convert.ToInt32(oTimer.StopMilliseconds) > 1, "Warning", "API"))
        Else
            System.Threading.Monitor.Enter(SyncRoot)
        End If
    End Sub
    Public Sub ExitLock()
        ExitLock("")
    End Sub
    Public Sub ExitLock(ByVal psTag As String)
        ' Exiting the lock is traced and timed the same way as entering it.
        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("Contract::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag), "API")
            Dim oTimer As New PerformanceTimer(True)
            System.Threading.Monitor.Exit(SyncRoot)
            Trace.WriteLine(String.Format("Contract::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, Convert.ToInt32(oTimer.StopMilliseconds)), IIf(Convert.ToInt32(oTimer.StopMilliseconds) > 1, "Warning", "API"))
        Else
            System.Threading.Monitor.Exit(SyncRoot)
        End If
    End Sub
#End Region

#Region " Chart data "

    ''' <summary>
    ''' Returns the request object at once. ProcessRequest then runs later on a thread-pool thread,
    ''' off the caller's thread.
    ''' </summary>
    Public Function BeginRequestChartData(ByVal pdtStartDate As Date, _
                                          ByVal pdtEndDate As Date, _
                                          ByVal penDataType As ChartDataType, _
                                          ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest

        'ChartDataBatchRequests require that dates be specified with times at
        'midnight so that only a complete day will be returned. The following lines
        'allow us to use whatever date the users wants however...
        pdtStartDate = pdtStartDate.Date
        pdtEndDate = pdtEndDate.Date

        Dim oRequest As New ChartDataBatchRequest(Me, penDataType, pdtStartDate, pdtEndDate, poCallback)

        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf oRequest.ProcessRequest)

        Return oRequest

    End Function

    ''' <summary>
    ''' Unlike the first overload, this one does not truncate the dates, and it passes the separate
    ''' start and end times through to the request.
    ''' </summary>
    Public Function BeginRequestChartData(ByVal pdtStartDate As Date, _
                                          ByVal pdtEndDate As Date, _
                                          ByVal pdtStartTime As Date, _
                                          ByVal pdtEndTime As Date, _
                                          ByVal penDataType As ChartDataType, _
                                          ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest
        Dim oRequest As New ChartDataBatchRequest(Me, penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime, poCallback)

        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf oRequest.ProcessRequest)

        Return oRequest

    End Function


    ''' <summary>
    ''' Uses the same pattern: the request is queued on the thread pool and the request object is
    ''' returned before any work is done.
    ''' </summary>
    Public Function BeginRequestActiveMarket(ByVal pdTradeDate As Date, _
                                             ByVal poCallback As ActiveMarketRequest.ChartDataCompleteEventHandler) _
                                             As ActiveMarketRequest

        Dim oRequest As New ActiveMarketRequest(Me, pdTradeDate, poCallback)

        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf oRequest.ProcessRequest)

        Return oRequest

    End Function

    ''' <summary>
    ''' The volume request built here is the one ProcessMarketTradeVolumeData later receives to
    ''' raise ChartDataResponse or ChartDataRequestFailed.
    ''' </summary>
    Public Function BeginRequestMarketTradeVolumeData(ByVal pdTradeDate As Date, _
                                           ByVal poCallback As ChartDataMarketVolumeRequest.ChartDataCompleteEventHandler) _
                                            As ChartDataMarketVolumeRequest

        Dim oRequest As New ChartDataMarketVolumeRequest(Me, pdTradeDate, poCallback)

        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf oRequest.ProcessRequest)

        Return oRequest

    End Function

    ''' <summary>
    ''' Cursor over the per-market entries of a volume request. It starts before the first entry, so
    ''' NextMarket must return True before MarketID or TotalTradeVolume give a market's value.
    ''' </summary>
    Public Class ContractChartData
        Private moRequest As ChartDataMarketVolumeRequest
        Private mMarketEnumerator As IEnumerator

        Friend Sub New(ByVal poRequest As ChartDataMarketVolumeRequest)
            moRequest = poRequest
            ' The enumerator is taken once at construction and walks the request's Data from that
            ' point on.
            mMarketEnumerator = moRequest.Data.GetEnumerator
        End Sub

        ''' <summary>
        ''' Returns False once the cursor is past the last market; when Data is empty, the first
        ''' call already returns False.
        ''' </summary>
        Public Function NextMarket() As Boolean
            Return mMarketEnumerator.MoveNext
        End Function

        Public ReadOnly Property RequestID() As String
            Get
                Return moRequest.RequestID
            End Get
        End Property

        Public ReadOnly Property TradeDate() As Date
            Get
                Return moRequest.TradeDate
            End Get
        End Property

        Public ReadOnly Property ExchangeID() As String
            Get
                Return moRequest.Contract.ExchangeID
            End Get
        End Property

        Public ReadOnly Property ContractID() As String
            Get
                Return moRequest.Contract.ContractID
            End Get
        End Property

        Public ReadOnly Property MarketID() As String
            Get
                ' Reading Current with no current entry throws, and the Catch turns that into
                ' Nothing.
                Try
                    Return DirectCast(mMarketEnumerator.Current, ChartDataMarketVolumeRequest.MarketTTV).MarketID
                Catch
                    Return Nothing
                End Try
            End Get
        End Property

        Public ReadOnly Property TotalTradeVolume() As Integer
            Get
                Try
                    ' With no current entry this returns Nothing, which for an Integer is 0, so
                    ' "no market" and a zero volume look the same.
                    Return DirectCast(mMarketEnumerator.Current, ChartDataMarketVolumeRequest.MarketTTV).TTV
                Catch
                    Return Nothing
                End Try
            End Get
        End Property


    End Class

    ''' <summary>
    ''' Any status other than Complete is logged and reported through ChartDataRequestFailed with
    ''' only the request ID. No chart-data object is built in that case.
    ''' </summary>
    Friend Sub ProcessMarketTradeVolumeData(ByVal poRequest As ChartDataMarketVolumeRequest)

        If poRequest.Status <> ChartDataRequestStatus.Complete Then
            Tracing.WarnTrace("Contract.ProcessMarketTradeVolumeData(), Chart data request failed, RequestID: {0}, Status: {1}, Message: {2}", _
                              poRequest.RequestID, poRequest.Status, poRequest.StatusMessage)
            RaiseEvent ChartDataRequestFailed(Me, poRequest.RequestID)
            Exit Sub
        End If

        Tracing.Trace("Contract.ProcessMarketTradeVolumeData(), Chart data request successful, RequestID: {0}", poRequest.RequestID)

        ' Every handler receives this same ContractChartData object and its single cursor, so a
        ' handler that advances it moves it for the others too.
        RaiseEvent ChartDataResponse(Me, New ContractChartData(poRequest))

    End Sub


#End Region

    Public Overrides Function ToString() As String
        ' Returns the Description, the same value ContractComparer sorts by.
        Return Description
    End Function


End Class
