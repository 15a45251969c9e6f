' Manages one TCP connection on top of the Connection base class, either by dialing out to a
' configured "host:port" or by wrapping a socket that was already accepted. Once a socket exists
' and ReadyForMessages is true, StartSocket starts an asynchronous receive loop. Socket_Read
' appends the incoming bytes to the shared moReadStream and drains any further data for about a
' millisecond. ProcessBuffer then has the subclass's ProcessBufferImp cut messages out and keeps
' only the unconsumed tail. Sends are queued with BeginSend, and Socket_Write finishes any partial
' write before reporting completion. Errors on every path are traced and turned into disconnect
' events, and OnDisconnectRequest tears down the socket and stream and resets the started flag.
#Const TRACE = True

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports T4.Messages
Imports System.Threading
Imports System.Configuration
Imports System.ComponentModel


Namespace T4.Connections
  '''<summary>
  ''' Base class for socket connection implementations.
  ''' </summary>
  Public MustInherit Class BaseSocketConnection : Inherits Connection
    ''' <summary>
    ''' Buffer sizes serve as the OS send and receive buffer options and as the trace thresholds;
    ''' the read size also sizes the ReadState buffer. The client constructor overwrites them, while
    ''' the accepted-socket constructor keeps these defaults.
    ''' </summary>
    Private miReadBufferSize As Integer = 250000
    Private miWriteBufferSize As Integer = 100000

    ''' <summary>
    ''' Stays Nothing until a connect or accept supplies a socket, and is cleared on disconnect;
    ''' callbacks test it before re-arming.
    ''' </summary>
    Private moSocket As System.Net.Sockets.Socket
    ''' <summary>
    ''' Holds received bytes that are not yet consumed. It is created in StartSocket, read by
    ''' subclasses in ProcessBufferImp, and compacted by ProcessBuffer.
    ''' </summary>
    Protected moReadStream As MemoryStream
    ''' <summary>
    ''' Blocks overlapping connect attempts. It is set in OnConnectRequest and cleared in
    ''' Socket_Connect, or straight away when setup throws.
    ''' </summary>
    Private mbConnecting As Boolean = False
    ''' <summary>
    ''' Ensures the receive loop and RaiseConnected happen once per socket; it is reset when the
    ''' connection is torn down.
    ''' </summary>
    Private mbSocketStarted As Boolean = False
    Private mbSendDisconnectMessage As Boolean
    ''' <summary>
    ''' Previous resolved address, passed back to GetHostIPAddress on the next attempt.
    ''' </summary>
    Private moLastAddr As IPAddress

    '''<summary>
    ''' Abstract function which processes the content of the read stream.
    ''' </summary>
    ''' <returns>True if the buffer was successfully processed.  
    ''' This indicates that there may be more data to process.
    ''' False if the whole buffer has been read and no new message start found.</returns>
    ''' <remarks>
    ''' The subclass is expected to read data from the stream, 
    ''' extract messages, process them and write any leftover bytes back to the stream.
    ''' </remarks>
    Protected MustOverride Function ProcessBufferImp() As Boolean

    '''<summary>
    ''' Constructor for Client.
    ''' </summary>
    Protected Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal psDisconnectTrace As String, ByVal pbSendDisconnectMessage As Boolean, ByVal pbUseReceiveQueue As Boolean, Optional ByVal piReadBufferSize As Integer = 250000, Optional ByVal piWriteBufferSize As Integer = 100000)
      ' Passes False to the base where the accepted-socket constructor passes True.
      MyBase.New(poConfig, False, psDisconnectTrace, pbUseReceiveQueue)
      miReadBufferSize = piReadBufferSize
      miWriteBufferSize = piWriteBufferSize

      ' No socket is created here; OnConnectRequest reads HostAddress again and dials it.
      msHostAddress = poConfig("HostAddress")
      mbSendDisconnectMessage = pbSendDisconnectMessage
    End Sub

    ''' <summary>
    ''' Wraps a socket that is already connected, so reading may start immediately.
    ''' </summary>
    Protected Sub New(ByVal poSocket As Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal psDisconnectTrace As String, ByVal pbSendDisconnectMessage As Boolean, ByVal pbUseReceiveQueue As Boolean)
      MyBase.New(poConfig, True, psDisconnectTrace, pbUseReceiveQueue)
      mbSendDisconnectMessage = pbSendDisconnectMessage
      Try
        moSocket = poSocket
        Dim loRemoteEndPoint As System.Net.IPEndPoint = moSocket.RemoteEndPoint
        ' Host address becomes the remote "address:port" of the accepted peer.
        msHostAddress = loRemoteEndPoint.Address.ToString & ":" & loRemoteEndPoint.Port

        SetSocketOptions(moSocket)
        ' Reading only begins now if ReadyForMessages is already true; otherwise the property
        ' setter starts it later.
        StartSocket()
      Catch poError As Exception
        Trace.WriteLine("BaseSocketConnection::New " & GetDescription() & " Error: " & poError.ToString, GetDisconnectErrorCatagory)
        ' On any failure the connection is disposed and the error rethrown, so the caller never
        ' gets a half-built object.
        Dispose()
        Throw poError
      End Try
    End Sub


    '''<summary>
    ''' Connect to remote server.
    ''' </summary>
    Protected Overrides Sub OnConnectRequest()
      ' A second request while a BeginConnect is pending is only traced.
      If Not mbConnecting Then
        Try
          mbConnecting = True
          ' Configuration is re-read on each attempt, so a changed HostAddress applies to the next
          ' connect.
          msHostAddress = Config("HostAddress")
          If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSocketConnection::OnConnectRequest " & GetDescription() & " Connecting...", "Connection")
          'Since Initiator establish the connection, 
          'this socket and the connection id will be used to uniquely identify the connection.
          Dim lsParts() As String = Split(msHostAddress, ":")
          Dim lsHost As String = lsParts(0)
          Dim liPort As Integer = Convert.ToInt32(lsParts(1))
          ' Resolution is limited to IPv4, and the previously used address is supplied as a hint.
          Dim loAddr As System.Net.IPAddress = GetHostIPAddress(lsHost, AddressFamily.InterNetwork, moLastAddr)
          Dim loEndpoint As IPEndPoint = New IPEndPoint(loAddr, liPort)
          moLastAddr = loAddr
          moSocket = New Socket(loAddr.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
          SetSocketOptions(moSocket)
          ' Connect runs asynchronously; mbConnecting stays True until Socket_Connect runs.
          moSocket.BeginConnect(loEndpoint, AddressOf Socket_Connect, Nothing)
        Catch poError As Exception
          If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSocketConnection::OnConnectRequest " & GetDescription() & " Error: " & poError.ToString, "Error")
          RaiseDisconnectedThread("Error: " & poError.Message)
          ' Cleared only after the disconnect is raised, so a new request can retry.
          mbConnecting = False
        End Try
      Else
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSocketConnection::OnConnectRequest " & GetDescription() & " Connection already in progress", "Connection")
      End If
    End Sub

    '''<summary>
    ''' Do actual work of sending data over socket.
    ''' </summary>
    ''' <remarks>
    ''' Called from OnSendMessage in base class.
    ''' </remarks>
    Protected Function OnSendMessageImp(ByVal poBytes() As Byte) As Boolean
      ' Returns True as soon as the send is queued, not when it is delivered. On an exception it
      ' disconnects and falls through to the Boolean default, False.
      Try
        Dim loWriteState As New WriteState
        loWriteState.Socket = moSocket
        loWriteState.Buffer = poBytes
        ' Traced only when a single message is at least as large as the socket's send buffer.
        If goSwitchTrace.TraceInfo AndAlso poBytes.Length >= miWriteBufferSize Then Trace.WriteLine("BaseSocketConnection::OnSendMessageImp " & GetDescription() & " Send data size: " & poBytes.Length & " >= write buffer: " & miWriteBufferSize, "Connection")
        moSocket.BeginSend(loWriteState.Buffer, 0, loWriteState.Buffer.Length, SocketFlags.None, AddressOf Socket_Write, loWriteState)
        ' Heartbeat timing counts from when the send is queued.
        ResetSendHeartbeat()
        Return True
      Catch poErr As Exception
        StandardDisconnectOnError("BaseSocketConnection::OnSendMessageImp", "Error", poErr)
      End Try
    End Function

    '''<summary>
    ''' Kill connection.
    ''' </summary>
    Protected Overrides Sub OnDisconnectRequest()
      ' Steps run in order: mark the disconnect as expected, finish the pending send as failed,
      ' optionally notify the peer, shut down, then close. Each risky step has its own Try so that
      ' one failure does not skip the rest.
      Try
        ' Set before the socket is closed, because closing makes pending read and write callbacks
        ' fail.
        ExpectingDisconnect = True
        SendComplete(False)
        If moSocket IsNot Nothing Then
          If mbSendDisconnectMessage Then
            Try
              If moSocket.Connected Then
                Dim moMsgDisconnecting As New MsgDisconnecting
                Me.OnSendMessage(moMsgDisconnecting)
                ' The 10 ms pause gives the queued BeginSend of the notice a chance to go out
                ' before Shutdown.
                Thread.Sleep(10)
              End If
            Catch poEx As Exception
            End Try
          End If
          Try
            moSocket.Shutdown(SocketShutdown.Both)
          Catch poEx As Exception
          End Try
          Try
            moSocket.Close()
          Catch poEx As Exception
          End Try
          ' Pending callbacks test moSocket against Nothing, so clearing it stops them from
          ' re-arming.
          moSocket = Nothing
        End If
        If moReadStream IsNot Nothing Then
          moReadStream.Close()
          moReadStream = Nothing
        End If
      Catch poError As Exception
        Trace.WriteLine("BaseSocketConnection::OnDisconnectRequest " & GetDescription() & " Error: " & poError.ToString, "Error")
      Finally
        ' Runs even if closing threw, so a later socket can start reading again.
        mbSocketStarted = False
        moSocket = Nothing
        moReadStream = Nothing
      End Try
    End Sub

    '''<summary>
    ''' Set to indicate we are ready for messages.
    ''' </summary>
    Public Overrides Property ReadyForMessages() As Boolean
      Get
        Return MyBase.ReadyForMessages
      End Get
      Set(ByVal Value As Boolean)
        Try
          ' StartSocket is called on every change; when the value turns False it only traces "not
          ' ready".
          If MyBase.ReadyForMessages <> Value Then
            MyBase.ReadyForMessages = Value
            StartSocket()
          End If
        Catch poError As Exception
          If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSocketConnection::ReadyForMessages " & GetDescription() & " Error: " & poError.ToString, "Error")
          ' Any failure while starting turns into a disconnect instead of propagating to the
          ' caller.
          RaiseDisconnected("Error: " & poError.Message)
        End Try
      End Set
    End Property

    ''' <summary>
    ''' Applied before BeginConnect on the client side and right after accept on the server side.
    ''' </summary>
    Private Sub SetSocketOptions(ByVal poSocket As Socket)
      SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.SendBuffer, miWriteBufferSize)
      SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, miReadBufferSize)
      ' These 1000 ms timeouts govern the synchronous Receive and Send calls in the drain loops
      ' below, not the Begin/End calls.
      SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 1000)
      SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.SendTimeout, 1000)
      ' UCase makes any casing of "true" disable these options; a missing setting leaves them
      ' applied.
      If UCase(ConfigurationManager.AppSettings("DisableUrgent")) <> "TRUE" Then
        SetSocketOption(poSocket, SocketOptionLevel.Tcp, SocketOptionName.Debug, True)
        SetSocketOption(poSocket, SocketOptionLevel.Tcp, SocketOptionName.AcceptConnection, True)
        SetSocketOption(poSocket, SocketOptionLevel.Tcp, SocketOptionName.AcceptConnection, True)
      End If
    End Sub

    ''' <summary>
    ''' A rejected option is only traced, so an unsupported option never aborts a connect.
    ''' </summary>
    Private Sub SetSocketOption(ByVal poSocket As Socket, ByVal penLevel As SocketOptionLevel, ByVal penName As SocketOptionName, ByVal piValue As Integer)
      Try
        poSocket.SetSocketOption(penLevel, penName, piValue)
      Catch poEx As Exception
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSocketConnection::SetSocketOption " & GetDescription() & " Level: [" & penLevel.ToString & "], Name: [" & penName.ToString & "], Error: " & poEx.ToString, "Connection")
      End Try
    End Sub

    ''' <summary>
    ''' Records both endpoints, then, under the lock, starts reading once the socket exists and
    ''' ReadyForMessages is true.
    ''' </summary>
    Protected Sub StartSocket()
      If moSocket IsNot Nothing Then
        Try
          Dim loEndPoint As IPEndPoint
          ' An endpoint lookup failure is only traced; reading still starts.
          loEndPoint = DirectCast(moSocket.RemoteEndPoint, System.Net.IPEndPoint)
          msRemoteAddress = loEndPoint.Address.ToString & ":" & loEndPoint.Port
          loEndPoint = DirectCast(moSocket.LocalEndPoint, System.Net.IPEndPoint)
          msLocalAddress = loEndPoint.Address.ToString & ":" & loEndPoint.Port
        Catch poError As Exception
          If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSocketConnection::StartSocket " & GetDescription() & " Error getting local and remote addresses: " & poError.ToString, "Connection")
        End Try

        ' The constructor, Socket_Connect and the ReadyForMessages setter can call this from
        ' different threads; the lock together with mbSocketStarted ensures only one receive loop
        ' starts.
        SyncCtl.EnterLock("BaseSocketConnection::StartSocket")
        Try
          If ReadyForMessages Then
            If Not mbSocketStarted Then
              If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSocketConnection::StartSocket " & GetDescription() & " Starting Socket", "Connection")
              ' Blocking mode is needed for the synchronous Receive and Send used in Socket_Read
              ' and Socket_Write.
              moSocket.Blocking = True
              ' A fresh stream drops any leftover bytes from a previous socket.
              moReadStream = New MemoryStream
              ResetReceiveHeartbeat()
              ' The subclass hook runs before the first BeginReceive, so its setup is done before
              ' any data arrives.
              StartSocketImp()
              ' Start Reading from Socket
              Dim loState As New ReadState(moSocket, miReadBufferSize)
              moSocket.BeginReceive(loState.Buffer, 0, loState.Buffer.Length, SocketFlags.None, AddressOf Socket_Read, loState)
              RaiseConnected()
              ' Set last, so if BeginReceive throws, the flag stays False and the exception leaves
              ' through the Finally, which releases the lock.
              mbSocketStarted = True
            Else
              If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSocketConnection::StartSocket " & GetDescription() & " Skipping Start as already started", "Connection")
            End If
          Else
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSocketConnection::StartSocket " & GetDescription() & " Skipping Start as not ready", "Connection")
          End If
        Finally
          SyncCtl.ExitLock("BaseSocketConnection::StartSocket")
        End Try
      Else
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSocketConnection::StartSocket " & GetDescription() & " Skipping Start as no socket", "Connection")
      End If
    End Sub

    Protected Overridable Sub StartSocketImp()
      'Do nothing
    End Sub

#Region " Socket Read/Write functions "

    ''' <summary>
    ''' Completes the asynchronous connect. If a disconnect has already cleared moSocket, it only
    ''' resets mbConnecting, which it does on every path.
    ''' </summary>
    Private Sub Socket_Connect(ByVal ar As IAsyncResult)
      If moSocket IsNot Nothing Then
        Try
          moSocket.EndConnect(ar)
          StartSocket()
        Catch poError As ObjectDisposedException
          If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("BaseSocketConnection::Socket_Connect {0} Error: {1}", GetDescription, poError.ToString), "Connection")
          RaiseDisconnected("Socket_Connect Error: " & poError.Message)
        Catch poError As NullReferenceException
          If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("BaseSocketConnection::Socket_Connect {0} Error: {1}", GetDescription, poError.ToString), "Connection")
          RaiseDisconnected("Socket_Connect Error: " & poError.Message)
        Catch poError As Exception
          If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSocketConnection::Socket_Connect " & GetDescription() & " Error: " & poError.ToString, "Error")
          RaiseDisconnected("Error: " & poError.Message)
        End Try
      End If
      mbConnecting = False
    End Sub

    ''' <summary>
    ''' Callback that drives the receive loop. Each pass appends data, processes the stream, then
    ''' re-arms BeginReceive with the same ReadState.
    ''' </summary>
    Private Sub Socket_Read(ByVal ar As IAsyncResult)
      Dim liBytesRead As Integer
      Dim liCount As Integer
      Try
        liBytesRead = moSocket.EndReceive(ar)
        ResetReceiveHeartbeat()
        ' Zero bytes means the peer closed; the thrown exception reaches the general handler and
        ' disconnects.
        If liBytesRead < 1 Then
          'Zero bytes read, Close socket.
          Throw New Exception("No bytes read - Connection closed")
        End If
        ' Traced when one read fills the whole buffer.
        If goSwitchTrace.TraceInfo AndAlso liBytesRead >= miReadBufferSize Then Trace.WriteLine("BaseSocketConnection::Socket_Read " & GetDescription() & " Receive data size: " & liBytesRead & " >= read buffer: " & miReadBufferSize & ", Available: " & moSocket.Available, "Connection")
        'Get the buffer (saved as state object) previously passed to BeginRecieve
        Dim loReadState As ReadState = CType(ar.AsyncState, ReadState)
        'Write bytes to the buffer
        moReadStream.Seek(0, SeekOrigin.End)
        ' The write goes to the end because ProcessBuffer leaves Position wherever parsing
        ' stopped.
        moReadStream.Write(loReadState.Buffer, 0, liBytesRead)

        'Attempt to receive more message data before returning to read again later
        'This prevents the looping delay as more data would arrive
        Dim loTimer As New PerformanceTimer(True)
        liCount = 0
        ' Data already waiting is read synchronously, until none is available or the timer shows 1
        ' ms has passed. Data that keeps flowing therefore cannot hold this thread indefinitely.
        While moSocket.Available > 0 AndAlso loTimer.StopMilliseconds < 1
          liCount += 1
          If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("BaseSocketConnection::Socket_Read {0} BytesAvailable: {1}, Timer: {2}, Iteration: {3}", GetDescription(), moSocket.Available, loTimer.ElapsedMilliseconds, liCount), "Connection")
          ' Reusing one buffer is fine because each chunk is copied into moReadStream before the
          ' next Receive.
          Dim liMoreBytesRead As Integer = moSocket.Receive(loReadState.Buffer, 0, loReadState.Buffer.Length, SocketFlags.None)
          ResetReceiveHeartbeat()
          If liMoreBytesRead < 1 Then
            'Zero bytes read, Close socket.
            Throw New Exception("No bytes read - Connection closed")
          End If
          'Write bytes to the buffer
          moReadStream.Seek(0, SeekOrigin.End)
          moReadStream.Write(loReadState.Buffer, 0, liMoreBytesRead)
          liBytesRead += liMoreBytesRead
        End While
        ' Processing runs on this callback thread before the next BeginReceive is posted, so the
        ' receive loop never processes two batches of this socket at once.
        ProcessBuffer()

        ' A message handler may have disconnected during processing and cleared moSocket; in that
        ' case the loop ends.
        If moSocket IsNot Nothing Then
          'Ready for another message
          moSocket.BeginReceive(loReadState.Buffer, 0, loReadState.Buffer.Length, SocketFlags.None, AddressOf Socket_Read, loReadState)
        End If
      Catch poError As OutOfMemoryException
        ' The trace includes the buffered stream length, to show how much data had piled up.
        If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("BaseSocketConnection::Socket_Read {0} BytesRead: {1}, moReadStream.Length: {2}, Error: {3}", GetDescription, liBytesRead, moReadStream.Length, poError.ToString), "EMail")
        RaiseDisconnected("Socket_Read Error: " & poError.Message)
      Catch poError As ObjectDisposedException
        If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("BaseSocketConnection::Socket_Read {0} Error: {1}", GetDescription, poError.ToString), "Connection")
        RaiseDisconnected("Socket_Read Error: " & poError.Message)
      Catch poError As NullReferenceException
        If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("BaseSocketConnection::Socket_Read {0} Error: {1}", GetDescription, poError.ToString), "Connection")
        RaiseDisconnected("Socket_Read Error: " & poError.Message)
      Catch poError As Exception
        StandardDisconnectOnError("BaseSocketConnection::Socket_Read", "Error", poError)
      End Try
    End Sub


    ''' <summary>
    ''' Carries the outgoing bytes to Socket_Write. Timer starts when this object is created, so the
    ''' measured duration includes the time the send spent queued.
    ''' </summary>
    Private Class WriteState
      Public Socket As Socket
      Public Buffer() As Byte
      Public ReadOnly Timer As New PerformanceTimer(True)
    End Class

    Private Sub Socket_Write(ByVal ar As IAsyncResult)
      Dim liBytesWritten As Integer
      Try
        ' EndSend may report fewer bytes than the buffer holds.
        liBytesWritten = moSocket.EndSend(ar)
        If liBytesWritten < 1 Then
          'Zero bytes written, Close socket.
          Throw New Exception("No bytes written - Connection closed")
        End If

        Dim loWriteState As WriteState = CType(ar.AsyncState, WriteState)
        ' Remaining bytes are sent synchronously from the reported offset. For example, with a
        ' 100000-byte buffer and 60000 bytes sent, the next call is Send(buffer, 60000, 40000).
        While liBytesWritten < loWriteState.Buffer.Length
          Dim liRet As Integer = moSocket.Send(loWriteState.Buffer, liBytesWritten, loWriteState.Buffer.Length - liBytesWritten, SocketFlags.None)
          If liRet < 1 Then
            'Zero bytes written, Close socket.
            Throw New Exception("No bytes written - Connection closed")
          End If
          liBytesWritten += liRet
        End While
        ' Logged as a warning when queuing and sending together took more than 1 ms.
        If loWriteState.Timer.ElapsedMilliseconds > 1 Then Trace.WriteLine(String.Format("BaseSocketConnection::Socket_Write {0} Length: {1:#,###,##0}, Duration: {2:#,##0}ms", GetDescription(), loWriteState.Buffer.Length, loWriteState.Timer.ElapsedMilliseconds), "Warning")
        ' Completion is reported only after every byte has been handed to the socket.
        SendComplete(True)
      Catch poError As OutOfMemoryException
        If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("BaseSocketConnection::Socket_Write {0} BytesWritten: {1}, Error: {2}", GetDescription, liBytesWritten, poError.ToString), "EMail")
        RaiseDisconnected("Socket_Written Error: " & poError.Message)
      Catch poError As ObjectDisposedException
        If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("BaseSocketConnection::Socket_Write {0} Error: {1}", GetDescription, poError.ToString), "Connection")
        RaiseDisconnected("Socket_Write Error: " & poError.Message)
      Catch poError As NullReferenceException
        If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("BaseSocketConnection::Socket_Write {0} Error: {1}", GetDescription, poError.ToString), "Connection")
        RaiseDisconnected("Socket_Write Error: " & poError.Message)
      Catch poError As Exception
        StandardDisconnectOnError("BaseSocketConnection::Socket_Write", "Error", poError)
      End Try
    End Sub

