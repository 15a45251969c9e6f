' Groups live connections by their runtime type name into thread groups of bounded size, and each
' group runs two threads that, about once per second, call a timer method on every ready
' connection it holds. AddConnection puts a connection into the first matching group with room, or
' creates a new group, and records the session ID to group mapping in a cross-reference table.
' RemoveConnection uses that table to find the group, removes the connection, and disposes the
' group once it is empty, which stops its threads. Both public methods are serialized by a monitor
' on the cross-reference table's SyncRoot, while the group threads read their own concurrent
' dictionary without that lock.
Imports System.Threading
Imports System.Threading.Thread
Imports System.Threading.ThreadState

Namespace DALLEDEX.Connections
  Friend Class ConnectionThread

    ''' <summary>
    ''' Every live ThreadGroup, keyed by its ID. AddConnection scans it in order, so groups met
    ''' earlier in the scan are filled before later ones.
    ''' </summary>
    Private moGroups As New HashArrayList

    ' This is a cross-reference to find a thread by connection
    Private moConGroups As New Hashtable

    ' Define how many connections we allow per thread
    Private miMaxConnectionsPerThreadGroup As Integer = 1000

    ''' <summary>
    ''' Owns a set of connections of one type, plus the two threads that drive their timers. It
    ''' stays alive from the first Add until RemoveConnection empties and disposes it.
    ''' </summary>
    Private Class ThreadGroup

      Implements IDisposable

      Private moThreadConnection As Thread
      Private moThreadHeartbeat As Thread
      ''' <summary>
      ''' Set only by Dispose. Both loops check it between connections, so a stop request takes
      ''' effect once the call that is currently running returns.
      ''' </summary>
      Private mbQuit As Boolean = False

      ' Use concurrent dictionary instead of hashtable to remove the need to lock
      ' and unlock around this object - if not running inside a lock you must first
      ' copy the object to a local variable to ensure it is not changed.
      ' Remove shows there is a subtle difference, where the object is now removed
      ' from the collection and it no longer appears in Values.  I think it should
      ' behave this way, but to be safe I check to see if it was removed inside a 
      ' lock to ensure it has deadlock control.
      Private moHash As New Concurrent.ConcurrentDictionary(Of String, Connection)

      ''' <summary>
      ''' The connection type name that all members share. AddConnection matches new connections
      ''' against it.
      ''' </summary>
      Public ReadOnly GroupType As String
      ''' <summary>
      ''' A fresh GUID string for each group. It is the key in moGroups and tags every trace line,
      ''' so groups of the same type can be told apart.
      ''' </summary>
      Public ReadOnly ID As String = Guid.NewGuid.ToString

      Private moRawList As New ArrayList

      ''' <summary>
      ''' Both threads start at once, so a new group is already looping, over an empty dictionary,
      ''' before AddConnection adds its first connection.
      ''' </summary>
      Friend Sub New(ByVal psGroupType As String)
        MyBase.New()

        GroupType = psGroupType

        If goSwitchTrace.TraceInfo Then Trace.WriteLine("ConnectionThread::ThreadGroup::New Type [" & GroupType & "]", gcsCatagory)

        ' Start normal thread
        moThreadConnection = New System.Threading.Thread(AddressOf OnThreadConnection)
        moThreadConnection.Name = "OnThreadConnection"
        moThreadConnection.Start()

        moThreadHeartbeat = New System.Threading.Thread(AddressOf OnThreadHeartbeat)
        moThreadHeartbeat.Name = "OnThreadHeartbeat"
        moThreadHeartbeat.Start()

      End Sub

      ''' <summary>
      ''' The flag is set before the threads are stopped, so a loop still running skips its
      ''' remaining connections and its sleep.
      ''' </summary>
      Public Sub Dispose() Implements System.IDisposable.Dispose

        mbQuit = True

        If goSwitchTrace.TraceInfo Then Trace.WriteLine("ConnectionThread::ThreadGroup::Dispose Start Type [" & GroupType & ", " & ID & "], Count: " & Count, gcsCatagory)

        ' Stop the threads as they will be now empty - will be recreated automatically on next add
        ThreadUtil.StopThread(moThreadConnection)
        ThreadUtil.StopThread(moThreadHeartbeat)

        If goSwitchTrace.TraceInfo Then Trace.WriteLine("ConnectionThread::ThreadGroup::Dispose Complete Type [" & GroupType & ", " & ID & "], Count: " & Count, gcsCatagory)

      End Sub

      Friend Sub Add(ByVal poCon As Connection)
        ' Keyed by SessionID. A connection whose SessionID is already in this group is not added,
        ' and the failure is only traced under the error category.
        If moHash.TryAdd(poCon.SessionID, poCon) Then
          Trace.WriteLine("ConnectionThread::ThreadGroup::Add Type [" & GroupType & ", " & ID & "], Count: " & Count, gcsCatagory)
        Else
          Trace.WriteLine("ConnectionThread::ThreadGroup::Add Failed to add Type [" & GroupType & ", " & ID & "], Count: " & Count, gcsErrorCatagory)
        End If
      End Sub

      Friend Sub Remove(ByVal poCon As Connection)
        Dim loCon As Connection = Nothing
        ' Removes by SessionID, so whichever connection holds that ID is taken out. An ID that is
        ' absent is only traced.
        If moHash.TryRemove(poCon.SessionID, loCon) Then
          Trace.WriteLine("ConnectionThread::ThreadGroup::Remove Type [" & GroupType & ", " & ID & "], Count: " & Count, gcsCatagory)
        Else
          Trace.WriteLine("ConnectionThread::ThreadGroup::Remove Failed to remove Type [" & GroupType & ", " & ID & "], Count: " & Count, gcsErrorCatagory)
        End If
      End Sub

      ''' <summary>
      ''' AddConnection uses this to check capacity and RemoveConnection uses it to detect an empty
      ''' group.
      ''' </summary>
      Friend ReadOnly Property Count As Integer
        Get
          Return moHash.Count
        End Get
      End Property

      ''' <summary>
      ''' Each pass calls OnConnectTimer on every ready connection and then sleeps for the rest of
      ''' one second. For example, a pass of 300 ms sleeps 700 ms, while a pass of 1500 ms gives
      ''' Math.Max a value of 0, so the next pass starts at once. Values returns a snapshot, so adds
      ''' and removes during a pass don't break the enumeration.
      ''' </summary>
      Private Sub OnThreadConnection()

        If goSwitchTrace.TraceInfo Then Trace.WriteLine("ConnectionThread::ThreadGroup::OnThreadConnection [" & GroupType & ", " & ID & "] Starting", gcsCatagory)

        Dim loTime As New PerformanceTimer
        Dim loConnection As Connection

        While Not mbQuit
          Try
            loTime.Start()
            For Each loConnection In moHash.Values
              If Not mbQuit AndAlso loConnection.ReadyForMessages Then loConnection.OnConnectTimer()
            Next
            ' We loop once per second - should be short brief timeouts
            If Not mbQuit Then Thread.Sleep(Math.Max(0, 1000 - Convert.ToInt32(loTime.StopMilliseconds)))

          Catch ex As Exception
            ' An exception from one connection abandons the rest of that pass and skips the sleep,
            ' so the next pass begins immediately.
            If goSwitchTrace.TraceError Then Trace.WriteLine("ConnectionThread::ThreadGroup::OnThreadConnection [" & GroupType & ", " & ID & "] Error: " & ex.ToString, gcsErrorCatagory)
            ' Continue 
          End Try
        End While

        ' Cleared on exit, so the field no longer refers to a finished thread.
        moThreadConnection = Nothing
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("ConnectionThread::ThreadGroup::OnThreadConnection [" & GroupType & ", " & ID & "] Exited", gcsCatagory)

      End Sub

      ''' <summary>
      ''' Same one-second cadence as OnThreadConnection but calls OnHeartbeatTimer. Because it runs
      ''' on its own thread, a slow connect timer does not delay heartbeats.
      ''' </summary>
      Private Sub OnThreadHeartbeat()

        If goSwitchTrace.TraceInfo Then Trace.WriteLine("ConnectionThread::ThreadGroup::OnThreadHeartbeat [" & GroupType & ", " & ID & "] Starting", gcsCatagory)

        Dim loTime As New PerformanceTimer
        Dim loConnection As Connection
        While Not mbQuit
          Try
            loTime.Start()
            For Each loConnection In moHash.Values
              If Not mbQuit AndAlso loConnection.ReadyForMessages Then loConnection.OnHeartbeatTimer()
            Next
            ' We loop once per second - should be short brief timeouts
            If Not mbQuit Then Thread.Sleep(Math.Max(0, 1000 - Convert.ToInt32(loTime.StopMilliseconds)))

          Catch ex As Exception
            If goSwitchTrace.TraceError Then Trace.WriteLine("ConnectionThread::ThreadGroup::OnThreadHeartbeat [" & GroupType & ", " & ID & "] Error: " & ex.ToString, gcsErrorCatagory)
            ' Continue
          End Try
        End While

        moThreadHeartbeat = Nothing
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("ConnectionThread::ThreadGroup::OnThreadHeartbeat [" & GroupType & ", " & ID & "] Exited", gcsCatagory)

      End Sub

    End Class

    ''' <summary>
    ''' Reads the per-group capacity from configuration and clamps it to the range 5 to 1000.
    ''' </summary>
    Public Sub New()

      ' Define how many connections we allow per thread
      Try
        ' A missing key gives Nothing, which Convert.ToInt32 turns into 0 and therefore the
        ' default of 10. A value of 3 becomes 5 and a value of 5000 becomes 1000. A non-numeric
        ' value throws, which leaves the field at its initial value of 1000.
        Dim liMaxRequestsPerThread As Integer = Convert.ToInt32(Configuration.ConfigurationManager.AppSettings("MaxConnectionsPerThreadGroup"))
        If liMaxRequestsPerThread > 0 Then
          miMaxConnectionsPerThreadGroup = liMaxRequestsPerThread
        Else
          ' Default to 10
          miMaxConnectionsPerThreadGroup = 10
        End If

        ' run between 5 and 1000
        miMaxConnectionsPerThreadGroup = Math.Min(1000, Math.Max(miMaxConnectionsPerThreadGroup, 5))

      Catch ex As Exception
        ' No config item - no problem

      End Try

      If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("ConnectionThread::New MaxConnectionsPerThreadGroup: {0}", miMaxConnectionsPerThreadGroup), "Connection")

    End Sub

    ''' <summary>
    ''' Counts cross-reference entries, meaning connections registered through AddConnection and not
    ''' yet removed. It is read without taking the lock.
    ''' </summary>
    Public ReadOnly Property ConnectionCount() As Integer
      Get
        Return moConGroups.Count()
      End Get
    End Property

    Public Sub AddConnection(ByVal poConnection As Connection)
      EnterLock("ConnectionThread::AddConnection")
      Try
        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("ConnectionThread::AddConnection [{0}, {1}, {2}]", poConnection.HostAddress, poConnection.GetType().Name, poConnection.SessionID), "Connection")

        ' Try adding to existing thread group
        Dim lbAdded As Boolean = False

        ' Takes the first group of the same type that is below capacity. For example, with a
        ' capacity of 10 and groups A holding 10 and B holding 4, the connection joins B.
        For Each loGroup As ThreadGroup In moGroups
          If loGroup.GroupType = poConnection.GetType.Name Then
            ' Check the number in the group
            If loGroup.Count < miMaxConnectionsPerThreadGroup Then
              If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("ConnectionThread::AddConnection [{0}, {1}, {2}] Adding to group [{3}] with count [{4}]", poConnection.HostAddress, poConnection.GetType.Name, poConnection.SessionID, loGroup.GroupType, loGroup.Count), gcsCatagory)
              lbAdded = True
              loGroup.Add(poConnection)
              ' Records the owning group so RemoveConnection can find it without scanning every
              ' group.
              moConGroups.Add(poConnection.SessionID, loGroup)
              Exit For
            Else
              If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("ConnectionThread::AddConnection [{0}, {1}, {2}] Group [{3}] with count [{4}] is already full", poConnection.HostAddress, poConnection.GetType.Name, poConnection.SessionID, loGroup.GroupType, loGroup.Count), gcsCatagory)
            End If
          End If
        Next
        ' No group of this type had room, so a new one is created. Its threads are already running
        ' when the connection is added.
        If Not lbAdded Then
          If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("ConnectionThread::AddConnection [{0}, {1}, {2}] Creating new group", poConnection.HostAddress, poConnection.GetType.Name, poConnection.SessionID), gcsCatagory)
          Dim loGroup As New ThreadGroup(poConnection.GetType.Name)
          moGroups.Add(loGroup, loGroup.ID)
          loGroup.Add(poConnection)
          moConGroups.Add(poConnection.SessionID, loGroup)
        End If

        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("ConnectionThread::AddConnection [{0}, {1}, {2}] Connection added, total now: {3}, Groups: {4}", poConnection.HostAddress, poConnection.GetType().Name, poConnection.SessionID, ConnectionCount, moGroups.Count), gcsCatagory)

      Catch ex As Exception
        ' Errors are traced and swallowed, so the caller is not told that the connection may not
        ' have been placed.
        If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("ConnectionThread::AddConnection [{0}, {1}, {2}] Error: {3}", poConnection.HostAddress, poConnection.GetType().Name, poConnection.SessionID, ex.ToString), gcsErrorCatagory)
        ' Do nothing
      Finally
        ExitLock("ConnectionThread::AddConnection")
      End Try
    End Sub

    Public Sub RemoveConnection(ByVal poConnection As Connection)
      EnterLock("ConnectionThread::RemoveConnection")
      Try
        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("ConnectionThread::RemoveConnection [{0}, {1}, {2}]", poConnection.HostAddress, poConnection.GetType().Name, poConnection.SessionID), "Connection")

        ' Find the thread group
        Dim loGroup As ThreadGroup = moConGroups(poConnection.SessionID)

        ' The Hashtable indexer returns Nothing for an unknown key, so removing a session that was
        ' never added, or was already removed, does nothing.
        If loGroup IsNot Nothing Then
          moConGroups.Remove(poConnection.SessionID)
          loGroup.Remove(poConnection)
          ' The empty group is taken out of moGroups and disposed while the lock is still held, so
          ' a concurrent AddConnection cannot pick a group whose threads are stopping.
          If loGroup.Count = 0 Then
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("ConnectionThread::RemoveConnection [{0}, {1}, {2}] Removing group as empty", poConnection.HostAddress, poConnection.GetType.Name, poConnection.SessionID), gcsCatagory)
            moGroups.Remove(loGroup.ID)
            loGroup.Dispose()
          End If
          If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("ConnectionThread::RemoveConnection [{0}, {1}, {2}] Connection removed, total now: {3}, Groups: {4}", poConnection.HostAddress, poConnection.GetType().Name, poConnection.SessionID, ConnectionCount, moGroups.Count), gcsCatagory)
        End If

      Catch ex As Exception
        If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("ConnectionThread::RemoveConnection [{0}, {1}, {2}] Error: {3}", poConnection.HostAddress, poConnection.GetType().Name, poConnection.SessionID, ex.ToString), gcsErrorCatagory)
        ' Do nothing
      Finally
        ExitLock("ConnectionThread::RemoveConnection")
      End Try
    End Sub

    ''' <summary>
    ''' Every lock goes through the cross-reference table's SyncRoot. In verbose mode the wait is
    ''' timed, and a wait over 1 ms is logged under the warning category.
    ''' </summary>
    Private Sub EnterLock(ByVal psTag As String)
      If goSwitchTrace.TraceVerbose Then
        Trace.WriteLine(String.Format("ConnectionThread::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag), gcsCatagory)
        Dim loPerformance As New PerformanceTimer(True)
        Monitor.Enter(moConGroups.SyncRoot)
        Trace.WriteLine(String.Format("ConnectionThread::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag, Convert.ToInt32(loPerformance.StopMilliseconds)), IIf(Convert.ToInt32(loPerformance.StopMilliseconds) > 1, gcsWarningCatagory, gcsCatagory))
      Else
        Monitor.Enter(moConGroups.SyncRoot)
      End If
    End Sub

    ''' <summary>
    ''' Monitor.Exit must run on the thread that entered. The callers make this so by pairing it
    ''' with EnterLock in a Finally block on the same method.
    ''' </summary>
    Private Sub ExitLock(ByVal psTag As String)
      If goSwitchTrace.TraceVerbose Then
        Trace.WriteLine(String.Format("ConnectionThread::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag), gcsCatagory)
        Dim loPerformance As New PerformanceTimer(True)
        Monitor.Exit(moConGroups.SyncRoot)
        Trace.WriteLine(String.Format("ConnectionThread::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", System.Threading.Thread.CurrentThread.GetHashCode.ToString, System.Threading.Thread.CurrentThread.Name, psTag, Convert.ToInt32(loPerformance.StopMilliseconds)), IIf(Convert.ToInt32(loPerformance.StopMilliseconds) > 1, gcsWarningCatagory, gcsCatagory))
      Else
        Monitor.Exit(moConGroups.SyncRoot)
      End If
    End Sub

  End Class

End Namespace
