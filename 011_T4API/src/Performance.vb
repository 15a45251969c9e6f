' Keeps a set of in-memory counters for ping time, subscribed markets and accounts, update rates
' and order response times, and samples them from a background thread. The public Increment,
' Decrement and Update methods only change a counter's current value, and each does nothing while
' its counter is Nothing. On each pass the thread reads process CPU and memory use and takes one
' sample from every counter. Once a minute it logs each counter's sample, high, low and average,
' then resets those statistics. Dispose stops the thread by raising a flag and waiting until the
' thread clears its own reference.
Imports System.Diagnostics
Imports T4Connection
Imports System.Threading

Friend Class Performance
    'If you want to change the names of any of these counters, change the constants below.
    Implements IDisposable

    'Counter wrappers - not all used.
    Private Class Counter

        Public ReadOnly Name As String
        Public ReadOnly CounterType As PerformanceCtrType
        Public ReadOnly Instance As String
        Public ReadOnly Factor As Double
        Private mlCurrentValue As Int64 = 0
        Private mlLastValue As Int64 = 0
        Private mlSample As Int64 = 0
        Private mlHigh As Int64 = 0I
        Private mlLow As Int64 = 0I
        Private mlSampleTotal As Int64 = 0
        Private mlSampleCount As Int64 = 0

        Sub New(ByVal psName As String, ByVal penType As PerformanceCtrType, Optional ByVal psInstance As String = "_Total", Optional ByVal pdblFactor As Double = 1)
            Name = psName
            CounterType = penType
            Instance = psInstance
            Factor = pdblFactor
        End Sub

        Sub Increment()
            mlCurrentValue += 1
        End Sub
        Sub IncrementBy(ByVal plCount As Long)
            mlCurrentValue += plCount
        End Sub
        Sub Decrement()
            mlCurrentValue -= 1
        End Sub

        Property Value() As Long
            Get
                Value = mlCurrentValue
            End Get
            Set(ByVal value As Long)
                mlCurrentValue = value
            End Set
        End Property

        ''' <summary>
        ''' Turns the running value into one sample according to CounterType, then folds it into the
        ''' high, low, total and count. For RateOfCountsPerSecond32 the sample is the growth since
        ''' the previous call, and the baseline moves forward: current 1500 and last 1200 give 300,
        ''' then last becomes 1500. CounterDeltaPerSample also takes the growth, but its baseline
        ''' moves only in ResetHighLow, so it counts from the last reset. Other types sample the
        ''' value as it stands. Math.Max keeps a drop in the value from producing a negative sample.
        ''' </summary>
        Function NextSample() As Long

            Select Case CounterType

                Case PerformanceCtrType.RateOfCountsPerSecond32
                    NextSample = Math.Max(0, mlCurrentValue - mlLastValue)
                    mlLastValue = mlCurrentValue

                Case PerformanceCtrType.CounterDeltaPerSample
                    NextSample = Math.Max(0, mlCurrentValue - mlLastValue)

                Case Else
                    NextSample = mlCurrentValue
            End Select

            ' A high of zero counts as no sample yet, so the next sample sets both high and low.
            ' With samples 0, 5 and 3, the 0 leaves high at zero, the 5 sets high and low to 5,
            ' and the 3 lowers low to 3. A zero sample therefore never becomes the low.
            If mlHigh = 0 Then
                mlHigh = NextSample
                mlLow = NextSample
            Else
                If NextSample > mlHigh Then
                    mlHigh = NextSample
                End If
                If NextSample < mlLow Then
                    mlLow = NextSample
                End If
            End If
            mlSampleCount += 1
            mlSampleTotal += NextSample
            mlSample = NextSample
        End Function

        ReadOnly Property Sample() As Long
            Get
                Sample = CLng(mlSample * Factor)
            End Get
        End Property

        ReadOnly Property HighValue() As Long
            Get
                HighValue = CLng(mlHigh * Factor)
            End Get
        End Property

        ReadOnly Property LowValue() As Long
            Get
                LowValue = CLng(mlLow * Factor)
            End Get
        End Property

        ReadOnly Property Average() As Long
            Get
                ' Math.Max guards the division when no samples have been taken, giving 0. A total
                ' of 90 over 3 samples with Factor 1 gives 30.
                Average = CLng(mlSampleTotal * Factor / Math.Max(1, mlSampleCount))
            End Get
        End Property
        ''' <summary>
        ''' Clears the statistics for a new logging window but leaves the running value alone, so
        ''' count-type counters carry on from where they were.
        ''' </summary>
        Sub ResetHighLow()
            mlHigh = 0
            mlLow = 0
            mlSampleCount = 0
            mlSampleTotal = 0
            'reset lastvalue for 'difference' counters on reset.
            If CounterType = PerformanceCtrType.CounterDeltaPerSample Then
                mlLastValue = mlCurrentValue
            End If
        End Sub

        ''' <summary>
        ''' Maps the internal counter kind onto the System.Diagnostics type. Only the rate kind maps
        ''' to a rate, and every other kind maps to NumberOfItems32.
        ''' </summary>
        Friend ReadOnly Property PerformanceCounterType() As PerformanceCounterType
            Get
                Select Case CounterType
                    Case PerformanceCtrType.RateOfCountsPerSecond32
                        Return System.Diagnostics.PerformanceCounterType.RateOfCountsPerSecond32
                    Case Else
                        Return System.Diagnostics.PerformanceCounterType.NumberOfItems32
                End Select
            End Get
        End Property
    End Class

    'Ping time.
    Private moPingTime As Performance.Counter
    Private Const mcsPingTime As String = "PingTime"

    'MarketDataCount/Updates
    Private moMarketCount As Performance.Counter
    Private Const mcsMarketCount As String = "MarketsSubscribed"
    Private moMarketUpdates As Performance.Counter
    Private Const mcsMarketUpdates As String = "MarketUpdates"

    'AccountData
    Private moAccountCount As Performance.Counter
    Private Const mcsAccountCount As String = "AccountsSubscribed"
    Private moAccountUpdates As Performance.Counter
    Private Const mcsAccountUpdates As String = "AccountUpdates"

    'Order updates
    Private moOrderUpdates As Performance.Counter
    Private Const mcsOrderUpdates As String = "OrderUpdates"

    'Time for the order and returns to be confirmed
    Private moOrderSubmissionSpeed As Performance.Counter
    Private Const mcsOrderSubmissionSpeed As String = "OrderSubmissionSpeed"
    Private moOrderRevisionSpeed As Performance.Counter
    Private Const mcsOrderRevisionSpeed As String = "OrderRevisionSpeed"
    Private moOrderPullSpeed As Performance.Counter
    Private Const mcsOrderPullSpeed As String = "OrderPullSpeed"

    'CPU/Mem.
    Private moProcess As System.Diagnostics.Process
    Private moCPUThread As System.Threading.Thread
    Private mbStopping As Boolean
    Private mdLastTimer As Date
    Private mtLastCPUTicks As TimeSpan
    Private miTimer As Integer
    Private miNumberOfProcessors As Integer
    Private miCPUUsage As Integer
    Private mlMemUsage As Long
    Private mbCPUErrorLogged As Boolean
    Private mdLastSave As Date

    Public Sub Dispose() Implements IDisposable.Dispose
        StopCPU()
    End Sub

    ''' <summary>
    ''' Builds every counter and zeroes it. Until this runs, the public update methods skip their
    ''' counters. An exception here is logged as a warning and not thrown.
    ''' </summary>
    Private Sub CreateWriteCounters()
        Try
            Trace.WriteLine("Performance::CreateWriteCounters Creating Counters", gcsCatagory)
            moPingTime = New Performance.Counter(mcsPingTime, PerformanceCtrType.NumberOfItems32)
            moMarketCount = New Performance.Counter(mcsMarketCount, PerformanceCtrType.NumberOfItems32)
            moMarketUpdates = New Performance.Counter(mcsMarketUpdates, PerformanceCtrType.RateOfCountsPerSecond32)
            moAccountCount = New Performance.Counter(mcsAccountCount, PerformanceCtrType.NumberOfItems32)
            moAccountUpdates = New Performance.Counter(mcsAccountUpdates, PerformanceCtrType.RateOfCountsPerSecond32)
            moOrderUpdates = New Performance.Counter(mcsOrderUpdates, PerformanceCtrType.RateOfCountsPerSecond32)

            moOrderSubmissionSpeed = New Performance.Counter(mcsOrderSubmissionSpeed, PerformanceCtrType.NumberOfItems32)
            moOrderRevisionSpeed = New Performance.Counter(mcsOrderRevisionSpeed, PerformanceCtrType.NumberOfItems32)
            moOrderPullSpeed = New Performance.Counter(mcsOrderPullSpeed, PerformanceCtrType.NumberOfItems32)


            moPingTime.Value = 0
            moMarketCount.Value = 0
            moMarketUpdates.Value = 0
            moAccountCount.Value = 0
            moAccountUpdates.Value = 0
            moOrderUpdates.Value = 0

            moOrderSubmissionSpeed.Value = 0
            moOrderRevisionSpeed.Value = 0
            moOrderPullSpeed.Value = 0
            Trace.WriteLine("Performance::CreateWriteCounters Created Counters", gcsCatagory)

        Catch ex As Exception
            Trace.WriteLine("Performance::CreateWriteCounters Error: " & ex.Message, gcsWarningCatagory)
        End Try
    End Sub

    Sub UpdatePingTime(ByVal piPingTime As Integer)
        If Not moPingTime Is Nothing Then
            moPingTime.Value = piPingTime
        End If
    End Sub
    Sub IncrementMarketUpdates()
        If Not moMarketUpdates Is Nothing Then
            moMarketUpdates.Increment()
        End If
    End Sub


    Sub IncrementAccountUpdates()
        If Not moAccountUpdates Is Nothing Then
            moAccountUpdates.Increment()
        End If
    End Sub
    Sub IncrementOrderUpdates()
        If Not moOrderUpdates Is Nothing Then
            moOrderUpdates.Increment()
        End If
    End Sub
    Sub IncrementAccountCount()
        If Not moAccountCount Is Nothing Then
            moAccountCount.Increment()
        End If
    End Sub
    Sub DecrementAccountCount()
        If Not moAccountCount Is Nothing Then
            moAccountCount.Decrement()
        End If
    End Sub
    Sub IncrementMarketCount()
        If Not moMarketCount Is Nothing Then
            moMarketCount.Increment()
        End If
    End Sub
    Sub DecrementMarketCount()
        If Not moMarketCount Is Nothing Then
            moMarketCount.Decrement()
        End If
    End Sub

    ''' <summary>
    ''' Stores a measured response time in the counter that matches the kind of request: submission,
    ''' revision or pull. Other request kinds are ignored. Any exception is swallowed, so a missing
    ''' counter leaves the call with no effect.
    ''' </summary>
    Public Sub UpdateOrderSpeed(ByVal plSpeed As Long, ByVal psExchangeID As String, ByVal penResponse As ResponsePending)

        Try
            Select Case penResponse
                Case ResponsePending._InsertMarketOrder
                    moOrderSubmissionSpeed.Value = plSpeed

                Case ResponsePending._ReviseOrder
                    moOrderRevisionSpeed.Value = plSpeed

                Case ResponsePending._DeleteOrder
                    moOrderPullSpeed.Value = plSpeed

                Case Else
                    'nothing was changed for speed on these other functions.
            End Select
        Catch ex As Exception

        End Try
    End Sub

    Public ReadOnly Property CPUUsage() As Integer
        Get
            CPUUsage = miCPUUsage
        End Get
    End Property

    ''' <summary>
    ''' Takes the processor count from the NUMBER_OF_PROCESSORS environment variable and uses it
    ''' only if it is numeric and positive. It stamps the start time as the first timing baseline
    ''' and then starts the sampling thread.
    ''' </summary>
    Private Sub StartCPU()
        Dim lsProcessors As String
        Try
            moProcess = Process.GetCurrentProcess
            lsProcessors = Environment.GetEnvironmentVariable("NUMBER_OF_PROCESSORS")
            If IsNumeric(lsProcessors) AndAlso Convert.ToInt32(lsProcessors) > 0 Then
                miNumberOfProcessors = Convert.ToInt32(lsProcessors)
            End If
            mdLastTimer = Now
            moCPUThread = New Thread(AddressOf OnCPUThread)
            moCPUThread.Name = "Performance"
            moCPUThread.Start()
        Catch ex As Exception
            Trace.WriteLine("Performance::StartCPU Error: " & ex.ToString, gcsErrorCatagory)
        End Try

    End Sub

    ''' <summary>
    ''' Returns at once if the thread never started. Otherwise it asks the loop to end and polls
    ''' every 100 ms until the thread's Finally block sets moCPUThread to Nothing.
    ''' </summary>
    Private Sub StopCPU()
        Try
            If Not (moCPUThread Is Nothing) Then
                mbStopping = True
                While Not moCPUThread Is Nothing
                    Thread.Sleep(100)
                End While
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub OnCPUThread()
        Try

            Dim lsMemoryGC As String
            Dim lsDetail As String
            Dim totalCPUTime As TimeSpan
            Dim CPUUsage As Integer
            Dim liGen As Integer


            Try
                While Not mbStopping

                    ' Checks the clock on each 100 ms wake-up and does a full pass only once
                    ' miTimer milliseconds have passed since the last CPU reading.
                    If Now >= mdLastTimer.AddMilliseconds(miTimer) Then
                        Try
                            moProcess.Refresh()

                            totalCPUTime = moProcess.TotalProcessorTime

                            ' The first pass only records the processor-time baseline. The elapsed
                            ' time for the first real reading is therefore measured from the time
                            ' stamped in StartCPU.
                            If mtLastCPUTicks.Ticks = 0 Then
                                mtLastCPUTicks = totalCPUTime
                            Else
                                ' Processor time used since the last reading is taken as a
                                ' percentage of wall time, rounded, then split across processors.
                                ' For example, 1234 ms of CPU over 1000 ms gives 123.4, plus 0.5
                                ' is 123.9, which rounds to 124. Divided by 4 processors that
                                ' gives 31. The Min below caps the stored value at 100.
                                CPUUsage = CInt((CInt(totalCPUTime.Subtract(mtLastCPUTicks).TotalMilliseconds * 100 / Math.Max(1, (Now.Subtract(mdLastTimer)).TotalMilliseconds) + 0.5) / miNumberOfProcessors))
                                mdLastTimer = Now
                                miCPUUsage = Math.Min(100, CPUUsage)
                                mtLastCPUTicks = totalCPUTime
                            End If
                            ' Converts the working set from bytes to whole megabytes, so 157286400
                            ' bytes gives 150.
                            mlMemUsage = CLng(moProcess.WorkingSet64 / (1024 * 1024))

                            lsMemoryGC = String.Format("GCMem: {0:#,###,##0}mb", CDbl(GC.GetTotalMemory(False) / (1024 * 1024)))
                            For liGen = 0 To GC.MaxGeneration
                                lsMemoryGC = String.Format("{0}, GCGen{1}: {2}", lsMemoryGC, liGen, GC.CollectionCount(liGen))
                            Next liGen

                            Trace.WriteLine(String.Format("Performance::OnCPUThread CPU Usage: [{0}%], Memory Usage: {1:#,###,##0}mb, {2}", miCPUUsage, mlMemUsage, lsMemoryGC), gcsCatagory)

                            ' Each counter must exist by now. A Nothing counter raises an
                            ' exception that the catch below handles, and that ends the thread.
                            moPingTime.NextSample()
                            moMarketCount.NextSample()
                            moMarketUpdates.NextSample()
                            moAccountCount.NextSample()
                            moAccountUpdates.NextSample()
                            moOrderUpdates.NextSample()

                            moOrderSubmissionSpeed.NextSample()
                            moOrderRevisionSpeed.NextSample()
                            moOrderPullSpeed.NextSample()

                            ' mdLastSave starts at its default date, so the first pass logs the
                            ' summary and resets. After that it does so at most once a minute.
                            If mdLastSave.AddMinutes(1) <= Now Then
                                If goSwitchTrace.TraceInfo Then
                                    lsDetail = "Performance::OnCPUThread" & vbCrLf
                                    lsDetail &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moPingTime.Name, moPingTime.Instance, moPingTime.Sample, moPingTime.HighValue, moPingTime.LowValue, moPingTime.Average, vbCrLf)
                                    lsDetail &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moMarketCount.Name, moMarketCount.Instance, moMarketCount.Sample, moMarketCount.HighValue, moMarketCount.LowValue, moMarketCount.Average, vbCrLf)
                                    lsDetail &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moMarketUpdates.Name, moMarketUpdates.Instance, moMarketUpdates.Sample, moMarketUpdates.HighValue, moMarketUpdates.LowValue, moMarketUpdates.Average, vbCrLf)
                                    lsDetail &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moAccountCount.Name, moAccountCount.Instance, moAccountCount.Sample, moAccountCount.HighValue, moAccountCount.LowValue, moAccountCount.Average, vbCrLf)
                                    lsDetail &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moAccountUpdates.Name, moAccountUpdates.Instance, moAccountUpdates.Sample, moAccountUpdates.HighValue, moAccountUpdates.LowValue, moAccountUpdates.Average, vbCrLf)
                                    lsDetail &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moOrderUpdates.Name, moOrderUpdates.Instance, moOrderUpdates.Sample, moOrderUpdates.HighValue, moOrderUpdates.LowValue, moOrderUpdates.Average, vbCrLf)

                                    lsDetail &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moOrderSubmissionSpeed.Name, moOrderSubmissionSpeed.Instance, moOrderSubmissionSpeed.Sample, moOrderSubmissionSpeed.HighValue, moOrderSubmissionSpeed.LowValue, moOrderSubmissionSpeed.Average, vbCrLf)
                                    lsDetail &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moOrderRevisionSpeed.Name, moOrderRevisionSpeed.Instance, moOrderRevisionSpeed.Sample, moOrderRevisionSpeed.HighValue, moOrderRevisionSpeed.LowValue, moOrderRevisionSpeed.Average, vbCrLf)
                                    lsDetail &= String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moOrderPullSpeed.Name, moOrderPullSpeed.Instance, moOrderPullSpeed.Sample, moOrderPullSpeed.HighValue, moOrderPullSpeed.LowValue, moOrderPullSpeed.Average, vbCrLf)
                                    Trace.WriteLine(lsDetail)
                                End If

                                ' Resets each counter after its figures are logged, or even when
                                ' the trace level skips the logging, so every summary covers only
                                ' its own window.
                                moPingTime.ResetHighLow()
                                moMarketCount.ResetHighLow()
                                moMarketUpdates.ResetHighLow()
                                moAccountCount.ResetHighLow()
                                moAccountUpdates.ResetHighLow()
                                moOrderUpdates.ResetHighLow()

                                moOrderSubmissionSpeed.ResetHighLow()
                                moOrderRevisionSpeed.ResetHighLow()
                                moOrderPullSpeed.ResetHighLow()

                                mdLastSave = Now

                            End If
                        Catch ex As Exception
                            ' Only the first error in the process lifetime is logged. The Return
                            ' then ends the thread, and the Finally still runs.
                            If goSwitchTrace.TraceError And mbCPUErrorLogged = False Then
                                mbCPUErrorLogged = True
                                Trace.WriteLine("Performance::OnCPUThread Error: " & ex.ToString, gcsErrorCatagory)
                            End If
                            Return
                        End Try
                    End If

                    Thread.Sleep(100)
                End While
            Catch ex As Exception
                Trace.WriteLine("Performance::OnCPUThread Error: " & ex.ToString, gcsErrorCatagory)
            End Try
        Finally
            ' Clearing the reference is the signal StopCPU waits for, so this must run on every
            ' way out of the thread.
            moCPUThread = Nothing
        End Try

    End Sub

End Class
