' Keeps every known exchange in a HashArrayList, readable by position or by exchange ID, and
' routes server messages to them. RequestExchanges sends a MsgExchangeRequest while the list is
' incomplete. The reply is handled by ProcessExchangeDetailsMulti, which feeds each entry through
' ProcessExchangeDetails to create or update Exchange objects, then sets Complete and raises
' ExchangeListComplete. Later contract detail messages go through Message, which finds the target
' exchange by ID and passes the message on. In TreeBeneath mode each handler holds the list's own
' lock; nested calls on the same thread are fine because Monitor is re-entrant.
Option Strict On

Imports T4.Messages

Public Class ExchangeList
	Implements System.Collections.ICollection

#Region "Object variables"
	Private moData As MarketData
	''' <summary>
	''' Read by both Item overloads, so it supports positional and keyed access to Exchange objects.
	''' </summary>
	Private moHA As New HashArrayList
#End Region

#Region "Variables"
	''' <summary>
	''' Becomes True only after a MsgExchangeDetailsMulti has been fully processed.
	''' </summary>
	Private mbComplete As Boolean = False
	Private ReadOnly moSyncRoot As New Object
#End Region

#Region "Events"
	Public Event ExchangeUpdate(ByVal poExchangeList As ExchangeList, ByVal poExchange As Exchange)
	Public Event ExchangeListComplete(ByVal poExchangeList As ExchangeList)
#End Region

#Region "Constructors"
	Friend Sub New(ByVal poData As MarketData)
		MyBase.New()

		moData = poData
	End Sub
#End Region

#Region "Message Handlers"
	''' <summary>
	''' Looks up the exchange by ID, creating and registering a new one if it is absent, then
	''' applies the details to it. The list-level ExchangeUpdate is raised only once the list is
	''' complete.
	''' </summary>
	Friend Sub ProcessExchangeDetails(ByVal poMessage As Message)
		Try
			If moData.Host.Locking = Host.LockingMode.TreeBeneath Then EnterLock("ExchangeList::ProcessExchangeDetails")

			Dim loMessage As MsgExchangeDetails2
			Dim loExchange As Exchange

			' CType throws if the message is another type; the Finally block still releases the
			' lock.
			loMessage = CType(poMessage, MsgExchangeDetails2)
			loExchange = Me.Item(loMessage.ExchangeID)
			If loExchange Is Nothing Then
				loExchange = New Exchange(Me, moData)
				' The new exchange is registered under its ID before its details are applied.
				moHA.Add(loExchange, loMessage.ExchangeID)
			End If

			' Passing mbComplete lets the exchange raise its own ExchangeUpdate only after the
			' initial load.
			loExchange.ProcessExchangeDetails(loMessage, mbComplete)

			If mbComplete Then
				If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("ExchangeList::ProcessExchangeDetails raising ExchangeUpdate", "API")
				RaiseEvent ExchangeUpdate(Me, loExchange)
			End If
		Finally
			If moData.Host.Locking = Host.LockingMode.TreeBeneath Then ExitLock("ExchangeList::ProcessExchangeDetails")
		End Try
	End Sub

	Friend Sub ProcessExchangeDetailsMulti(ByVal poMessage As Message)
		Try
			If moData.Host.Locking = Host.LockingMode.TreeBeneath Then EnterLock("ExchangeList::ProcessExchangeDetailsMulti")

			Dim loMessage As MsgExchangeDetailsMulti
			Dim loExchangeMessage As Message

			loMessage = CType(poMessage, MsgExchangeDetailsMulti)

			' Each nested ProcessExchangeDetails call enters and exits the same lock once. For a
			' first multi message with three entries, no ExchangeUpdate is raised, then a single
			' ExchangeListComplete; a second multi message, arriving after completion, raises
			' ExchangeUpdate for each of its three entries and ExchangeListComplete again.
			For Each loExchangeMessage In loMessage
				ProcessExchangeDetails(loExchangeMessage)
			Next

			'This data only comes in a single message
			mbComplete = True

			If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("ExchangeList::ProcessExchangeDetailsMulti raising ExchangeListComplete", "API")
			RaiseEvent ExchangeListComplete(Me)
		Finally
			If moData.Host.Locking = Host.LockingMode.TreeBeneath Then ExitLock("ExchangeList::ProcessExchangeDetailsMulti")
		End Try
	End Sub

	Friend Sub Message(ByVal poMessage As Message)
		Try
			'Lock the exchange list
			If moData.Host.Locking = Host.LockingMode.TreeBeneath Then EnterLock("ExchangeList::Message")

			' Stays empty for any message type other than the two contract detail types.
			Dim lsExchangeID As String = ""

			'A contract message
			If poMessage.MessageType = MessageType.MsgContractDetails2 Then
				lsExchangeID = CType(poMessage, MsgContractDetails2).ExchangeID
			ElseIf poMessage.MessageType = MessageType.MsgContractDetailsMulti Then
				lsExchangeID = CType(poMessage, MsgContractDetailsMulti).ExchangeID
			End If

			Dim loExchange As Exchange = Me.Item(lsExchangeID)

			' An exchange that is not found is only traced, and the message is dropped.
			If loExchange Is Nothing Then
				If goSwitchTrace.TraceWarning Then Trace.WriteLine("ExchangeList::Message Exchange not found: " & lsExchangeID, "API")
			Else
				'This will also lock the contract list
				'Passing it along as an exchange does
				'additional processing with contract details
				loExchange.Message(poMessage)
			End If
		Finally
			If moData.Host.Locking = Host.LockingMode.TreeBeneath Then ExitLock("ExchangeList::Message")
		End Try
	End Sub
#End Region

#Region "MarketData Property Cover Functions"
	Friend Sub SendMessage(ByVal poMessage As Message)
		moData.SendMessage(poMessage)
	End Sub
#End Region

#Region "Methods"
	''' <summary>
	''' Once the list is complete no request is sent. Before that, every call sends a fresh request.
	''' </summary>
	Friend Sub RequestExchanges()
		If Not (mbComplete) Then
			Dim loMessage As MsgExchangeRequest

			loMessage = New MsgExchangeRequest
			SendMessage(loMessage)
		End If
	End Sub
