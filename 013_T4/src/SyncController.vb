' Wraps one Monitor lock with a record of who holds it: each entry stores the current thread and a
' caller-supplied tag, both as a stack of tags and as a comma-joined string, so that blocked
' callers can log their blocker. EnterLock waits indefinitely and logs with growing severity,
' while the TryEnterLock overloads return False instead. Read and write entry take the same
' exclusive lock. Every successful entry needs one ExitLock with the same tag, in reverse order of
' entry. Pulse and Wait forward to Monitor and require the caller to hold the lock.
Imports System.Threading
Imports System.Runtime.InteropServices
Public Class SyncController
	Private ReadOnly moSyncRoot As New Object
	''' <summary>
	''' Set on each entry and cleared when the tag stack empties. Waiting threads read it without
	''' the lock, only to build log text.
	''' </summary>
	Private moLockOwner As Thread
	''' <summary>
	''' After nested entries with the tags "A" then "B" this holds "A, B, ".
	''' </summary>
	Private msLockOwnerTag As String
	Private moLockOwnerTags As New List(Of String)
	''' <summary>
	''' The first attempt waits 1 ms, before any timer or logging is set up.
	''' </summary>
	Private Const cInitialTimeout As Integer = 1
	Public ReadOnly Name As String

	Public Sub New(ByVal psName As String)
		Name = psName
	End Sub

	''' <summary>
	''' Both read and write entry go to the same exclusive EnterLock, so readers also exclude each
	''' other.
	''' </summary>
	Public Sub EnterWriteLock(ByVal psTag As String, Optional ByVal piTimeout As Integer = -1)
		EnterLock(psTag)
	End Sub
	Public Sub EnterReadLock(ByVal psTag As String, Optional ByVal piTimeout As Integer = -1)
		EnterLock(psTag)
	End Sub

	Public Function TryEnterLock(ByVal psTag As String) As Boolean
		' A zero timeout returns at once. The bookkeeping is updated only when the lock was taken.
		Dim bRet As Boolean = Monitor.TryEnter(moSyncRoot, 0)
		If bRet Then
			moLockOwner = Thread.CurrentThread
			moLockOwnerTags.Add(psTag)
			msLockOwnerTag &= psTag & ", "
		End If
		Return bRet
	End Function
	Public Function TryEnterLock(ByVal psTag As String, ByVal piMillisecondsTimeout As Integer) As Boolean
		Dim bRet As Boolean = Monitor.TryEnter(moSyncRoot, piMillisecondsTimeout)
		If bRet Then
			moLockOwner = Thread.CurrentThread
			moLockOwnerTags.Add(psTag)
			msLockOwnerTag &= psTag & ", "
		End If
		Return bRet
	End Function
	Public Sub EnterLock(ByVal psTag As String)
		'Call TryEnter (actually an im-direct called of TryEnter in case the Trace engine has a lock on a tracelistener)
		Dim bRetry As Boolean
		' The holder's tags are captured before waiting, so the final message can still name the
		' blocker after it has released the lock.
		Dim sOwnerTag As String = msLockOwnerTag
		bRetry = Monitor.TryEnter(moSyncRoot, cInitialTimeout)
		If Not bRetry Then
			Dim spstart As New PerformanceTimer(True)
			Dim iLastGapReported As Integer = 0
			Dim sTemp As String = msLockOwnerTag
			If sTemp <> "" Then sOwnerTag = sTemp
			Dim iTimeout As Integer = 10
			Do
				' Each retry waits up to 10 ms. StopMilliseconds measures from the single Start,
				' so the elapsed time accumulates across retries.
				bRetry = Monitor.TryEnter(moSyncRoot, iTimeout)
				Dim iElapsedMilliseconds As Integer = CInt(spstart.StopMilliseconds) + 1
				If bRetry Then ' as the lock is now available
					Trace.WriteLine(String.Format("SyncController::EnterLock [{0}] Thread [{1}, {2}] Tag [{3}] lock obtained after {4}ms. Was locked by [{5}]", Name, Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, iElapsedMilliseconds, sOwnerTag), "Warning")

					Exit Do
				Else
					sTemp = msLockOwnerTag
					If sTemp <> "" Then sOwnerTag = sTemp
					'capture voliatile version of owner thread variable
					Dim oLockOwner As Thread = moLockOwner
					' Over 5 s, Error lines with stack traces are written at most once per 1,000
					' ms; between 1 s and 5 s, Warning lines at most once per 100 ms.
					' iLastGapReported carries over, so a warning at 4,990 ms delays the first
					' error until after 5,990 ms.
					If iElapsedMilliseconds > 5000 Then
						Dim sOwnerInfo As String
						If Not oLockOwner Is Nothing Then
							sOwnerInfo = String.Format("[{0}, {1}]", oLockOwner.GetHashCode.ToString, oLockOwner.Name)
						Else
							sOwnerInfo = "<error>"
						End If
						If iElapsedMilliseconds > iLastGapReported + 1000 Then
							Trace.WriteLine(String.Format("SyncController::EnterLock [{0}] Thread [{1}, {2}] Tag [{3}] unable to obtain lock after {4}ms.{7}Lock owner: {5} {8}, Last blocked by: {9}{7}My stack: {6}", _
								Name, Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, iElapsedMilliseconds, sOwnerInfo, Environment.StackTrace, Environment.NewLine, msLockOwnerTag, sOwnerTag), "Error")
							iLastGapReported = iElapsedMilliseconds
						End If
					ElseIf iElapsedMilliseconds > 1000 Then
						Dim sOwnerInfo As String
						If Not oLockOwner Is Nothing Then
							sOwnerInfo = String.Format("[{0}, {1}]", oLockOwner.GetHashCode.ToString, oLockOwner.Name)
						Else
							sOwnerInfo = "<error>"
						End If
						If iElapsedMilliseconds > iLastGapReported + 100 Then
							Trace.WriteLine(String.Format("SyncController::EnterLock [{0}] Thread [{1}, {2}] Tag [{3}] unable to obtain lock after {4}ms.{6}Lock owner: {5}, Last blocked by: {7}", _
								Name, Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, iElapsedMilliseconds, sOwnerInfo, Environment.NewLine, sOwnerTag), "Warning")
							iLastGapReported = iElapsedMilliseconds
						End If
					End If
				End If
			Loop
		End If
		' Monitor is reentrant, so the same thread can enter again, and each nested entry pushes
		' another tag.
		moLockOwner = Thread.CurrentThread
		moLockOwnerTags.Add(psTag)
		msLockOwnerTag &= psTag & ", "
	End Sub
	Public Sub ExitLock(ByVal psTag As String)
		' A tag mismatch or an empty stack is only logged. The last tag is popped regardless, and
		' Monitor.Exit still runs, which throws SynchronizationLockException if this thread does
		' not hold the lock.
		If moLockOwnerTags.Count = 0 Then
			Trace.WriteLine(String.Format("SyncController::ExitLock [{0}] Tag [{1}] Called without previous EnterLock!", Name, psTag), "Error")
		Else
			Dim sLastTag As String = moLockOwnerTags.Item(moLockOwnerTags.Count - 1)
			If sLastTag <> psTag Then
				Trace.WriteLine(String.Format("SyncController::ExitLock [{0}] Tag [{1}] Called but last tag is [{2}]!", Name, psTag, sLastTag), "Error")
			End If
			moLockOwnerTags.RemoveAt(moLockOwnerTags.Count - 1)
			If moLockOwnerTags.Count = 0 Then
				moLockOwner = Nothing
			End If
			' The string is cut at the last occurrence of the tag, so "A, B, " becomes "A, " when
			' B exits. An unknown tag leaves the string unchanged.
			Dim iPos As Integer = msLockOwnerTag.LastIndexOf(psTag)
			If iPos >= 0 Then
				msLockOwnerTag = Left(msLockOwnerTag, iPos)
			End If
		End If
		Monitor.Exit(moSyncRoot)
	End Sub
	Public Sub Pulse()
		System.Threading.Monitor.Pulse(moSyncRoot)
	End Sub
	Public Sub PulseAll()
		System.Threading.Monitor.PulseAll(moSyncRoot)
	End Sub
	''' <summary>
	''' Wait releases the monitor until pulsed and then reacquires it. The owner fields are not
	''' touched, so during the wait they still name the waiting thread.
	''' </summary>
	Public Function Wait() As Boolean
		Return System.Threading.Monitor.Wait(moSyncRoot)
	End Function
	Public Function Wait(ByVal piTimeout As Integer) As Boolean
		Return System.Threading.Monitor.Wait(moSyncRoot, piTimeout)
	End Function
End Class
