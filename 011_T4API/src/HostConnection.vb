Imports T4.Messages

''' <summary>
''' Wraps one T4 connection. It picks a server, keeps reconnecting for as long as Start is in
''' effect, logs in the host's master user and handles login and heartbeat responses itself. Every
''' other incoming message is passed on through the Message event.
''' </summary>
Friend Class HostConnection
    Implements IDisposable

    Friend Event Connected(ByVal poCon As HostConnection)
    Friend Event Disconnected(ByVal poCon As HostConnection, ByVal psReason As String)
    Friend Event Message(ByVal poCon As HostConnection, ByVal poMessage As T4.Messages.Message)
    Friend Event LoginResponse(ByVal poCon As HostConnection, ByVal poMessage As MsgLoginResponse)
    Friend Event HeartbeatingComplete(ByVal poCon As HostConnection)

    ''' <summary>
    ''' Only SLAVE and API modes use a specific server or the admin server list. HEARTBEAT_TEST mode
    ''' runs the heartbeat exchange after connecting, and every other mode logs in instead.
    ''' </summary>
    Private menMode As DriverMode
    Private WithEvents moConnection As T4.Connections.Connection

    Private moSvrConfig As Connections.ConnectionSvrConfiguration
    Private moSvrConfigAdmin As Connections.ConnectionSvrConfiguration
    ''' <summary>
    ''' Compared case-insensitively with server descriptions. It applies only when it is not empty.
    ''' </summary>
    Private msSpecificServer As String
    ''' <summary>
    ''' Holds the description of the server last picked by SetupNormalConnection, so that a
    ''' reconnect tries to land on a different server.
    ''' </summary>
    Private msDescription As String
    Private mbDisconnecting As Boolean = False

    Friend ReadOnly Property Mode() As DriverMode
        Get
            Return menMode
        End Get
    End Property

    Friend ReadOnly Property Description() As String
        Get
            Return msDescription
        End Get
    End Property

    Friend ReadOnly Property IsConnected() As Boolean
        Get
            If moConnection Is Nothing Then Return False
            Return moConnection.IsConnected()
        End Get
    End Property

    Private moHost As Host
    Private mbLoggedIn As Boolean = False

    Friend ReadOnly Property IsLoggedIn() As Boolean
        Get
            ' Once the connection object has been released this returns False, whatever the flag
            ' still holds.
            If moConnection Is Nothing Then Return False
            Return mbLoggedIn
        End Get
    End Property

    Friend ReadOnly Property HostAddress() As String
        Get
            If moConnection Is Nothing Then Return ""
            Return moConnection.HostAddress
        End Get
    End Property

    Friend Function RemoteTime() As Date
        ' Falls back to the local clock when there is no connection.
        If moConnection Is Nothing Then Return Now()
        Return moConnection.RemoteTime()
    End Function

    Friend Function RemoteTime(ByVal pdTime As Date) As Date
        If moConnection Is Nothing Then Return Now()
        Return moConnection.RemoteTime(pdTime)
    End Function

    Private miHeartbeatSent As Integer = 0
    Private miHeartbeatReceived As Integer = 0
    ''' <summary>
    ''' Holds the sum of round-trip times in DateTime ticks (100 ns units).
    ''' </summary>
    Private miHeartbeatTime As Long = 0

    Friend ReadOnly Property HeartbeatsDropped() As Integer
        Get
            ' Heartbeats still in flight count as dropped. For example, 5 sent and 4 received
            ' gives 1.
            Return miHeartbeatSent - miHeartbeatReceived
        End Get
    End Property

    Friend ReadOnly Property HeartbeatSpeed() As Long
        Get
            ' Math.Max avoids dividing by zero before any response arrives. For example, 50000
            ' ticks over 5 responses gives 10000 ticks, which is 1 ms.
            Return miHeartbeatTime / Math.Max(1, miHeartbeatReceived)
        End Get
    End Property

    ''' <summary>
    ''' Start sets this, and Stop and Dispose clear it. SetupConnection and the Disconnected handler
    ''' rebuild a connection only while it is True.
    ''' </summary>
    Private mbShouldBeConnected As Boolean = False
    ''' <summary>
    ''' The Connected handler resets this to zero. The ConnectFailed handler uses it to choose its
    ''' backoff.
    ''' </summary>
    Private mlConnectFailedCount As Long = 0

    ''' <summary>
    ''' Only stores the settings. Nothing connects until Start is called.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host, ByVal penMode As DriverMode, ByVal poSvr As Connections.ConnectionSvrConfiguration, Optional ByVal poSvrAdmin As Connections.ConnectionSvrConfiguration = Nothing, Optional ByVal psSpecificServer As String = "")
        moHost = poHost
        menMode = penMode
        moSvrConfig = poSvr
        moSvrConfigAdmin = poSvrAdmin
        msSpecificServer = psSpecificServer
    End Sub

    ''' <summary>
    ''' Serialises SetupConnection and Disconnect. Monitor locks are reentrant, so the Disconnect
    ''' call made while SetupConnection holds the lock does not block.
    ''' </summary>
    Private ReadOnly SyncRoot As New Object()

    ''' <summary>
    ''' Always tears down the current connection first, passing penLoginResult to the goodbye
    ''' message, and builds a new one only while mbShouldBeConnected is set. The outcome arrives
    ''' later through the Connected or ConnectFailed event.
    ''' </summary>
    Private Sub SetupConnection(Optional ByVal pbAdmin As Boolean = False, Optional ByVal penLoginResult As LoginResult = LoginResult.InvalidUser)
        If mbIsDisposed Then
            Tracing.ErrorTrace("HostConnection.SetUpConnection(), Object has been disposed.")
            Return
        End If
        Try
            System.Threading.Monitor.Enter(SyncRoot)

            ' This must run first. Both setup helpers rely on moConnection being Nothing to tell
            ' whether they created a connection.
            Disconnect(penLoginResult)
            If mbShouldBeConnected Then

                If (menMode = DriverMode.SLAVE OrElse menMode = DriverMode.API) AndAlso msSpecificServer <> "" Then
                    SetupSpecificConnection()
                Else
                    SetupNormalConnection(pbAdmin)
                End If

                If moConnection IsNot Nothing Then
                    ' The mode's enum name is used in the name, so an application named Trader in
                    ' API mode gives "Trader-API".
                    moConnection.Name = String.Format("{0}-{1}", moHost.AppName(), menMode)
                    moConnection.Batching = Connections.Connection.BatchSetting.NO_BATCH
                    moConnection.ReadyForMessages = True
                    mbDisconnecting = False

                    If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnection::SetupConnection Connection Created: {0}, {1}, {2}", moConnection.Name, moConnection.SessionID, moConnection.HostAddress), "API")
                    moConnection.Connect()

                Else
                    If goSwitchTrace.TraceError Then Trace.WriteLine("HostConnection::SetupConnection No Connection Created", "Error")
                    ' Propagates to the caller, such as Start, FailAndRetry or an event handler.
                    ' SwitchToAdminServer catches it.
                    Throw New Exception("No connection could be created")
                End If
            End If
        Finally
            System.Threading.Monitor.Exit(SyncRoot)
        End Try
    End Sub

    ''' <summary>
    ''' Searches in this order: the normal list, then the admin list, then treats the name as a raw
    ''' host address over an SSL connection. It does not update msDescription.
    ''' </summary>
    Private Sub SetupSpecificConnection()
        For Each oConnection As Connections.ConnectionSvrConfiguration.ConnectionServer In moSvrConfig
            If UCase(oConnection.Description) = UCase(msSpecificServer) Then
                moConnection = Connections.Connection.CreateConnection(oConnection, False)
                Exit For
            End If
        Next

        If moConnection Is Nothing AndAlso moSvrConfigAdmin IsNot Nothing Then
            For Each oConnection As Connections.ConnectionSvrConfiguration.ConnectionServer In moSvrConfigAdmin
                If UCase(oConnection.Description) = UCase(msSpecificServer) Then
                    moConnection = Connections.Connection.CreateConnection(oConnection, False)
                    Exit For
                End If
            Next
        End If

        If moConnection Is Nothing Then
            Dim oHash As New Collections.Hashtable
            oHash.Add("Type", "SSLConnection")
            oHash.Add("HostAddress", msSpecificServer)
            moConnection = Connections.Connection.CreateConnection(oHash, False)
        End If
    End Sub

    Private Sub SetupNormalConnection(ByVal pbAdmin As Boolean)
        Dim oConfig As Connections.ConnectionSvrConfiguration

        ' An admin-like role sends the user to the admin list, but only when that list has
        ' entries.
        If (menMode = DriverMode.SLAVE OrElse menMode = DriverMode.API) AndAlso moSvrConfigAdmin IsNot Nothing AndAlso moSvrConfigAdmin.Count > 0 Then
            If pbAdmin OrElse moHost.IsInRole("Administrator") OrElse moHost.IsInRole("RiskManager") OrElse moHost.IsInRole("AllAccounts") Then
                'administrator user on any server will connected to the admin servers
                oConfig = moSvrConfigAdmin
            Else
                oConfig = moSvrConfig
            End If
        Else
            oConfig = moSvrConfig
        End If

        Randomize()
        Dim oSvr As Connections.ConnectionSvrConfiguration.ConnectionServer
        For miItt As Integer = 1 To 3
            ' Int(Rnd() * Count) gives an index from 0 to Count-1. For example, Count 3 and Rnd
            ' 0.7 give 2.1, which becomes 2. Up to three draws are made, looking for a server
            ' different from the previous one.
            oSvr = oConfig(CInt(Int(Rnd() * oConfig.Count)))
            If oSvr.Description <> msDescription Then
                moConnection = Connections.Connection.CreateConnection(oSvr, False)
                msDescription = oSvr.Description
                Exit For
            End If
        Next

        ' If all three draws hit the previous server, as always happens with a one-entry list, the
        ' server is taken anyway.
        If moConnection Is Nothing Then
            oSvr = oConfig(CInt(Int(Rnd() * oConfig.Count)))
            msDescription = oSvr.Description
            moConnection = Connections.Connection.CreateConnection(oSvr, False)
        End If
    End Sub

    ''' <summary>
    ''' A successful connect clears the failure count. HEARTBEAT_TEST mode then starts the heartbeat
    ''' chain, and the other modes send the master login.
    ''' </summary>
    Private Sub moConnection_Connected(ByVal poConnection As Connections.Connection) Handles moConnection.Connected
        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnection::moConnection_Connected [{0}] {1}", moConnection.HostAddress(), menMode), "API")
        mlConnectFailedCount = 0
        RaiseEvent Connected(Me)
        Select Case menMode
            Case DriverMode.HEARTBEAT_TEST
                SendHeartbeat()

            Case Else
                LoginMaster()
        End Select
    End Sub

    ''' <summary>
    ''' Backoff works like this: failures 1 to 5 retry at once, 6 to 60 sleep 1 s and later ones
    ''' sleep 5 s. The sleep blocks the thread that raised the event. SetupConnection then disposes
    ''' the failed connection and picks a server again.
    ''' </summary>
    Private Sub moConnection_ConnectFailed(ByVal poConnection As Connections.Connection, ByVal psReason As String, ByRef pbRetry As Boolean) Handles moConnection.ConnectFailed
        If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("HostConnection::moConnection_ConnectFailed [{0}] {1}", moConnection.HostAddress(), menMode), "Error")
        mlConnectFailedCount += 1

        If mlConnectFailedCount > 60 Then
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnection::moConnection_ConnectFailed [{0}] {1}, FailCount: {2}, Sleeping for 5s", moConnection.HostAddress(), menMode, mlConnectFailedCount), "API")
            System.Threading.Thread.Sleep(5000)
        ElseIf mlConnectFailedCount > 5 Then
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnection::moConnection_ConnectFailed [{0}] {1}, FailCount: {2}, Sleeping for 1s", moConnection.HostAddress(), menMode, mlConnectFailedCount), "API")
            System.Threading.Thread.Sleep(1000)
        End If

        SetupConnection(False, LoginResult.InvalidUser)
    End Sub

    ''' <summary>
    ''' Stop and Dispose clear mbShouldBeConnected before disconnecting. Because of that, a
    ''' Disconnected event they cause neither raises Disconnected nor reconnects.
    ''' </summary>
    Private Sub moConnection_Disconnected(ByVal poConnection As Connections.Connection, ByVal psReason As String, ByRef pbRetry As Boolean) Handles moConnection.Disconnected
        If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("HostConnection::moConnection_Disconnected [{0}] {1}", poConnection.HostAddress(), menMode), "Error")
        mbLoggedIn = False

        If mbShouldBeConnected AndAlso Not mbIsDisposed Then
            RaiseEvent Disconnected(Me, psReason)
            SetupConnection(False, LoginResult.InvalidUser)
        End If
    End Sub

    ''' <summary>
    ''' Login and heartbeat responses are consumed here. Everything else goes straight to listeners.
    ''' </summary>
    Private Sub moConnection_Message(ByVal poConnection As Connections.Connection, ByVal poMessage As T4.Messages.Message) Handles moConnection.Message
        Select Case poMessage.MessageType
            Case MessageType.LOGIN_RESPONSE
                ProcessLoginResponse(poMessage)

            Case MessageType.HEARTBEAT_RESPONSE
                ProcessHeartbeatResponse(poMessage)

            Case Else
                RaiseEvent Message(Me, poMessage)
        End Select
    End Sub

    ''' <summary>
    ''' Accepts the certificate when the remote or domain name matches the expected wildcard host
    ''' patterns. Like treats "*" as any run of characters. Otherwise pbValid is left as the
    ''' connection passed it.
    ''' </summary>
    Private Sub moConnection_Verify(ByVal psRemoteName As String, ByVal psDomainName As String, ByRef pbValid As Boolean) Handles moConnection.Verify
        If psRemoteName = "CN=*.tradelogin.example" OrElse psRemoteName.StartsWith("CN=*.tradelogin.example,") _
        OrElse psRemoteName = "CN=*.sim.tradelogin.example" OrElse psRemoteName.StartsWith("CN=*.sim.tradelogin.example,") _
        OrElse psRemoteName Like "*.tradelogin.example" _
        OrElse psDomainName Like "*.tradelogin.example" Then
            pbValid = True
        End If
    End Sub

    Friend Function SendMessage(ByVal poMessage As Messages.Message) As Boolean
        If moConnection Is Nothing Then
            If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("HostConnection::SendMessage {0} No Connection to send message: {1}", menMode.ToString, poMessage.MessageType.ToString), "Error")
            Return False
        ElseIf mbLoggedIn OrElse poMessage.MessageType = MessageType.VERSION_REQUEST OrElse poMessage.MessageType = MessageType.HEARTBEAT OrElse poMessage.MessageType = MessageType.LOGIN Then
            Return moConnection.SendMessage(poMessage)
        Else
            If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("HostConnection::SendMessage [{0}] {1} Not logged in so cannot send message: {2}", moConnection.HostAddress(), menMode, poMessage.MessageType.ToString), "Error")
            Return False
        End If
    End Function

    ''' <summary>
    ''' When logged in, tells the server why the session is ending with a MsgLoginResponse that has
    ''' an empty UserID and penLoginResult as its result. It then disposes and releases the
    ''' connection, and errors from the send or the dispose are swallowed.
    ''' </summary>
    Friend Sub Disconnect(Optional ByVal penLoginResult As LoginResult = LoginResult.InvalidUser)
        mbDisconnecting = True
        SyncLock SyncRoot
            If moConnection IsNot Nothing Then

                Try
                    If moConnection.IsConnected AndAlso mbLoggedIn Then
                        Dim oMsg As New Messages.MsgLoginResponse
                        oMsg.UserID = ""
                        oMsg.Result = penLoginResult
                        ' This must be sent before mbLoggedIn is cleared. Otherwise SendMessage
                        ' would refuse a login response type.
                        SendMessage(oMsg)
                    End If
                Catch ex As Exception

                End Try

                mbLoggedIn = False
                Try
                    moConnection.Dispose()
                Catch ex As Exception
                End Try

                ' Setting this to Nothing releases SwitchToAdminServer's wait loop. It also lets
                ' the setup helpers detect whether they created a connection.
                moConnection = Nothing
            End If
        End SyncLock
    End Sub

    Private mbIsDisposed As Boolean = False
    ''' <summary>
    ''' Safe to call repeatedly. Later Start and SetupConnection calls only trace an error.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not mbIsDisposed Then
            mbIsDisposed = True
            mbShouldBeConnected = False
            Disconnect(LoginResult.InvalidUser)
        End If
    End Sub


    Friend Sub Start()
        If mbIsDisposed Then
            Tracing.ErrorTrace("HostConnection.Start(), Object has been disposed.")
            Return
        End If
        mbShouldBeConnected = True
        SetupConnection(False, LoginResult.InvalidUser)
    End Sub

    ''' <summary>
    ''' Unlike Dispose, this leaves the object reusable, so Start can connect again.
    ''' </summary>
    Friend Sub [Stop]()
        mbShouldBeConnected = False
        Disconnect(LoginResult.InvalidUser)
    End Sub

    ''' <summary>
    ''' Reconnects, preferring a different server, while Start is in effect, and reports
    ''' ConnectionProblem in the goodbye message. After Stop it only disconnects.
    ''' </summary>
    Friend Sub FailAndRetry()
        SetupConnection(False, LoginResult.ConnectionProblem)
    End Sub

#Region "Handle Login"

    Private Sub LoginMaster()
        Dim oMsg As MsgLogin = moHost.MasterUser.GetLoginMaster
        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnection::LoginMaster [{0}] {1} User: {2}\{3}", moConnection.HostAddress(), menMode, oMsg.Firm, oMsg.Username), "API")
        SendMessage(oMsg)
    End Sub

    ''' <summary>
    ''' Responses for other usernames are forwarded as ordinary messages. For the master user the
    ''' flag is set first. When an admin switch is queued, LoginResponse is not raised. A failed
    ''' login is raised and then disconnected.
    ''' </summary>
    Private Sub ProcessLoginResponse(ByVal poMessage As Message)
        Dim oMsg As MsgLoginResponse = poMessage
        If oMsg.UserName = moHost.MasterUser.Username Then
            If oMsg.Result = LoginResult.Success Then
                mbLoggedIn = True
            Else
                mbLoggedIn = False
            End If
            If CheckAdminUserConnection(oMsg.Roles) Then
                Disconnect(LoginResult.InvalidUser)
            Else
                RaiseEvent LoginResponse(Me, oMsg)
                If Not mbLoggedIn Then
                    Disconnect(LoginResult.InvalidUser)
                End If
            End If
        Else
            RaiseEvent Message(Me, poMessage)
        End If
    End Sub

