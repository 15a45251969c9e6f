' Opens a chart data connection on demand and passes chart requests and responses through it.
' RequestChartData checks roles and configuration, then either sends the request at once or queues
' it and starts a connection whose login response sends the queue. Responses of the four chart
' types are raised again as ProcessChartData. On connect, a one-second timer starts; it closes the
' connection once a minute passes with no new request or login. SyncRoot guards the connection,
' the queue, the timer and the idle timestamp.
Option Strict On
Option Explicit On

Imports System
Imports T4.Messages
Imports System.Threading

Friend Class ChartManager

	' Events
	Friend Event ProcessChartData(ByVal poMessage As MsgChartDataResponseBase)

	' Instance vars
	Private moHost As Host
	Private WithEvents moConChart As HostConnection
	Private moChartDataRequestQueue As New Queue
	Private ReadOnly SyncRoot As Object = New Object
	Private WithEvents moChartTimer As Timers.Timer
	''' <summary>
	''' Set only by a new request or a login; incoming data does not refresh it.
	''' </summary>
	Private mdLastChartData As DateTime

	Public Sub New(ByVal poHost As Host)
		Me.moHost = poHost
	End Sub

	''' <summary>
	''' Stop and Dispose are tried separately, so Dispose still runs if Stop throws. Clearing the
	''' field makes the next request build a new connection, and the timer disposes itself on its
	''' next tick.
	''' </summary>
	Public Sub Disconnect()
		SyncLock SyncRoot
			If Me.moConChart IsNot Nothing Then
				Try
					Me.moConChart.Stop()
				Catch ex As Exception
				End Try
				Try
					Me.moConChart.Dispose()
				Catch ex As Exception
				End Try
				Me.moConChart = Nothing
			End If
		End SyncLock
	End Sub

	Private Function IsRequestPermissioned(ByVal poMessage As MsgChartDataRequestBase) As Boolean
		If Me.moHost.IsInRole("Charting") = True OrElse Me.moHost.IsInRole("BasicCharting") = True Then
			Return True
		Else
			Return False
		End If
	End Function

	Public Function RequestChartData(ByVal poMessage As MsgChartDataRequestBase) As Boolean

		' False means the request was refused or no servers are configured; True means it was sent
		' or queued, not that it was answered.
		If IsRequestPermissioned(poMessage) = False Then
			If goSwitchTrace.TraceError = True Then
				Tracing.ErrorTrace("ChartManager.RequestChartData(), Not authorized.")
			End If
			Return False
		End If

		SyncLock SyncRoot
			If moHost.Config.ChartDataConnections.Count > 0 Then
				mdLastChartData = Now()

				' The request is queued before Start. Because SyncRoot is held, a fast login
				' response waits for the lock and then finds the request in the queue.
				If moConChart Is Nothing Then
					Me.moChartDataRequestQueue.Enqueue(poMessage)
					moConChart = New HostConnection(moHost, DriverMode.ChartDataClient, moHost.Config.ChartDataConnections, Nothing, "")
					moConChart.Start()
				ElseIf moConChart.IsLoggedIn = False Then
					Me.moChartDataRequestQueue.Enqueue(poMessage)
				Else
					If goSwitchTrace.TraceVerbose = True Then
						Trace.WriteLine("ChartManager::ProcessChartDataRequest Sending chart data request: " & poMessage.ToXML, "API")
					End If
					If goSwitchTrace.TraceInfo = True Then
						Trace.WriteLine(String.Format("ChartManager::ProcessChartDataRequest(), Sending chart data request {0} to chart servrer", poMessage.RequestID))
					End If
					moConChart.SendMessage(poMessage)
				End If
			Else
				If goSwitchTrace.TraceError = True Then
					Trace.WriteLine("ChartManager::ProcessChartDataRequest(), Error: No chart data servers defined", "Error")
				End If
				Return False
			End If
		End SyncLock
		Return True
	End Function

	Private Sub moChartTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles moChartTimer.Elapsed
		SyncLock SyncRoot
			If moConChart IsNot Nothing Then
				' Example: if the last request was at time T, the first tick after T plus 60
				' seconds disposes both the connection and the timer.
				If mdLastChartData.AddMinutes(1.0) < Now() Then
					moChartTimer.Stop()
					moChartTimer.Dispose()
					moChartTimer = Nothing
					Try
						moConChart.Dispose()
					Catch ex As Exception
					End Try
					moConChart = Nothing
				End If
			Else
				Me.moChartTimer.Stop()
				moChartTimer.Dispose()
				moChartTimer = Nothing
			End If
		End SyncLock
	End Sub

	Private Sub moConChart_Message(ByVal poCon As HostConnection, ByVal poMessage As Messages.Message) Handles moConChart.Message

		Select Case poMessage.MessageType
			' Other message types are ignored; a failed cast or an exception from a
			' ProcessChartData handler is only traced.
			Case MessageType.ChartBarDataResponse, MessageType.ChartDailyVolResponse, MessageType.ChartTickDataResponse, MessageType.ChartTradeDataResponse
				'  process response
				Dim oResp As MsgChartDataResponseBase
				Try
					oResp = CType(poMessage, MsgChartDataResponseBase)
					RaiseEvent ProcessChartData(oResp)
				Catch ex As Exception
					Tracing.ErrorTrace("ChartManager.moConChart_Message(), Error processing chart data response: {0}", ex)
				End Try
		End Select
	End Sub

	Private Sub moConChart_Connected(ByVal poCon As HostConnection) Handles moConChart.Connected
		If goSwitchTrace.TraceInfo = True Then
			Trace.WriteLine("ChartManager::moConChart_Connected", "API")
		End If
		' A copy, because the Elapsed handler can set the field to Nothing under SyncRoot.
		Dim loOldTimer As Timers.Timer = moChartTimer
		If loOldTimer IsNot Nothing Then
			loOldTimer.Stop()
			loOldTimer.Dispose()
		End If
		' Assigning the WithEvents field wires up the Elapsed handler; Timers.Timer repeats by
		' default, so it ticks every second.
		moChartTimer = New Timers.Timer(1000)
		moChartTimer.Start()
	End Sub

	Private Sub moConChart_Disconnected(ByVal poCon As HostConnection, ByVal psReason As String) Handles moConChart.Disconnected
		If goSwitchTrace.TraceInfo = True Then
			Trace.WriteLine("ChartManager::moConChart_Disconnected", "API")
		End If
	End Sub

	Private Sub moConChart_LoginResponse(ByVal poCon As HostConnection, ByVal poMessage As MsgLoginResponse) Handles moConChart.LoginResponse
		SyncLock SyncRoot
			mdLastChartData = Now()
			While (Me.moChartDataRequestQueue.Count > 0)
				Dim oReq As MsgChartDataRequestBase
				' Requests are sent in queue order; a send that throws is traced, that request is
				' dropped, and the rest are still sent.
				oReq = CType(Me.moChartDataRequestQueue.Dequeue, MsgChartDataRequestBase)
				Try
					If goSwitchTrace.TraceInfo = True Then
						Trace.WriteLine(String.Format("ChartManager.moConChart_LoginResponse(), Sending chart data request {0} to chart servrer", oReq.RequestID))
					End If
					moConChart.SendMessage(oReq)
				Catch ex As Exception
					If goSwitchTrace.TraceError = True Then
						Trace.WriteLine(String.Format("ChartManager.moConChart_LoginResponse Error sending request {0} : {1}", oReq.RequestID, ex.ToString), "Error")
					End If
				End Try
			End While
		End SyncLock
	End Sub

End Class
