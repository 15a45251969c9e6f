Imports T4.Messages

Namespace T4.Connections

Partial Public MustInherit Class Connection

	''' <summary>
	''' Reads the heartbeat interval ("Timer", ms), the send queue limits and the log switch from
	''' the configuration, and registers with the shared connection thread. "Compress" chooses
	''' compressed batches; otherwise batches go as message arrays. Accepted server sockets pass
	''' pbServer, so they are never reconnected.
	''' </summary>
	Protected Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbServer As Boolean, ByVal psDisconnectTrace As String, ByVal pbUseReceiveQueue As Boolean)
		Me.moConfig = poConfig
		Me.mbServer = pbServer
		Me.msDisconnectTrace = psDisconnectTrace
		Me.msSessionID = Guid.NewGuid.ToString
		Me.msHostAddress = mcsUninitialisedIP
		Me.msName = ""
		Me.SyncCtl = New SyncController("Connection")
		Me.miTimerInterval = Convert.ToInt32(poConfig("Timer"))
		Me.miHeartbeatInterval = Me.miTimerInterval
		Me.mbRespondToHeartbeats = True

		Me.moSendQueue = New EventQueueSelfThreadMessage(AddressOf Me.OnSendQueue, Convert.ToInt32(poConfig("MaxSendQueueMessages")), Convert.ToInt64(poConfig("MaxSendQueueMemory")))
		If pbUseReceiveQueue Then
			Me.moReceiveQueue = New EventQueueLockFreeThread(AddressOf Me.OnReceiveQueue)
		End If
		If CBool(poConfig("Log")) Then
			Me.moLog = New ConnectionLog(poConfig, Me.msSessionID, Me.GetType.Name, pbServer)
		End If
		If CBool(poConfig("Compress")) Then
			Me.Batching = BatchSetting.Any
		Else
			Me.Batching = BatchSetting.AnyNoCompression
		End If

		goThread.AddConnection(Me)
	End Sub

	''' <summary>
	''' Closes the transport and tells the application: Disconnected when the connection was up,
	''' ConnectFailed when it never came up. A handler that clears pbRetry stops the reconnection
	''' attempts; otherwise OnConnectTimer tries again after a heartbeat interval. A second call
	''' while the first is still running does nothing.
	''' </summary>
	Protected Sub RaiseDisconnected(ByVal psReason As String)
		If Me.mbDisconnecting Then Return
		Me.mbDisconnecting = True
		Try
			Dim lbWasConnected As Boolean = Me.mbConnected
			Me.mbConnected = False
			If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Connection::RaiseDisconnected {0} Reason: {1}", Me.GetDescription, psReason), "Connection")
			Try
				Me.OnDisconnectRequest()
			Catch
			End Try
			' The transport marks the disconnect as expected; reconnecting needs it cleared.
			Me.mbExpectingDisconnect = False
			Me.mdLastConnectionAttempt = Now

			Dim lbRetry As Boolean = True
			If lbWasConnected Then
				RaiseEvent Disconnected(Me, psReason, lbRetry)
			Else
				RaiseEvent ConnectFailed(Me, psReason, lbRetry)
			End If
			If Not lbRetry Then Me.mbShouldBeConnected = False
		Catch ex As Exception
			Trace.WriteLine("Connection::RaiseDisconnected " & Me.GetDescription & " Error: " & ex.ToString, "Error")
		Finally
			Me.mbDisconnecting = False
		End Try
	End Sub

End Class

End Namespace
