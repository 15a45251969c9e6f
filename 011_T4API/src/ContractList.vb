' Holds one exchange's contracts, keyed by contract ID. A Contract is created the first time an ID
' appears in a details message, and later details for that ID go to the existing object. A
' multi-details message is processed entry by entry; the list is then marked Complete and
' ContractListComplete is raised. ContractUpdate fires for each contract added or updated, after
' that contract's own ContractUpdate. Locking follows the same host-selected scheme as Contract.
Imports System.Threading
Imports T4.Messages

Public Class ContractList
    Implements System.Collections.ICollection

    Public Delegate Sub ContractUpdateEventHandler(ByVal poContractList As ContractList, ByVal poContract As Contract)
    Public Delegate Sub ContractListCompleteEventHandler(ByVal poContractList As ContractList)

    Public Event ContractUpdate As ContractUpdateEventHandler
    Public Event ContractListComplete As ContractListCompleteEventHandler

    Private moExchange As Exchange
    Private moData As MarketData
    ''' <summary>
    ''' Indexed both by position and by contract ID key, as the two Item overloads show.
    ''' </summary>
    Private moHA As New HashArrayList
    Private mbComplete As Boolean
    Private ReadOnly moSyncRoot As New Object

    Default Public ReadOnly Property Item(ByVal index As Integer) As Contract
        Get
            Return moHA(index)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal ContractID As String) As Contract
        Get
            ' ProcessContractDetails relies on this returning Nothing for an ID that is not yet in
            ' the list.
            Return moHA(ContractID)
        End Get
    End Property

    Public Function Contains(ByVal ContractID As String) As Boolean
        Return moHA.Contains(ContractID)
    End Function

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return moHA.Count
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.ICollection.GetEnumerator
        Dim oEnum As IEnumerator = moHA.GetEnumerator()
        Return oEnum
    End Function

    ''' <summary>Flag indicating that the contract list has been loaded from the host.</summary>
    Public ReadOnly Property Complete() As Boolean
        Get
            Return mbComplete
        End Get
    End Property

    ''' <summary>Returns a seperate copy (clone) of the contracts internal hash table. Note: This is a
    ''' full seperate copy, i.e. only contracts not the hashtable can be changed here.</summary>
    Public Function Clone() As System.Collections.Hashtable
        Return moHA.CloneHash
    End Function
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        moHA.CopyTo(array, index)
    End Sub
    ''' <summary>
    ''' Reports False even though SyncRoot and EnterLock exist, so callers must lock for themselves.
    ''' </summary>
    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    ''' <summary>Return a new sorted array list of the current contracts. The array list will not be updated
    ''' automatically.</summary>
    Public Function GetSortedList() As ArrayList
        ' Takes a snapshot copy sorted by Description; contracts added later do not appear in the
        ' returned list.
        Dim oList As New ArrayList(moHA.CloneArray)
        oList.Sort(New ContractComparer)
        Return oList
    End Function

    Friend Sub New(ByVal poExchange As Exchange, _
                   ByVal poData As MarketData)
        moExchange = poExchange
        moData = poData
    End Sub

    Friend Sub ProcessContractDetails(ByVal poMessage As T4.Messages.Message)
        Try
            ' When called from ProcessContractDetailsMulti, the lock is already held. Monitor is
            ' re-entrant, so entering again on the same thread is allowed.
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("ContractList::ProcessContractDetails")
            End If
            ' Implicit conversion: a message of any other type throws here, and the Finally still
            ' releases the lock.
            Dim oCD As T4.Messages.MsgContractDetails2 = poMessage
            Dim oContract As Contract = Item(oCD.ContractID)
            If oContract Is Nothing Then
                ' The new contract is added before its details are processed, so it is already in
                ' the list when its own ContractUpdate fires.
                oContract = New Contract(Me, moData, moExchange)
                moHA.Add(oContract, oCD.ContractID)
            End If
            oContract.ProcessContractDetails(oCD)

            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("ContractList::ProcessContractDetails raising ContractUpdate", "API")
            RaiseEvent ContractUpdate(Me, oContract) 'List contains a contract that is new or updated
        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("ContractList::ProcessContractDetails")
            End If
        End Try
    End Sub

    Friend Sub ProcessContractDetailsMulti(ByVal poMessage As Messages.Message)
        Dim oCDM As T4.Messages.MsgContractDetailsMulti
        Dim oCDCopy As Messages.Message
        Try
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                EnterLock("ContractList::ProcessContractDetailsMulti")
            End If
            oCDM = poMessage
            ' Each entry is handled separately, so ContractUpdate fires once per entry. A repeated
            ' ID updates the same Contract again rather than adding a second one.
            For Each oCDCopy In oCDM
                ProcessContractDetails(oCDCopy)
            Next

            ' Set after the whole batch, even when the batch is empty. An exception partway
            ' through skips both the flag and the event.
            mbComplete = True
            If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("ContractList::ProcessContractDetailsMulti raising ContractListComplete", "API")
            RaiseEvent ContractListComplete(Me)
        Finally
            If moData.Host.Locking = Host.LockingMode.TreeBeneath Then
                ExitLock("ContractList::ProcessContractDetailsMulti")
            End If
        End Try
    End Sub

    Friend Sub SendMessage(ByVal poMessage As T4.Messages.Message)
        moData.SendMessage(poMessage)
    End Sub

    ''' <summary>
    ''' Only sends the request; Complete stays False until a multi-details message has been
    ''' processed.
    ''' </summary>
    Friend Sub RequestContracts()
        Dim oMsg As New MsgContractRequest
        oMsg.ExchangeID = moExchange.ExchangeID
        SendMessage(oMsg)
    End Sub

#Region " Locking "
    ''' <summary>Get an object suitable for performing SyncLock's with. NOTE: May actually be the host's SyncLock, depending on the locking scheme in use.</summary>
    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            ' Uses the same Host versus per-object choice as Contract.SyncRoot.
            If moData.Host.Locking = Host.LockingMode.Host Then
                Return moData.Host.SyncRoot
            Else
                Return moSyncRoot
            End If
        End Get
    End Property
    Public Sub EnterLock()
        EnterLock("")
    End Sub
    Public Sub EnterLock(ByVal psTag As String)
        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("ContractList::EnterLock Thread [{0}, {1}] Tag [{2}] Entering Lock", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag), "API")
            Dim oTimer As New PerformanceTimer(True)
            System.Threading.Monitor.Enter(SyncRoot)
            Trace.WriteLine(String.Format("ContractList::EnterLock Thread [{0}, {1}] Tag [{2}] Entered Lock, wait: {3}ms", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, Convert.ToInt32(oTimer.StopMilliseconds)), IIf(Convert.ToInt32(oTimer.StopMilliseconds) > 1, "Warning", "API"))
        Else
            System.Threading.Monitor.Enter(SyncRoot)
        End If
    End Sub
    Public Sub ExitLock()
        ExitLock("")
    End Sub
    Public Sub ExitLock(ByVal psTag As String)
        ' Exiting is traced and timed as in EnterLock, with waits over 1 ms logged as "Warning".
        If goSwitchTrace_Locks.TraceVerbose Then
            Trace.WriteLine(String.Format("ContractList::ExitLock Thread [{0}, {1}] Tag [{2}] Exiting Lock", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag), "API")
            Dim oTimer As New PerformanceTimer(True)
            System.Threading.Monitor.Exit(SyncRoot)
            Trace.WriteLine(String.Format("ContractList::ExitLock Thread [{0}, {1}] Tag [{2}] Exited Lock, wait: {3}ms", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, Convert.ToInt32(oTimer.StopMilliseconds)), IIf(Convert.ToInt32(oTimer.StopMilliseconds) > 1, "Warning", "API"))
        Else
            System.Threading.Monitor.Exit(SyncRoot)
        End If
    End Sub
#End Region

    Public ReadOnly Property Exchange() As Exchange
        Get
            Return moExchange
        End Get
    End Property

End Class
