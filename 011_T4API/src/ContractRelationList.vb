' Holds the relations of one contract, filled from a MsgContractDetails2 message.
' ProcessContractRelationDetails turns each relation in the message into a ContractRelation and
' stores it under a key made of its exchange ID and contract ID. It then marks the list complete
' and raises ContractRelationListComplete. Readers use Item, Contains, Count or enumeration with
' those same two IDs. Locking always goes through the host's sync root, so EnterLock and ExitLock
' calls must be paired on the same thread, since they wrap Monitor.Enter and Monitor.Exit.
Option Strict On

Imports T4.Messages

Public Class ContractRelationList
	Implements System.Collections.ICollection

#Region "Object variables"
	Private moHost As Host
	Private moContract As Contract
	''' <summary>
	''' Keys are the exchange ID and contract ID joined by an underscore, for example exchange "X1"
	''' and contract "C2" give "X1_C2". Values are ContractRelation objects.
	''' </summary>
	Private moHash As New Hashtable
#End Region

#Region "Variables"
	''' <summary>
	''' Set only by ProcessContractRelationDetails and read through Complete, so it stays False
	''' until relation details have arrived.
	''' </summary>
	Private mbComplete As Boolean = False
	Private mbPending As Boolean = False
#End Region

#Region "Events"
	Public Event ContractRelationListComplete(ByVal poList As ContractRelationList)
#End Region

#Region "Properties"
	Public ReadOnly Property Host() As Host
		Get
			Return moHost
		End Get
	End Property

	Public ReadOnly Property Contract() As Contract
		Get
			Return moContract
		End Get
	End Property

#Region "Sync Root Properties"
	Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
		Get
			'Always use the host as the sync root
			Return moHost.SyncRoot
		End Get
	End Property

	''' <summary>
	''' Takes the monitor on the host's sync root. With verbose lock tracing it logs before and
	''' after entering, reports the wait in milliseconds, and uses the "Warning" category when the
	''' wait is over 1 ms. Errors are written to the error trace and not rethrown.
	''' </summary>
	Public Overloads Sub EnterLock(Optional ByVal psTag As String = "")
		On Error GoTo ErrorHandler

		If goSwitchTrace_Locks.TraceVerbose Then
			Dim loTimer As PerformanceTimer
			Trace.WriteLine(String.Format("ContractRelationList::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", Threading.Thread.CurrentThread.GetHashCode.ToString, Threading.Thread.CurrentThread.Name, psTag), "API")
			loTimer = New PerformanceTimer(True)
			Threading.Monitor.Enter(SyncRoot)
			Trace.WriteLine(String.Format("ContractRelationList::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", _
				Threading.Thread.CurrentThread.GetHashCode.ToString, Threading.Thread.CurrentThread.Name, psTag, Convert.ToInt32(loTimer.StopMilliseconds())), _
				CStr(IIf(Convert.ToInt32(loTimer.StopMilliseconds) > 1, "Warning", "API")))
		Else
			Threading.Monitor.Enter(SyncRoot)
		End If

		Exit Sub
ErrorHandler:
		If goSwitchTrace.TraceError Then Trace.WriteLine("ContractRelationList::EnterLock Error: " & Err.Description, "Error")
	End Sub

	''' <summary>
	''' Releases the monitor taken by EnterLock. Monitor.Exit must run on the thread that entered,
	''' otherwise it throws, and here that error is only traced.
	''' </summary>
	Public Overloads Sub ExitLock(Optional ByVal psTag As String = "")
		On Error GoTo ErrorHandler

		If goSwitchTrace_Locks.TraceVerbose Then
			Dim loTimer As PerformanceTimer
			Trace.WriteLine(String.Format("ContractRelationList::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", _
				Threading.Thread.CurrentThread.GetHashCode.ToString, Threading.Thread.CurrentThread.Name, psTag), "API")
			loTimer = New PerformanceTimer(True)
			Threading.Monitor.Exit(SyncRoot)
			Trace.WriteLine(String.Format("ContractRelationList::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", _
				Threading.Thread.CurrentThread.GetHashCode.ToString, Threading.Thread.CurrentThread.Name, psTag, Convert.ToInt32(loTimer.StopMilliseconds())), _
				CStr(IIf(Convert.ToInt32(loTimer.StopMilliseconds) > 1, "Warning", "API")))
		Else
			Threading.Monitor.Exit(SyncRoot)
		End If

		Exit Sub
ErrorHandler:
		If goSwitchTrace.TraceError Then Trace.WriteLine("ContractRelationList::ExitLock Error: " & Err.Description, "Error")
	End Sub
#End Region

#End Region

	''' <summary>
	''' Only the assembly creates these lists. The host supplies the lock and the contract
	''' identifies whose relations are held.
	''' </summary>
	Friend Sub New(ByVal poHost As Host, poContract As Contract)
		MyBase.New()

		moHost = poHost
		moContract = poContract
	End Sub

#Region "Accessors"
	''' <summary>
	''' Builds the same underscore key as the store. Hashtable returns Nothing for an absent key, so
	''' a missing relation comes back as Nothing rather than throwing.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal ExchangeID As String, ByVal ContractID As String) As ContractRelation
		Get
			Dim lsKey As String
			lsKey = ExchangeID & "_" & ContractID
			Return CType(moHash(lsKey), ContractRelation)
		End Get
	End Property

	Public Function Contains(ByVal ExchangeID As String, ByVal ContractID As String) As Boolean
		Dim lsKey As String
		lsKey = ExchangeID & "_" & ContractID
		Return moHash.Contains(lsKey)
	End Function

	Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
		Get
			Return moHash.Count
		End Get
	End Property

	''' <summary>
	''' Enumerates the stored ContractRelation values only, not key/value pairs, in the hashtable's
	''' unspecified order.
	''' </summary>
	Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.ICollection.GetEnumerator
		Dim loEnum As System.Collections.IEnumerator

		loEnum = moHash.Values.GetEnumerator

		GetEnumerator = loEnum
	End Function

#Region "Variables"
	Public ReadOnly Property Complete() As Boolean
		Get
			Return mbComplete
		End Get
	End Property
#End Region
#End Region

#Region "Methods"
#Region "ICollection support functions"
	''' <summary>
	''' Returns a shallow copy of the hashtable, so the relation objects are shared with this list.
	''' </summary>
	Public Function Clone() As Hashtable
		Return CType(moHash.Clone(), Hashtable)
	End Function

#Region "Sync Root Methods"
	Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
		' Hashtable.CopyTo writes DictionaryEntry items, unlike GetEnumerator, which yields the
		' values alone.
		moHash.CopyTo(array, index)
	End Sub

	Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
		Get
			Return moHash.IsSynchronized
		End Get
	End Property
#End Region

#End Region

	Friend Sub ProcessContractRelationDetails(ByVal poMessage As MsgContractDetails2)
		Dim loRelation As ContractRelation
		Dim loSource As MsgContractDetails2.Relation

		For Each loSource In poMessage.Relations
			loRelation = New ContractRelation(loSource)

			' The first relation for a key wins. A duplicate later in the same message, or in a
			' later message, is skipped rather than replacing the stored one.
			If Not Contains(loRelation.ExchangeID, loRelation.ContractID) Then moHash.Add(loRelation.ExchangeID + "_" + loRelation.ContractID, loRelation)
		Next

		mbPending = False
		mbComplete = True

		' Raised after the flags are updated, so handlers already see Complete as True.
		RaiseEvent ContractRelationListComplete(Me)
	End Sub

#End Region
End Class
