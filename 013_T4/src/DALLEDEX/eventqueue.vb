' Delivers queued messages to a single callback on background threads. EventQueue holds the
' callback and an optional System.Threading.Timer that enqueues the same message on every tick,
' while subclasses supply the storage and worker threads. Each subclass pushes messages into
' LockFreeQueue instances and signals an AutoResetEvent; its workers sleep on that event when they
' find nothing queued and pass what they dequeue to the callback, either one message at a time or
' as a batch. Shutdown sets mbQuit, signals the event and passes each thread to
' ThreadUtil.StopThread.
Imports T4
Imports System.Threading

Namespace Global.DALLEDEX
  Public MustInherit Class EventQueue
    Implements IDisposable

    ''' <summary>
    ''' Receives either a one-element array or a batch collection, depending on the subclass.
    ''' </summary>
    Public Delegate Sub OnMessages(ByVal poMsgs As ICollection)

    Protected ReadOnly moCallbacks As OnMessages
    Protected ReadOnly SyncCtl As New SyncController("T4Definitions.EventQueue")

    Private moTimer As System.Threading.Timer

    Public Sub New(ByVal poCallbacks As OnMessages)
      MyBase.New()
      ' The callback is rejected up front when it is Nothing, so workers invoke it without
      ' checking.
      If poCallbacks Is Nothing Then
        Throw New Exception("Callback cannot be Nothing")
      End If
      moCallbacks = poCallbacks
    End Sub

    Public MustOverride Overloads Sub Enqueue(ByVal poMsg As Object, ByVal piPriority As Integer)
    Public MustOverride Overloads Sub EnqueueRange(ByVal poMsgs As ICollection, ByVal piPriority As Integer)
    ''' <summary>
    ''' Every subclass here returns -1 because LockFreeQueue keeps no count.
    ''' </summary>
    Public MustOverride ReadOnly Property Count() As Integer

    Public Overridable Sub JoinAndDispose()
      DisposeTimer()
    End Sub

    Public Overridable Overloads Sub Dispose() Implements IDisposable.Dispose
      DisposeTimer()
    End Sub

    ''' <summary>
    ''' Errors from disposing are swallowed, so shutdown paths always go on to the worker threads.
    ''' </summary>
    Private Sub DisposeTimer()
      Try
        If Not moTimer Is Nothing Then
          moTimer.Dispose()
          moTimer = Nothing
        End If
      Catch loErr As Exception

      End Try
    End Sub

    Public Overloads Sub Enqueue(ByVal poMsg As Object)
      ' Priority 0 is the queue EventQueueLockFreePriorityThread serves first.
      Enqueue(poMsg, 0)
    End Sub

    Public Overloads Sub EnqueueRange(ByVal poMsgs As ICollection)
      EnqueueRange(poMsgs, 0)
    End Sub

#Region "Timer"
    ''' <summary>
    ''' piDueTime and piPeriod are milliseconds, as for System.Threading.Timer; an earlier timer is
    ''' disposed first so only one runs. Each tick enqueues the same poMsg object, so (0, 1000, msg)
    ''' enqueues msg at once and then about every second.
    ''' </summary>
    Public Sub StartTimer(ByVal piDueTime As Integer, ByVal piPeriod As Integer, ByVal poMsg As Object)
      If Not moTimer Is Nothing Then
        DisposeTimer()
      End If

      moTimer = New System.Threading.Timer(AddressOf OnTimer, poMsg, piDueTime, piPeriod)
    End Sub

    Private Sub OnTimer(ByVal state As Object)
      ' Runs on a thread-pool thread, so Enqueue can be called alongside other producers; the
      ' lock-free queues allow that.
      Enqueue(state)
    End Sub

    Public Sub StopTimer()
      DisposeTimer()
    End Sub