#End Region

    '''<summary>
    ''' Try to separate messages from the read stream.
    ''' </summary>
    Private Sub ProcessBuffer()
      Try
        Dim llLastPos As Long = 0

        ' Rewinding lets the subclass parse from the oldest unconsumed byte.
        moReadStream.Seek(0, SeekOrigin.Begin)
        ' Stops when all bytes are consumed, or when ProcessBufferImp returns False because no
        ' further complete message is present.
        While moReadStream.Length > llLastPos
          'Call method in subclass to work on buffer.
          If Not ProcessBufferImp() Then Exit While
          ' Position after each successful call marks how far the stream has been consumed.
          llLastPos = moReadStream.Position
        End While

        ' The Nothing check covers a disconnect during message handling, which clears
        ' moReadStream.
        If llLastPos > 0 AndAlso moReadStream IsNot Nothing Then
          'Remove processed data from the Queue
          If moReadStream.Length = llLastPos Then
            moReadStream.SetLength(0)
          Else
            ' Compaction example: Length 1000 and llLastPos 700 leave 300 bytes. lbBuffer declares
            ' 301 elements because a VB bound is the upper index, but Read returns 300 and only
            ' liCount bytes are written back.
            moReadStream.Seek(llLastPos, SeekOrigin.Begin)
            Dim lbBuffer(Convert.ToInt32(moReadStream.Length - llLastPos)) As Byte
            Dim liCount As Integer = moReadStream.Read(lbBuffer, 0, lbBuffer.Length)
            moReadStream.SetLength(0)
            moReadStream.Write(lbBuffer, 0, liCount)
          End If
          ' Raised only when at least one message was consumed in this pass.
          RaiseMessageBatchComplete()
        End If
      Catch poError As Exception
        StandardDisconnectOnError("BaseSocketConnection::ProcessBuffer", "Error", poError)
      End Try
    End Sub

    ''' <summary>
    ''' Builds a message from the type and version through GetMessageFromMessageType and hands it to
    ''' ReceiveMessage.
    ''' </summary>
    Protected Function ProcessMessage(ByVal piMsgType As Short, ByVal piMsgVer As Short, ByVal pbData() As Byte) As Boolean
      Try
        'Find appropriate message for this message type
        Dim loMessage As Message = T4.Messages.Message.GetMessageFromMessageType(piMsgType, piMsgVer, pbData)
        If Not loMessage Is Nothing Then
          ' Set before ReceiveMessage, so if the handler throws, the catch only traces and the
          ' result stays True.
          ProcessMessage = True
          Me.ReceiveMessage(loMessage, pbData)
        Else
          'Unrecognised message
          If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSocketConnection::ProcessMessage " & GetDescription() & " Unrecognised message type: " & piMsgType, "Error")
          ' Only the server side disconnects on an unknown type; the client side just returns
          ' False.
          If Server Then
            RaiseDisconnected("ProcessMessage: Unrecognised message type: " & piMsgType)
          End If
          Return False
        End If
      Catch poError As Exception
        If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSocketConnection::ProcessMessage " & GetDescription() & " Error: " & poError.ToString, "Error")
      End Try
    End Function

    ''' <summary>
    ''' Process a received message.
    ''' </summary>
    ''' <param name="poMessage">The received message.</param>
    Protected Function ProcessMessage(ByVal poMessage As Message) As Boolean
      ' Same flow as the overload above, for a message already decoded by the subclass, whose
      ' Bytes are passed as the raw data.
      Try
        If Not poMessage Is Nothing Then
          ProcessMessage = True
          Me.ReceiveMessage(poMessage, poMessage.Bytes)
        Else
          'Unrecognised message
          If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSocketConnection::ProcessMessage " & GetDescription() & " Unrecognised message type.", "Error")
          If Server Then
            RaiseDisconnected("ProcessMessage: Unrecognised message type.")
          End If
          Return False
        End If
      Catch poError As Exception
        If goSwitchTrace.TraceError Then Trace.WriteLine("BaseSocketConnection::ProcessMessage " & GetDescription() & " Error: " & poError.ToString, "Error")
      End Try
    End Function

    ''' <summary>
    ''' Holds the receive buffer that BeginReceive fills and that Socket_Read reuses for every pass.
    ''' </summary>
    Private Class ReadState
      Public Socket As Socket
      Public Buffer() As Byte

      Public Sub New(ByVal poSocket As Socket, ByVal piReadBufferSize As Integer)
        Socket = poSocket
        ' ReDim Buffer(n) creates n + 1 elements, for example 250001 with the default size, and
        ' the full length is passed to every receive.
        ReDim Buffer(piReadBufferSize)
      End Sub
    End Class

  End Class

End Namespace
