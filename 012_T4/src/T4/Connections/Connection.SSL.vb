' Carries messages over TLS-secured TCP sockets and runs listeners that accept them. SSLConnection
' frames each message with a sequence number, type, subtype, length and byte-sum checksum, while
' SSLConnectionRaw passes whatever bytes arrive as one raw message. SSLConnectionSvr and
' SSLConnectionRawSvr read host, port, certificate file and optional password from the HostAddress
' setting, load the certificate and listen on the port. They wrap accepted sockets in the matching
' connection type before raising them. WebRedirectConnectionSvr listens the same way but answers
' accepted sockets with a fixed HTTP 302 redirect and closes them. All three listeners re-arm
' BeginAccept after each callback for as long as ShouldBeListening stays true.
Imports T4.Messages
Imports System.IO

Namespace T4.Connections

    ''' <summary>
    ''' Sends/Receives Message objects over an SSL socket connection
    ''' </summary>
    Partial Public Class SSLConnection
        Inherits BaseSSLConnection

        ''' <summary>
        ''' Next sequence number for outgoing frames; reset to 0 together with the receive counter
        ''' when a socket starts.
        ''' </summary>
        Private miSeqSend As Int32 = 0
        ''' <summary>
        ''' Sequence number the next incoming frame must carry; ProcessBufferImp advances it by one
        ''' per accepted frame.
        ''' </summary>
        Private miSeqRec As Int32 = 0

        ''' <summary>
        ''' Builds a connection from configuration alone; it differs from the matching
        ''' SSLConnectionRaw constructor in the True flag it passes to the base and in leaving
        ''' batching as the base sets it.
        ''' </summary>
        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poConfig, "Error", True, pbUseReceiveQueue, 100000, 100000)
        End Sub

        ''' <summary>
        ''' Wraps a socket already accepted by SSLConnectionSvr, which supplies its loaded
        ''' certificate and passes False for the receive queue.
        ''' </summary>
        Friend Sub New(ByVal poSocket As System.Net.Sockets.Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal poCertificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poSocket, poConfig, poCertificate, "Connection", True, pbUseReceiveQueue)
        End Sub

        ''' <summary>
        ''' Both counters restart at 0 for each new socket, so the peer must also number its first
        ''' frame 0; a count left over from an earlier socket would make the first frame look out of
        ''' order and disconnect.
        ''' </summary>
        Protected Overrides Sub StartSocketImp()
            miSeqSend = 0
            miSeqRec = 0
        End Sub

        ''' <summary>
        ''' Adds the byte values at indexes 0 through the upper bound minus one, so the final byte
        ''' is not part of the sum; for bytes 10, 20, 30 the result is 30. An empty array has an
        ''' upper bound of -1, the loop does not run and the result is 0. The sender must compute
        ''' its checksum the same way or its frames are rejected.
        ''' </summary>
        Private Function CalcChecksum(ByVal pbBytes() As Byte) As Int32
            Dim liCheckSum As Int32 = 0
            For X As Integer = 0 To pbBytes.GetUpperBound(0) - 1
                liCheckSum += Convert.ToInt32(pbBytes(X))
            Next
            Return liCheckSum
        End Function

        ''' <summary>
        ''' Parses one frame from the read stream: Int32 sequence, Int16 type, Int16 subtype, Int32
        ''' length, the payload bytes and an Int32 checksum, all little-endian as BinaryReader reads
        ''' them. False means no frame was handled, because bytes are still missing, the frame was
        ''' bad or a read failed.
        ''' </summary>
        Protected Overrides Function ProcessBufferImp() As Boolean
            Try
                ' The UTF8 encoding only governs string reads, and every field here is read as raw
                ' binary.
                Dim loRead As New System.IO.BinaryReader(moReadStream, System.Text.Encoding.UTF8)
                Dim liSeqNum As Int32 = loRead.ReadInt32
                Dim liType As Int16 = loRead.ReadInt16
                Dim liSubType As Int16 = loRead.ReadInt16
                Dim liLength As Int32 = loRead.ReadInt32
                ' A negative length cannot be a payload size, so the frame is rejected without
                ' raising a disconnect.
                If liLength < 0 Then Return False
                ' Compares against the bytes left after the 12-byte header; a header declaring 500
                ' payload bytes with only 300 remaining means the rest has not arrived yet.
                If liLength > moReadStream.Length - moReadStream.Position Then
                    If goSwitchTrace.TraceVerbose Then Trace.WriteLine("SSLConnection::ProcessBufferImp " & GetDescription() & " Incomplete Packet", "Connection")
                    Return False
                End If
                ' ReadBytes can return fewer bytes than asked for at the end of the stream, so the
                ' count is checked again.
                Dim lbData() As Byte = loRead.ReadBytes(liLength)
                If lbData.Length < liLength Then
                    If goSwitchTrace.TraceVerbose Then Trace.WriteLine("SSLConnection::ProcessBufferImp " & GetDescription() & " Incomplete Packet", "Connection")
                    Return False
                End If
                ' If fewer than 4 bytes remain for the checksum, ReadInt32 throws
                ' EndOfStreamException and the Catch returns False.
                Dim liHash As Int32 = loRead.ReadInt32
                Dim liCheck As Int32 = CalcChecksum(lbData)
                ' A mismatch raises a disconnect rather than skipping the frame.
                If liHash <> liCheck Then
                    If goSwitchTrace.TraceError Then Trace.WriteLine("SSLConnection::ProcessBufferImp " & GetDescription() & " Hash code [" & liHash & "] does not match calculated hash [" & liCheck & "]", "EMail")
                    RaiseDisconnected("ProcessBufferImp Hash code [" & liHash & "] does not match calculated hash [" & liCheck & "]")
                    Return False
                End If
                ' With miSeqRec at 5: frame 5 is dispatched and miSeqRec becomes 6; frame 7 means
                ' a gap and disconnects; frame 3 is a repeat, logged as a warning and dropped, and
                ' the method still returns True because its bytes were read.
                Select Case liSeqNum
                    Case miSeqRec
                        miSeqRec = liSeqNum + 1
                        ' The counter is advanced before dispatch, so a ProcessMessage that throws
                        ' still leaves the frame counted; the exception then reaches the Catch and
                        ' the method returns False.
                        ProcessMessage(liType, liSubType, lbData)
                    Case Is > miSeqRec
                        Select Case liSeqNum
                            ' These two sequence values only move the trace into the Connection
                            ' category instead of Error; the disconnect below happens either way.
                            Case &H20544547, &H54534F50
                                Trace.WriteLine("SSLConnection::ProcessBufferImp " & GetDescription() & " Sequence number [" & miSeqRec & "] expected, but [" & liSeqNum & "] received", "Connection")
                            Case Else
                                Trace.WriteLine("SSLConnection::ProcessBufferImp " & GetDescription() & " Sequence number [" & miSeqRec & "] expected, but [" & liSeqNum & "] received", "Error")
                        End Select
                        RaiseDisconnected("ProcessBufferImp: Sequence number [" & miSeqRec & "] expected, but [" & liSeqNum & "] received")
                        Return False
                    ' No disconnect here; control falls through to Return True.
                    Case Is < miSeqRec
                        Trace.WriteLine("SSLConnection::ProcessBufferImp " & GetDescription() & " Sequence number [" & miSeqRec & "] expected, but old [" & liSeqNum & "] received", "Warning")
                End Select
                Return True
            Catch loEx As Exception
                Return False
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Exchanges unframed bytes over the SSL connection: a send writes a MsgRawData payload as it
    ''' stands and a receive turns the buffered bytes into one MsgRawData.
    ''' </summary>
    Public Class SSLConnectionRaw
        Inherits BaseSSLConnection

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poConfig, "Error", False, pbUseReceiveQueue, 100000, 100000)
            ' Batching is turned off only for the configuration-built connection; the
            ' accepted-socket constructor leaves it as the base sets it.
            Me.Batching = BatchSetting.None
        End Sub

        Friend Sub New(ByVal poSocket As System.Net.Sockets.Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal poCertificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poSocket, poConfig, poCertificate, "Error", False, pbUseReceiveQueue)
        End Sub

        ''' <summary>
        ''' Returns False when the connection is not ready for messages, when the message is not
        ''' Raw, or when sending throws; a throw also disconnects through StandardDisconnectOnError.
        ''' </summary>
        Protected Overrides Function OnSendMessage(ByVal poMessage As Message) As Boolean
            If Me.ReadyForMessages = True Then
                Try
                    If poMessage.MessageType = Messages.MessageType.Raw Then
                        Dim loMsg As MsgRawData = CType(poMessage, MsgRawData)
                        ' Only the Data bytes go out; no sequence number, length or checksum is
                        ' added.
                        Return OnSendMessageImp(loMsg.Data)
                    Else
                        If goSwitchTrace.TraceWarning Then Trace.WriteLine("SSLConnectionRaw::OnSendMessage Unsupported Message Type: " & CInt(poMessage.MessageType), "Warning")
                        Return False
                    End If
                Catch loEx As Exception
                    StandardDisconnectOnError("SSLConnection::OnSendMessage", "Error", loEx)
                End Try
            End If
            Return False
        End Function

        Protected Overrides Function ProcessBufferImp() As Boolean
            Try
                ' The whole read stream becomes one message with no framing, so message boundaries
                ' are whatever the socket reads delivered.
                Dim loMsg As New MsgRawData(Me.moReadStream.ToArray)
                ' Moving Position to the end marks every buffered byte as consumed.
                moReadStream.Seek(0, SeekOrigin.End)
                Me.ReceiveMessage(loMsg, loMsg.Data)
            Catch loEx As Exception
                Return False
            End Try
            Return True
        End Function

    End Class

    ''' <summary>
    ''' SSLConnectionRawSvr objects listen for incoming connections and 
    ''' raise SSLConnectionRaw objects for each connection received.
    ''' </summary>
    Public Class SSLConnectionRawSvr
        Inherits ConnectionSvr

        ''' <summary>
        ''' Listening socket; Nothing before OnListen succeeds and after OnStopListening or a failed
        ''' listen.
        ''' </summary>
        Private moSocket As System.Net.Sockets.Socket
        Private mbIsListening As Boolean = False
        ''' <summary>
        ''' Server certificate handed to each accepted SSLConnectionRaw; while it is Nothing,
        ''' Socket_Accept closes accepted sockets straight away.
        ''' </summary>
        Private moCertificate As System.Security.Cryptography.X509Certificates.X509Certificate = Nothing

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
            MyBase.New(poConfig)
        End Sub

        Protected Overrides Function OnListen() As Boolean
            Dim lsDescription As String = Config.Item("HostAddress")
            Dim loTraceParts() As String = Split(lsDescription, ":")
            ' The fourth field, the password, is replaced by asterisks in the copy used for trace
            ' output.
            If loTraceParts.Length > 3 Then loTraceParts(3) = "*****"
            Dim lsTraceDescription As String = Join(loTraceParts, ":")
            Try
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionRawSvr::OnListen Going to Listen on " & lsTraceDescription, "Connection")

                Dim lsHost As String
                Dim liPort As Integer
                Dim lsCertificatePath As String
                Dim lsPassword As String

                Dim loParts() As String = Split(lsDescription, ":")
                lsHost = loParts(0)
                liPort = Convert.ToInt32(loParts(1))
                lsCertificatePath = loParts(2)
                lsPassword = ""
                If loParts.Length > 3 Then lsPassword = loParts(3)

                ' Resolves the certificate file against the application's startup folder, adding a
                ' backslash only when the folder path lacks a trailing one.
                If Microsoft.VisualBasic.Right(System.Windows.Forms.Application.StartupPath, 1) <> "\" Then
                    lsCertificatePath = System.Windows.Forms.Application.StartupPath & "\" & lsCertificatePath
                Else
                    lsCertificatePath = System.Windows.Forms.Application.StartupPath & lsCertificatePath
                End If

                ' A missing file is only traced; listening still goes ahead, and Socket_Accept
                ' closes connections while no certificate is loaded.
                If System.IO.File.Exists(lsCertificatePath) = True Then
                    If lsPassword <> "" Then
                        moCertificate = New System.Security.Cryptography.X509Certificates.X509Certificate(lsCertificatePath, lsPassword)
                    Else
                        moCertificate = New System.Security.Cryptography.X509Certificates.X509Certificate(lsCertificatePath)
                    End If
                    If moCertificate Is Nothing Then
                        If goSwitchTrace.TraceError Then Trace.WriteLine("SSLConnectionRawSvr::OnListen Certificate file does not contain any server certificates", "EMail")
                    Else
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionRawSvr::OnListen Using Certificate: " & moCertificate.ToString(True), "Connection")
                    End If
                Else
                    If goSwitchTrace.TraceError Then Trace.WriteLine("SSLConnectionRawSvr::OnListen No certificate found", "EMail")
                End If

                ' The bind uses IPAddress.Any, so the host field does not limit which IPv4
                ' interfaces accept connections.
                Dim loEndPt As New System.Net.IPEndPoint(System.Net.IPAddress.Any, liPort)
                moSocket = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
                ' Backlog of 1000 pending connections; BeginAccept then starts the accept loop
                ' that Socket_Accept keeps going.
                moSocket.Bind(loEndPt) : moSocket.Listen(1000)
                moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionRawSvr::OnListen Listening on " & lsTraceDescription, "Connection")
                mbIsListening = True
            Catch loEx As Exception
                ' On any failure the partly built socket is closed and cleared, so IsListening and
                ' the return value both report False.
                If goSwitchTrace.TraceError Then Trace.WriteLine("SSLConnectionRawSvr::OnListen [" & lsTraceDescription & "] Error: " & loEx.ToString, "EMail")
                mbIsListening = False
                Try
                    If moSocket IsNot Nothing Then moSocket.Close()
                Catch loEx2 As Exception
                Finally
                    moSocket = Nothing
                End Try
            End Try
            Return mbIsListening
        End Function

        ''' <summary>
        ''' Closing the listener completes the pending BeginAccept, and the callback's EndAccept
        ''' then fails inside its Try.
        ''' </summary>
        Protected Overrides Sub OnStopListening()
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionRawSvr::OnStopListening", "Connection")
            Try
                If moSocket IsNot Nothing Then
                    moSocket.Close()
                    moSocket = Nothing
                End If
            Catch loEx As Exception
            End Try
            mbIsListening = False
        End Sub

        Public Overrides ReadOnly Property IsListening() As Boolean
            Get
                Return mbIsListening
            End Get
        End Property

        ''' <summary>
        ''' Runs on a thread-pool thread for each completed accept. An accepted socket is wrapped
        ''' and raised only when ShouldBeListening is true and a certificate is loaded; otherwise it
        ''' is closed. The Finally re-arms BeginAccept whatever happened, so one failed accept does
        ''' not end the loop, while a false ShouldBeListening lets it end.
        ''' </summary>
        Private Sub Socket_Accept(ByVal ar As System.IAsyncResult)
            Try
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionRawSvr::Socket_Accept New Connection", "Connection")
                Dim loSocket As System.Net.Sockets.Socket = moSocket.EndAccept(ar)
                If ShouldBeListening = True Then
                    If loSocket IsNot Nothing Then
                        If moCertificate IsNot Nothing Then
                            ' The receive queue is always off for connections this server creates.
                            Dim loConn As Connection = New SSLConnectionRaw(loSocket, Config, moCertificate, False)
                            If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionRawSvr::Socket_Accept New Connection from " & loConn.HostAddress, "Connection")
                            RaiseConnection(loConn)
                        Else
                            If goSwitchTrace.TraceError Then Trace.WriteLine("SSLConnectionRawSvr::Socket_Accept No Certificate is loaded", "Error")
                            loSocket.Close()
                        End If
                    Else
                        If goSwitchTrace.TraceError Then Trace.WriteLine("SSLConnectionRawSvr::Socket_Accept No Socket was obtained", "Error")
                    End If
                ElseIf loSocket IsNot Nothing Then
                    loSocket.Close()
                End If
            Catch loEx As Exception
                ' Errors raised after listening stops come from the closed listener and are not
                ' traced.
                If ShouldBeListening Then
                    If goSwitchTrace.TraceError Then Trace.WriteLine("SSLConnectionRawSvr::Socket_Accept Error: " & loEx.ToString, "Connection")
                End If
            Finally
                If ShouldBeListening = True Then moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' SSLConnectionSvr objects listen for incoming connections and 
    ''' raise SSLConnection objects for each connection received.
    ''' </summary>
    Public Class SSLConnectionSvr
        Inherits ConnectionSvr

        ''' <summary>
        ''' Listening socket with the same lifecycle as in SSLConnectionRawSvr.
        ''' </summary>
        Private moSocket As System.Net.Sockets.Socket
        Private mbIsListening As Boolean = False
        Private moCertificate As System.Security.Cryptography.X509Certificates.X509Certificate = Nothing

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
            MyBase.New(poConfig)
        End Sub

        ''' <summary>
        ''' Same HostAddress parsing, certificate loading and bind as SSLConnectionRawSvr.OnListen;
        ''' only the trace prefix differs.
        ''' </summary>
        Protected Overrides Function OnListen() As Boolean
            Dim lsDescription As String = Config.Item("HostAddress")
            Dim loTraceParts() As String = Split(lsDescription, ":")
            If loTraceParts.Length > 3 Then loTraceParts(3) = "*****"
            Dim lsTraceDescription As String = Join(loTraceParts, ":")
            Try
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionSvr::OnListen Going to Listen on " & lsTraceDescription, "Connection")

                Dim lsHost As String
                Dim liPort As Integer
                Dim lsCertificatePath As String
                Dim lsPassword As String

                Dim loParts() As String = Split(lsDescription, ":")
                lsHost = loParts(0)
                liPort = Convert.ToInt32(loParts(1))
                lsCertificatePath = loParts(2)
                lsPassword = ""
                If loParts.Length > 3 Then lsPassword = loParts(3)

                If Microsoft.VisualBasic.Right(System.Windows.Forms.Application.StartupPath, 1) <> "\" Then
                    lsCertificatePath = System.Windows.Forms.Application.StartupPath & "\" & lsCertificatePath
                Else
                    lsCertificatePath = System.Windows.Forms.Application.StartupPath & lsCertificatePath
                End If

                ' Without the certificate file the server still listens, but Socket_Accept turns
                ' connections away by closing them.
                If System.IO.File.Exists(lsCertificatePath) = True Then
                    If lsPassword <> "" Then
                        moCertificate = New System.Security.Cryptography.X509Certificates.X509Certificate(lsCertificatePath, lsPassword)
                    Else
                        moCertificate = New System.Security.Cryptography.X509Certificates.X509Certificate(lsCertificatePath)
                    End If
                    If moCertificate Is Nothing Then
                        If goSwitchTrace.TraceError Then Trace.WriteLine("SSLConnectionSvr::OnListen Certificate file does not contain any server certificates", "EMail")
                    Else
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionSvr::OnListen Using Certificate: " & moCertificate.ToString(True), "Connection")
                    End If
                Else
                    If goSwitchTrace.TraceError Then Trace.WriteLine("SSLConnectionSvr::OnListen No certificate found", "EMail")
                End If

                Dim loEndPt As New System.Net.IPEndPoint(System.Net.IPAddress.Any, liPort)
                moSocket = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
                moSocket.Bind(loEndPt) : moSocket.Listen(1000)
                moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionSvr::OnListen Listening on " & lsTraceDescription, "Connection")
                mbIsListening = True
            Catch loEx As Exception
                If goSwitchTrace.TraceError Then Trace.WriteLine("SSLConnectionSvr::OnListen [" & lsTraceDescription & "] Error: " & loEx.ToString, "EMail")
                mbIsListening = False
                Try
                    If moSocket IsNot Nothing Then moSocket.Close()
                Catch loEx2 As Exception
                Finally
                    moSocket = Nothing
                End Try
            End Try
            Return mbIsListening
        End Function

        Protected Overrides Sub OnStopListening()
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionSvr::OnStopListening", "Connection")
            Try
                If moSocket IsNot Nothing Then
                    moSocket.Close()
                    moSocket = Nothing
                End If
            Catch loEx As Exception
            End Try
            mbIsListening = False
        End Sub

        Public Overrides ReadOnly Property IsListening() As Boolean
            Get
                Return mbIsListening
            End Get
        End Property

        ''' <summary>
        ''' Accepted sockets become framed SSLConnection objects, so clients must send the
        ''' sequence-numbered, checksummed frames that SSLConnection.ProcessBufferImp checks.
        ''' </summary>
        Private Sub Socket_Accept(ByVal ar As System.IAsyncResult)
            Try
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionSvr::Socket_Accept New Connection", "Connection")
                Dim loSocket As System.Net.Sockets.Socket = moSocket.EndAccept(ar)
                If ShouldBeListening = True Then
                    If loSocket IsNot Nothing Then
                        If moCertificate IsNot Nothing Then
                            Dim loConn As Connection = New SSLConnection(loSocket, Config, moCertificate, False)
                            If goSwitchTrace.TraceInfo Then Trace.WriteLine("SSLConnectionSvr::Socket_Accept New Connection from " & loConn.HostAddress, "Connection")
                            RaiseConnection(loConn)
                        Else
                            If goSwitchTrace.TraceError Then Trace.WriteLine("SSLConnectionSvr::Socket_Accept No Certificate is loaded", "Error")
                            loSocket.Close()
                        End If
                    Else
                        If goSwitchTrace.TraceError Then Trace.WriteLine("SSLConnectionSvr::Socket_Accept No Socket was obtained", "Error")
                    End If
                ElseIf loSocket IsNot Nothing Then
                    loSocket.Close()
                End If
            Catch loEx As Exception
                If ShouldBeListening Then
                    If goSwitchTrace.TraceError Then Trace.WriteLine("SSLConnectionSvr::Socket_Accept Error: " & loEx.ToString, "Connection")
                End If
            Finally
                ' Re-arming sits in Finally so that an exception from EndAccept or RaiseConnection
                ' still leaves the listener accepting.
                If ShouldBeListening = True Then moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)
            End Try
        End Sub

    End Class

    Public Class WebRedirectConnectionSvr
        Inherits ConnectionSvr

        Private moSocket As System.Net.Sockets.Socket
        Private mbIsListening As Boolean = False
        ''' <summary>
        ''' Target URL from the third HostAddress field, placed in both the Location header and the
        ''' HTML body.
        ''' </summary>
        Private msRedirectURL As String = ""

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
            MyBase.New(poConfig)
        End Sub

        Protected Overrides Function OnListen() As Boolean
            Dim lsDescription As String = Config.Item("HostAddress")
            Try
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("WebRedirectConnectionSvr::OnListen Going to Listen on " & lsDescription, "Connection")

                Dim lsHost As String
                Dim liPort As Integer

                ' The split stops at three parts so colons inside the URL survive; "h:8080:a:b"
                ' gives host h, port 8080 and URL a:b.
                Dim loParts() As String = Split(lsDescription, ":", 3, CompareMethod.Text)
                lsHost = loParts(0)
                liPort = Convert.ToInt32(loParts(1))
                msRedirectURL = loParts(2)

                ' Listens on every IPv4 interface like the SSL servers, but over plain TCP with no
                ' certificate.
                Dim loEndPt As New System.Net.IPEndPoint(System.Net.IPAddress.Any, liPort)
                moSocket = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
                moSocket.Bind(loEndPt) : moSocket.Listen(1000)
                moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("WebRedirectConnectionSvr::OnListen Listening on " & lsDescription, "Connection")
                mbIsListening = True
            Catch loEx As Exception
                If goSwitchTrace.TraceError Then Trace.WriteLine("WebRedirectConnectionSvr::OnListen [" & lsDescription & "] Error: " & loEx.ToString, "EMail")
                mbIsListening = False
                Try
                    If moSocket IsNot Nothing Then moSocket.Close()
                Catch loEx2 As Exception
                Finally
                    moSocket = Nothing
                End Try
            End Try
            Return mbIsListening
        End Function

        Protected Overrides Sub OnStopListening()
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("WebRedirectConnectionSvr::OnStopListening", "Connection")
            Try
                If moSocket IsNot Nothing Then
                    moSocket.Close()
                    moSocket = Nothing
                End If
            Catch loEx As Exception
            End Try
            mbIsListening = False
        End Sub

        Public Overrides ReadOnly Property IsListening() As Boolean
            Get
                Return mbIsListening
            End Get
        End Property

        ''' <summary>
        ''' Writes the redirect right after accepting, without reading from the socket, then closes
        ''' it; the outer Finally re-arms the accept whether or not the inner handling threw.
        ''' </summary>
        Private Sub Socket_Accept(ByVal ar As System.IAsyncResult)
            Try
                Dim loSocket As System.Net.Sockets.Socket
                Try
                    loSocket = moSocket.EndAccept(ar)
                    If ShouldBeListening = True Then
                        If loSocket IsNot Nothing Then
                            ' Content-Length below is this string's character count, which equals
                            ' the byte count once it is encoded as ASCII.
                            Dim lsBody As String = String.Format("<head><title>Object moved</title></head><body><h1>Object Moved</h1>This object may be found <a HREF=""{0}"">here</a>.</body>{1}", msRedirectURL, vbCrLf)
                            ' InvariantCulture keeps day and month names in English for the Date
                            ' header, and the time is converted to UTC to match the GMT suffix.
                            Dim lsRedirect As String = String.Format(System.Globalization.CultureInfo.InvariantCulture, "HTTP/1.1 302 Object moved{0}Date: {1:ddd, dd MMM yyyy HH:mm:ss} GMT{0}Server: T4{0}Location: {2}{0}Content-Length: {3}{0}Content-Type: text/html{0}{0}{4}", vbCrLf, Now.ToUniversalTime, msRedirectURL, lsBody.Length, lsBody)
                            Try
                                ' Send and Close failures are swallowed so one client's error does
                                ' not reach the outer handler.
                                loSocket.Send(System.Text.Encoding.ASCII.GetBytes(lsRedirect))
                            Catch loEx As Exception
                            End Try
                            ' Blocks this accept callback for 10 ms between the send and the
                            ' close.
                            System.Threading.Thread.Sleep(10)
                            Try
                                loSocket.Close()
                            Catch loEx As Exception
                            End Try
                        Else
                            If goSwitchTrace.TraceError Then Trace.WriteLine("WebRedirectConnectionSvr::Socket_Accept No Socket was obtained", "Error")
                        End If
                    ElseIf loSocket IsNot Nothing Then
                        loSocket.Close()
                    End If
                Catch loEx As Exception
                    If ShouldBeListening Then
                        If goSwitchTrace.TraceError Then Trace.WriteLine("WebRedirectConnectionSvr::Socket_Accept Error: " & loEx.ToString, "Error")
                    End If
                End Try
            Finally
                If ShouldBeListening = True Then moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)
            End Try
        End Sub

    End Class

End Namespace
