' Batches queued messages and hands each batch, as one list, to the callback delegate given at
' construction. The delivery strategies differ: the caller's thread with an explicit
' CallbackComplete handshake, one dedicated worker thread per queue, or one thread-pool work item
' at a time. Every strategy takes SyncCtl, swaps the pending list for a new empty one, and
' delivers the old list. After the swap, messages enqueued during a callback land in the fresh
' list and go out in a later batch. The generic base class adds a timer that periodically enqueues
' a fixed message.
Imports T4
Namespace Global.DALLEDEX
Public Class EventQueueSelfThread
    Inherits EventQueue

    ''' <summary>
    ''' Pending messages; replaced by a new list on each dispatch, so a delivered batch is never
    ''' touched again by this queue.
    ''' </summary>
    Private moList As ArrayList = New ArrayList
    ''' <summary>
    ''' True from the moment a batch is handed to the callback until CallbackComplete finds nothing
    ''' more to send or is told to stop; while it is True, Enqueue only appends.
    ''' </summary>
    Private mbAsyncThread As Boolean
    '============================================================================
    Public Sub New(ByVal poCallbacks As EventQueue.OnMessages)
        MyBase.New(poCallbacks)
    End Sub

    '============================================================================
    Public Overrides Sub JoinAndDispose()
        ' Spins until the list is empty or no batch is outstanding, so it returns as soon as
        ' either condition holds.
        MyBase.JoinAndDispose()
        While moList.Count > 0 AndAlso mbAsyncThread
            System.Threading.Thread.Sleep(5) 'do nothing
        End While
    End Sub
    '============================================================================
    Public Overrides Sub Dispose()
        MyBase.Dispose()
        SyncCtl.EnterLock("EventQueueSelfThread::Dispose")
        Try
            ' Pending messages are discarded rather than delivered.
            moList.Clear()
        Finally
            SyncCtl.ExitLock("EventQueueSelfThread::Dispose")
        End Try
    End Sub

    '============================================================================
    Public Overrides Sub Enqueue(ByVal poMsg As Object, ByVal piPriority As Integer)
        SyncCtl.EnterLock("EventQueueSelfThread::Enqueue")
        Try
            moList.Add(poMsg)

            ' Only the first enqueue after an idle period dispatches; the callback then runs
            ' synchronously on the enqueuing thread while SyncCtl is still held.
            If Not mbAsyncThread Then
                mbAsyncThread = OnAsyncThread()
            End If

        Finally
            SyncCtl.ExitLock("EventQueueSelfThread::Enqueue")
        End Try
    End Sub

    '============================================================================
    Public Overrides Sub EnqueueRange(ByVal poMsgs As ICollection, ByVal piPriority As Integer)
        SyncCtl.EnterLock("EventQueueSelfThread::EnqueueRange")
        Try
            moList.AddRange(poMsgs)

            ' Same dispatch rule as Enqueue: if no batch is outstanding, the whole accumulated
            ' list, including poMsgs, is delivered at once.
            If Not mbAsyncThread Then
                mbAsyncThread = OnAsyncThread()
            End If

        Finally
            SyncCtl.ExitLock("EventQueueSelfThread::EnqueueRange")
        End Try
    End Sub

    '============================================================================
    Public Overrides ReadOnly Property Count() As Integer
        Get
            ' Read without taking SyncCtl.
            Return moList.Count
        End Get
    End Property

    '============================================================================
    Private Function OnAsyncThread() As Boolean
        ' Returns True only when a batch was actually delivered; the caller stores the result in
        ' mbAsyncThread. For example, an empty list yields False and leaves the queue idle.
        If moList.Count > 0 Then
            Dim Msgs As ArrayList = moList
            moList = New ArrayList
            ' The callback receives the old list object itself, not a copy.
            moCallbacks(Msgs)
            Return True
        End If

        Return False
    End Function

    '============================================================================
    Public Sub CallbackComplete(ByVal pbContinue As Boolean)
        SyncCtl.EnterLock("EventQueueSelfThread::CallbackComplete")
        Try
            If pbContinue Then
                mbAsyncThread = OnAsyncThread()
            Else
                mbAsyncThread = False
            End If
        Finally
            SyncCtl.ExitLock("EventQueueSelfThread::CallbackComplete")
        End Try
    End Sub
End Class

