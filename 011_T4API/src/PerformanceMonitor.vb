' Relays trace, performance and port status data from the host connection to subscribers as
' events, and serialises its own work with a lock whose object depends on the host's locking mode.
' Callers opt in with SubscribeTrace or SubscribePerformance, which each send a subscribe message
' once and remember that they did. InitialiseConnectionData sends those subscriptions again each
' time it runs, so they carry over a new connection. Incoming messages arrive through
' ProcessTrace, which wraps them in read-only data classes before raising the matching event, or
' through the two performance handlers, which write the message XML to the trace. In TreeBeneath
' locking mode the connection and performance handlers run between EnterLock and ExitLock.
Imports T4.Messages

Public Class PerformanceMonitor
  Implements IDisposable

  '*****************************************************************************
  'Manages the performance monitoring process 
  '
  'Change:
  '8/03/2011 - Created
  '*****************************************************************************

  Private moHost As Host
  ''' <summary>
  ''' Set the first time SubscribeTrace runs and never cleared inside this class;
  ''' InitialiseConnectionData reads it to decide whether to resend the trace subscription.
  ''' </summary>
  Private mbTraceSubscribed As Boolean = False
  ''' <summary>
  ''' Same role as mbTraceSubscribed, for the performance subscription sent by SubscribePerformance.
  ''' </summary>
  Private mbPerformanceSubscribed As Boolean = False

#Region " Events "
  ''' <summary>
  ''' Raised only from ProcessTrace; handlers run synchronously on the calling thread before
  ''' ProcessTrace returns.
  ''' </summary>
  Public Event TraceMessage(ByVal poMessage As TraceMessageData)
  Public Event TracePerformance(ByVal poPerf As TracePerformanceData)
  Public Event TracePortStatus(ByVal poPerf As TracePortStatusData)
#End Region

#Region " Object Creation/Destruction "

  ''' <summary>
  ''' The host must be non-null, because the constructor already reads its Locking mode and every
  ''' lock and send goes through it.
  ''' </summary>
  Friend Sub New(ByVal poHost As Host)

    'Set up pointer to host
    moHost = poHost

    ' Both subscription flags are still False here, so nothing is sent on construction; the only
    ' effect is taking and releasing the lock in TreeBeneath mode.
    InitialiseConnectionData()

  End Sub

#End Region

#Region " IDisposable Interface "
  Public Sub Dispose() Implements System.IDisposable.Dispose

  End Sub

#End Region

#Region " Connection Data Initiation "

  '***************************************************************************
  'Subscription to the different trace messages
  '
  'Change:
  '17/05/2011 - Created
  '***************************************************************************

  Public Sub SubscribeTrace()

    'PerformanceMonitor only subscribes once
    If Not mbTraceSubscribed Then

      ' The flag is set before the send and the send result is not checked, so the subscription is
      ' recorded either way and a second call does nothing; InitialiseConnectionData repeats it on
      ' the next connection.
      mbTraceSubscribed = True

      Dim loMsg As New MsgTraceSubscribe
      moHost.SendMessage(loMsg, False)

    End If

  End Sub

  '***************************************************************************
  'Subscription to the performance messages
  '
  'Change:
  '17/05/2011 - Created
  '***************************************************************************

  Public Sub SubscribePerformance()

    'PerformanceMonitor only subscribes once
    If Not mbPerformanceSubscribed Then

      ' As in SubscribeTrace, the flag is recorded first so repeated calls send only one subscribe
      ' message.
      mbPerformanceSubscribed = True

      Dim loMsg As New MsgPerformanceSubscribe
      moHost.SendMessage(loMsg, False)

    End If

  End Sub

  '***************************************************************************
  'Receives notification from the other connection object that they
  'are connected.  Execution of this function should rebuild the connection
  'data (credit records, table subscriptions, security objects etc)
  '
  'Change:
  '27/07/2008 - Created
  '08/05/2009 - Moved MsgHostDetails to the InitialiseEntities routine
  '12/09/2011 - Re-subscribe to MsgTraceSubscribe
  '***************************************************************************
  Friend Sub InitialiseConnectionData()

    Try

      ' The lock is taken only in TreeBeneath mode, and the Finally block tests the mode again, so
      ' Locking must not change while this method runs or the enter and exit would not pair up.
      If moHost.Locking = Host.LockingMode.TreeBeneath Then
        EnterLock("PerformanceMonitor::InitialiseConnectionData")
      End If

      'Resend trace subscribe if required
      If mbTraceSubscribed Then

        ' Repeats the trace subscription on every call once SubscribeTrace has run, for example
        ' after a reconnect, so the caller does not have to subscribe again.
        Dim loMsg As New Messages.MsgTraceSubscribe
        moHost.SendMessage(loMsg, False)

      End If

      'Resend performance subscribe if required
      If mbPerformanceSubscribed Then

        ' Same resend for the performance subscription, independent of the trace flag, so either,
        ' both or neither message may go out.
        Dim loMsg As New Messages.MsgPerformanceSubscribe
        moHost.SendMessage(loMsg, False)

      End If

    Finally

      ' Runs even when a send throws, so a failed resend cannot leave SyncRoot held by this
      ' thread.
      If moHost.Locking = Host.LockingMode.TreeBeneath Then
        ExitLock("PerformanceMonitor::InitialiseConnectionData")
      End If

    End Try

  End Sub

  '***************************************************************************
  'Deinitialise any data relating to this connection
  '
  'Change:
  '24/08/2011 - Created
  '***************************************************************************
  Friend Sub DeInitialiseConnectionData()

  End Sub


#End Region

#Region " Message Processing "

  '***************************************************************************
  'Process a trace message
  '
  'Change:
  '05/10/2010 - Created
  '***************************************************************************
  Friend Sub ProcessTrace(ByVal poMessage As Message)

    'Based on the incoming message, raise the relevant event
    Select Case poMessage.MessageType

      'Formatting
      Case MessageType.ftFormattedMEssage
        ' The log line is gated by the events switch, so raising the event does no string work
        ' when verbose event tracing is off.
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("PerformanceMonitor::ProcessTrace raising TraceMessage", Tracing.Category.Component)
        ' TraceMessageData casts the message to MsgTraceMessage in its constructor, so a
        ' mismatched class throws InvalidCastException here before any handler runs; message types
        ' not listed in this Select raise no event at all.
        RaiseEvent TraceMessage(New TraceMessageData(poMessage))

      'Performance
      Case MessageType.ftPerformanceMulti
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("PerformanceMonitor::ProcessTrace raising TracePerformance", Tracing.Category.Component)
        ' The multi-server message is wrapped as a whole; individual server entries are only
        ' converted when a handler reads Item.
        RaiseEvent TracePerformance(New TracePerformanceData(poMessage))

      'Port Status
      Case MessageType.ftPortStatus
        If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("PerformanceMonitor::ProcessTrace raising TracePortStatus", Tracing.Category.Component)
        ' Port status messages are wrapped in TracePortStatusData, which casts to
        ' MsgTracePortStatus.
        RaiseEvent TracePortStatus(New TracePortStatusData(poMessage))
    End Select

  End Sub

  '***************************************************************************
  'Process a performance counter
  '
  'Change:
  '09/08/2011 - Created
  '***************************************************************************
  Friend Sub ProcessPerformanceCounter(ByVal poMessage As Message)

    Try

      If moHost.Locking = Host.LockingMode.TreeBeneath Then
        EnterLock("PerformanceMonitor::ProcessPerformanceCounter")
      End If

      ' The XML is written with no switch check and no category each time this runs; the lock only
      ' orders the write against other locked work in TreeBeneath mode.
      Trace.WriteLine(poMessage.ToXML)

    Finally

      If moHost.Locking = Host.LockingMode.TreeBeneath Then
        ExitLock("PerformanceMonitor::ProcessPerformanceCounter")
      End If

    End Try

  End Sub

  '***************************************************************************
  'Process a performance update
  '
  'Change:
  '09/08/2011 - Created
  '***************************************************************************
  Friend Sub ProcessPerformanceUpdate(ByVal poMessage As Message)

    Try

      If moHost.Locking = Host.LockingMode.TreeBeneath Then
        EnterLock("PerformanceMonitor::ProcessPerformanceUpdate")
      End If

      ' Same lock pattern and the same unconditional XML dump as ProcessPerformanceCounter.
      Trace.WriteLine(poMessage.ToXML)

    Finally

      If moHost.Locking = Host.LockingMode.TreeBeneath Then
        ExitLock("PerformanceMonitor::ProcessPerformanceUpdate")
      End If

    End Try

  End Sub

#End Region

#Region " Locking "

  '*********************************************************************
  'Obtain an object to SyncLock on in order to avoid
  'concurrency problems
  '
  'Change 
  '02/02/2011 - Created
  '*********************************************************************
  Private ReadOnly moSyncRoot As New Object()
  ''' <summary>
  ''' In Host mode the host's own SyncRoot is returned, so locking here contends with anything that
  ''' locks on the host; in any other mode a private object of this instance is used.
  ''' </summary>
  Public ReadOnly Property SyncRoot() As Object
    Get
      'The object to SyncLock on
      If moHost.Locking = Host.LockingMode.Host Then
        'Use the host object for state dependent SyncRoots
        Return moHost.SyncRoot
      Else
        ' Created once per instance and read-only, so every caller outside Host mode locks the
        ' same object.
        Return moSyncRoot
      End If
    End Get
  End Property

  '*********************************************************************
  'Enter the locking semaphore
  '
  'Change 
  '02/02/2011 - Created
  '21/08/2011 - Suppress warnings for performance timings
  '*********************************************************************
  Public Overloads Sub EnterLock()

    'Enter the lock without a tag
    EnterLock("")

  End Sub
  ''' <summary>
  ''' Monitor.Enter is reentrant, so one thread may nest EnterLock calls, but each one needs its own
  ''' ExitLock before another thread can enter.
  ''' </summary>
  Public Overloads Sub EnterLock(ByVal psTag As String)

    If goSwitchTrace_Locks.TraceVerbose Then

      'Log who is aquiring a lock and time how long it takes to acquire
      Trace.WriteLine(String.Format("PerformanceMonitor::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag), Tracing.Category.Component)
      ' Started before Monitor.Enter, so the reported figure is how long this thread waited for
      ' the lock.
      Dim loPerf = New PerformanceTimer(True)

      'Acquire the lock
      System.Threading.Monitor.Enter(SyncRoot)

      ' The category is chosen from the measured time: a 3 ms wait is written as "Warning", while
      ' 0 or 1 ms uses the component category "API". Threads are identified by hash code and Name,
      ' which shows empty for unnamed threads.
      Trace.WriteLine(String.Format("PerformanceMonitor::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag, CInt(loPerf.StopMilliseconds)), CStr(IIf(CInt(loPerf.StopMilliseconds) > 1, "Warning", Tracing.Category.Component)))

    Else

      'Just gain the lock
      System.Threading.Monitor.Enter(SyncRoot)

    End If

  End Sub

  '*********************************************************************
  'Leave the locking semaphore
  '
  'Change 
  '02/02/2011 - Created
  '21/08/2011 - Suppress warnings for performance timings
  '*********************************************************************
  Public Sub ExitLock()

    'Exit the lock without a tag
    ExitLock("")

  End Sub
  ''' <summary>
  ''' Must run on the thread that entered, with the same Locking mode, because SyncRoot is read
  ''' again here; Monitor.Exit throws SynchronizationLockException when this thread does not hold
  ''' that object.
  ''' </summary>
  Public Sub ExitLock(ByVal psTag As String)

    If goSwitchTrace_Locks.TraceVerbose Then

      'Log who is releasing a lock and time how long it takes to release
      Trace.WriteLine(String.Format("PerformanceMonitor::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag), Tracing.Category.Component)
      ' Here the timer spans only Monitor.Exit, so the figure is the time to release, not a wait
      ' for other threads.
      Dim loPerf = New PerformanceTimer(True)

      'Leave the locking semaphore
      System.Threading.Monitor.Exit(SyncRoot)

      Trace.WriteLine(String.Format("PerformanceMonitor::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag, CInt(loPerf.StopMilliseconds)), CStr(IIf(CInt(loPerf.StopMilliseconds) > 1, "Warning", Tracing.Category.Component)))

    Else

      'Just release the semaphore
      System.Threading.Monitor.Exit(SyncRoot)

    End If

  End Sub

#End Region

#Region " Event Data "

  'Data of a formatted trace message
  Public Class TraceMessageData

    ''' <summary>
    ''' The wrapped message is read on every property access; no values are copied out at
    ''' construction.
    ''' </summary>
    Private moMsg As MsgTraceMessage

    Friend Sub New(ByVal poMessage As Message)
      ' CType throws InvalidCastException when the message is not a MsgTraceMessage, so a mismatch
      ' fails at construction rather than on the first property read.
      moMsg = CType(poMessage, MsgTraceMessage)
    End Sub

    Public ReadOnly Property MachineName() As String
      Get
        Return moMsg.MachineName
      End Get
    End Property
    Public ReadOnly Property Category() As String
      Get
        Return moMsg.Category
      End Get
    End Property
    Public ReadOnly Property Message() As String
      Get
        Return moMsg.Message
      End Get
    End Property
    Public ReadOnly Property MessageID() As String
      Get
        Return moMsg.MessageID
      End Get
    End Property
    Public ReadOnly Property Thread() As String
      Get
        Return moMsg.Thread
      End Get
    End Property
    Public ReadOnly Property Time() As DateTime
      Get
        Return moMsg.Time
      End Get
    End Property
    Public ReadOnly Property TraceFile() As String
      Get
        Return moMsg.TraceFile
      End Get
    End Property

  End Class

  'Data of a performance message holding several servers
  Public Class TracePerformanceData

    Private moMsg As MsgTracePerformanceMulti

    Friend Sub New(ByVal poMessage As Message)
      moMsg = CType(poMessage, MsgTracePerformanceMulti)
    End Sub

    Public ReadOnly Property Count() As Integer
      Get
        ' The multi message is viewed as a MessageArray, and Count is the number of per-server
        ' entries it holds.
        Return DirectCast(moMsg, MessageArray).Count
      End Get
    End Property
    Default Public ReadOnly Property Item(ByVal index As Integer) As TracePerformanceServer
      Get
        ' Each read builds a new TracePerformanceServer around that element, so two reads of the
        ' same index give separate wrappers over one message.
        Return New TracePerformanceServer(DirectCast(moMsg, MessageArray)(index))
      End Get
    End Property

  End Class

  'Performance data of a single server
  Public Class TracePerformanceServer

    Private moMsg As MsgTracePerformance

    Friend Sub New(ByVal poMessage As Message)
      ' The array element must be a MsgTracePerformance, otherwise this cast throws.
      moMsg = CType(poMessage, MsgTracePerformance)
    End Sub

    Public ReadOnly Property MachineName() As String
      Get
        Return moMsg.MachineName
      End Get
    End Property
    Public ReadOnly Property Group() As String
      Get
        Return moMsg.Group
      End Get
    End Property
    Public ReadOnly Property AvailableMemory() As Single
      Get
        Return moMsg.AvailableMemory
      End Get
    End Property
    Public ReadOnly Property Connections() As Integer
      Get
        Return moMsg.Connections
      End Get
    End Property
    Public ReadOnly Property CPUUsage() As Single
      Get
        Return moMsg.CPUUsage
      End Get
    End Property
    Public ReadOnly Property MemoryUsage() As Single
      Get
        Return moMsg.MemoryUsage
      End Get
    End Property
    Public ReadOnly Property NICBandwidth() As Single
      Get
        Return moMsg.NICBandwidth
      End Get
    End Property
    Public ReadOnly Property NICUsage() As Single
      Get
        Return moMsg.NICUsage
      End Get
    End Property
    Public ReadOnly Property NumberOfCPUs() As Integer
      Get
        Return moMsg.NumberOfCPUs
      End Get
    End Property
    Public ReadOnly Property SystemThreads() As Single
      Get
        Return moMsg.SystemThreads
      End Get
    End Property
    Public ReadOnly Property Time() As DateTime
      Get
        Return moMsg.Time
      End Get
    End Property
    Public ReadOnly Property Ping() As Long
      Get
        Return moMsg.Ping
      End Get
    End Property

  End Class

  'Data of a port status message
  Public Class TracePortStatusData

    Private moMsg As MsgTracePortStatus

    Friend Sub New(ByVal poMessage As Message)
      moMsg = CType(poMessage, MsgTracePortStatus)
    End Sub

    Public ReadOnly Property Time() As DateTime
      Get
        Return moMsg.Time
      End Get
    End Property
    Public ReadOnly Property InOctetsPerSecond() As Long
      Get
        Return moMsg.InOctetsPerSecond
      End Get
    End Property
    Public ReadOnly Property OutOctetsPerSecond() As Long
      Get
        Return moMsg.OutOctetsPerSecond
      End Get
    End Property
    Public ReadOnly Property InPacketsPerSecond() As Long
      Get
        ' Reads InUPacketsPerSecond of the message and exposes it as InPacketsPerSecond, separate
        ' from InMPacketsPerSecond.
        Return moMsg.InUPacketsPerSecond
      End Get
    End Property
    Public ReadOnly Property OutPacketsPerSecond() As Long
      Get
        Return moMsg.OutUPacketsPerSecond
      End Get
    End Property
    Public ReadOnly Property InMPacketsPerSecond() As Long
      Get
        Return moMsg.InMPacketsPerSecond
      End Get
    End Property
    Public ReadOnly Property OutMPacketsPerSecond() As Long
      Get
        Return moMsg.OutMPacketsPerSecond
      End Get
    End Property
    Public ReadOnly Property OctetPerSecondLimit() As Long
      Get
        Return moMsg.OctetPerSecondLimit
      End Get
    End Property
    Public ReadOnly Property InErrorsPerSecond() As Long
      Get
        Return moMsg.InErrorsPerSecond
      End Get
    End Property
    Public ReadOnly Property OutErrorsPerSecond() As Long
      Get
        Return moMsg.OutErrorsPerSecond
      End Get
    End Property
    Public ReadOnly Property OutQueueDropsPerSecond() As Long
      Get
        Return moMsg.OutQueueDropsPerSecond
      End Get
    End Property
    Public ReadOnly Property PortName() As String
      Get
        Return moMsg.PortName
      End Get
    End Property
    Public ReadOnly Property Group() As String
      Get
        Return moMsg.Group
      End Get
    End Property
    Public ReadOnly Property PortStatus() As PortStatus
      Get
        Return moMsg.PortStatus
      End Get
    End Property

  End Class

#End Region

End Class