#End Region

#Region "Properties"
#Region "Accessors"
	''' <summary>
	''' Positional access in the HashArrayList's stored order.
	''' </summary>
	Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As Exchange
		Get
			Return CType(moHA.Item(index), Exchange)
		End Get
	End Property

	Default Public Overloads ReadOnly Property Item(ByVal ExchangeID As String) As Exchange
		Get
			Return CType(moHA.Item(ExchangeID), Exchange)
		End Get
	End Property

	Public Function Contains(ByVal ExchangeID As String) As Boolean
		Return moHA.Contains(ExchangeID)
	End Function

	Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
		Get
			Return moHA.Count
		End Get
	End Property

	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.ICollection.GetEnumerator
		Dim loEnum As System.Collections.IEnumerator

		loEnum = moHA.GetEnumerator()

		GetEnumerator = loEnum
	End Function
#End Region
#Region "Variables"
	Public ReadOnly Property Complete() As Boolean
		Get
			Return mbComplete
		End Get
	End Property
#End Region
#End Region

#Region "ICollection support functions"
	''' <summary>
	''' Copies the keyed part of the HashArrayList.
	''' </summary>
	Public Function Clone() As Hashtable
		Return moHA.CloneHash()
	End Function

#Region "Sync Root Methods"
	Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
		moHA.CopyTo(array, index)
	End Sub

	''' <summary>
	''' Callers must synchronise themselves through EnterLock/ExitLock or SyncRoot.
	''' </summary>
	Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
		Get
			Return False
		End Get
	End Property

	''' <summary>
	''' In Host mode the list, its exchanges and the host all share a single lock. In other modes
	''' the list uses its own lock object.
	''' </summary>
	Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
		Get
			'Always use the host as the sync
			'root if the lock mode is host.
			If moData.Host.Locking = Host.LockingMode.Host Then
				Return moData.Host.SyncRoot
			Else
				Return moSyncRoot
			End If
		End Get
	End Property

	''' <summary>
	''' Exceptions from the tagged overload are traced here and not rethrown.
	''' </summary>
	Public Overloads Sub EnterLock()
		On Error GoTo ErrorHandler

		EnterLock("")

		Exit Sub
