' Connection is the abstract base for message connections. It tracks whether the caller wants the
' link up and whether it actually is, and drives reconnects and heartbeats from two Friend timer
' callbacks. Outgoing messages go through a self-threaded send queue; OnSendQueueImp packs each
' released batch according to Batching and hands it to the subclass's OnSendMessage, and the
' subclass must call SendComplete so the queue can release the next batch. Incoming messages
' arrive through ReceiveMessage and are either handled inline or buffered in a receive queue.
' Either way, ReceiveMessageImp unwraps compressed and array messages, answers heartbeats, and
' raises Message for everything else. Shared factory methods pick the concrete subclass from the
' "Type" configuration value.
Imports T4.Messages
Imports T4.Configuration
Imports System.Net
Imports System.Net.Sockets

Namespace T4.Connections

Partial Public MustInherit Class Connection
	Implements IDisposable

#Region "Public Classes & Enums"
	' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' '
	' Events
	' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' '
	Public Event [Message](ByVal poConnection As Connection, ByVal poMessage As T4.Messages.Message)
	''' <summary>
	''' Raised after the contents of each received MessageArray and after each receive-queue batch.
	''' Without a receive queue, subclasses trigger it through RaiseMessageBatchComplete.
	''' </summary>
	Public Event MessageBatchComplete(ByVal poConnection As Connection)

	Public Event Connected(ByVal poConnection As Connection)
	Public Event Disconnected(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean)
	Public Event SendBacklogError(ByVal poConnection As Connection, ByVal psReason As String)
	Public Event ConnectFailed(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean)

	''' <summary>
	''' RaiseVerify starts with pbValid False, so with no handler attached every verification fails.
	''' </summary>
	Public Event Verify(ByVal psRemoteName As String, ByVal psDomainName As String, ByRef pbValid As Boolean)

	Public Event Heartbeat(ByVal poConnection As Connection)
	''' <summary>
	''' A handler may send the supplied heartbeat itself and set pbHandled True. SendMessage is then
	''' skipped, but the heartbeat attempt time is still recorded.
	''' </summary>
	Public Event HeartbeatSendNeeded(ByVal poConnection As Connection, ByVal poMessage As T4.Messages.Message, ByRef pbHandled As Boolean)

	''' <summary>
	''' Raised once per logged receive batch with the batch's total count, byte length and elapsed
	''' time, not once per message.
	''' </summary>
	Public Event MsgReceivePerformance(ByVal piCount As Int32, ByVal piLength As Int32, ByVal pdecMilliseconds As Decimal)

	''' <summary>
	''' Raised from LogMsgSent once for each send-queue batch that OnSendQueueImp sends
	''' successfully.
	''' </summary>
	Public Event MsgSentPerformance(ByVal piCount As Int32, ByVal piLength As Int32, ByVal pdecMilliseconds As Decimal)

	''' <summary>
	''' None sends each message separately, and the Batching setter makes the send queue release one
	''' message per callback. Any compresses the whole released batch into one message.
	''' AnyNoCompression wraps two or more messages in one MessageArray. Only None restricts the
	''' queue to one message per callback.
	''' </summary>
	Public Enum BatchSetting
		None = 0						' Sent individually, and passed on to the app individually
		NO_BATCH = None
		Any = 1							' Batched in any way - this includes COMPRESSED
		AnyNoCompression = 3			' Batched in any way, but NOT COMPRESSED as passed to the app individually
	End Enum

#End Region

#Region "Member Variables"
	' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' '
	' Member Variables
	' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' '
	Private moConfig As ConnectionSvrConfiguration.ConnectionServer

	''' <summary>
	''' While HostAddress equals this marker, disconnect errors are traced under "Connection" rather
	''' than under msDisconnectTrace.
	''' </summary>
	Private Const mcsUninitialisedIP As String = "<uninitialised>"
	Protected msHostAddress As String
	Protected msLocalAddress As String
	Protected msRemoteAddress As String


	Private msSessionID As String

	Private msName As String

	''' <summary>
	''' Set by Connect and cleared by Disconnect. OnConnectTimer reconnects only while it is True,
	''' and StandardDisconnectOnError raises Disconnected only while it is True.
	''' </summary>
	Private mbShouldBeConnected As Boolean
	''' <summary>
	''' Set by RaiseConnected. IsConnected reports it, and both sending and receive dispatch check
	''' it.
	''' </summary>
	Private mbConnected As Boolean							' Track if the base class thinks we are connected
	''' <summary>
	''' While set, neither timer callback attempts a reconnect or heartbeat work.
	''' </summary>
	Private mbDisconnecting As Boolean
	''' <summary>
	''' Guards Dispose against re-entry while a shutdown is in progress.
	''' </summary>
	Private mbDisposing As Boolean
	''' <summary>
	''' When True, OnConnectTimer never attempts a reconnect.
	''' </summary>
	Private mbServer As Boolean								' Boolean indicating that the sockets were provided by a server that listens for incoming connections

	''' <summary>
	''' Cleared before each reconnect attempt and exposed through PendingHeartbeats.
	''' </summary>
	Private miPendingHeartbeats As Int32					' Number of heartbeats message sent and not replied to

	' Logging
	Private moLog As ConnectionLog

	''' <summary>
	''' SendMessage refuses to queue anything until this is True. OnHeartbeatTimer still counts
	''' ticks while it is False, but neither times out the link nor sends heartbeats.
	''' </summary>
	Private mbReadyForMessages As Boolean

	' Timer
	Private moHeartbeatPT As PerformanceTimer

	' Config Properties
	Private miTimerInterval As Int32
	''' <summary>
	''' Heartbeat and reconnect interval in milliseconds. The per-tick counters are compared with it
	''' divided by 1000; for example, 5000 gives 5 ticks.
	''' </summary>
	Private miHeartbeatInterval As Int32

	' Timing Properties
	Private mdLastConnectionAttempt As DateTime
	''' <summary>
	''' Updated only when a heartbeat was handled by an event handler or successfully queued.
	''' </summary>
	Private mdLastHeartbeatAttempt As DateTime
	Private mdLastMsgSentTime As DateTime
	Private mdLastMsgReceivedTime As DateTime
	''' <summary>
	''' Reset together with the receive counter and shown in the receive-timeout trace.
	''' </summary>
	Private mdLastDataReceivedTime As DateTime
	''' <summary>
	''' Offset in ticks from local time to the remote side, set as the remote heartbeat timestamp
	''' minus local Now. RemoteTime adds it.
	''' </summary>
	Private mlServerTimeDiff As Long

	' State variables
	Private mbExpectingDisconnect As Boolean
	''' <summary>
	''' When True, each received heartbeat is answered with a MsgHeartbeatResponse carrying the same
	''' timestamp.
	''' </summary>
	Private mbRespondToHeartbeats As Boolean

	' Performance Stats
	Private msDisconnectTrace As String
	''' <summary>
	''' Fields without "Total" are per-interval figures that LogUsage clears after writing. The
	''' Total fields are cleared only by RaiseConnected.
	''' </summary>
	Private mlMsgSent As Long
	Private mlMsgSentTotal As Long
	Private mlDataSent As Long
	Private mlDataSentTotal As Long
	Private mlMsgReceived As Long
	Private mlMsgReceivedTotal As Long
	Private mlDataReceived As Long
	Private mlDataReceivedTotal As Long
	''' <summary>
	''' SendQueueCount and SendQueueSize hold the largest queue count and byte size seen since the
	''' last LogUsage. The Peak fields are cleared by neither RaiseConnected nor LogUsage.
	''' </summary>
	Private mlSendQueueCount As Long
	Private mlSendQueuePeakCount As Long
	Private mlSendQueueSize As Long
	Private mlSendQueuePeakSize As Long
	''' <summary>
	''' OnHeartbeatTimer calls LogUsage once this is more than a minute old.
	''' </summary>
	Private mdLastUsageTime As DateTime
	''' <summary>
	''' Ticks of zero mean RaiseConnected has never run, and LogUsage then writes nothing.
	''' </summary>
	Private mdConnectTime As DateTime

	' Message Sending/Receiving
	Private moSendQueue As EventQueueSelfThreadMessage
	''' <summary>
	''' When Nothing, ReceiveMessage dispatches each message inline on the receiving thread.
	''' </summary>
	Private moReceiveQueue As EventQueue

	Private menBatching As BatchSetting

	' Thread usage variables
	Protected ReadOnly SyncCtl As SyncController
	''' <summary>
	''' Created when the first message of a receive batch is dispatched, and discarded when a logged
	''' batch completes, so it times the whole batch.
	''' </summary>
	Private moPerfBatchTimer As PerformanceTimer
	Private miPerfBatchCount As Int32
	Private miPerfBatchLength As Int32

	' Heartbeat counters
	Private miHeartbeatReceiveCounter As Int32
	''' <summary>
	''' Incremented on each heartbeat tick and restarted only by ResetReceiveHeartbeat and
	''' ResetSendHeartbeat.
	''' </summary>
	Private miHeartbeatSendCounter As Int32

	' Diagnostics
	Private mbInStandardDisconnectOnError As Boolean

#End Region

