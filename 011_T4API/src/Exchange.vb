' Represents one exchange by holding its latest MsgExchangeDetails2 and exposing those fields as
' properties, and owns a lazily created ContractList. ExchangeList calls ProcessExchangeDetails
' with new details and hands contract detail messages to Message, which forwards them to the
' contract list. When the host's locking mode is TreeBeneath, both handlers hold this exchange's
' lock for their whole run; in Host mode SyncRoot resolves to the host's sync root instead.
' ExchangeUpdate fires only when the owning list reports itself complete.
Option Strict On

Imports T4.Messages
Public Class Exchange

#Region "Object variables"
	Private moList As ExchangeList
	Private moData As MarketData
	''' <summary>
	''' Starts as a new details message, so the property getters have an object to read before the
	''' first details arrive.
	''' </summary>
	Private moDetails As New MsgExchangeDetails2
	''' <summary>
	''' Stays Nothing until Message or the Contracts property first creates it.
	''' </summary>
	Private moContracts As ContractList
#End Region

#Region "Variables"
	''' <summary>
	''' Per-exchange lock object, used whenever the locking mode is not Host.
	''' </summary>
	Private ReadOnly moSyncRoot As New Object
#End Region

#Region "Events"
	Public Event ExchangeUpdate(ByVal poExchange As Exchange)
#End Region

#Region "Constructors"
	Friend Sub New(ByVal poList As ExchangeList, ByVal poData As MarketData)
		MyBase.New()

		moList = poList
		moData = poData
	End Sub
#End Region

#Region "Message Handlers"
	''' <summary>
	''' Replaces the stored details wholesale. The update event is held back while the exchange list
	''' is still on its initial load, so subscribers get no per-exchange updates before the list
	''' completes.
	''' </summary>
	Friend Sub ProcessExchangeDetails(ByVal poMessage As MsgExchangeDetails2, ByVal pbExchangeListComplete As Boolean)
		Try
			If moData.Host.Locking = Host.LockingMode.TreeBeneath Then EnterLock("Exchange::ProcessExchangeDetails")

			moDetails = poMessage

			If pbExchangeListComplete Then
				If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Exchange::ProcessExchangeDetails raising ExchangeUpdate", "API")
				RaiseEvent ExchangeUpdate(Me)
			End If
		Finally
			' Repeats the entry condition inside Finally, so the lock taken above is released even
			' when processing throws.
			If moData.Host.Locking = Host.LockingMode.TreeBeneath Then ExitLock("Exchange::ProcessExchangeDetails")
		End Try
	End Sub

	Friend Sub Message(ByVal poMessage As Message)
		Try
			If moData.Host.Locking = Host.LockingMode.TreeBeneath Then EnterLock("Exchange::Message")

			' Creates the list directly rather than through Contracts, so an incoming contract
			' message does not also trigger RequestContracts. The Contracts calls below then find
			' the list already set.
			If moContracts Is Nothing Then moContracts = New ContractList(Me, moData)

			If poMessage.MessageType = MessageType.MsgContractDetails2 Then
				Contracts.ProcessContractDetails(poMessage)
			ElseIf poMessage.MessageType = MessageType.MsgContractDetailsMulti Then
				Contracts.ProcessContractDetailsMulti(poMessage)
			End If
		Finally
			If moData.Host.Locking = Host.LockingMode.TreeBeneath Then ExitLock("Exchange::Message")
		End Try
	End Sub
#End Region

#Region "MarketData Property Cover Functions"
	Friend Sub SendMessage(ByVal poMessage As Message)
		moData.SendMessage(poMessage)
	End Sub
#End Region

#Region "Properties"
	Public ReadOnly Property ExchangeID() As String
		Get
			Return moDetails.ExchangeID
		End Get
	End Property

	Public ReadOnly Property Description() As String
		Get
			Return moDetails.Description
		End Get
	End Property

	Public ReadOnly Property ContractType() As ContractType
		Get
			Return moDetails.ContractType
		End Get
	End Property

	''' <summary>
	''' The first read creates the list and calls RequestContracts, so the data arrives later
	''' through Message. A caller may therefore get a list that is still empty.
	''' </summary>
	Public ReadOnly Property Contracts() As ContractList
		Get
			If moContracts Is Nothing Then
				moContracts = New ContractList(Me, moData)
				moContracts.RequestContracts()
			End If

			Return moContracts
		End Get
	End Property

	Public ReadOnly Property Enabled() As Boolean
		Get
			Return Not (moDetails.Disabled)
		End Get
	End Property

	Public ReadOnly Property HasPermission() As Boolean
		Get
			Return moDetails.HasPermission
		End Get
	End Property

	Public ReadOnly Property HasChartPermission() As Boolean
		Get
			Return moDetails.HasChartPermission
		End Get
	End Property
#Region "Sync Root Properties"
	Public ReadOnly Property SyncRoot() As Object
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

	Public Overloads Sub EnterLock()
		EnterLock("")
	End Sub

	''' <summary>
	''' Monitor.Enter on SyncRoot, with optional timing and trace output as in the list classes.
	''' Here exceptions are not caught, so they reach the caller.
	''' </summary>
	Public Overloads Sub EnterLock(ByVal psTag As String)
		If goSwitchTrace_Locks.TraceVerbose Then
			Dim loTimer As PerformanceTimer
			Trace.WriteLine(String.Format("Exchange::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", Threading.Thread.CurrentThread.GetHashCode.ToString, Threading.Thread.CurrentThread.Name, psTag), "API")
			loTimer = New PerformanceTimer(True)
			Threading.Monitor.Enter(SyncRoot)
			Trace.WriteLine(String.Format("Exchange::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", _
				Threading.Thread.CurrentThread.GetHashCode.ToString, Threading.Thread.CurrentThread.Name, psTag, Convert.ToInt32(loTimer.StopMilliseconds())), _
				CStr(IIf(Convert.ToInt32(loTimer.StopMilliseconds) > 1, "Warning", "API")))
		Else
			Threading.Monitor.Enter(SyncRoot)
		End If
	End Sub

	Public Overloads Sub ExitLock()
		ExitLock("")
	End Sub

	''' <summary>
	''' Must run on the thread that holds the monitor, and SyncRoot must resolve to the same object
	''' it did on entry.
	''' </summary>
	Public Overloads Sub ExitLock(ByVal psTag As String)
		If goSwitchTrace_Locks.TraceVerbose Then
			Dim loTimer As PerformanceTimer
			Trace.WriteLine(String.Format("Exchange::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", _
				Threading.Thread.CurrentThread.GetHashCode.ToString, Threading.Thread.CurrentThread.Name, psTag), "API")
			loTimer = New PerformanceTimer(True)
			Threading.Monitor.Exit(SyncRoot)
			Trace.WriteLine(String.Format("Exchange::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", _
				Threading.Thread.CurrentThread.GetHashCode.ToString, Threading.Thread.CurrentThread.Name, psTag, Convert.ToInt32(loTimer.StopMilliseconds())), _
				CStr(IIf(Convert.ToInt32(loTimer.StopMilliseconds) > 1, "Warning", "API")))
		Else
			Threading.Monitor.Exit(SyncRoot)
		End If
	End Sub
#End Region

#End Region

#Region "Method Overrides"
	''' <summary>
	''' The text form is the description, which is also the key ExchangeComparer sorts on.
	''' </summary>
	Public Overrides Function ToString() As String
		Return Description
	End Function
#End Region

End Class
