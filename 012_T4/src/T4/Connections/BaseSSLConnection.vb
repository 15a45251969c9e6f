Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports T4.Messages
Imports System.Configuration
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Authentication

Namespace T4.Connections
    ''' <summary>
    ''' Abstract TLS connection that wraps a TCP socket in an SslStream, either accepting as server
    ''' with a certificate or connecting as client (directly or through the default HTTP proxy),
    ''' then reads asynchronously into an accumulation stream that subclasses parse via
    ''' ProcessBufferImp. The lifecycle runs OnConnectRequest or the accepting constructor, then
    ''' StartSocket, then the handshake callback, then CompleteStartSocket, then a Socket_Read loop,
    ''' and ends with OnDisconnectRequest.
    ''' </summary>
    Public MustInherit Class BaseSSLConnection
        Inherits Connection

        ''' <summary>
        ''' Used both as the socket receive buffer size and as the chunk size of each asynchronous
        ''' SslStream read.
        ''' </summary>
        Private miReadBufferSize As Integer = 100000
        ''' <summary>
        ''' Used as the socket send buffer size; sends of at least this many bytes are traced when
        ''' info tracing is on.
        ''' </summary>
        Private miWriteBufferSize As Integer = 100000

        ''' <summary>
        ''' Holds the single SslStream created in StartSocket; every send and the read loop go
        ''' through this stream, and it is cleared on disconnect.
        ''' </summary>
        Private moWriteState As WriteState
        Private moSocket As Socket
        ''' <summary>
        ''' Accumulates decrypted bytes not yet consumed; Socket_Read appends at the end and
        ''' ProcessBuffer compacts it, so subclasses read from it inside ProcessBufferImp.
        ''' </summary>
        Protected moReadStream As System.IO.MemoryStream

        ''' <summary>
        ''' Guards OnConnectRequest against overlapping attempts; it is cleared by whichever step
        ''' ends the attempt: proxy result, error, Socket_Connect or a handshake callback.
        ''' </summary>
        Private mbConnecting As Boolean = False
        ''' <summary>
        ''' Set only after the handshake and the first BeginRead succeed, so StartSocket skips a
        ''' second start; reset on disconnect.
        ''' </summary>
        Private mbSocketStarted As Boolean = False
        Private mbSendDisconnectMessage As Boolean
        ''' <summary>
        ''' Non-null only for accepted sockets; its presence makes StartSocket authenticate as
        ''' server instead of client.
        ''' </summary>
        Private moCertificate As X509Certificate

        ''' <summary>
        ''' Previous resolved address, passed to GetHostIPAddress on each reconnect and then
        ''' replaced with the newly resolved one.
        ''' </summary>
        Private moLastAddr As IPAddress

        ''' <summary>
        ''' Called repeatedly by ProcessBuffer with moReadStream positioned at the first unconsumed
        ''' byte; it must advance Position past each complete message and return True, or return
        ''' False when only a partial message remains.
        ''' </summary>
        Protected MustOverride Function ProcessBufferImp() As Boolean

        ''' <summary>
        ''' Outgoing-connection constructor: it only records buffer sizes and the configured
        ''' "host:port" HostAddress; no socket exists until OnConnectRequest runs.
        ''' </summary>
        Protected Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal psDisconnectTrace As String, ByVal pbSendDisconnectMessage As Boolean, ByVal pbUseReceiveQueue As Boolean, Optional ByVal piReadBufferSize As Integer = 100000, Optional ByVal piWriteBufferSize As Integer = 100000)
            MyBase.New(poConfig, False, psDisconnectTrace, pbUseReceiveQueue)

            miReadBufferSize = piReadBufferSize
            miWriteBufferSize = piWriteBufferSize

            msHostAddress = poConfig("HostAddress")
            mbSendDisconnectMessage = pbSendDisconnectMessage
        End Sub

        ''' <summary>
        ''' Constructor for an already accepted socket: it records the peer as host address, applies
        ''' socket options and starts TLS immediately as server using poCertificate.
        ''' </summary>
        Protected Sub New(ByVal poSocket As Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal poCertificate As X509Certificate, ByVal psDisconnectTrace As String, ByVal pbSendDisconnectMessage As Boolean, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poConfig, True, psDisconnectTrace, pbUseReceiveQueue)

            mbSendDisconnectMessage = pbSendDisconnectMessage

            moCertificate = poCertificate

            Try
                moSocket = poSocket

                Dim loIpEp As IPEndPoint = CType(moSocket.RemoteEndPoint, IPEndPoint)
                msHostAddress = loIpEp.Address.ToString & ":" & loIpEp.Port

                SetSocketOptions(moSocket)
                StartSocket()
            Catch ex As Exception
                ' On any failure the half-built connection is disposed and the exception rethrown,
                ' so the caller never receives a partly started object.
                Trace.WriteLine("BaseSSLConnection::New " & GetDescription() & " Error: " & ex.ToString, GetDisconnectErrorCatagory)
                Dispose()
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Resolves the configured host and either starts an asynchronous direct connect, finished
        ''' in Socket_Connect, or synchronously tunnels through the default proxy with HTTP CONNECT
        ''' and starts TLS over that tunnel.
        ''' </summary>
        Protected Overrides Sub OnConnectRequest()
            If Not mbConnecting Then
                Dim loProxySocket As Socket = Nothing
                Try
                    mbConnecting = True

                    ' The address is re-read from configuration on every attempt, so a changed
                    ' HostAddress takes effect on the next reconnect.
                    msHostAddress = Config("HostAddress")

                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connecting...", "Connection")

                    ' HostAddress must have the form "host:port"; a missing port makes lsaAddr(1)
                    ' throw, which the Catch turns into a disconnected event.
                    Dim lsaAddr As String() = Split(msHostAddress, ":")
                    Dim lsAddr As String = lsaAddr(0)
                    Dim liPort As Integer = Convert.ToInt32(lsaAddr(1))

                    Dim loDefaultProxy As IWebProxy = WebRequest.DefaultWebProxy

                    ' The proxy is skipped when none is configured or the proxy bypasses an http
                    ' URI built from the bare host; the port is not part of that check.
                    If loDefaultProxy Is Nothing OrElse loDefaultProxy.IsBypassed(New Uri("http://" & lsAddr)) Then
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " No Proxy Needed for " & lsAddr, "Connection")

                        ' Only an IPv4 (InterNetwork) address is requested, and the socket is
                        ' created for that family.
                        Dim loHostIP As IPAddress = GetHostIPAddress(lsAddr, AddressFamily.InterNetwork, moLastAddr)
                        Dim loIPEP As New IPEndPoint(loHostIP, liPort)
                        moLastAddr = loHostIP

                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " DNS of " & lsAddr & " resolved to " & loHostIP.ToString(), "Connection")

                        moSocket = New Socket(loHostIP.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
                        SetSocketOptions(moSocket)

                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Calling BeginConnect", "Connection")
                        ' mbConnecting stays True here and is cleared only when Socket_Connect
                        ' runs.
                        moSocket.BeginConnect(loIPEP, AddressOf Socket_Connect, Nothing)
                    Else
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Proxy is Needed for " & lsAddr, "Connection")

                        Dim loProxyUri As Uri = loDefaultProxy.GetProxy(New Uri("http://" & lsAddr))
                        Dim loHostIP As IPAddress = GetHostIPAddress(loProxyUri.Host, AddressFamily.InterNetwork, moLastAddr)
                        Dim loIPEP As New IPEndPoint(loHostIP, loProxyUri.Port)
                        moLastAddr = loHostIP

                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connecting to Proxy Server: " & loProxyUri.Host & ":" & loProxyUri.Port, "Connection")

                        loProxySocket = New Socket(loHostIP.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
                        SetSocketOptions(loProxySocket)
                        ' The proxy path connects and talks to the proxy synchronously, blocking
                        ' the calling thread until the tunnel is set up or fails.
                        loProxySocket.Connect(loIPEP)

                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connected to Proxy Server", "Connection")

                        ' HTTP/1.0 CONNECT request naming the real host and port; headers end with
                        ' a blank line, which the extra vbNewLine below supplies.
                        Dim lsRequest As String = "CONNECT " & lsAddr & ":" & liPort & " HTTP/1.0" & vbNewLine & _
                                                "Content-Type: application/octet-stream" & vbNewLine & _
                                                "Cache-Control: no-cache" & vbNewLine & _
                                                "Pragma: no-cache" & vbNewLine
                        lsRequest += vbNewLine

                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Sending Proxy Connect request: " & lsRequest, "Connection")
                        loProxySocket.Send(System.Text.Encoding.ASCII.GetBytes(lsRequest))

                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Waiting for response from Proxy Server", "Connection")
                        ' A single Receive of at most 1001 bytes is taken as the whole proxy
                        ' reply; the array's upper bound is 1000, so it has 1001 elements.
                        Dim lbaBuffer(1000) As Byte
                        Dim liByteCount As Integer = loProxySocket.Receive(lbaBuffer)
                        Dim lsResponse As String = System.Text.Encoding.ASCII.GetString(lbaBuffer, 0, liByteCount)
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Response from Proxy Server: " & lsResponse, "Connection")

                        ' Success is detected only by " 200 " appearing anywhere in the reply,
                        ' e.g. "HTTP/1.0 200 Connection established" passes while a 407 reply
                        ' fails.
                        If InStr(lsResponse, " 200 ") > 0 Then
                            If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connection Established", "Connection")
                            ' The tunnel socket becomes the connection socket; setting the local
                            ' to Nothing keeps the Catch block from closing it.
                            moSocket = loProxySocket
                            loProxySocket = Nothing
                            StartSocket()
                            mbConnecting = False
                        Else
                            If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connection Failed", "Error")
                            loProxySocket.Close()
                            loProxySocket = Nothing
                            ' The thread-raising variant is used here since this runs on the
                            ' caller's thread rather than in an async callback.
                            RaiseDisconnectedThread("Connection Failed")
                            mbConnecting = False
                        End If
                    End If
                Catch ex As Exception
                    If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Error: " & ex.ToString, "Error")
                    If loProxySocket IsNot Nothing Then loProxySocket.Close()
                    RaiseDisconnectedThread("Error: " & ex.Message)
                    mbConnecting = False
                End Try
            Else
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connection already in progress", "Connection")
            End If
        End Sub

        ''' <summary>
        ''' Starts an asynchronous encrypted write of the whole array; completion is handled in
        ''' Socket_Write. On failure it disconnects and returns False by falling off the end of the
        ''' function.
        ''' </summary>
        Protected Function OnSendMessageImp(poBytes() As Byte) As Boolean
            Try
                If goSwitchTrace.TraceInfo Then
                    If poBytes.Length >= miWriteBufferSize Then Trace.WriteLine("BaseSSLConnection::OnSendMessageImp " & GetDescription() & " Send data size: " & poBytes.Length & " >= write buffer: " & miWriteBufferSize, "Connection")
                End If

                ' A fresh WriteState per send carries the byte length and timer for Socket_Write's
                ' slow-write trace while sharing the one SslStream.
                Dim loState As New WriteState
                loState.SSLStream = moWriteState.SSLStream
                loState.Length = poBytes.Length

                moWriteState.SSLStream.BeginWrite(poBytes, 0, poBytes.Length, AddressOf Socket_Write, loState)
                ' Reset on starting the write rather than on its completion.
                ResetSendHeartbeat()

                Return True
            Catch ex As Exception
                StandardDisconnectOnError("BaseSSLConnection::OnSendMessageImp", "Error", ex)
            End Try
        End Function

        ''' <summary>
        ''' Tears down in a fixed order: optional goodbye message, TLS stream, socket shutdown,
        ''' socket close, read buffer. Each step swallows its own errors so the later steps still
        ''' run, and the Finally clears all state so StartSocket can run again after a reconnect.
        ''' </summary>
        Protected Overrides Sub OnDisconnectRequest()
            Try
                ' Marked before anything is closed, so errors raised by the following teardown can
                ' be recognised as expected.
                ExpectingDisconnect = True
                SendComplete(False)

                If moSocket IsNot Nothing Then
                    If mbSendDisconnectMessage Then
                        Try
                            If moSocket.Connected Then
                                Dim loMessage As New MsgDisconnecting

                                OnSendMessage(loMessage)

                                ' Brief pause giving the asynchronous MsgDisconnecting write a
                                ' chance to go out before the stream is closed.
                                Thread.Sleep(10)
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                    Try
                        moWriteState.SSLStream.Close()
                    Catch ex As Exception
                    End Try

                    Try
                        moSocket.Shutdown(SocketShutdown.Both)
                    Catch ex As Exception
                    End Try

                    Try
                        moSocket.Close()
                    Catch ex As Exception
                    End Try
                    moSocket = Nothing
                    If moWriteState IsNot Nothing Then
                        moWriteState.SSLStream = Nothing
                        moWriteState = Nothing
                    End If
                End If

                If moReadStream IsNot Nothing Then
                    moReadStream.Close()
                    moReadStream = Nothing
                End If
            Catch ex As Exception
                Trace.WriteLine("BaseSSLConnection::OnDisconnectRequest " & GetDescription() & " Error: " & ex.ToString, "Error")
            Finally
                mbSocketStarted = False
                moSocket = Nothing
                moReadStream = Nothing
                moWriteState = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Changing the value restarts StartSocket, so a connection built while not ready completes
        ''' its TLS handshake only once ReadyForMessages becomes True; setting the same value again
        ''' does nothing.
        ''' </summary>
        Public Overrides Property ReadyForMessages() As Boolean
            Get
                Return MyBase.ReadyForMessages
            End Get
            Set(ByVal pbValue As Boolean)
                Try
                    If MyBase.ReadyForMessages <> pbValue Then
                        MyBase.ReadyForMessages = pbValue
                        StartSocket()
                    End If
                Catch ex As Exception
                    If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSSLConnection::ReadyForMessages " & GetDescription() & " Error: " & ex.ToString, "Error")
                    RaiseDisconnected("Error: " & ex.Message)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Applies buffer sizes and 1000 ms send and receive timeouts; each option goes through
        ''' SetSocketOption, so an unsupported one is only traced.
        ''' </summary>
        Private Sub SetSocketOptions(ByVal poSocket As Socket)
            Const INT_DISABLE_URGENT As Integer = -1

            SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.SendBuffer, miWriteBufferSize)
            SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, miReadBufferSize)
            SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 1000)
            SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.SendTimeout, 1000)

            ' The three TCP-level options below are applied unless the DisableUrgent app setting
            ' equals TRUE in any letter case.
            If UCase(ConfigurationManager.AppSettings("DisableUrgent")) <> "TRUE" Then
                SetSocketOption(poSocket, SocketOptionLevel.Tcp, SocketOptionName.Debug, INT_DISABLE_URGENT)
                SetSocketOption(poSocket, SocketOptionLevel.Tcp, SocketOptionName.AcceptConnection, INT_DISABLE_URGENT)
                SetSocketOption(poSocket, SocketOptionLevel.Tcp, SocketOptionName.AcceptConnection, INT_DISABLE_URGENT)
            End If
        End Sub

        ''' <summary>
        ''' Wraps Socket.SetSocketOption so a rejected option is traced at info level and otherwise
        ''' ignored, leaving socket setup to continue.
        ''' </summary>
        Private Sub SetSocketOption(ByVal poSocket As Socket, ByVal penLevel As SocketOptionLevel, ByVal penName As SocketOptionName, ByVal piValue As Integer)
            Try
                poSocket.SetSocketOption(penLevel, penName, piValue)
            Catch ex As Exception
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::SetSocketOption " & GetDescription() & " Level: [" & penLevel.ToString & "], Name: [" & penName.ToString & "], Error: " & ex.ToString, "Connection")
            End Try
        End Sub

        ''' <summary>
        ''' Records remote and local addresses, then, under SyncCtl's lock and only when
        ''' ReadyForMessages is True and the socket is not yet started, wraps the socket in an
        ''' SslStream and begins the server or client handshake. It is called from the accepting
        ''' constructor, the proxy path, Socket_Connect and the ReadyForMessages setter.
        ''' </summary>
        Protected Sub StartSocket()
            If moSocket IsNot Nothing Then
                Try
                    ' Address lookup failures are only traced so that the handshake still starts.
                    Dim loLocalIep As IPEndPoint = CType(moSocket.RemoteEndPoint, IPEndPoint)

                    msRemoteAddress = loLocalIep.Address.ToString & ":" & loLocalIep.Port

                    loLocalIep = CType(moSocket.LocalEndPoint, IPEndPoint)
                    msLocalAddress = loLocalIep.Address.ToString & ":" & loLocalIep.Port
                Catch ex As Exception
                    If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSSLConnection::StartSocket " & GetDescription() & " Error getting local and remote addresses: " & ex.ToString, "Connection")
                End Try

                SyncCtl.EnterLock("BaseSSLConnection::StartSocket")

                Try
                    If ReadyForMessages Then
                        If Not mbSocketStarted Then
                            If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::StartSocket " & GetDescription() & " Starting Socket", "Connection")
                            ' Blocking mode is set for the NetworkStream under the SslStream; the
                            ' asynchronous Begin calls below are still used for all I/O.
                            moSocket.Blocking = True

                            moWriteState = New WriteState

                            If moCertificate IsNot Nothing Then
                                moWriteState.SSLStream = New SslStream(New NetworkStream(moSocket), False)
                                ' Server side: the certificate is presented with no client
                                ' certificate required, TLS 1.0 or 1.2 allowed, and no revocation
                                ' check; SSL_AuthenticateAsServer finishes the start.
                                moWriteState.SSLStream.BeginAuthenticateAsServer(moCertificate, False, SslProtocols.Tls Or SslProtocols.Tls12, False, AddressOf SSL_AuthenticateAsServer, moWriteState)
                            Else
                                moWriteState.SSLStream = New SslStream(New NetworkStream(moSocket), False, AddressOf SSL_RemoteCertificateValidationCallback)

                                ' The target name for client authentication is a wildcard of the
                                ' last two host labels, e.g. "api.east.example.com" gives
                                ' "*.EXAMPLE.COM"; a host with two or fewer labels, such as
                                ' "example.com", gives an empty name.
                                Dim lsaAddr As String() = Split(msHostAddress, ":")
                                Dim lsHost As String = UCase(lsaAddr(0))
                                Dim lsaHostParts As String() = Split(lsHost, ".")
                                Dim lsCommonName As String = ""
                                If lsaHostParts.GetUpperBound(0) > 1 Then
                                    lsCommonName = UCase("*." & lsaHostParts(lsaHostParts.GetUpperBound(0) - 1) & "." & lsaHostParts(lsaHostParts.GetUpperBound(0)))
                                End If

                                ' Client side: no client certificates, TLS 1.0 or 1.2, and no
                                ' revocation check; the server certificate is judged by
                                ' SSL_RemoteCertificateValidationCallback and
                                ' SSL_AuthenticateAsClient finishes the start.
                                moWriteState.SSLStream.BeginAuthenticateAsClient(lsCommonName, Nothing, SslProtocols.Tls Or SslProtocols.Tls12, False, AddressOf SSL_AuthenticateAsClient, moWriteState)
                            End If
                        Else
                            If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::StartSocket " & GetDescription() & " Skipping Start as already started", "Connection")
                        End If
                    Else
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::StartSocket " & GetDescription() & " Skipping Start as not ready", "Connection")
                    End If
                Finally
                    SyncCtl.ExitLock("BaseSSLConnection::StartSocket")
                End Try
            Else
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::StartSocket " & GetDescription() & " Skipping Start as no socket", "Connection")
            End If
        End Sub

        ''' <summary>
        ''' Runs after a successful handshake: it creates an empty read buffer, resets the receive
        ''' heartbeat, gives subclasses the StartSocketImp hook, starts the read loop and raises
        ''' Connected. Any failure raises Disconnected and leaves mbSocketStarted False.
        ''' </summary>
        Private Sub CompleteStartSocket()
            Try
                moReadStream = New System.IO.MemoryStream

                ResetReceiveHeartbeat()

                StartSocketImp()

                ' The read state shares the write state's SslStream, so reads and writes use one
                ' TLS session.
                Dim loState As New ReadState(moWriteState.SSLStream, miReadBufferSize)
                loState.SSLStream.BeginRead(loState.Buffer, 0, loState.Buffer.Length, AddressOf Socket_Read, loState)
                RaiseConnected()
                ' Set last, so a failure anywhere above leaves the socket eligible for another
                ' StartSocket.
                mbSocketStarted = True
            Catch ex As Exception
                If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSSLConnection::CompleteStartSocket " & GetDescription() & " Error: " & ex.ToString, "Error")
                RaiseDisconnected("Error: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Subclass hook called after the read buffer exists but before the first read is issued
        ''' and before Connected is raised.
        ''' </summary>
        Protected Overridable Sub StartSocketImp()
        End Sub

        ''' <summary>
        ''' Completes the server handshake and continues in CompleteStartSocket; every handshake
        ''' failure raises Disconnected, and mbConnecting is cleared in all cases.
        ''' </summary>
        Private Sub SSL_AuthenticateAsServer(ByVal ar As IAsyncResult)
            Dim loState As WriteState = CType(ar.AsyncState, WriteState)
            ' A missing state or stream skips completion entirely, so no Connected or Disconnected
            ' event is raised from here.
            If loState IsNot Nothing AndAlso loState.SSLStream IsNot Nothing Then
                Try
                    loState.SSLStream.EndAuthenticateAsServer(ar)
                    CompleteStartSocket()
                Catch ex As System.IO.IOException
                    Trace.WriteLine("BaseSSLConnection::SSL_AuthenticateAsServer " & GetDescription() & " Error: " & ex.ToString, "Connection")
                    RaiseDisconnected("Error: " & ex.Message)
                Catch ex As AuthenticationException
                    Trace.WriteLine("BaseSSLConnection::SSL_AuthenticateAsServer " & GetDescription() & " Error: " & ex.ToString, "Connection")
                    RaiseDisconnected("Error: " & ex.Message)
                Catch ex As System.InvalidOperationException
                    Trace.WriteLine("BaseSSLConnection::SSL_AuthenticateAsServer " & GetDescription() & " Error: " & ex.ToString, "Connection")
                    RaiseDisconnected("Error: " & ex.Message)
                Catch ex As Exception
                    Trace.WriteLine("BaseSSLConnection::SSL_AuthenticateAsServer " & GetDescription() & " Error: " & ex.ToString, "Error")
                    RaiseDisconnected("Error: " & ex.Message)
                End Try
            End If
            mbConnecting = False
        End Sub

        ''' <summary>
        ''' Completes the client handshake like the server callback, but it checks the current
        ''' moWriteState field, so a handshake ending after a disconnect has cleared that field is
        ''' silently ignored.
        ''' </summary>
        Private Sub SSL_AuthenticateAsClient(ByVal ar As IAsyncResult)
            If moWriteState IsNot Nothing AndAlso moWriteState.SSLStream IsNot Nothing Then
                Dim loState As WriteState = CType(ar.AsyncState, WriteState)
                Try
                    loState.SSLStream.EndAuthenticateAsClient(ar)
                    CompleteStartSocket()
                Catch ex As System.IO.IOException
                    Trace.WriteLine("BaseSSLConnection::SSL_AuthenticateAsClient " & GetDescription() & " Error: " & ex.ToString, "Connection")
                    RaiseDisconnected("Error: " & ex.Message)
                Catch ex As AuthenticationException
                    Trace.WriteLine("BaseSSLConnection::SSL_AuthenticateAsClient " & GetDescription() & " Error: " & ex.ToString, "Connection")
                    RaiseDisconnected("Error: " & ex.Message)
                Catch ex As System.InvalidOperationException
                    Trace.WriteLine("BaseSSLConnection::SSL_AuthenticateAsClient " & GetDescription() & " Error: " & ex.ToString, "Connection")
                    RaiseDisconnected("Error: " & ex.Message)
                Catch ex As Exception
                    Trace.WriteLine("BaseSSLConnection::SSL_AuthenticateAsClient " & GetDescription() & " Error: " & ex.ToString, "Error")
                    RaiseDisconnected("Error: " & ex.Message)
                End Try
            End If
            mbConnecting = False
        End Sub

        ''' <summary>
        ''' Accepts a certificate with no policy errors; otherwise it derives the same wildcard name
        ''' as StartSocket and lets the RaiseVerify handler decide from the certificate subject and
        ''' that name.
        ''' </summary>
        Private Function SSL_RemoteCertificateValidationCallback(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
            Select Case sslPolicyErrors
                Case System.Net.Security.SslPolicyErrors.None
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::RemoteCertificateValidationCallback " & GetDescription() & " Received Certificate: " & certificate.Subject & ", " & certificate.Issuer, "Connection")
                    Return True
                Case Else
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::RemoteCertificateValidationCallback " & GetDescription() & " PolicyErrors: " & sslPolicyErrors.ToString & vbNewLine & "Received Certificate: " & certificate.ToString(True), "Connection")
                    Dim lsaAddr As String() = Split(msHostAddress, ":")
                    Dim lsHost As String = UCase(lsaAddr(0))
                    Dim lsaHostParts As String() = Split(lsHost, ".")
                    Dim lsCommonName As String = ""
                    If lsaHostParts.GetUpperBound(0) > 1 Then
                        lsCommonName = UCase("*." & lsaHostParts(lsaHostParts.GetUpperBound(0) - 1) & "." & lsaHostParts(lsaHostParts.GetUpperBound(0)))
                    End If
                    If RaiseVerify(certificate.Subject, lsCommonName) Then
                        Return True
                    Else
                        Return False
                    End If
            End Select
        End Function

        ''' <summary>
        ''' Completes the asynchronous direct connect and starts TLS; a socket already cleared by
        ''' disconnect skips everything except resetting mbConnecting.
        ''' </summary>
        Private Sub Socket_Connect(ByVal ar As IAsyncResult)
            If moSocket IsNot Nothing Then
                Try
                    moSocket.EndConnect(ar)
                    StartSocket()
                Catch ex As ObjectDisposedException
                    If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("BaseSSLConnection::Socket_Connect {0} Error: {1}", GetDescription(), ex.ToString), "Connection")
                    RaiseDisconnected("Socket_Connect Error: " & ex.Message)
                Catch ex As NullReferenceException
                    If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("BaseSSLConnection::Socket_Connect {0} Error: {1}", GetDescription(), ex.ToString), "Connection")
                    RaiseDisconnected("Socket_Connect Error: " & ex.Message)
                Catch ex As Exception
                    If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSSLConnection::Socket_Connect " & GetDescription() & " Error: " & ex.ToString, "Error")
                    RaiseDisconnected("Error: " & ex.Message)
                End Try
            End If
            mbConnecting = False
        End Sub

        ''' <summary>
        ''' Read loop body: it appends each decrypted chunk to moReadStream, parses complete
        ''' messages, then issues the next read with the same state and buffer, so at most one read
        ''' is outstanding.
        ''' </summary>
        Private Sub Socket_Read(ByVal ar As IAsyncResult)
            Dim liBytesRead As Integer
            Try
                Dim loReadState As ReadState = CType(ar.AsyncState, ReadState)

                liBytesRead = loReadState.SSLStream.EndRead(ar)
                ResetReceiveHeartbeat()

                ' A zero-byte read means the peer closed the stream; the thrown exception reaches
                ' the general Catch and StandardDisconnectOnError.
                If liBytesRead < 1 Then
                    Throw New Exception("No bytes read - Connection closed")
                Else
                    If goSwitchTrace.TraceInfo Then
                        If liBytesRead >= miReadBufferSize Then Trace.WriteLine("BaseSSLConnection::Socket_Read " & GetDescription() & " Receive data size: " & liBytesRead & " >= read buffer: " & miReadBufferSize & ", Available: " & moSocket.Available, "Connection")
                    End If

                    ' New data always goes after any partial message left by ProcessBuffer, since
                    ' ProcessBuffer leaves the position wherever parsing stopped.
                    moReadStream.Seek(0, IO.SeekOrigin.End)
                    moReadStream.Write(loReadState.Buffer, 0, liBytesRead)

                    ProcessBuffer()

                    ' The next read is started only after ProcessBuffer returns, so messages are
                    ' handed on in arrival order on one callback at a time.
                    If loReadState.SSLStream IsNot Nothing Then
                        loReadState.SSLStream.BeginRead(loReadState.Buffer, 0, loReadState.Buffer.Length, AddressOf Socket_Read, loReadState)
                    End If
                End If
            Catch ex As OutOfMemoryException
                If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("BaseSSLConnection::Socket_Read {0} BytesRead: {1}, moReadStream.Length: {2}, Error: {3}", GetDescription(), liBytesRead, moReadStream.Length, ex.ToString), "EMail")
                RaiseDisconnected("Socket_Read Error: " & ex.Message)
            Catch ex As ObjectDisposedException
                If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("BaseSSLConnection::Socket_Read {0} Error: {1}", GetDescription(), ex.ToString), "Connection")
                RaiseDisconnected("Socket_Read Error: " & ex.Message)
            Catch ex As NullReferenceException
                If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("BaseSSLConnection::Socket_Read {0} Error: {1}", GetDescription(), ex.ToString), "Connection")
                RaiseDisconnected("Socket_Read Error: " & ex.Message)
            Catch ex As Exception
                StandardDisconnectOnError("BaseSSLConnection::Socket_Read", "Error", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Ends one asynchronous write, traces a Warning when the state's Timer reports more than 1
        ''' ms, then signals SendComplete(True); any failure disconnects.
        ''' </summary>
        Private Sub Socket_Write(ByVal ar As IAsyncResult)
            Try
                Dim loState As WriteState = CType(ar.AsyncState, WriteState)

                loState.SSLStream.EndWrite(ar)
                If loState.Timer.ElapsedMilliseconds > 1 Then
                    Trace.WriteLine(String.Format("BaseSSLConnection::Socket_Write {0} Length: {1:#,###,##0}, Duration: {2:#,##0}ms", GetDescription(), loState.Length, loState.Timer.ElapsedMilliseconds), "Warning")
                End If

                SendComplete(True)
            Catch ex As OutOfMemoryException
                If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("BaseSSLConnection::Socket_Write {0} Error: {1}", GetDescription(), ex.ToString), "EMail")
                RaiseDisconnected("Socket_Written Error: " & ex.Message)
            Catch ex As ObjectDisposedException
                If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("BaseSSLConnection::Socket_Write {0} Error: {1}", GetDescription(), ex.ToString), "Connection")
                RaiseDisconnected("Socket_Write Error: " & ex.Message)
            Catch ex As NullReferenceException
                If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("BaseSSLConnection::Socket_Write {0} Error: {1}", GetDescription(), ex.ToString), "Connection")
                RaiseDisconnected("Socket_Write Error: " & ex.Message)
            Catch ex As Exception
                StandardDisconnectOnError("BaseSSLConnection::Socket_Write", "Error", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Calls ProcessBufferImp from the start of moReadStream until it reports an incomplete
        ''' message or all bytes are consumed, then moves any leftover bytes to the front and raises
        ''' MessageBatchComplete if at least one message was consumed.
        ''' </summary>
        Private Sub ProcessBuffer()
            Try
                Dim liLastPosition As Long = 0
                moReadStream.Seek(0, IO.SeekOrigin.Begin)

                ' Worked case: 10 bytes buffered, the first call consumes 6 and returns True, the
                ' second returns False, so liLastPosition is 6 and 4 bytes remain.
                While moReadStream.Length > liLastPosition
                    If Not ProcessBufferImp() Then
                        Exit While
                    Else
                        liLastPosition = moReadStream.Position
                    End If
                End While

                ' The null check covers ProcessBufferImp triggering a disconnect that clears
                ' moReadStream.
                If liLastPosition > 0 AndAlso moReadStream IsNot Nothing Then
                    If moReadStream.Length = liLastPosition Then
                        moReadStream.SetLength(0)
                    Else
                        moReadStream.Seek(liLastPosition, IO.SeekOrigin.Begin)
                        ' The array's upper bound is the leftover count, so it holds one extra
                        ' element; only liBytesRead bytes are written back.
                        Dim lbaBuffer(Convert.ToInt32(moReadStream.Length - liLastPosition)) As Byte
                        Dim liBytesRead As Integer = moReadStream.Read(lbaBuffer, 0, lbaBuffer.Length)
                        ' Truncating and rewriting leaves just the partial message, e.g. the 4
                        ' leftover bytes at positions 0 to 3, ready for Socket_Read to append
                        ' after.
                        moReadStream.SetLength(0)
                        moReadStream.Write(lbaBuffer, 0, liBytesRead)
                    End If

                    RaiseMessageBatchComplete()
                End If
            Catch ex As Exception
                StandardDisconnectOnError("BaseSSLConnection::ProcessBuffer", "Error", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Builds a Message from raw type, version and payload and passes it to ReceiveMessage. It
        ''' returns False for an unknown type, and a server-side connection also disconnects; an
        ''' exception inside ReceiveMessage still returns True, because the result is set first.
        ''' </summary>
        Protected Function ProcessMessage(ByVal piMsgType As Short, ByVal piMsgVer As Short, ByVal pbData() As Byte) As Boolean
            Try
                Dim loMessage As Message = T4.Messages.Message.GetMessageFromMessageType(piMsgType, piMsgVer, pbData)

                If loMessage IsNot Nothing Then
                    ProcessMessage = True
                    ReceiveMessage(loMessage, pbData)
                Else
                    If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSSLConnection::ProcessMessage " & GetDescription() & " Unrecognised message type: " & piMsgType, "Error")
                    If Server Then RaiseDisconnected("ProcessMessage: Unrecognised message type: " & piMsgType)
                    ProcessMessage = False
                End If
            Catch ex As Exception
                If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSSLConnection::ProcessMessage " & GetDescription() & " Error: " & ex.ToString, "Error")
            End Try
        End Function

        ''' <summary>
        ''' Same as the raw overload for a message a subclass has already built: Nothing counts as
        ''' unrecognised and returns False, disconnecting when Server is True.
        ''' </summary>
        Protected Function ProcessMessage(ByVal poMessage As Message) As Boolean
            Try
                If poMessage IsNot Nothing Then
                    ProcessMessage = True
                    ReceiveMessage(poMessage, poMessage.Bytes)
                Else
                    If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSSLConnection::ProcessMessage " & GetDescription() & " Unrecognised message type.", "Error")
                    If Server Then RaiseDisconnected("ProcessMessage: Unrecognised message type.")
                    ProcessMessage = False
                End If
            Catch ex As Exception
                If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSSLConnection::ProcessMessage " & GetDescription() & " Error: " & ex.ToString, "Error")
            End Try
        End Function

        ''' <summary>
        ''' Per-read state passed through BeginRead; Buffer is reused for every chunk of the read
        ''' loop.
        ''' </summary>
        Private Class ReadState
            Public SSLStream As SslStream
            Public Buffer() As Byte

            Public Sub New(ByVal poSslStream As SslStream, ByVal piReadBufferSize As Integer)
                SSLStream = poSslStream
                ' ReDim takes an upper bound, so the buffer has piReadBufferSize + 1 elements and
                ' each read may return that many bytes.
                ReDim Buffer(piReadBufferSize)
            End Sub
        End Class

        ''' <summary>
        ''' Holds the session's SslStream and, for each send, the byte length and a timer read by
        ''' Socket_Write's slow-write trace.
        ''' </summary>
        Private Class WriteState
            Public SSLStream As SslStream
            Public Length As Long
            Public ReadOnly Timer As PerformanceTimer

            Public Sub New()
                Timer = New PerformanceTimer(True)
            End Sub
        End Class
    End Class
End Namespace