#Region "Constructors & Class setup methods"
	''' <summary>
	''' Shuts down in a fixed order: remove from goThread, disconnect, dispose both queues, close
	''' the log, then log usage. Any exception is only traced. mbDisposing is cleared at the end, so
	''' a later call runs the sequence again.
	''' </summary>
	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' '
		' Class destructor - Shut down Connection and release all resources
		' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' '
		If Not mbDisposing Then

			Me.mbDisposing = True

			Try
				' Remove this connection from the connection manager thread
				Trace.WriteLine(Me.GetDescription & ", Start, Removing Connection", Me.GetType.Name)
				goThread.RemoveConnection(Me)

				Trace.WriteLine(Me.GetDescription & ", Disconnecting", Me.GetType.Name)
				' Disconnect clears mbShouldBeConnected before the transport closes, so
				' OnConnectTimer will not reopen the link and the close is not reported as an
				' error disconnect.
				Me.Disconnect()

				' Prevent the EventQueue from firing events after we have shutdown
				Trace.WriteLine(Me.GetDescription & ", Disposing SendQueue", Me.GetType.Name)
				If Not Me.moSendQueue Is Nothing Then
					Me.moSendQueue.Dispose()
					Me.moSendQueue = Nothing
				End If
				Trace.WriteLine(Me.GetDescription & ", Disposing ReceiveQueue", Me.GetType.Name)
				If Not Me.moReceiveQueue Is Nothing Then
					Me.moReceiveQueue.Dispose()
					Me.moReceiveQueue = Nothing
				End If

				Trace.WriteLine(Me.GetDescription & ", Disposing Log", Me.GetType.Name)
				If Not Me.moLog Is Nothing Then
					Me.moLog.Dispose()
					Me.moLog = Nothing
				End If

				' Write the usage to the log before we shut down the connection
				Trace.WriteLine(Me.GetDescription & ", Logging Usage", Me.GetType.Name)
				' moLog is already Nothing here; LogUsage writes only to Trace.
				Me.LogUsage()

				Trace.WriteLine(Me.GetDescription & ", Complete", Me.GetType.Name)

			Catch ex As Exception
				Try
					Trace.WriteLine(Me.GetDescription & ", Error: " & ex.ToString, Me.GetType.Name)
				Catch

				End Try
			End Try

			Me.mbDisposing = False
		End If

	End Sub

	''' <summary>
	''' Only records the wish to be connected. The actual attempt is made by OnConnectTimer once the
	''' heartbeat interval since the previous attempt has passed, and never for server-provided
	''' connections.
	''' </summary>
	Public Sub Connect()
		If goSwitchTrace.TraceInfo Then Trace.WriteLine("Connection::Connect " & Me.GetDescription & "", "Connection")

		Me.mbShouldBeConnected = True
	End Sub

	''' <summary>
	''' The flag is cleared before OnDisconnectRequest, so any error the transport reports while
	''' closing is not raised as Disconnected. Exceptions from the subclass are swallowed. Clearing
	''' mbExpectingDisconnect afterwards keeps it from blocking a later reconnect.
	''' </summary>
	Public Sub Disconnect()
		Me.mbShouldBeConnected = False
		Try
			Me.OnDisconnectRequest()
		Catch
		End Try
		Me.mbExpectingDisconnect = False
	End Sub

	''' <summary>
	''' Subclass contract: OnConnectRequest starts a connection attempt, and OnDisconnectRequest
	''' closes it. OnSendMessage transmits one message and returns False to stop sending, which
	''' makes OnSendQueueImp disconnect.
	''' </summary>
	Protected MustOverride Sub OnConnectRequest()
	Protected MustOverride Sub OnDisconnectRequest()
	Protected MustOverride Function OnSendMessage(ByVal poMessage As T4.Messages.Message) As Boolean
#End Region