Public MustInherit Class EventQueue(Of T)
    Implements IDisposable

    ''' <summary>
    ''' Each invocation receives a whole batch of messages, never a single one.
    ''' </summary>
    Public Delegate Sub OnMessages(ByVal poMsgs As IEnumerable(Of T))

    Protected ReadOnly moCallbacks As OnMessages
    ''' <summary>
    ''' One lock object per queue instance; subclasses use it both for mutual exclusion and for
    ''' Wait/PulseAll signalling.
    ''' </summary>
    Protected ReadOnly SyncCtl As New SyncController("T4Definitions.EventQueue")
    Private moTimer As Threading.Timer
    '============================================================================
    Public Sub New(ByVal poCallbacks As OnMessages)
        ' Every subclass relies on moCallbacks being non-null when dispatching.
        If poCallbacks Is Nothing Then Throw New Exception("Callback cannot be Nothing")
        moCallbacks = poCallbacks
    End Sub

    '============================================================================
    Public Overridable Sub JoinAndDispose()
        DisposeTimer()
    End Sub

    '============================================================================
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        DisposeTimer()
    End Sub

    '============================================================================
    Private Sub DisposeTimer()
        ' Exceptions from Timer.Dispose are swallowed so that Dispose and JoinAndDispose always
        ' carry on to the subclass shutdown steps.
        Try
            If moTimer IsNot Nothing Then
                moTimer.Dispose()
                moTimer = Nothing
            End If
        Catch ex As Exception
            'Do Nothing
        End Try
    End Sub

    '============================================================================
    Public Sub Enqueue(ByVal poMsg As T)
        ' Priority 0 is the default; none of the overrides here use the priority value.
        Enqueue(poMsg, 0)
    End Sub

    '============================================================================
    Public Sub EnqueueRange(ByVal poMsgs As IEnumerable(Of T))
        EnqueueRange(poMsgs, 0)
    End Sub

    '============================================================================
    Public Sub StartTimer(ByVal piDueTime As Integer, ByVal piPeriod As Integer, ByVal poMsg As T)
        ' Only one timer exists per queue; starting a new one replaces the previous timer.
        If moTimer IsNot Nothing Then DisposeTimer()
        ' Every tick enqueues the same poMsg through the one-argument Enqueue, after piDueTime ms
        ' and then every piPeriod ms. A period of Timeout.Infinite gives a single tick.
        moTimer = New Threading.Timer(Sub(o) Enqueue(poMsg), poMsg, piDueTime, piPeriod)
    End Sub

    '============================================================================
    Public Sub StopTimer()
        DisposeTimer()
    End Sub

    '============================================================================
    Public MustOverride Sub Enqueue(ByVal poMsg As T, ByVal piPriority As Integer)
    ''' <summary>
    ''' Implementations take ownership of adding the items to their pending batch.
    ''' </summary>
    Public MustOverride Sub EnqueueRange(ByVal poMsgs As IEnumerable(Of T), ByVal piPriority As Integer)
    Public MustOverride ReadOnly Property Count() As Integer
End Class