ErrorHandler:
		If goSwitchTrace.TraceError Then Trace.WriteLine("ExchangeList::EnterLock Error: " & Err.Description, "Error")
	End Sub

	''' <summary>
	''' Takes the monitor on SyncRoot, timing the wait when verbose lock tracing is on and using the
	''' "Warning" category above 1 ms. Errors are traced and swallowed.
	''' </summary>
	Public Overloads Sub EnterLock(ByVal psTag As String)
		On Error GoTo ErrorHandler

		If goSwitchTrace_Locks.TraceVerbose Then
			Dim loTimer As PerformanceTimer
			Trace.WriteLine(String.Format("ExchangeList::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", Threading.Thread.CurrentThread.GetHashCode.ToString, Threading.Thread.CurrentThread.Name, psTag), "API")
			loTimer = New PerformanceTimer(True)
			Threading.Monitor.Enter(SyncRoot)
			Trace.WriteLine(String.Format("ExchangeList::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", _
				Threading.Thread.CurrentThread.GetHashCode.ToString, Threading.Thread.CurrentThread.Name, psTag, Convert.ToInt32(loTimer.StopMilliseconds())), _
				CStr(IIf(Convert.ToInt32(loTimer.StopMilliseconds) > 1, "Warning", "API")))
		Else
			Threading.Monitor.Enter(SyncRoot)
		End If

		Exit Sub
ErrorHandler:
		If goSwitchTrace.TraceError Then Trace.WriteLine("ExchangeList::EnterLock Error: " & Err.Description, "Error")
	End Sub

	Public Overloads Sub ExitLock()
		On Error GoTo ErrorHandler

		ExitLock("")

		Exit Sub
ErrorHandler:
		If goSwitchTrace.TraceError Then Trace.WriteLine("ExchangeList::ExitLock Error: " & Err.Description, "Error")
	End Sub

	''' <summary>
	''' Must run on the thread holding the monitor. Monitor.Exit throws otherwise, and here that
	''' error is only traced.
	''' </summary>
	Public Overloads Sub ExitLock(ByVal psTag As String)
		On Error GoTo ErrorHandler

		If goSwitchTrace_Locks.TraceVerbose Then
			Dim loTimer As PerformanceTimer
			Trace.WriteLine(String.Format("ExchangeList::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", _
				Threading.Thread.CurrentThread.GetHashCode.ToString, Threading.Thread.CurrentThread.Name, psTag), "API")
			loTimer = New PerformanceTimer(True)
			Threading.Monitor.Exit(SyncRoot)
			Trace.WriteLine(String.Format("ExchangeList::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", _
				Threading.Thread.CurrentThread.GetHashCode.ToString, Threading.Thread.CurrentThread.Name, psTag, Convert.ToInt32(loTimer.StopMilliseconds())), _
				CStr(IIf(Convert.ToInt32(loTimer.StopMilliseconds) > 1, "Warning", "API")))
		Else
			Threading.Monitor.Exit(SyncRoot)
		End If

		Exit Sub
ErrorHandler:
		If goSwitchTrace.TraceError Then Trace.WriteLine("ExchangeList::ExitLock Error: " & Err.Description, "Error")
	End Sub
#End Region
#End Region

#Region "Sorting"
	''' <summary>
	''' Sorts a new ArrayList built from a copy of the array part, so sorting by description never
	''' reorders the stored exchanges.
	''' </summary>
	Public Function GetSortedList() As ArrayList
		Dim loSortedArray As ArrayList

		loSortedArray = New ArrayList(moHA.CloneArray)
		loSortedArray.Sort(New ExchangeComparer)

		Return loSortedArray
	End Function
#End Region

End Class
