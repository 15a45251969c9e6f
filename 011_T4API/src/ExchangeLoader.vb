' Resolves one exchange by ID and reports the result, or Nothing, through ExchangeLoadComplete.
' LoadExchange records the ID and takes the host's exchange list. If that list is already complete
' it resolves at once; otherwise the WithEvents handler resolves when ExchangeListComplete is
' raised. Each instance accepts a single request.
Option Strict On

Public Class ExchangeLoader

#Region "Object Variables"
	Private moHost As Host
	''' <summary>
	''' WithEvents: assigning it in LoadExchange attaches the ExchangeListComplete handler.
	''' </summary>
	Private WithEvents moExchanges As ExchangeList
	Private moExchange As Exchange
#End Region

#Region "Variables"
	Private mbComplete As Boolean = False
	Private moTag As Object
	Private mbLoadRequested As Boolean = False
	Private msExchangeID As String
	''' <summary>
	''' Guarded by moListLock, so only the first of the two resolution paths continues.
	''' </summary>
	Private mbListHandled As Boolean = False
	Private ReadOnly moListLock As New Object
#End Region

#Region "Events"
	Public Event ExchangeLoadComplete(ByVal poExchangeLoader As ExchangeLoader, ByVal poExchange As Exchange)
#End Region

#Region "Properties"
	Public ReadOnly Property ExchangeID() As String
		Get
			Return msExchangeID
		End Get
	End Property

	Public ReadOnly Property Exchange() As Exchange
		Get
			Return moExchange
		End Get
	End Property

	Public ReadOnly Property Complete() As Boolean
		Get
			Return mbComplete
		End Get
	End Property

	Public Property Tag() As Object
		Get
			Return moTag
		End Get
		Set(ByVal Value As Object)
			moTag = Value
		End Set
	End Property
#End Region

#Region "Constructors"
	Public Sub New(ByVal poHost As Host)
		MyBase.New()

		moHost = poHost
	End Sub
#End Region

#Region "Methods"
	''' <summary>
	''' A second call throws, even when the first call failed.
	''' </summary>
	Public Sub LoadExchange(ByVal psExchangeID As String)
		If Not (mbLoadRequested) Then
			mbLoadRequested = True
			msExchangeID = psExchangeID

			Try
				'Grab the exchange
				moExchanges = moHost.MarketData.Exchanges

				'Really we need to add a wait for list complete,
				'assume the list is already complete
				If moExchanges.Complete Then ExchangeListComplete()
			Catch err As Exception
				If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("ExchangeLoader::LoadExchange [{0}] Error: {1}", msExchangeID, err.ToString), "Error")

				' On failure the loader still completes, reporting Nothing so waiters are not left
				' hanging.
				mbComplete = True

				RaiseEvent ExchangeLoadComplete(Me, Nothing)
			End Try
		Else
			Throw New Exception("Only one request can be made per instance")
		End If
	End Sub
#End Region

#Region "Event Handlers"
	Private Sub ExchangeListComplete()
		SyncLock moListLock
			' Exit Sub inside SyncLock still releases the lock. A later call, for example the
			' event firing after the Complete check already ran, returns here.
			If mbListHandled Then Exit Sub
			mbListHandled = True
		End SyncLock

		moExchange = moExchanges.Item(msExchangeID)

		' An ID missing from the list completes the load with Nothing rather than throwing.
		If moExchange Is Nothing Then
			If goSwitchTrace.TraceWarning Then Trace.WriteLine(String.Format("ExchangeLoader::ExchangeListComplete [{0}]: Exchange was not found in exchange list.", msExchangeID), "Warning")

			mbComplete = True

			RaiseEvent ExchangeLoadComplete(Me, Nothing)
		Else
			mbComplete = True

			RaiseEvent ExchangeLoadComplete(Me, moExchange)
		End If
	End Sub

	Private Sub moExchanges_ExchangeListComplete(ByVal poExchangeList As ExchangeList) Handles moExchanges.ExchangeListComplete
		ExchangeListComplete()
	End Sub
#End Region

End Class