Public Class EventQueueThread
    Inherits EventQueue

    Private moList As New ArrayList
    ''' <summary>
    ''' Created with the instance but started only at the end of the constructor, after the callback
    ''' is stored by the base constructor.
    ''' </summary>
    Private moThread As System.Threading.Thread = New System.Threading.Thread(AddressOf OnThread)
    ''' <summary>
    ''' Set by both shutdown paths; the worker checks it to stop waiting and to leave its loop once
    ''' a pass finds no messages.
    ''' </summary>
    Private mbQuit As Boolean = False

    '============================================================================
    Public Sub New(ByVal poCallbacks As OnMessages)
        MyBase.New(poCallbacks)
        moThread.Name = "EventQueueThread"
        ' This thread is not marked as background, so it keeps running until shut down.
        moThread.Start()
    End Sub

    '============================================================================
    Public Overrides Sub JoinAndDispose()
        MyBase.JoinAndDispose()

        ' Set before the pulse so that the woken worker sees it and skips Wait on later passes.
        mbQuit = True

        If moThread IsNot Nothing Then
            SyncCtl.EnterLock("EventQueueThread::JoinAndDispose")
            Try
                ' Wakes the worker if it is blocked on an empty list. The pending messages are
                ' left in place, so the worker's loop delivers them before exiting.
                SyncCtl.PulseAll()
            Finally
                SyncCtl.ExitLock("EventQueueThread::JoinAndDispose")
            End Try
            ThreadUtil.StopThread(moThread)
        End If
    End Sub

    '============================================================================
    Public Overrides Sub Dispose()
        MyBase.Dispose()

        mbQuit = True

        If moThread IsNot Nothing Then
            SyncCtl.EnterLock("EventQueueThread::Dispose")
            Try
                ' Unlike JoinAndDispose, pending messages are cleared first, so the woken worker
                ' finds an empty list and leaves the loop without delivering them.
                moList.Clear()
                SyncCtl.PulseAll()
            Finally
                SyncCtl.ExitLock("EventQueueThread::Dispose")
            End Try
            ThreadUtil.StopThread(moThread)
        End If
    End Sub

    '============================================================================
    Public Overrides Sub Enqueue(ByVal poMsg As Object, ByVal piPriority As Integer)
        SyncCtl.EnterLock("EventQueueThread::Enqueue")
        Try
            moList.Add(poMsg)
            ' Wakes the worker if it is blocked in Wait; if the worker is busy in a callback, the
            ' message waits for its next pass.
            SyncCtl.PulseAll()
        Finally
            SyncCtl.ExitLock("EventQueueThread::Enqueue")
        End Try
    End Sub

    '============================================================================
    Public Overrides Sub EnqueueRange(ByVal poMsgs As ICollection, ByVal piPriority As Integer)
        SyncCtl.EnterLock("EventQueueThread::EnqueueRange")
        Try
            moList.AddRange(poMsgs)
            SyncCtl.PulseAll()
        Finally
            SyncCtl.ExitLock("EventQueueThread::EnqueueRange")
        End Try
    End Sub

    '============================================================================
    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return moList.Count
        End Get
    End Property

    '============================================================================
    Private Sub OnThread()
        Dim iCnt As Integer = 0
        ' Keeps looping after mbQuit while the last pass delivered something. For example, with
        ' mbQuit set and 3 messages pending, one pass delivers 3 (iCnt = 3). The next pass finds
        ' the list empty, does not wait, and gets iCnt = 0, so the loop ends.
        While Not mbQuit OrElse iCnt > 0
            Dim Msgs As ArrayList
            SyncCtl.EnterLock("EventQueueThread::OnThread")
            Try
                If moList.Count > 0 Then
                    Msgs = moList
                    moList = New ArrayList

                Else
                    ' Wait releases SyncCtl while blocked and reacquires it when pulsed; on return
                    ' the list may still be empty if the pulse came from shutdown.
                    If Not mbQuit Then SyncCtl.Wait()

                    ' The list is swapped even when it is empty, so Msgs is always assigned before
                    ' the lock is released.
                    Msgs = moList
                    moList = New ArrayList
                End If
            Finally
                SyncCtl.ExitLock("EventQueueThread::OnThread")
            End Try

            iCnt = Msgs.Count
            If Msgs.Count > 0 Then
                ' Runs outside the lock, so producers can keep enqueuing while a batch is being
                ' processed.
                moCallbacks(Msgs)
            End If
        End While
    End Sub

End Class

Public Class EventQueueThreadPool
    Inherits EventQueue

    Private moList As ArrayList = New ArrayList
    ''' <summary>
    ''' True while a work item is queued or running; it ensures at most one work item drains this
    ''' queue at a time.
    ''' </summary>
    Private mbThreadPool As Boolean
    '============================================================================
    Public Sub New(ByVal poCallbacks As OnMessages)
        MyBase.New(poCallbacks)
    End Sub

    '============================================================================
    Public Overrides Sub JoinAndDispose()
        MyBase.JoinAndDispose()
        ' Blocks until all pending messages are delivered and the last work item has finished,
        ' polling every 5 ms.
        While moList.Count > 0 OrElse mbThreadPool
            System.Threading.Thread.Sleep(5) 'do nothing
        End While
    End Sub

    '============================================================================
    Public Overrides Sub Dispose()
        MyBase.Dispose()
        SyncCtl.EnterLock("EventQueueThreadPool::Dispose")
        Try
            moList.Clear()
        Finally
            SyncCtl.ExitLock("EventQueueThreadPool::Dispose")
        End Try
    End Sub

    '============================================================================
    Public Overrides Sub Enqueue(ByVal poMsg As Object, ByVal piPriority As Integer)
        SyncCtl.EnterLock("EventQueueThreadPool::Enqueue")
        Try
            moList.Add(poMsg)

            If Not mbThreadPool Then
                ' QueueUserWorkItem returns True when the item was queued; the flag stays False
                ' otherwise, so the next enqueue retries.
                mbThreadPool = System.Threading.ThreadPool.QueueUserWorkItem(AddressOf OnThreadPool)
            End If

        Finally
            SyncCtl.ExitLock("EventQueueThreadPool::Enqueue")
        End Try
    End Sub

    '============================================================================
    Public Overrides Sub EnqueueRange(ByVal poMsgs As ICollection, ByVal piPriority As Integer)
        SyncCtl.EnterLock("EventQueueThreadPool::EnqueueRange")
        Try
            moList.AddRange(poMsgs)

            If Not mbThreadPool Then
                mbThreadPool = System.Threading.ThreadPool.QueueUserWorkItem(AddressOf OnThreadPool)
            End If

        Finally
            SyncCtl.ExitLock("EventQueueThreadPool::EnqueueRange")
        End Try
    End Sub

    '============================================================================
    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return moList.Count
        End Get
    End Property

    '============================================================================
    Private Sub OnThreadPool(ByVal state As Object)
        Dim Msgs As ArrayList
        SyncCtl.EnterLock("EventQueueThreadPool::OnThreadPool")
        Try
            ' Takes everything pending in one swap; the list may be empty if another caller's
            ' messages were already taken.
            Msgs = moList
            moList = New ArrayList
        Finally
            SyncCtl.ExitLock("EventQueueThreadPool::OnThreadPool")
        End Try

        If Msgs.Count > 0 Then
            moCallbacks(Msgs)
        End If

        ' Rechecks under the lock after the callback, because messages enqueued during the
        ' callback did not queue a new item while mbThreadPool was True.
        SyncCtl.EnterLock("EventQueueThreadPool::OnThreadPool2")
        Try
            If moList.Count > 0 Then
                ' Queues a follow-up item instead of looping, which frees this pool thread between
                ' batches.
                mbThreadPool = System.Threading.ThreadPool.QueueUserWorkItem(AddressOf OnThreadPool)
            Else
                mbThreadPool = False
            End If
        Finally
            SyncCtl.ExitLock("EventQueueThreadPool::OnThreadPool2")
        End Try
    End Sub