#End Region

#Region "Admin Servers"
    ''' <summary>
    ''' Returns True only in SLAVE or API mode with no specific server, when the roles include an
    ''' admin-like role and the current host address is absent from a non-empty admin list. For
    ''' example, a RiskManager on a normal-list host gets True and a queued switch.
    ''' </summary>
    Friend Function CheckAdminUserConnection(ByVal psRoles As String) As Boolean
        Dim bSwitch As Boolean = False
        If (menMode = DriverMode.SLAVE OrElse menMode = DriverMode.API) AndAlso msSpecificServer = "" AndAlso moSvrConfigAdmin IsNot Nothing Then
            'Is entitled to connect to the admin server and is not connected to an admin server
            If User.IsInRole(psRoles, "Administrator") OrElse User.IsInRole(psRoles, "RiskManager") OrElse User.IsInRole(psRoles, "AllAccounts") Then
                'administrator user on any server will connected to the admin servers
                Dim bAdminConnection As Boolean = False
                For Each oConfig As Connections.ConnectionSvrConfiguration.ConnectionServer In moSvrConfigAdmin
                    If oConfig("HostAddress") = moConnection.HostAddress Then
                        bAdminConnection = True
                        Exit For
                    End If
                Next

                If Not bAdminConnection AndAlso moSvrConfigAdmin.Count > 0 Then
                    bSwitch = True
                    ' Queued on the thread pool so that the caller's Disconnect can release the
                    ' current connection before the switch reconnects.
                    System.Threading.ThreadPool.QueueUserWorkItem(AddressOf SwitchToAdminServer)
                End If
            End If
        End If

        Return bSwitch
    End Function

    ''' <summary>
    ''' Polls every 100 ms until Disconnect has released the connection. SetupConnection is then
    ''' called with pbAdmin True, which forces the admin list. Errors are traced rather than thrown
    ''' on the pool thread.
    ''' </summary>
    Private Sub SwitchToAdminServer(ByVal state As Object)
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("HostConnection::SwitchToAdminServer Waiting for existing connection to shutdown.", "API")
        While moConnection IsNot Nothing
            System.Threading.Thread.Sleep(100)
        End While

        If goSwitchTrace.TraceInfo Then Trace.WriteLine("HostConnection::SwitchToAdminServer Setting up new connection.", "API")
        Try
            SetupConnection(True, LoginResult.InvalidUser)
        Catch ex As Exception
            If goSwitchTrace.TraceError Then Trace.WriteLine("HostConnection::SwitchToAdminServer Error: " & ex.ToString, "Error")
        End Try
    End Sub
#End Region

#Region "Handle Heartbeat"

    Private Sub SendHeartbeat()
        Dim oMsg As New Messages.MsgHeartbeat
        ' The response carries this tick value back, and ProcessHeartbeatResponse measures the
        ' round trip from it.
        oMsg.TimeStamp = Now.Ticks

        If SendMessage(oMsg) Then
            ' The count rises only on a successful send, so HeartbeatsDropped reflects only
            ' unanswered heartbeats.
            miHeartbeatSent += 1
        End If
    End Sub

    Private Sub ProcessHeartbeatResponse(ByVal poMessage As Message)
        Dim oMsg As MsgHeartbeatResponse = poMessage
        ' A negative difference counts as zero rather than reducing the total.
        miHeartbeatTime += Math.Max(0, Now.Ticks - oMsg.TimeStamp)
        miHeartbeatReceived += 1
        ' The first heartbeat comes from the Connected handler. Each of the first four responses
        ' sends another, and the fifth response raises HeartbeatingComplete after five round
        ' trips.
        If miHeartbeatSent < 5 Then
            SendHeartbeat()
        Else
            RaiseEvent HeartbeatingComplete(Me)
        End If
    End Sub

#End Region

End Class
