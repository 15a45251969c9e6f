Imports T4.Messages
Imports T4

''' <summary>
''' One-shot loader: exchange first, then its contract list, then the contract.
''' ContractLoadComplete carries Nothing when either is not found.
''' </summary>
Public Class ContractLoader
    ''' <summary>
    ''' The loader itself is passed as the sender, so one handler attached to several loaders can
    ''' use ExchangeID, ContractID or Tag to tell which one finished.
    ''' </summary>
    Public Delegate Sub ContractLoadCompleteEventHandler(ByVal poContractLoader As ContractLoader, ByVal poContract As Contract)
    Public Event ContractLoadComplete As ContractLoadCompleteEventHandler

    Private moHost As Host
    Private msExchangeID As String
    Private msContractID As String
    Private WithEvents moExchangeLoader As ExchangeLoader
    Private WithEvents moContracts As ContractList
    Private moContract As Contract
    ''' <summary>
    ''' Set to True just before every raise of ContractLoadComplete, on both the found and not-found
    ''' paths, so Complete reads True inside handlers and afterwards.
    ''' </summary>
    Private mbComplete As Boolean = False
    Private moTag As Object
    ''' <summary>
    ''' Set on the first LoadContract call and never cleared, which makes each instance single-use.
    ''' </summary>
    Private mbLoadRequested As Boolean = False
    ''' <summary>
    ''' Together with moListLock, this lets the body of ContractsLoaded run once even if both the
    ''' immediate Complete check and the ContractListComplete event reach it, for example when the
    ''' list finishes between assignment and the check.
    ''' </summary>
    Private mbListHandled As Boolean = False
    Private ReadOnly moListLock As New Object

    Public ReadOnly Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID() As String
        Get
            Return msContractID
        End Get
    End Property

    Public ReadOnly Property Contract() As Contract
        Get
            Return moContract
        End Get
    End Property

    Public ReadOnly Property Complete() As Boolean
        Get
            Return mbComplete
        End Get
    End Property

    ''' <summary>
    ''' Caller-owned value that the loader stores but never reads.
    ''' </summary>
    Public Property Tag() As Object
        Get
            Return moTag
        End Get
        Set(ByVal Value As Object)
            moTag = Value
        End Set
    End Property

    Public Sub New(ByVal poHost As Host)
        moHost = poHost
    End Sub

    Public Sub LoadContract(ByVal psExchangeID As String, _
                            ByVal psContractID As String)
        ' A second call throws whether or not the first load has finished.
        If Not mbLoadRequested Then
            mbLoadRequested = True

            msExchangeID = psExchangeID
            msContractID = psContractID

            ' Assigning the WithEvents field hooks ExchangeLoadComplete before LoadExchange
            ' starts, so a completion raised during that call still reaches the handler.
            moExchangeLoader = New ExchangeLoader(moHost)
            moExchangeLoader.LoadExchange(msExchangeID)
        Else
            Throw New Exception("Only one request can be made per instance")
        End If
    End Sub

    Private Sub ExchangeLoaded()

        ' Reads the loader's Exchange property rather than the event argument, so this branch
        ' follows whatever that property holds at this point.
        If moExchangeLoader.Exchange IsNot Nothing Then

            ' Assigning the WithEvents field subscribes to ContractListComplete. A list
            ' already complete is handled at once, and otherwise the event drives completion.
            moContracts = moExchangeLoader.Exchange.Contracts
            If moContracts.Complete Then
                ContractsLoaded()
            End If

        Else

            If goSwitchTrace.TraceWarning Then Trace.WriteLine(String.Format("ContractLoader::ExchangeLoaded [{0}, {1}]: Exchange was not found in exchange list.", msExchangeID, msContractID), "Warning")
            mbComplete = True
            ' Complete is set before the event so handlers see it True.
            RaiseEvent ContractLoadComplete(Me, Nothing)

        End If

    End Sub
    ''' <summary>
    ''' Shared finish step for the immediate path and the event path.
    ''' </summary>
    Private Sub ContractsLoaded()
        SyncLock moListLock
            If mbListHandled Then Exit Sub
            mbListHandled = True
        End SyncLock

        ' Looks the contract up by ID through the list's default indexer, and a Nothing result is
        ' treated as not found.
        moContract = moContracts(msContractID)
        If moContract Is Nothing Then

            If goSwitchTrace.TraceWarning Then Trace.WriteLine(String.Format("ContractLoader::ContractsLoaded [{0}, {1}]: Contract was not found in contract list for exchange.", msExchangeID, msContractID), "Warning")
            mbComplete = True
            RaiseEvent ContractLoadComplete(Me, Nothing)

        Else

            mbComplete = True
            RaiseEvent ContractLoadComplete(Me, moContract)

        End If

    End Sub

    ''' <summary>
    ''' Entry point after the exchange request finishes, whether or not the exchange was found.
    ''' </summary>
    Private Sub moExchangeLoader_ExchangeLoadComplete(ByVal poExchangeLoader As ExchangeLoader, ByVal poExchange As Exchange) Handles moExchangeLoader.ExchangeLoadComplete
        ' A missing exchange completes with Nothing without touching the contract list.
        If poExchange Is Nothing Then
            mbComplete = True
            RaiseEvent ContractLoadComplete(Me, Nothing)
        Else
            ExchangeLoaded()
        End If
    End Sub

    ''' <summary>
    ''' Reached only once moContracts has been assigned in ExchangeLoaded, and the lock in
    ''' ContractsLoaded ignores a repeat call.
    ''' </summary>
    Private Sub moContracts_ContractListComplete(ByVal poContractList As ContractList) Handles moContracts.ContractListComplete
        ContractsLoaded()
    End Sub
End Class