End Class

Public Class EventQueueThread(Of T)
    Inherits EventQueue(Of T)

    Private moList As New List(Of T)
    Private moThread As System.Threading.Thread = New System.Threading.Thread(AddressOf OnThread)
    Private mbQuit As Boolean = False

    '============================================================================
    Public Sub New(ByVal poCallbacks As OnMessages)
        MyBase.New(poCallbacks)
        moThread.Name = "EventQueueThread"
        ' Unlike the non-generic worker, this thread is a background thread and does not keep the
        ' process alive.
        moThread.IsBackground = True
        moThread.Start()
    End Sub

    '============================================================================
    Public Overrides Sub JoinAndDispose()
        MyBase.JoinAndDispose()

        mbQuit = True

        If moThread IsNot Nothing Then
            SyncCtl.EnterLock("EventQueueThread::JoinAndDispose")
            Try
                SyncCtl.PulseAll()
            Finally
                SyncCtl.ExitLock("EventQueueThread::JoinAndDispose")
            End Try
            ThreadUtil.StopThread(moThread)
        End If
    End Sub

    '============================================================================
    Public Overrides Sub Dispose()
        MyBase.Dispose()

        mbQuit = True

        If moThread IsNot Nothing Then
            SyncCtl.EnterLock("EventQueueThread::Dispose")
            Try
                ' Pending messages are dropped; JoinAndDispose keeps them so they are delivered
                ' first.
                moList.Clear()
                SyncCtl.PulseAll()
            Finally
                SyncCtl.ExitLock("EventQueueThread::Dispose")
            End Try
            ThreadUtil.StopThread(moThread)
        End If
    End Sub

    '============================================================================
    Public Overrides Sub Enqueue(ByVal poMsg As T, ByVal piPriority As Integer)
        SyncCtl.EnterLock("EventQueueThread::Enqueue")
        Try
            moList.Add(poMsg)
            SyncCtl.PulseAll()
        Finally
            SyncCtl.ExitLock("EventQueueThread::Enqueue")
        End Try
    End Sub

    '============================================================================
    Public Overrides Sub EnqueueRange(ByVal poMsgs As IEnumerable(Of T), ByVal piPriority As Integer)
        SyncCtl.EnterLock("EventQueueThread::EnqueueRange")
        Try
            moList.AddRange(poMsgs)
            SyncCtl.PulseAll()
        Finally
            SyncCtl.ExitLock("EventQueueThread::EnqueueRange")
        End Try
    End Sub

    '============================================================================
    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return moList.Count
        End Get
    End Property

    '============================================================================
    Private Sub OnThread()
        Dim iCnt As Integer = 0
        ' Same drain rule as the non-generic worker: once mbQuit is set, the loop ends after the
        ' first pass that finds no messages.
        While Not mbQuit OrElse iCnt > 0
            Dim Msgs As List(Of T)
            SyncCtl.EnterLock("EventQueueThread::OnThread")
            Try
                If moList.Count > 0 Then
                    Msgs = moList
                    moList = New List(Of T)

                Else
                    ' Skipped after shutdown so the final pass cannot block forever waiting for a
                    ' pulse that will not come.
                    If Not mbQuit Then SyncCtl.Wait()

                    Msgs = moList
                    moList = New List(Of T)
                End If
            Finally
                SyncCtl.ExitLock("EventQueueThread::OnThread")
            End Try

            iCnt = Msgs.Count
            If Msgs.Count > 0 Then
                ' The callback receives the List(Of T) itself through the IEnumerable(Of T)
                ' parameter, outside the lock.
                moCallbacks(Msgs)
            End If
        End While
    End Sub

End Class
End Namespace