#End Region

  End Class


  ''' <summary>
  ''' Spreads messages over iThreadCount threads and delivers each one alone, so callback calls can
  ''' overlap and finish out of order.
  ''' </summary>
  Public Class EventQueueLockFreeMultiThread
    Inherits EventQueue

    Private moQueue As New LockFreeQueue
    Private moThreads As New List(Of System.Threading.Thread)
    Private mbQuit As Boolean = False
    Private moWaitHandle As New System.Threading.AutoResetEvent(False)

    Public Sub New(ByVal poCallbacks As OnMessages, ByVal iThreadCount As Integer)
      MyBase.New(poCallbacks)

      For liIndex As Integer = 0 To iThreadCount - 1
        Dim loThread As Thread = New Thread(AddressOf OnThread)
        ' Background threads do not keep the process alive.
        loThread.IsBackground = True
        loThread.Name = String.Format("EventQueue Thread {0}", liIndex + 1)
        moThreads.Add(loThread)
        loThread.Start()
      Next liIndex
    End Sub

    Public Sub New(ByVal poCallbacks As OnMessages, ByVal iThreadCount As Integer, ByVal psName As String)
      MyBase.New(poCallbacks)

      For liIndex As Integer = 0 To iThreadCount - 1
        Dim loThread As Thread = New Thread(AddressOf OnThread)
        loThread.IsBackground = True
        loThread.Name = String.Format("{0} Thread {1}", psName, liIndex + 1)
        moThreads.Add(loThread)
        loThread.Start()
      Next liIndex
    End Sub

    Public Overrides Sub JoinAndDispose()
      MyBase.JoinAndDispose()

      Dim mcThread As System.Threading.Thread

      If mbQuit = False Then
        ' Setting mbQuit first makes Enqueue drop new messages and lets workers leave their main
        ' loop.
        mbQuit = True
        For Each mcThread In moThreads
          ' An AutoResetEvent releases one waiter per Set, so it is set once per thread to wake
          ' every sleeping worker.
          moWaitHandle.Set()
        Next

        For Each mcThread In moThreads
          moWaitHandle.Set()
          ThreadUtil.StopThread(mcThread)
        Next

        moThreads.Clear()
      End If
    End Sub

    Public Overloads Overrides Sub Dispose()
      MyBase.Dispose()

      Dim mcThread As System.Threading.Thread

      If mbQuit = False Then
        mbQuit = True
        For Each mcThread In moThreads
          moWaitHandle.Set()
        Next

        For Each mcThread In moThreads
          moWaitHandle.Set()
          ThreadUtil.StopThread(mcThread)
        Next

        moThreads.Clear()
      End If
    End Sub

    Public Overrides Sub Enqueue(ByVal poMsg As Object, ByVal piPriority As Integer)
      If mbQuit Then Exit Sub

      moQueue.Enqueue(poMsg)

      moWaitHandle.Set()
    End Sub

    Public Overrides Overloads Sub EnqueueRange(ByVal poMsgs As ICollection, ByVal piPriority As Integer)
      If mbQuit Then Exit Sub

      moQueue.EnqueueRange(poMsgs)

      moWaitHandle.Set()
    End Sub

    Public Overrides ReadOnly Property Count() As Integer
      Get
        Return -1
      End Get
    End Property

    Private Sub OnThread()
      Dim loMsg As Object = Nothing

      While mbQuit = False
        loMsg = moQueue.Dequeue
        ' Nothing from Dequeue means the queue is empty, so a queued Nothing is not delivered and
        ' instead makes this worker wait.
        If loMsg Is Nothing Then
          ' A Set with no waiter stays signalled until the next WaitOne, so a message enqueued
          ' between the empty Dequeue and this wait still wakes the thread.
          moWaitHandle.WaitOne()
        Else
          ' Wraps the single message in an Object array, which satisfies the ICollection
          ' parameter.
          moCallbacks.Invoke(New Object() {loMsg})
        End If
      End While

      ' After quitting, the worker delivers whatever is still queued before the thread ends.
      loMsg = moQueue.Dequeue
      While loMsg IsNot Nothing
        moCallbacks.Invoke(New Object() {loMsg})

        loMsg = moQueue.Dequeue
      End While
    End Sub
  End Class


  ''' <summary>
  ''' One worker thread with two queues: one for priority 0 and one for every other priority value.
  ''' </summary>
  Public Class EventQueueLockFreePriorityThread
    Inherits EventQueue

    Private moQueue0 As New LockFreeQueue
    Private moQueue1 As New LockFreeQueue
    Private moThread As New System.Threading.Thread(AddressOf OnThread)
    Private mbQuit As Boolean = False
    Private moWaitHandle As New System.Threading.AutoResetEvent(False)

    Public Sub New(ByVal poCallbacks As OnMessages)
      MyBase.New(poCallbacks)
      moThread.Name = "EventQueueLockFreePriorityThread"
      moThread.Start()
    End Sub

    Public Overrides Sub JoinAndDispose()
      MyBase.JoinAndDispose()
      mbQuit = True

      If Not moThread Is Nothing Then
        moWaitHandle.Set()

        ThreadUtil.StopThread(moThread)
      End If
    End Sub

    Public Overloads Overrides Sub Dispose()
      MyBase.Dispose()
      mbQuit = True

      If Not moThread Is Nothing Then
        ' The queues are emptied before the thread is woken, so pending messages are dropped;
        ' JoinAndDispose skips this step and lets them be delivered.
        moQueue0.Clear()
        moQueue1.Clear()

        moWaitHandle.Set()

        ThreadUtil.StopThread(moThread)
      End If
    End Sub

    Public Overrides Sub Enqueue(ByVal poMsg As Object, ByVal piPriority As Integer)
      If piPriority = 0 Then
        moQueue0.Enqueue(poMsg)
      Else
        moQueue1.Enqueue(poMsg)
      End If

      moWaitHandle.Set()
    End Sub

    Public Overrides Overloads Sub EnqueueRange(ByVal poMsgs As ICollection, ByVal piPriority As Integer)
      If piPriority = 0 Then
        moQueue0.EnqueueRange(poMsgs)
      Else
        moQueue1.EnqueueRange(poMsgs)
      End If

      moWaitHandle.Set()
    End Sub

    Public Overrides ReadOnly Property Count() As Integer
      Get
        Return -1
      End Get
    End Property

    Private Sub OnThread()
      Dim liCounter As Integer = 0
      Dim loMsgs As ICollection

      ' liCounter is 1 after a non-empty batch, so the next pass polls again without waiting; the
      ' thread waits only after a pass finds both queues empty, and during shutdown it keeps
      ' looping until such a pass.
      While mbQuit = False Or liCounter > 0
        If liCounter = 0 Then moWaitHandle.WaitOne()

        ' On each pass, moQueue1 is read only when moQueue0 had nothing. Each batch goes to the
        ' callback in a single call.
        loMsgs = moQueue0.DequeueAll()
        If loMsgs Is Nothing Then
          loMsgs = moQueue1.DequeueAll()
        End If

        If loMsgs Is Nothing Then
          liCounter = 0
        Else
          liCounter = 1

          moCallbacks.Invoke(loMsgs)
        End If
      End While
    End Sub
  End Class


  ''' <summary>
  ''' Single worker that receives everything queued since its last pass as one batch, with the same
  ''' wait and shutdown rules as the priority variant.
  ''' </summary>
  Public Class EventQueueLockFreeThread
    Inherits EventQueue

    Private moQueue As New LockFreeQueue
    Private moThread As New System.Threading.Thread(AddressOf OnThread)
    Private mbQuit As Boolean = False
    Private moWaitHandle As New System.Threading.AutoResetEvent(False)

    Public Sub New(ByVal poCallbacks As OnMessages)
      MyBase.New(poCallbacks)
      moThread.Name = "EventQueueLockFreeThread"
      moThread.Start()
    End Sub

    Public Overrides Sub JoinAndDispose()
      MyBase.JoinAndDispose()
      mbQuit = True

      If Not moThread Is Nothing Then
        moWaitHandle.Set()

        ThreadUtil.StopThread(moThread)
      End If
    End Sub

    Public Overloads Overrides Sub Dispose()
      MyBase.Dispose()
      mbQuit = True

      If Not moThread Is Nothing Then
        moQueue.Clear()

        moWaitHandle.Set()

        ThreadUtil.StopThread(moThread)
      End If
    End Sub

    Public Overrides Sub Enqueue(ByVal poMsg As Object, ByVal piPriority As Integer)
      moQueue.Enqueue(poMsg)

      moWaitHandle.Set()
    End Sub

    Public Overrides Overloads Sub EnqueueRange(ByVal poMsgs As ICollection, ByVal piPriority As Integer)
      moQueue.EnqueueRange(poMsgs)

      moWaitHandle.Set()
    End Sub

    Public Overrides ReadOnly Property Count() As Integer
      Get
        Return -1
      End Get
    End Property

    Private Sub OnThread()
      Dim liCounter As Integer = 0
      Dim loMsgs As ICollection
      Dim loForward As ArrayList

      While mbQuit = False Or liCounter > 0
        If liCounter = 0 Then moWaitHandle.WaitOne()

        loMsgs = moQueue.DequeueAll()
        If loMsgs Is Nothing Then
          liCounter = 0
        Else
          liCounter = 1
          loForward = New ArrayList
          ' The batch is copied into a new ArrayList, and that list is what the callback receives.
          For Each loMsg As Object In loMsgs
            loForward.Add(loMsg)
          Next
          moCallbacks.Invoke(loForward)
        End If
      End While
    End Sub
  End Class
End Namespace