#Region "Message Send/Recieve Methods"
	' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' '
	' Send Message Publics
	' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' '
	Public Function SendMessage(ByVal poMessage As T4.Messages.Message) As Boolean
		' A single message becomes a one-element array at priority 0.
		Return Me.SendMessage(New T4.Messages.Message() {poMessage})
	End Function
	Public Function SendMessage(ByVal poMessages As ICollection) As Boolean
		Return Me.SendMessage(poMessages, 0)
	End Function
	Public Function SendMessage(ByVal poMessage As T4.Messages.Message, ByVal piPriority As Int32) As Boolean
		Return Me.SendMessage(New T4.Messages.Message() {poMessage}, piPriority)
	End Function
	''' <summary>
	''' Returns True only when the messages were queued. It returns False when not connected, when
	''' not ready, or when the queue rejected them. A rejection raises SendBacklogError and then
	''' disconnects through StandardDisconnectOnError.
	''' </summary>
	Public Function SendMessage(ByVal poMessages As ICollection, ByVal piPriority As Int32) As Boolean
		' check if we are connected before we queue the message..
		If Me.IsConnected Then
			If (Me.ReadyForMessages) Then
				Try

					' The initial send may be called on any thread.
					' As long as it is syncClass protected.
					' Subsequent sends are done on the send queue thread
					Me.moSendQueue.EnqueueRange(poMessages, piPriority)
				Catch ex As Exception

					RaiseEvent SendBacklogError(Me, ex.Message)

					Me.StandardDisconnectOnError("Connection::SendMessage", "Error", ex)
					Return False

				End Try

				' Queue statistics are refreshed after every successful enqueue. Interval maxima
				' and peaks take the larger of their old value and the current count and size.
				Me.mlSendQueueCount = Math.Max(Me.mlSendQueueCount, Me.moSendQueue.Count)
				Me.mlSendQueuePeakCount = Math.Max(Me.mlSendQueuePeakCount, Me.moSendQueue.Count)
				Me.mlSendQueueSize = Math.Max(Me.mlSendQueueSize, Me.moSendQueue.Size)
				Me.mlSendQueuePeakSize = Math.Max(Me.mlSendQueuePeakSize, Me.moSendQueue.Size)
				Return True
			Else
				If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("{0}::SendMessage {1} ReadyForMessages=False", Me.GetType.Name, Me.GetDescription), Me.GetType.Name)
			End If
		Else
			If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("{0}::SendMessage {1} IsConnected=False", Me.GetType.Name, Me.GetDescription), Me.GetType.Name)
		End If

		Return False

	End Function
	''' <summary>
	''' Adapter with the queue callback shape; it discards OnSendQueueImp's result.
	''' </summary>
	Private Sub OnSendQueue(ByVal poMsgs As ICollection)
		Me.OnSendQueueImp(poMsgs)
	End Sub
	''' <summary>
	''' Sends one batch released by the send queue. Message count and byte length are accumulated
	''' only for what was actually sent, and logged as one LogMsgSent call when every send succeeds.
	''' A failed send throws into the catch, which disconnects and returns False.
	''' </summary>
	Private Function OnSendQueueImp(ByVal poMsgs As ICollection) As Boolean
		' Performance Note: all send messages go through this method...
		Dim lbContinue As Boolean = True

		Try
			' If a send in progress, do nothing the events will respond through the moSends EventQueue to when sends are completed..
			Dim loPT As PerformanceTimer
			Dim liMessageCount As Int32
			Dim liTotalLength As Int32

			loPT = New PerformanceTimer(True)

			liTotalLength = 0
			liMessageCount = 0

			If Me.mbConnected Then
				Select Case Me.Batching
					Case BatchSetting.AnyNoCompression
						' With two or more messages, the MessageArray is sent and counted as one
						' message with the array's own length. Each inner message is logged
						' individually.
						If poMsgs.Count > 1 Then
							' Box up all the messages in a message array..
							Dim loArray As New T4.Messages.MessageArray
							loArray.AddRange(poMsgs)
							lbContinue = Me.OnSendMessage(loArray)
							liTotalLength += loArray.Length
							liMessageCount += 1
							Me.LogSend(loArray)
						Else
							' A single message goes through the counting overload; Exit For stops
							' after the first element.
							For Each loMsg As T4.Messages.Message In poMsgs
								lbContinue = Me.OnSendMessage(loMsg, liMessageCount, liTotalLength)
								Exit For
							Next
						End If

					Case BatchSetting.Any
						Dim loCompressed As T4.Messages.Message
						' The whole batch, even a single message, is compressed into one message.
						' The count becomes 1 and the length is the compressed length when the
						' send succeeds.
						loCompressed = T4.Messages.MsgCompressed.Compress(poMsgs)
						lbContinue = Me.OnSendMessage(loCompressed, liMessageCount, liTotalLength)


					Case Else
						' Each message is sent and counted separately; lbContinue keeps the result
						' of the last send only.
						For Each loMsg As T4.Messages.Message In poMsgs
							lbContinue = Me.OnSendMessage(loMsg)
							liTotalLength += loMsg.Length
							liMessageCount += 1
							Me.LogSend(loMsg)
						Next

				End Select

				If lbContinue Then
					Me.LogMsgSent(liMessageCount, liTotalLength, loPT.StopMilliseconds)
				Else
					' Routed to the catch below, where StandardDisconnectOnError halts the send
					' queue and reports the disconnect.
					Throw New Exception("Failed to send message")
				End If
			Else
				If goSwitchTrace.TraceInfo Then Trace.WriteLine("Connection::OnSendQueueImp " & Me.GetDescription & " Failed to send message as not connected", "Connection")
				' Not connected: the send queue is told to stop releasing batches, while
				' lbContinue stays True.
				Me.SendComplete(False)
			End If


		Catch ex As Exception
			Me.StandardDisconnectOnError("Connection::OnSendQueueImp", "Failed to send message", ex)
		End Try

		Return lbContinue
	End Function
	''' <summary>
	''' Subclasses must call this once each send finishes. True lets the queue release its next
	''' buffered batch. False stops release until new messages are enqueued.
	''' </summary>
	Protected Sub SendComplete(ByVal pbContinue As Boolean)
		' Must be called once a send is complete...
		If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::SendComplete Continue: " & pbContinue.ToString & ", " & Me.GetDescription, "Connection")

		If Not Me.moSendQueue Is Nothing Then
			Me.moSendQueue.CallbackComplete(pbContinue)
		End If
	End Sub

	''' <summary>
	''' Records the receive time and logs the raw bytes, which are used only by the log. The message
	''' then goes to the receive queue, or straight to ReceiveMessageImp when there is none.
	''' </summary>
	Protected Sub ReceiveMessage(ByVal poMessage As T4.Messages.Message, ByVal pbData() As Byte)
		Me.mdLastMsgReceivedTime = Now
		Me.LogReceive(poMessage, pbData)
		If Me.moReceiveQueue Is Nothing Then
			Me.ReceiveMessageImp(poMessage, False)
		Else
			Me.moReceiveQueue.Enqueue(poMessage)
		End If
	End Sub

	''' <summary>
	''' pbCheckDelay is True only for the first message of each receive-queue batch, so that
	''' message's queued age stands for the whole backlog. For example, with MaxReceiveQueueDelay
	''' 5000, an age of 6000 ms disconnects and drops the message. 1500 ms traces a warning, 50 ms
	''' an info trace, and 5 ms a verbose trace.
	''' </summary>
	Private Sub ReceiveMessageImp(ByVal poMessage As T4.Messages.Message, ByVal pbCheckDelay As Boolean)
		Dim lbContinueProcessing As Boolean = True
		If Not Me.moReceiveQueue Is Nothing Then
			If pbCheckDelay Then
				Dim ldblAge As Double = Convert.ToDouble(poMessage.TagAge)
				If ldblAge > Convert.ToInt32(Me.moConfig("MaxReceiveQueueDelay")) Then
					If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("Connection::ReceiveMessageImp {0} Message [{1}] Delayed: {2:0.0}ms longer than MaxReceiveQueueDelay: {3}, disconnecting.", Me.GetDescription, poMessage.MessageType, ldblAge, Me.moConfig("MaxReceiveQueueDelay")), "Error")
					Me.StandardDisconnectOnError("Connection::ReceiveMessageImp", String.Format("Message [{0}] Delayed: {1:0.0}ms longer than MaxReceiveQueueDelay: {2}", poMessage.MessageType, ldblAge, Me.moConfig("MaxReceiveQueueDelay")), Nothing)
					lbContinueProcessing = False
				ElseIf ldblAge > 1000 Then
					' This is pretty bad
					If goSwitchTrace.TraceWarning Then Trace.WriteLine(String.Format("Connection::ReceiveMessageImp {0} Message [{1}] Delayed: {2:0.0}ms", Me.GetDescription, poMessage.MessageType, ldblAge), "Warning")
				ElseIf ldblAge > 10 Then
					' Info
					If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Connection::ReceiveMessageImp {0} Message [{1}] Delayed: {2:0.0}ms", Me.GetDescription, poMessage.MessageType, ldblAge), "Connection")
				ElseIf ldblAge > 1 Then
					If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::ReceiveMessageImp {0} Message [{1}] Delayed: {2:0.0}ms", Me.GetDescription, poMessage.MessageType, ldblAge), "Connection")
				End If
			End If
		End If

		If lbContinueProcessing Then


			' The batch timer starts with the first dispatched message and keeps running until a
			' logged batch completion.
			If Me.moPerfBatchTimer Is Nothing Then Me.moPerfBatchTimer = New PerformanceTimer(True)

			Select Case poMessage.MessageType
				' A compressed message holds one inner message, which is dispatched recursively
				' with no delay check.
				Case T4.Messages.MessageType.Compressed
					' If compressed, pass each individual message through.
					Dim loMsgCompressed As T4.Messages.MsgCompressed
					loMsgCompressed = CType(poMessage, T4.Messages.MsgCompressed)
					Me.ReceiveMessageImp(loMsgCompressed.Message, False)

				' Each element is dispatched in turn. Batch completion is raised without logging,
				' so counts keep accumulating into the enclosing batch.
				Case T4.Messages.MessageType.MessageArray
					' If an array, pass each individual message through.
					Dim loMsgArray As T4.Messages.MessageArray
					Dim loMsg As T4.Messages.Message
					loMsgArray = CType(poMessage, T4.Messages.MessageArray)
					For Each loMsg In loMsgArray
						Me.ReceiveMessageImp(loMsg, False)
					Next
					Me.RaiseMessageBatchCompleteImp(False)

				Case T4.Messages.MessageType.HeartbeatResponse
					' Heartbeat response
					Me.ProcessHeartbeatResponse(poMessage)

				Case T4.Messages.MessageType.Heartbeat
					' Heartbeat
					Me.ProcessHeartbeat(poMessage)

				' Marks the coming close as expected. The timers then stop reconnecting and timing
				' out, and the resulting error is traced at info level.
				Case T4.Messages.MessageType.Disconnect
					' Disconnect
					Me.ExpectingDisconnect = True

				Case Else
					Me.RaiseMessage(poMessage)

			End Select


		End If
	End Sub

	''' <summary>
	''' Dispatches one receive-queue batch. Messages arriving after the link drops are skipped, but
	''' batch completion and its logging still run.
	''' </summary>
	Private Sub OnReceiveQueue(ByVal poMsgs As System.Collections.ICollection)

		Dim lbCheckMessageDelay As Boolean = True

		' RaiseMessage performance triggers a log event at the end of the raisemessages to  log the batch..
		For Each loMsg As T4.Messages.Message In poMsgs
			If Me.IsConnected Then
				Me.ReceiveMessageImp(loMsg, lbCheckMessageDelay)
				' Only the first message of the batch is age-checked.
				lbCheckMessageDelay = False
			End If
		Next

		Me.RaiseMessageBatchCompleteImp(True)

	End Sub

	''' <summary>
	''' Only messages delivered to the application are counted into the batch figures; heartbeats
	''' and wrappers are not. Handler exceptions are traced and swallowed so that dispatch
	''' continues. OutOfMemoryException goes to the disconnect trace category.
	''' </summary>
	Private Sub RaiseMessage(ByVal poMessage As T4.Messages.Message)
		Me.miPerfBatchCount += 1
		Me.miPerfBatchLength += poMessage.Length

		Try
			RaiseEvent Message(Me, poMessage)

		Catch ex As System.OutOfMemoryException
			If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("Connection::RaiseMessage [{0}], MsgType: {1}, Length: {2}, Error in Message handler: {3}", Me.GetDescription, poMessage.MessageType, poMessage.Length, ex.ToString), Me.GetDisconnectErrorCatagory)


		Catch ex As Exception
			If goSwitchTrace.TraceError Then Trace.WriteLine("Connection::RaiseMessage " & Me.GetDescription & " Error in Message handler: " & ex.ToString, "Error")
		End Try

	End Sub

	''' <summary>
	''' For subclasses without a receive queue. When a queue exists, OnReceiveQueue raises
	''' completion itself, so this does nothing.
	''' </summary>
	Protected Sub RaiseMessageBatchComplete()
		If Me.moReceiveQueue Is Nothing Then
			Me.RaiseMessageBatchCompleteImp(True)
		End If
	End Sub
	''' <summary>
	''' With pbLog, the batch duration picks the trace level: over 1000 ms is a warning, over 10 ms
	''' is info, otherwise verbose. The totals then go to LogMsgReceive. Counters and timer are
	''' reset even for a batch with no counted messages.
	''' </summary>
	Private Sub RaiseMessageBatchCompleteImp(Optional ByVal pbLog As Boolean = True)
		Try
			RaiseEvent MessageBatchComplete(Me)

			' If we get here, then the batch was processed alright.
		Catch ex As System.OutOfMemoryException
			If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("Connection::RaiseMessageBatchComplete {0}, Error in Message handler: {1}", Me.GetDescription, ex.ToString), Me.GetDisconnectErrorCatagory)


		Catch ex As Exception
			If goSwitchTrace.TraceError Then Trace.WriteLine("Connection::RaiseMessageBatchComplete " & Me.GetDescription & " Error in Message Batch Complete handler: " & ex.ToString, "Error")
		End Try

		If pbLog Then
			If Me.miPerfBatchCount > 0 Then
				' StopMilliseconds stops the timer, so the following ElapsedMilliseconds reads are
				' a fixed duration.
				If Me.moPerfBatchTimer.StopMilliseconds > 1000 Then
					If goSwitchTrace.TraceWarning Then Trace.WriteLine(String.Format("Connection::RaiseMessageBatchComplete {0} Duration: {1:0.0}ms, Count: {2}, Length: {3}", Me.GetDescription, Me.moPerfBatchTimer.ElapsedMilliseconds, Me.miPerfBatchCount, Me.miPerfBatchLength), "Warning")
				ElseIf Me.moPerfBatchTimer.ElapsedMilliseconds > 10 Then
					If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Connection::RaiseMessageBatchComplete {0} Duration: {1:0.0}ms, Count: {2}, Length: {3}", Me.GetDescription, Me.moPerfBatchTimer.ElapsedMilliseconds, Me.miPerfBatchCount, Me.miPerfBatchLength), "Timing")
				Else
					If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::RaiseMessageBatchComplete {0} Duration: {1:0.0}ms, Count: {2}, Length: {3}", Me.GetDescription, Me.moPerfBatchTimer.ElapsedMilliseconds, Me.miPerfBatchCount, Me.miPerfBatchLength), "Timing")
				End If

				Me.LogMsgReceive(Me.miPerfBatchCount, Me.miPerfBatchLength, Me.moPerfBatchTimer.ElapsedMilliseconds)
			End If
			Me.moPerfBatchTimer = Nothing
			Me.miPerfBatchCount = 0
			Me.miPerfBatchLength = 0
		End If


	End Sub
#End Region

#Region "Connection Timeout Methods"
	''' <summary>
	''' Common error path. It halts the send queue and, if the link is still wanted, raises
	''' Disconnected with psErrorMessage. Expected disconnects are traced at info level and
	''' unexpected ones at error level. Any failure inside is traced and never rethrown.
	''' </summary>
	Protected Sub StandardDisconnectOnError(ByVal psMethod As String, ByVal psErrorMessage As String, ByVal poEx As System.Exception)
		Try
			If goSwitchTrace.TraceInfo Then
				If poEx Is Nothing Then
					Trace.WriteLine(String.Format("StandardDisconnectOnError {0} {1} {2}", psMethod, Me.GetDescription, psErrorMessage), "Connection")
				Else
					Trace.WriteLine(String.Format("StandardDisconnectOnError {0} {1} {2}: {3}", psMethod, Me.GetDescription, psErrorMessage, poEx.ToString), "Connection")
				End If
			End If
			If Not Me.mbInStandardDisconnectOnError Then

				Try
					Me.mbInStandardDisconnectOnError = True

					' Stops the send queue from releasing further batches over the failed link.
					Me.SendComplete(False)


					If Me.mbShouldBeConnected Then
						If Me.mbExpectingDisconnect Then
							If goSwitchTrace.TraceInfo Then
								If poEx Is Nothing Then
									Trace.WriteLine(String.Format("{0} {1} {2}", psMethod, Me.GetDescription, psErrorMessage), "Connection")
								Else
									Trace.WriteLine(String.Format("{0} {1} {2}: {3}", psMethod, Me.GetDescription, psErrorMessage, poEx.ToString), "Connection")
								End If
							End If
						ElseIf goSwitchTrace.TraceError Then
							If poEx Is Nothing Then
								Trace.WriteLine(String.Format("{0} {1} {2}", psMethod, Me.GetDescription, psErrorMessage), Me.GetDisconnectErrorCatagory)
							Else
								Trace.WriteLine(String.Format("{0} {1} {2}: {3}", psMethod, Me.GetDescription, psErrorMessage, poEx.ToString), Me.GetDisconnectErrorCatagory)
							End If
						End If

						Me.RaiseDisconnected(psErrorMessage)
					Else
						If goSwitchTrace.TraceInfo Then
							If poEx Is Nothing Then
								Trace.WriteLine(String.Format("{0} {1} {2} while shouldn't be connected or expecting disconnect", psMethod, Me.GetDescription, psErrorMessage), "Connection")
							Else
								Trace.WriteLine(String.Format("{0} {1} {2} while shouldn't be connected or expecting disconnect: {3}", psMethod, Me.GetDescription, psErrorMessage, poEx.ToString), "Connection")
							End If
						End If
					End If
				Finally
					Me.mbInStandardDisconnectOnError = False
				End Try
			End If
		Catch ex As Exception
			Trace.WriteLine(String.Format("Connection::StandardDisconnectOnError {0} Error: {1}", Me.GetDescription, ex.ToString), "Error")
		End Try

	End Sub

	''' <summary>
	''' Sends one message and, on success, logs it and updates the caller's count and length.
	''' piLength is assigned, not added, which fits callers that make a single call per batch. A
	''' Nothing message, as Compress may produce, returns False.
	''' </summary>
	Private Function OnSendMessage(ByVal poMessage As T4.Messages.Message, ByRef piCount As Int32, ByRef piLength As Int32) As Boolean
		Dim lbReturn As Boolean = False
		If Not poMessage Is Nothing Then
			lbReturn = Me.OnSendMessage(poMessage)
			If lbReturn Then
				piLength = poMessage.Length
				piCount += 1
				Me.LogSend(poMessage)
			End If
		End If
		Return lbReturn
	End Function

#End Region


#Region "Connection Timeout Methods"
	''' <summary>
	''' Reconnect check, skipped for server-provided connections. An attempt is made only while the
	''' link is wanted, down, not closing, and not expecting a disconnect, and at most once per
	''' heartbeat interval. For example, with an interval of 5000 ms, an attempt at 10:00:00 blocks
	''' the next until after 10:00:05.
	''' </summary>
	Friend Sub OnConnectTimer()
		Try
			If Not Me.mbServer Then
				If Me.mbShouldBeConnected AndAlso Not Me.IsConnected AndAlso Not Me.mbDisconnecting AndAlso Not Me.mbExpectingDisconnect Then
					' Other than for servers we should be connected, but we are not
					If Now > Me.mdLastConnectionAttempt.AddMilliseconds(Me.miHeartbeatInterval) Then
						' Perform a reconnection attempt
						If goSwitchTrace.TraceInfo Then Trace.WriteLine("Connection::OnConnectTimer " & Me.GetDescription & " Calling OnConnectRequest", "Connection")

						' Set timer and connection counters to prevent reconnection until heartbeat interval time has elapsed
						Me.miPendingHeartbeats = 0
						' Fresh counters keep OnHeartbeatTimer from timing out the new link with
						' ticks left over from the old one.
						Me.ResetReceiveHeartbeat()
						Me.ResetSendHeartbeat()
						Me.mdLastConnectionAttempt = Now

						' We should not be expecting a disconnect on a reconnection attempt..
						Me.mbExpectingDisconnect = False

						' Made last, after all state is reset, so a subclass that connects
						' synchronously starts from clean counters.
						Me.OnConnectRequest()
					End If
				End If
			End If

		Catch ex As Exception
			' Don't need any SendComplete Code
			Trace.WriteLine("Connection::OnConnectTimer " & Me.GetDescription & " Error: " & ex.ToString, "Error")
		End Try
	End Sub
	''' <summary>
	''' Restarts the receive-timeout count.
	''' </summary>
	Protected Sub ResetReceiveHeartbeat()
		Me.miHeartbeatReceiveCounter = 0
		Me.mdLastDataReceivedTime = Now
	End Sub
	''' <summary>
	''' Restarts the send count, postponing the next heartbeat.
	''' </summary>
	Protected Sub ResetSendHeartbeat()
		Me.miHeartbeatSendCounter = 0
		Me.mdLastMsgSentTime = Now
	End Sub
	''' <summary>
	''' Heartbeat tick. Both counters grow by one per call. The link is closed when the receive
	''' counter exceeds MaxPendingHeartbeats times the interval in seconds: with 3 and 5000 ms, the
	''' sixteenth tick without a reset disconnects. A MaxPendingHeartbeats of 0 or less turns this
	''' checking off.
	''' </summary>
	Friend Sub OnHeartbeatTimer()
		Try
			' Heartbeat timer goes off every heartbeat interval.
			' A heartbeat count is maintained and incremented on every timer. If heartbeat received it is reset (inc is done after the reset check)
			' If no heartbeat received, Heartbeat count goes above 1 (but never above the maximum heartbeats)
			If Me.IsConnected AndAlso Convert.ToInt32(Me.moConfig("MaxPendingHeartbeats")) > 0 AndAlso Not Me.mbDisconnecting AndAlso Not Me.mbExpectingDisconnect Then

				Me.miHeartbeatReceiveCounter += 1
				Me.miHeartbeatSendCounter += 1

				If Not Me.ReadyForMessages Then
					' We are connected but not yet ready..
				ElseIf Me.miHeartbeatReceiveCounter > Convert.ToInt32(Me.moConfig("MaxPendingHeartbeats")) * Me.miHeartbeatInterval / 1000 Then
					' Send heartbeats but have not received one for too long (maximum heartbeat time exceeded)
					If goSwitchTrace.TraceError Then Trace.WriteLine("Connection::OnHeartbeatTimer " & Me.GetDescription & " Too long since last data received [" & Format(Me.mdLastDataReceivedTime, "dd MMM yyyy HH:mm:ss") & "], Count: " & Me.miHeartbeatReceiveCounter & " - disconnecting", Me.GetDisconnectErrorCatagory)

					' The transport is closed synchronously. Disconnected is raised on a pool
					' thread so handlers do not run inside this timer callback.
					Me.OnDisconnectRequest()
					Me.RaiseDisconnectedThread("OnHeartbeatTimer: Too long since last data received")
				ElseIf Me.IsConnected Then
					' A heartbeat is due when the send counter reaches the interval in seconds or
					' the last attempt is older than one interval. For example, with 5000 ms, this
					' happens at 5 ticks without a send reset.
					If (Me.miHeartbeatSendCounter >= (Me.miHeartbeatInterval / 1000)) OrElse (Me.mdLastHeartbeatAttempt.AddMilliseconds(Me.miHeartbeatInterval) < Now) Then
						' if counter has gone past heartbeat count, or last heartbeat was before our heartbeat timeout
						' Note this cuts down on heartbeats by not sending heartbeats if recent non-heartbeat msgs have been sent

						If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::OnHeartbeatTimer " & Me.GetDescription & " Sending Heartbeat. Last Msg Sent: [" & Format(Me.mdLastMsgSentTime, "dd MMM yyyy HH:mm:ss") & "], Last Heartbeat Sent: [" & Format(mdLastHeartbeatAttempt, "dd MMM yyyy HH:mm:ss") & "], Count: " & Me.miHeartbeatSendCounter, "Connection")

						Dim loMsg As New MsgHeartbeat
						' Local ticks; the receiving side's ProcessHeartbeat subtracts its own
						' clock to get the time offset.
						loMsg.TimeStamp = Now.Ticks

						' Send a heartbeat
						Dim lbHandled As Boolean = False
						RaiseEvent HeartbeatSendNeeded(Me, loMsg, lbHandled)
						If lbHandled Then
							Me.mdLastHeartbeatAttempt = Now
						Else
							If Me.SendMessage(loMsg) Then
								Me.mdLastHeartbeatAttempt = Now
							End If
						End If
					End If
				End If

			End If

			' Usage is logged every minute whatever the connection state. LogUsage itself writes
			' nothing before the first connect.
			If Me.mdLastUsageTime.AddMinutes(1) < Now Then
				Me.LogUsage()
			End If

		Catch ex As Exception
			Trace.WriteLine("Connection::OnHeartbeatTimer " & Me.GetDescription & " Error: " & ex.ToString, "Error")
		End Try
	End Sub
	''' <summary>
	''' Writes interval and total counters, then clears the interval ones. Rates assume a 60-second
	''' interval: for example, 1,536,000 bytes sent gives 1500 kb, divided by 60 and multiplied by
	''' 8, which is 200 kbit/s.
	''' </summary>
	Private Sub LogUsage()
		If Me.mdConnectTime.Ticks > 0 Then
			' Try anbd write to the log every minute (or when requested from disconnect)
			If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Connection::LogUsage {0} MsgSent: {1:#,###,##0}/{2:#,###,##0}, DataSent: {3:#,###,##0}/{4:#,###,##0}kb, MsgRec: {5:#,###,##0}/{6:#,###,##0}, DataRec: {7:#,###,##0}/{8:#,###,##0}kb, Time Connected: {9}, AvgSent: {10:#,###,##0}kbitsps, AvgRec: {11:#,###,##0}kbitsps, SendQueueCount: {12:#,###,##0}/{13:#,###,##0}, SendQueueSize: {14:#,###,##0}/{15:#,###,##0}kb", Me.GetDescription, Me.mlMsgSent, Me.mlMsgSentTotal, Me.mlDataSent / 1024, Me.mlDataSentTotal / 1024, Me.mlMsgReceived, Me.mlMsgReceivedTotal, Me.mlDataReceived / 1024, Me.mlDataReceivedTotal / 1024, Now.Subtract(Me.mdConnectTime), (Me.mlDataSent / 1024 / 60) * 8, (Me.mlDataReceived / 1024 / 60) * 8, Me.mlSendQueueCount, Me.mlSendQueuePeakCount, Me.mlSendQueueSize / 1024, Me.mlSendQueuePeakSize / 1024), "Connection")
			Me.mdLastUsageTime = Now
			Me.mlMsgSent = 0
			Me.mlDataSent = 0
			Me.mlMsgReceived = 0
			Me.mlDataReceived = 0
			Me.mlSendQueueCount = 0
			Me.mlSendQueueSize = 0
		End If
	End Sub
	''' <summary>
	''' Subclasses call this once the transport is up. Timers and all traffic totals restart before
	''' mbConnected is set and Connected is raised. Handlers may then send, but SendMessage also
	''' requires ReadyForMessages.
	''' </summary>
	Protected Sub RaiseConnected()
		' Called by implementors of startconnect when a conection has been connected.
		Me.ResetSendHeartbeat()
		Me.ResetReceiveHeartbeat()
		Me.mdLastMsgReceivedTime = Now
		Me.mdLastUsageTime = Now
		Me.mdConnectTime = Now
		Me.mlMsgSent = 0
		Me.mlMsgSentTotal = 0
		Me.mlDataSent = 0
		Me.mlDataSentTotal = 0
		Me.mlMsgReceived = 0
		Me.mlMsgReceivedTotal = 0
		Me.mlDataReceived = 0
		Me.mlDataReceivedTotal = 0
		Me.mbConnected = True

		RaiseEvent Connected(Me)
	End Sub

	''' <summary>
	''' Queues RaiseDisconnected with the reason on the thread pool and returns at once.
	''' </summary>
	Protected Sub RaiseDisconnectedThread(ByVal psReason As String)
		' Called when we want to disconnect, but not from the thread that we currently have the application connected..

		Trace.WriteLine("Connection::RaiseDisconnectedThread " & Me.GetDescription, "Connection")

		Threading.ThreadPool.QueueUserWorkItem(AddressOf Me.RaiseDisconnected, psReason)
	End Sub

	''' <summary>
	''' Lets event handlers approve the remote and domain names. The result is False unless a
	''' handler sets it True.
	''' </summary>
	Protected Function RaiseVerify(ByVal psRemoteName As String, ByVal psDomainName As String) As Boolean
		Dim lbValid As Boolean = False
		RaiseEvent Verify(psRemoteName, psDomainName, lbValid)
		Return lbValid
	End Function

#End Region

#Region "Heartbeat Methods"
	''' <summary>
	''' Stores the remote-minus-local offset: a sender 2 s ahead gives +20,000,000 ticks. An offset
	''' above one day, or an increase of more than 10 ms since the last heartbeat, is always traced.
	''' Other cases are traced only at verbose level. A failed subtraction resets the offset to 0.
	''' </summary>
	Private Sub ProcessHeartbeat(ByVal poMessage As T4.Messages.Message)
		Dim loHeart As MsgHeartbeat
		Dim llOldTimeDiff As Long
		loHeart = CType(poMessage, MsgHeartbeat)
		llOldTimeDiff = Me.mlServerTimeDiff
		Try
			Me.mlServerTimeDiff = loHeart.TimeStamp - Now.Ticks
		Catch
			Me.mlServerTimeDiff = 0
		End Try

		Dim loTimeDiff As New TimeSpan(Me.mlServerTimeDiff)
		Dim loTimeDiffChange As New TimeSpan(Me.mlServerTimeDiff - llOldTimeDiff)

		If Math.Abs(loTimeDiff.TotalDays) > 1 OrElse loTimeDiffChange.TotalMilliseconds > 10 Then
			Trace.WriteLine("Connection::ProcessHeartbeat " & Me.GetDescription & " TimeDiff: " & loTimeDiff.ToString & ", Change: " & loTimeDiffChange.ToString, "Connection")
		ElseIf goSwitchTrace.TraceVerbose Then
			Trace.WriteLine("Connection::ProcessHeartbeat " & Me.GetDescription & " TimeDiff: " & loTimeDiff.ToString & ", Change: " & loTimeDiffChange.ToString, "Connection")
		End If

		If Me.RespondToHeartbeats Then
			Dim loResp As New MsgHeartbeatResponse
			' Echoes the sender's timestamp so that it can match the response to its heartbeat.
			loResp.TimeStamp = loHeart.TimeStamp
			Me.SendMessage(loResp)
		End If
	End Sub

	''' <summary>
	''' Heartbeat responses are consumed here and never reach the Message event.
	''' </summary>
	Private Sub ProcessHeartbeatResponse(ByVal poMessage As T4.Messages.Message)
	End Sub
#End Region

#Region "Properties"
	''' <summary>
	''' Trace category for disconnect errors, chosen by whether HostAddress is still the
	''' uninitialised marker.
	''' </summary>
	Protected Function GetDisconnectErrorCatagory() As String
		If Me.HostAddress = mcsUninitialisedIP Then
			Return "Connection"
		Else
			Return Me.msDisconnectTrace
		End If
	End Function
	''' <summary>
	''' Strips "Connection" from the type name case-insensitively. For example, SocketConnection
	''' gives "[Socket, host, session, name]".
	''' </summary>
	Protected Function GetDescription() As String
		Return String.Format("[{0}, {1}, {2}, {3}]", Replace(Me.GetType.Name, "Connection", "", 1, -1, CompareMethod.Text), Me.HostAddress, Me.SessionID, Me.Name)
	End Function
	Public Shared Function TotalConnectionCount() As Int32
		Return goThread.ConnectionCount
	End Function
	Public ReadOnly Property HostAddress() As String
		Get
			Return Me.msHostAddress
		End Get
	End Property
	Public ReadOnly Property LocalAddress() As String
		Get
			Return Me.msLocalAddress
		End Get
	End Property
	Public ReadOnly Property RemoteAddress() As String
		Get
			Return Me.msRemoteAddress
		End Get
	End Property
	Protected ReadOnly Property Server() As Boolean
		Get
			Return Me.mbServer
		End Get
	End Property
	Friend ReadOnly Property Config() As ConnectionSvrConfiguration.ConnectionServer
		Get
			Return Me.moConfig
		End Get
	End Property
	Public ReadOnly Property SessionID() As String
		Get
			Return Me.msSessionID
		End Get
	End Property
	''' <summary>
	''' The log is renamed only when the name actually changes.
	''' </summary>
	Public Property Name() As String
		Get
			Return Me.msName
		End Get
		Set(ByVal psValue As String)
			If Me.msName <> psValue Then

				Me.msName = psValue

				' Tell the log to rename the file as appropriate.
				If Not Me.moLog Is Nothing Then
					Me.moLog.Rename(psValue)
				End If
			End If
		End Set
	End Property
	Public ReadOnly Property IsConnected() As Boolean
		Get
			Return Me.mbConnected
		End Get
	End Property
	Public ReadOnly Property ShouldBeConnected() As Boolean
		Get
			Return Me.mbShouldBeConnected
		End Get
	End Property
	Public ReadOnly Property PendingHeartbeats() As Int32
		Get
			Return Me.miPendingHeartbeats
		End Get
	End Property
	Public Overridable Property ReadyForMessages() As Boolean
		Get
			Return Me.mbReadyForMessages
		End Get
		Set(ByVal pbValue As Boolean)
			If Me.mbReadyForMessages <> pbValue Then
				Me.mbReadyForMessages = pbValue
			End If
		End Set
	End Property
	''' <summary>
	''' Current time shifted by the offset from the last received heartbeat; zero offset until one
	''' arrives.
	''' </summary>
	Public Function RemoteTime() As Date
		Return Now.AddTicks(Me.mlServerTimeDiff)
	End Function
	Public Function RemoteTime(ByVal pdTime As Date) As Date
		Return pdTime.AddTicks(Me.mlServerTimeDiff)
	End Function
	''' <summary>
	''' Setting it True is traced at info level. Disconnect clears it, and OnConnectTimer clears it
	''' before each reconnect attempt.
	''' </summary>
	Public Property ExpectingDisconnect() As Boolean
		Get
			Return Me.mbExpectingDisconnect
		End Get
		Set(ByVal pbValue As Boolean)
			If Me.mbExpectingDisconnect <> pbValue Then
				Me.mbExpectingDisconnect = pbValue
				If Me.mbExpectingDisconnect AndAlso goSwitchTrace.TraceInfo Then Trace.WriteLine("Connection::ExpectingDisconnect " & Me.GetDescription & "", "Connection")
			End If
		End Set
	End Property
	Public Property RespondToHeartbeats() As Boolean
		Get
			Return Me.mbRespondToHeartbeats
		End Get
		Set(ByVal pbValue As Boolean)
			Me.mbRespondToHeartbeats = pbValue
		End Set
	End Property

	' Publics
	Public ReadOnly Property MessagesSent() As Long
		Get
			Return Me.mlMsgSentTotal
		End Get
	End Property
	Public ReadOnly Property MessagesReceived() As Long
		Get
			Return Me.mlMsgReceivedTotal
		End Get
	End Property
	Public ReadOnly Property BytesSent() As Long
		Get
			Return Me.mlDataSentTotal
		End Get
	End Property
	Public ReadOnly Property BytesReceived() As Long
		Get
			Return Me.mlDataReceivedTotal
		End Get
	End Property
	Public ReadOnly Property PeakSendQueueCount() As Long
		Get
			Return Me.mlSendQueuePeakCount
		End Get
	End Property
	Public ReadOnly Property PeakSendQueueSize() As Long
		Get
			Return Me.mlSendQueuePeakSize
		End Get
	End Property
	Public ReadOnly Property SendQueueCount() As Long
		Get
			Return Me.mlSendQueueCount
		End Get
	End Property
	Public ReadOnly Property SendQueueSize() As Long
		Get
			Return Me.mlSendQueueSize
		End Get
	End Property

	''' <summary>
	''' Also sets the send queue's one-message-per-callback mode, True only for None, so the send
	''' queue must exist before this is set.
	''' </summary>
	Public Property Batching() As BatchSetting
		Get
			Return Me.menBatching
		End Get
		Set(ByVal penValue As BatchSetting)
			Me.menBatching = penValue
			Select Case Me.menBatching
				Case BatchSetting.None
					moSendQueue.OneMessagesPerCallback = True
				Case Else
					moSendQueue.OneMessagesPerCallback = False
			End Select
		End Set
	End Property

#End Region

#Region "Logging Methods"
	' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' '
	'  Logging Methods
	' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' ' '
	Private Sub LogSend(ByVal poMessage As T4.Messages.Message)
		' Logging is skipped when no log exists or after Dispose.
		If Not Me.moLog Is Nothing Then
			Me.moLog.LogMessage(poMessage, LogMessageType.Send, poMessage.Bytes)
		End If
	End Sub
	Private Sub LogSend(ByVal poMsgs As ICollection)
		If Not Me.moLog Is Nothing Then
			Dim loMsg As T4.Messages.Message
			For Each loMsg In poMsgs
				Me.moLog.LogMessage(loMsg, LogMessageType.Send, loMsg.Bytes)
			Next
		End If
	End Sub
	Private Sub LogReceive(ByVal poMessage As T4.Messages.Message, ByVal pbData() As Byte)

		If Not Me.moLog Is Nothing Then
			Me.moLog.LogMessage(poMessage, LogMessageType.Receive, pbData)
		End If


	End Sub
	''' <summary>
	''' Adds one sent batch to the interval and total counters and raises MsgSentPerformance.
	''' </summary>
	Public Sub LogMsgSent(ByVal piCount As Int32, ByVal piLength As Int32, ByVal pdecMilliseconds As Decimal)
		Me.mlMsgSent += piCount
		Me.mlMsgSentTotal += piCount
		Me.mlDataSent += piLength
		Me.mlDataSentTotal += piLength
		RaiseEvent MsgSentPerformance(piCount, piLength, pdecMilliseconds)
	End Sub
	''' <summary>
	''' Adds one received batch to the interval and total counters and raises MsgReceivePerformance.
	''' </summary>
	Public Sub LogMsgReceive(ByVal piCount As Int32, ByVal piLength As Int32, ByVal pdecMilliseconds As Decimal)
		Me.mlMsgReceived += piCount
		Me.mlMsgReceivedTotal += piCount
		Me.mlDataReceived += piLength
		Me.mlDataReceivedTotal += piLength
		RaiseEvent MsgReceivePerformance(piCount, piLength, pdecMilliseconds)
	End Sub

#End Region

#Region "Connection Initialization"
	''' <summary>
	''' Wraps the dictionary in a server configuration and delegates to the single-server factory.
	''' </summary>
	Public Shared Function CreateConnection(ByVal poConfig As System.Collections.IDictionary, ByVal pbUseReceiveQueue As Boolean) As Connection
		Dim loCfg As ConnectionSvrConfiguration.ConnectionServer
		loCfg = New ConnectionSvrConfiguration.ConnectionServer(poConfig)
		Return Connection.CreateConnection(loCfg, pbUseReceiveQueue)
	End Function

	''' <summary>
	''' Picks one server at random so that clients spread across them. Rnd returns values from 0 up
	''' to but not including 1, so with 3 servers the index is 0, 1 or 2. With none, loSvr stays
	''' Nothing and the call below returns Nothing. Errors are traced and also return Nothing.
	''' </summary>
	Public Shared Function CreateConnection(ByVal poConfig As ConnectionSvrConfiguration, ByVal pbUseReceiveQueue As Boolean) As Connection
		Try

			Dim loSvr As ConnectionSvrConfiguration.ConnectionServer = Nothing
			If poConfig.Count > 1 Then
				Randomize()
				Dim liIndex As Int32 = CType(Int(Rnd() * poConfig.Count), Int32)

				loSvr = poConfig.Item(liIndex)

			ElseIf poConfig.Count = 1 Then

				loSvr = poConfig.Item(0)

			Else

				If goSwitchTrace.TraceError Then Trace.WriteLine("Connection::CreateConnection No Connections Available", "Error")

			End If

			Return CreateConnection(loSvr, pbUseReceiveQueue)

		Catch ex As Exception
			If goSwitchTrace.TraceError Then Trace.WriteLine("Connection::CreateConnection Error creating connection: " & ex.ToString, "Error")
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Chooses the subclass by comparing "Type" case-insensitively. An unknown type is traced and
	''' returns Nothing, as does a Nothing configuration.
	''' </summary>
	Public Shared Function CreateConnection(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean) As Connection
		Dim loReturn As Connection = Nothing

		If Not poConfig Is Nothing Then

			Trace.WriteLine(String.Format("Connection::CreateConnection Connecting to [{0}]", poConfig.Description), "Connection")

			Select Case UCase(poConfig("Type"))
				Case UCase("SocketConnection")
					loReturn = New SocketConnection(poConfig, pbUseReceiveQueue)

				Case UCase("SocketConnectionRaw")
					loReturn = New SocketConnectionRaw(poConfig, pbUseReceiveQueue)

				Case UCase("SSLConnection")
					loReturn = New SSLConnection(poConfig, pbUseReceiveQueue)

				Case UCase("SSLConnectionRaw")
					loReturn = New SSLConnectionRaw(poConfig, pbUseReceiveQueue)

				Case UCase("FIXSocketConnection")
					loReturn = New FIXSocketConnection(poConfig, pbUseReceiveQueue)

				Case UCase("FIXSocketConnection2")
					loReturn = New FIXSocketConnection2(poConfig, pbUseReceiveQueue)

				Case UCase("FIXSSLConnection")
					loReturn = New FIXSSLConnection(poConfig, pbUseReceiveQueue)

				Case UCase("FIXSSLConnection2")
					loReturn = New FIXSSLConnection2(poConfig, pbUseReceiveQueue)

				Case UCase("ICEImpactSocketConnection")
					loReturn = New ICEImpactSocketConnection(poConfig, pbUseReceiveQueue)

				Case UCase("ICEImpactSSLConnection")
					loReturn = New ICEImpactSSLConnection(poConfig, pbUseReceiveQueue)

				Case UCase("NtKNConnection2")
					loReturn = New NtKNConnection2(poConfig, pbUseReceiveQueue)

				Case UCase("LiffeXDPSocketConnection")
					loReturn = New LiffeXDPSocketConnection(poConfig, pbUseReceiveQueue)

				Case UCase("EurexETISocketConnection")
					loReturn = New EurexETISocketConnection(poConfig, pbUseReceiveQueue)

				Case Else
					If goSwitchTrace.TraceError Then Trace.WriteLine("Connection::CreateConnection Error: Type [" & poConfig("Type") & "] not recognised", "Error")

			End Select
		End If

		Return loReturn

	End Function
#End Region


	' Helper function
	Protected Function GetHostIPAddress(ByVal psIPAddress As String, ByVal penAddressFamily As AddressFamily, ByVal poLastAddr As IPAddress) As IPAddress
		' A literal address is returned as parsed, without checking its family. Otherwise DNS
		' results of the requested family are collected and the first is used. When several exist
		' and the first matches poLastAddr, the second is taken, so a retry moves to another
		' address. No match returns Nothing.
		Dim loIP As IPAddress = Nothing
		If Not IPAddress.TryParse(psIPAddress, loIP) Then
			Dim loIPs As IPAddress() = Dns.GetHostAddresses(psIPAddress)
			Dim loAvail As New RandomArrayList()
			For Each loAddr As IPAddress In loIPs
				If loAddr.AddressFamily = penAddressFamily Then
					loAvail.Add(loAddr)
					Trace.WriteLine("Connection::GetHostIPAddress " & Me.GetDescription() & " DNS of " & psIPAddress & " has available ip of " & loAddr.ToString(), "Connection")
				End If
			Next
			If loAvail.Count > 0 Then
				loIP = CType(loAvail(0), IPAddress)
				If loAvail.Count > 1 AndAlso Not poLastAddr Is Nothing AndAlso loIP.Equals(poLastAddr) Then
					Trace.WriteLine("Connection::GetHostIPAddress " & Me.GetDescription() & " DNS of " & psIPAddress & " ip " & loIP.ToString() & " same as previous, changing to second ip", "Connection")
					loIP = CType(loAvail(1), IPAddress)
				End If
				Trace.WriteLine("Connection::GetHostIPAddress " & Me.GetDescription() & " DNS of " & psIPAddress & " returning ip " & loIP.ToString(), "Connection")
			Else
				Trace.WriteLine("Connection::GetHostIPAddress " & Me.GetDescription() & " DNS of " & psIPAddress & " has NO available ip!", "Error")
			End If

		Else
			Trace.WriteLine("Connection::GetHostIPAddress " & Me.GetDescription() & " DNS of " & psIPAddress & " returning ip " & loIP.ToString(), "Connection")
		End If
		Return loIP
	End Function


#Region "Event Queues"
	''' <summary>
	''' Send queue that calls its callback directly under its lock instead of from a worker thread.
	''' mbAsyncThread means a released batch is still outstanding; while it is set, new messages are
	''' only buffered until CallbackComplete releases them.
	''' </summary>
	Public Class EventQueueSelfThreadMessage
		Inherits EventQueue

		Private moList As ArrayList
		Private mbAsyncThread As Boolean
		Private mlSize As Long
		Private miMaxCount As Int32
		Private mlMaxSize As Long
		''' <summary>
		''' When True, at most one message is released per callback; when False, everything buffered
		''' goes at once.
		''' </summary>
		Public OneMessagesPerCallback As Boolean

		Public Sub New(ByVal poCallbacks As OnMessages, ByVal piMaxCount As Int32, ByVal plMaxSize As Long)
			MyBase.New(poCallbacks)
			Me.miMaxCount = piMaxCount
			Me.mlMaxSize = plMaxSize
			Me.moList = New ArrayList
			Me.mlSize = 0
			Me.OneMessagesPerCallback = True
		End Sub
		''' <summary>
		''' After the base shutdown, waits in 5 ms steps while messages remain buffered and a batch
		''' is still outstanding.
		''' </summary>
		Public Overrides Sub JoinAndDispose()
			MyBase.JoinAndDispose()


			Do While Me.moList.Count > 0 AndAlso Me.mbAsyncThread
				Threading.Thread.Sleep(5)
			Loop


		End Sub
		Public Overrides Sub Dispose()
			MyBase.Dispose()
		End Sub
		Public Overrides Sub Enqueue(ByVal poMsg As Object, ByVal piPriority As Int32)
			Me.EnqueueRange(New Object() {poMsg})
		End Sub
		''' <summary>
		''' When idle, the batch is executed at once on the caller's thread while the lock is held.
		''' In one-message mode with three messages, the first is executed and the other two are
		''' buffered. While a batch is outstanding, everything is buffered.
		''' </summary>
		Public Overrides Sub EnqueueRange(ByVal poMsgs As ICollection, ByVal piPriority As Int32)
			' Enqueue multiple messages
			Me.SyncCtl.EnterLock("Connection::EnqueueRange")

			Try
				If Me.mbAsyncThread Then
					' Async thread running so send to list so we get picked up when the current processing is complete
					Me.QueueMessages(poMsgs)
				Else
					If poMsgs.Count > 1 AndAlso Me.OneMessagesPerCallback Then
						' single record processing so only execute one, and queue the rest
						Dim loInList As New ArrayList
						Dim loOutList As New ArrayList

						Dim loMsg As T4.Messages.Message

						For Each loMsg In poMsgs
							If loInList.Count < 1 Then
								loInList.Add(loMsg)
							Else
								loOutList.Add(loMsg)
							End If
						Next

						' Queue messages that will be sent next time
						Me.QueueMessages(loOutList)
						If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::EnqueueRange Executing some [{0}] messages", loInList.Count), "Connection")
						Me.mbAsyncThread = True
						Me.ExecuteCallback(loInList)
					Else
						' Execute all records
						If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::EnqueueRange Executing all [{0}] messages", poMsgs.Count), "Connection")
						Me.mbAsyncThread = True
						Me.ExecuteCallback(poMsgs)
					End If
				End If

			Finally
				Me.SyncCtl.ExitLock("Connection::EnqueueRange")
			End Try

		End Sub
		''' <summary>
		''' Checks both limits before changing anything, so a rejected batch leaves the queue as it
		''' was. For example, with a maximum count of 1000 and 998 queued, adding 3 throws.
		''' SendMessage turns the exception into SendBacklogError and a disconnect.
		''' </summary>
		Private Sub QueueMessages(ByVal poMsgs As ICollection)

			If Me.Count + poMsgs.Count > Me.miMaxCount Then
				Throw New Exception(String.Format("Adding [{0}] messages to [{1}] already queued would exceed max queue count of [{2}]", poMsgs.Count, Me.Count, Me.miMaxCount))
			End If

			Dim llSize As Long = 0
			Dim loMsg As T4.Messages.Message
			For Each loMsg In poMsgs
				llSize += loMsg.Length
			Next

			If Me.Size + llSize > Me.mlMaxSize Then
				Throw New Exception(String.Format("Adding [{0:#,###,##0} bytes] messages to [{1:#,###,##0} bytes] already queued would exceed max queue size of [{2:#,###,##0} bytes]", llSize, Me.Size, Me.mlMaxSize))
			End If

			Me.mlSize += llSize

			If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::QueueMessages Adding [{0}, {1:#,###,##0} bytes] messages to [{2}, {3:#,###,##0} bytes] already queued", poMsgs.Count, llSize, Me.Count, Me.Size), "Connection")

			Me.moList.AddRange(poMsgs)

		End Sub
		Public Overrides ReadOnly Property Count() As Int32
			Get
				Return Me.moList.Count
			End Get
		End Property
		Public ReadOnly Property Size() As Long
			Get
				Return Me.mlSize
			End Get
		End Property

		''' <summary>
		''' Exceptions from the callback are traced and not rethrown to the enqueuing caller.
		''' </summary>
		Private Sub ExecuteCallback(ByVal poMsgs As ICollection)
			Try
				Me.moCallbacks(poMsgs)
			Catch ex As Exception
				Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::ExecuteCallback Error: {0}", ex.ToString), "Error")
			End Try
		End Sub
		''' <summary>
		''' Called after each batch completes. With pbContinue True, it releases either the oldest
		''' buffered message or the whole buffer, depending on OneMessagesPerCallback. With an empty
		''' buffer or False, it marks the queue idle so the next enqueue executes directly.
		''' </summary>
		Public Sub CallbackComplete(ByVal pbContinue As Boolean)
			Me.SyncCtl.EnterLock("Connection::EventQueueSelfThreadMessage::CallbackComplete")
			Try
				If pbContinue Then

					If Me.moList.Count > 1 AndAlso Me.OneMessagesPerCallback Then
						' single record processing so only execute one, and queue the rest
						Dim loOutList(0) As Object
						loOutList(0) = Me.moList(0)
						Me.moList.RemoveAt(0)
						Dim llSize As Long = CType(loOutList(0), T4.Messages.Message).Length

						Me.mlSize -= llSize
						If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::CallbackComplete Executing some [{0}, {1:#,###,##0} bytes] messages", loOutList.Length, llSize), "Connection")
						Me.mbAsyncThread = True
						Me.ExecuteCallback(loOutList)

					ElseIf Me.moList.Count > 0 Then
						If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::CallbackComplete Executing all [{0}, {1:#,###,##0} bytes] messages", Me.Count, Me.Size), "Connection")
						' Batch records.
						Dim loOutList As ArrayList
						' The buffer is swapped for a new list, so messages queued by the callback
						' go to the new list rather than into the batch being sent.
						loOutList = Me.moList
						Me.moList = New ArrayList
						Me.mlSize = 0
						Me.mbAsyncThread = True
						Me.ExecuteCallback(loOutList)
					Else
						' nothing left to process
						If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::EventQueueSelfThreadMessage::CallbackComplete Nothing to process", "Connection")
						Me.mbAsyncThread = False
					End If

				Else
					If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::EventQueueSelfThreadMessage::CallbackComplete Not processing further messages", "Connection")
					Me.mbAsyncThread = False
				End If
			Finally
				Me.SyncCtl.ExitLock("Connection::EventQueueSelfThreadMessage::CallbackComplete")
			End Try

		End Sub

	End Class

	''' <summary>
	''' Two-level variant: priority 0 goes to moList0 and any other value to moList1.
	''' CallbackComplete always drains moList0 before releasing anything from moList1, while the
	''' count and size limits apply to both lists together.
	''' </summary>
	Public Class EventQueuePrioritySelfThreadMessage
		Inherits EventQueue

		Private moList0 As ArrayList
		Private moList1 As ArrayList
		Private mbAsyncThread As Boolean
		Private mlSize0 As Long
		Private mlSize1 As Long
		Private miMaxCount As Int32
		Private mlMaxSize As Long
		Public OneMessagesPerCallback As Boolean

		Public Sub New(ByVal poCallbacks As OnMessages, ByVal piMaxCount As Int32, ByVal plMaxSize As Long)
			MyBase.New(poCallbacks)
			Me.miMaxCount = piMaxCount
			Me.mlMaxSize = plMaxSize
			Me.moList0 = New ArrayList
			Me.moList1 = New ArrayList
			Me.mlSize0 = 0
			Me.mlSize1 = 0
			Me.OneMessagesPerCallback = True
		End Sub
		Public Overrides Sub JoinAndDispose()
			MyBase.JoinAndDispose()

			' Waits in 5 ms steps until each list is empty or no batch is outstanding, checking
			' the priority-0 list first.
			Do While Me.moList0.Count > 0 AndAlso Me.mbAsyncThread
				Threading.Thread.Sleep(5)
			Loop
			While Me.moList1.Count > 0 AndAlso Me.mbAsyncThread
				Threading.Thread.Sleep(5)
			End While

		End Sub
		Public Overrides Sub Dispose()
			MyBase.Dispose()
		End Sub
		Public Overrides Sub Enqueue(ByVal poMsg As Object, ByVal piPriority As Int32)
			Me.EnqueueRange(New Object() {poMsg}, piPriority)
		End Sub
		Public Overrides Sub EnqueueRange(ByVal poMsgs As ICollection, ByVal piPriority As Int32)
			' Enqueue multiple messages
			Me.SyncCtl.EnterLock("Connection::EventQueuePrioritySelfThreadMessage::EnqueueRange")

			Try
				If Me.mbAsyncThread Then
					' Async thread running so send to list so we get picked up when the current processing is complete
					Me.QueueMessages(poMsgs, piPriority)
				Else
					If poMsgs.Count > 1 AndAlso Me.OneMessagesPerCallback Then

						' single record processing so only execute one, and queue the rest
						Dim loInList As New ArrayList
						Dim loOutList As New ArrayList
						Dim loMsg As T4.Messages.Message

						For Each loMsg In poMsgs
							If loInList.Count < 1 Then
								loInList.Add(loMsg)
							Else
								loOutList.Add(loMsg)
							End If
						Next

						' Queue messages that will be sent next time
						Me.QueueMessages(loOutList, piPriority)
						If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueuePrioritySelfThreadMessage::EnqueueRange Executing some [{0}] messages", loInList.Count), "Connection")
						Me.mbAsyncThread = True
						Me.ExecuteCallback(loInList)
					Else
						' Execute all records
						If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueuePrioritySelfThreadMessage::EnqueueRange Executing all [{0}] messages", poMsgs.Count), "Connection")
						Me.mbAsyncThread = True
						Me.ExecuteCallback(poMsgs)
					End If
				End If

			Finally
				Me.SyncCtl.ExitLock("Connection::EventQueuePrioritySelfThreadMessage::EnqueueRange")
			End Try
		End Sub
		Private Sub QueueMessages(ByVal poMsgs As ICollection, ByVal piPriority As Int32)

			If Me.Count + poMsgs.Count > Me.miMaxCount Then
				Throw New Exception(String.Format("Adding [{0}] messages to [{1}] already queued would exceed max queue count of [{2}]", poMsgs.Count, Me.Count, Me.miMaxCount))
			End If

			Dim llSize As Long = 0
			Dim loMsg As T4.Messages.Message
			For Each loMsg In poMsgs
				llSize += loMsg.Length
			Next

			If Me.Size + llSize > Me.mlMaxSize Then
				Throw New Exception(String.Format("Adding [{0:#,###,##0} bytes] messages to [{1:#,###,##0} bytes] already queued would exceed max queue size of [{2:#,###,##0} bytes]", llSize, Me.Size, Me.mlMaxSize))
			End If

			If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueuePrioritySelfThreadMessage::QueueMessages Adding [{0}, {1:#,###,##0} bytes] messages to [{2}, {3:#,###,##0} bytes] already queued", poMsgs.Count, llSize, Me.Count, Me.Size), "Connection")

			' Only the exact value 0 selects the first list; every other priority shares the
			' second.
			If piPriority = 0 Then
				Me.mlSize0 += llSize
				Me.moList0.AddRange(poMsgs)
			Else
				Me.mlSize1 += llSize
				Me.moList1.AddRange(poMsgs)
			End If

		End Sub
		Public Overrides ReadOnly Property Count() As Int32
			Get
				Return Me.moList0.Count + Me.moList1.Count
			End Get
		End Property
		Public ReadOnly Property Size() As Long
			Get
				Return Me.mlSize0 + Me.mlSize1
			End Get
		End Property

		Private Sub ExecuteCallback(ByVal poMsgs As ICollection)
			Try
				Me.moCallbacks(poMsgs)
			Catch ex As Exception
				Trace.WriteLine(String.Format("Connection::EventQueuePrioritySelfThreadMessage::ExecuteCallback Error: {0}", ex.ToString), "Error")
			End Try
		End Sub
		''' <summary>
		''' Same release rules as the single-list queue, but moList1 is considered only once moList0
		''' is empty, so lower-priority messages wait behind any priority-0 backlog.
		''' </summary>
		Public Sub CallbackComplete(ByVal pbContinue As Boolean)
			Me.SyncCtl.EnterLock("Connection::EventQueuePrioritySelfThreadMessage::CallbackComplete")
			Try
				If pbContinue Then

					If Me.moList0.Count > 1 AndAlso Me.OneMessagesPerCallback Then
						' single record processing so only execute one, and queue the rest
						Dim loOutList(0) As Object
						loOutList(0) = Me.moList0(0)
						Me.moList0.RemoveAt(0)
						Dim llSize As Long = CType(loOutList(0), T4.Messages.Message).Length

						Me.mlSize0 -= llSize
						If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueuePrioritySelfThreadMessage::CallbackComplete List0 Executing some [{0}, {1:#,###,##0} bytes] messages", loOutList.Length, llSize), "Connection")
						Me.mbAsyncThread = True
						Me.ExecuteCallback(loOutList)

					ElseIf Me.moList0.Count > 0 Then
						If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueuePrioritySelfThreadMessage::CallbackComplete List0 Executing all [{0}, {1:#,###,##0} bytes] messages", Me.Count, Me.Size), "Connection")
						' Batch records.
						Dim loOutList As ArrayList
						loOutList = Me.moList0
						Me.moList0 = New ArrayList
						Me.mlSize0 = 0
						Me.mbAsyncThread = True
						Me.ExecuteCallback(loOutList)

					ElseIf Me.moList1.Count > 1 AndAlso Me.OneMessagesPerCallback Then
						' single record processing so only execute one, and queue the rest
						Dim loOutList(0) As Object
						loOutList(0) = Me.moList1(0)
						Me.moList1.RemoveAt(0)
						Dim llSize As Long = CType(loOutList(0), T4.Messages.Message).Length

						Me.mlSize1 -= llSize
						If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueuePrioritySelfThreadMessage::CallbackComplete List1 Executing some [{0}, {1:#,###,##0} bytes] messages", loOutList.Length, llSize), "Connection")
						Me.mbAsyncThread = True
						Me.ExecuteCallback(loOutList)

					ElseIf Me.moList1.Count > 0 Then
						If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueuePrioritySelfThreadMessage::CallbackComplete List1 Executing all [{0}, {1:#,###,##0} bytes] messages", Me.Count, Me.Size), "Connection")
						' Batch records.
						Dim loOutList As ArrayList
						loOutList = Me.moList1
						Me.moList1 = New ArrayList
						Me.mlSize1 = 0
						Me.mbAsyncThread = True
						Me.ExecuteCallback(loOutList)

					Else
						' nothing left to process
						If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::EventQueuePrioritySelfThreadMessage::CallbackComplete List1 Nothing to process", "Connection")
						Me.mbAsyncThread = False
					End If

				Else
					If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::EventQueuePrioritySelfThreadMessage::CallbackComplete Not processing further messages", "Connection")
					Me.mbAsyncThread = False
				End If
			Finally
				Me.SyncCtl.ExitLock("Connection::EventQueuePrioritySelfThreadMessage::CallbackComplete")
			End Try

		End Sub

	End Class

#End Region
End Class

End Namespace
