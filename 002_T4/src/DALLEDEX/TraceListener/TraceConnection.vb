' Sends trace messages of selected categories to a remote collector over TCP and keeps that link
' alive. WriteLine filters and stamps messages into one batch, which SendMessage frames into a
' memory stream that asynchronous socket sends drain; a batch that cannot be sent is queued and
' flushed by SendQueue when a connection comes up. A one-second timer drives reconnect attempts,
' heartbeats, the receive-silence check and delivery of held incoming messages. Received bytes
' collect in a second memory stream and are parsed into frames checked by begin marker, sequence
' number, length and XOR checksum. Both streams are shared by caller threads and socket callbacks
' and are locked on themselves.
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net
Imports System.IO
Imports System.Text


Namespace DALLEDEX.TraceListener
Class TraceConnection
    Implements IDisposable

#Region "Private Variables"
    ''' <summary>
    ''' Re-entry guard for WriteLine: while it is set, another WriteLine call skips its whole body.
    ''' It is cleared on both the normal and the exception path.
    ''' </summary>
    Private mbWriting As Boolean = False
    ''' <summary>
    ''' Same guard for SendQueue, so a flush already running is not started again from a second
    ''' RaiseConnected.
    ''' </summary>
    Private mbSendingQueue As Boolean = False
    Private msHostAddress As String
    Private moTimer As Timer
    ''' <summary>
    ''' Holds batches that could not be sent while disconnected; RaiseConnected drains it through
    ''' SendQueue.
    ''' </summary>
    Private moQueue As LockFreeQueue = New LockFreeQueue
#End Region

#Region "New/Dispose"

    ''' <summary>
    ''' Builds the trace file name and starts the timer; the socket is opened later by the first
    ''' timer tick, not here. Errors are traced and swallowed, so a failed construction leaves an
    ''' object without a running timer.
    ''' </summary>
    Public Sub New(ByVal psPathFile As String, ByVal psInstance As String, _
                      ByVal poConfig As TraceConfiguration)
        Try
            moConfig = poConfig
            mbShouldBeConnected = True

            ' The configured Timer value is used as the heartbeat interval in milliseconds, as
            ' both the reconnect spacing and the heartbeat spacing.
            miHeartbeatInterval = poConfig.Timer
            ' With 3 pending heartbeats the link is dropped after 3 intervals of receive silence,
            ' e.g. 15000 ms for a 5000 ms interval.
            miMaxPendingHeartbeats = 3
            miMaxNotReadyMessages = 100

            Dim loProc As Process = Process.GetCurrentProcess
            Dim lsProcId As String = loProc.Id.ToString
            Dim lsAddInstance As String = ""
            If psInstance <> "" Then
                lsAddInstance = psInstance & "_"
            End If
            ' E.g. path "trace", instance "A", process 1234 gives "trace_A_1234"; an empty
            ' instance gives "trace_1234". Every sent message carries this name in TraceFile.
            msFilename = String.Format("{0}_{1}{2}", psPathFile, lsAddInstance, lsProcId)

            ' Due time 0 makes the first tick run at once, so the first connect attempt happens
            ' almost immediately; after that it ticks every 1000 ms.
            moTimer = New Threading.Timer(AddressOf OnTimer, Nothing, 0, 1000)

        Catch ex As Exception
            Trace.WriteLine("TraceConnection::New Error: " & ex.ToString, "Trace")
        End Try
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    Private Sub Close()
        ' Cleared first so that read errors and zero-length reads caused by the socket closing are
        ' not reported as unexpected disconnects.
        mbShouldBeConnected = False

        ' The timer is stopped before the socket closes, so OnTimer cannot start a new connect
        ' attempt during shutdown.
        If moTimer IsNot Nothing Then
            moTimer.Dispose()
            moTimer = Nothing
        End If

        Try
            Disconnect()
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "WriteLine"
    ''' <summary>
    ''' Entry point for callers: keeps only items in the listed categories, stamps them and sends
    ''' them as one MessageArray. If the send fails, the whole batch is queued as a single item.
    ''' </summary>
    Public Sub WriteLine(ByVal poList As ICollection)
        Try
            If Not mbWriting Then
                mbWriting = True
                Dim loList As MessageArray = New MessageArray

                For Each loItem As MsgTraceMessage In poList
                    Select Case loItem.Category.ToUpper
                        Case "EMAIL", "SUPPORT", _
                                "TXTMSG", "ERROR", "WARNING", "SQLERROR", "SQLWARNING"
                            'OK - Fall through for these list of categories
                        Case Else
                            Continue For
                    End Select

                    ' Skips items whose text contains the host address (case-insensitive), and
                    ' items with a default Time of zero ticks.
                    If InStr(loItem.Message, msHostAddress, CompareMethod.Text) = 0 _
                            AndAlso loItem.Time.Ticks > 0 Then
                        ' Each kept item gets a fresh GUID, this machine's name and the trace file
                        ' name before it is batched.
                        loItem.MessageID = System.Guid.NewGuid.ToString
                        loItem.MachineName = Environment.MachineName
                        loItem.TraceFile = msFilename
                        loList.Add(loItem)

                    End If
                Next
                If loList.Count > 0 Then
                    If Not SendMessage(loList) Then
                        'Not connected - Add to Queue
                        moQueue.Enqueue(loList)
                    End If
                End If

                mbWriting = False
            End If
        Catch ex As Exception
            mbWriting = False
            Trace.WriteLine("TraceConnection::WriteLine Error: " & ex.ToString, "Trace")
        End Try
    End Sub
#End Region

#Region " Connection Management "


    ''' <summary>
    ''' Runs only from RaiseConnected. DequeueAll takes every queued batch in one step, and each one
    ''' is re-sent in order.
    ''' </summary>
    Private Sub SendQueue()
        Try
            If Not mbSendingQueue Then
                mbSendingQueue = True
                Dim loColl As ICollection = moQueue.DequeueAll
                If loColl IsNot Nothing AndAlso loColl.Count > 0 Then
                    ' After the first failed send, that item and every later one taken by
                    ' DequeueAll are put back on the queue for the next connect.
                    Dim lbFailed As Boolean = False
                    For Each loMsg As Message In loColl
                        If lbFailed OrElse Not SendMessage(loMsg) Then
                            'Queue Send failed
                            lbFailed = True
                            moQueue.Enqueue(loMsg)
                        End If
                    Next
                End If
                mbSendingQueue = False
            End If
        Catch ex As Exception
            mbSendingQueue = False
            Trace.WriteLine("TraceConnection::SendQueue Error: " & ex.ToString, "Trace")
        End Try
    End Sub

    ''' <summary>
    ''' Releases the socket and both stream/reader/writer pairs and sets each to Nothing.
    ''' StartSocket creates new ones on the next connect. Socket errors are swallowed on their own,
    ''' so the streams are still closed when the socket close throws.
    ''' </summary>
    Private Sub Disconnect()

        Try
            If moSocket IsNot Nothing Then
                Try
                    ' Shutdown is called only on a connected socket. Close is called and the
                    ' reference is cleared either way.
                    If moSocket.Connected Then
                        moSocket.Shutdown(SocketShutdown.Both)
                    End If
                    moSocket.Close()
                Catch ex As Exception

                End Try
                moSocket = Nothing
            End If
            If moWriter IsNot Nothing Then
                moWriter.Close()
                moWriter = Nothing
            End If
            If moWriteStream IsNot Nothing Then
                moWriteStream.Close()
                moWriteStream = Nothing
            End If
            If moReader IsNot Nothing Then
                moReader.Close()
                moReader = Nothing
            End If
            If moReadStream IsNot Nothing Then
                moReadStream.Close()
                moReadStream = Nothing
            End If

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Returns False without touching the socket when not connected, so WriteLine queues the batch.
    ''' On success it stamps mdLastMsgSentTime, which OnTimer uses to decide whether a heartbeat is
    ''' due. An exception drops the connection and also returns False.
    ''' </summary>
    Private Function SendMessage(ByVal poMessage As Message) As Boolean

        If mbConnected Then
            Dim lbStatus As Boolean = False
            Try
                lbStatus = Me.OnSendMessage(poMessage)
                If lbStatus Then
                    mdLastMsgSentTime = Now
                End If

            Catch ex As Exception
                Trace.WriteLine("TraceConnection::SendMessage Error: " & ex.ToString, "Trace")
                Me.RaiseDisconnected("Error sending message")
            End Try

            Return lbStatus

        Else

            Return False

        End If

    End Function

    ''' <summary>
    ''' Runs on a timer thread once a second. It does three jobs in turn: it delivers held incoming
    ''' messages once ReadyForMessages is set, it starts a connect attempt if one is due, and it
    ''' checks liveness and sends heartbeats.
    ''' </summary>
    Private Sub OnTimer(ByVal state As Object)
        Try
            If mbReadyForMessages AndAlso moPendingMessages.Count > 0 Then
                SyncLock (moPendingMessages.SyncRoot)
                    Do While moPendingMessages.Count > 0
                        Me.RaiseMessage(CType(moPendingMessages.Dequeue, Message))
                    Loop
                End SyncLock
            End If

            ' mdLastConnectionAttempt starts at Date.MinValue, so the first tick always tries.
            ' After that, attempts are spaced at least one heartbeat interval apart.
            If mbShouldBeConnected AndAlso Not mbConnected _
                    AndAlso Now > mdLastConnectionAttempt.AddMilliseconds(miHeartbeatInterval) Then
                miPendingHeartbeats = 0
                mdLastConnectionAttempt = Now
                Me.OnConnectRequest()
            End If

            If mbConnected AndAlso miMaxPendingHeartbeats > 0 Then
                ' The receive-silence limit is miMaxPendingHeartbeats × interval; e.g. 3 × 5000 ms
                ' means no message for 15 s drops the link.
                If mdLastMsgReceivedTime.AddMilliseconds(miMaxPendingHeartbeats * miHeartbeatInterval) < Now Then
                    Me.RaiseDisconnected("OnTimer: Too long since last message received")
                ElseIf mdLastMsgSentTime.AddMilliseconds(miHeartbeatInterval) < Now _
                        AndAlso mdLastHeartbeatAttempt.AddMilliseconds(miHeartbeatInterval) < Now Then
                    ' should send
                    Dim loMsg As New MsgHeartbeat
                    ' A heartbeat is sent only when nothing has gone out for one interval and the
                    ' last successful heartbeat is also older than one interval.
                    loMsg.TimeStamp = Now.Ticks
                    loMsg.LastPingTime = miPingTime
                    If Me.SendMessage(loMsg) Then
                        mdLastHeartbeatAttempt = Now
                    End If
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine("TraceConnection::OnTimer Error: " & ex.ToString, "Trace")
            RaiseDisconnected("OnTimer [" & msHostAddress & "] Error: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Both timestamps are reset to now, so the silence check does not fire at once on times left
    ''' over from an earlier connection. Queued batches are then flushed.
    ''' </summary>
    Private Sub RaiseConnected()

        mdLastMsgSentTime = Now
        mdLastMsgReceivedTime = Now
        mbConnected = True

        SendQueue()
    End Sub

    Private Sub RaiseDisconnected(ByVal psReason As String)

        mbConnected = False
        Me.Disconnect()

    End Sub

    ''' <summary>
    ''' Applies one socket option and ignores any failure, so an option the platform rejects does
    ''' not abort the connect.
    ''' </summary>
    Private Sub SetSocketOption(ByVal poSocket As Socket, ByVal penLevel As SocketOptionLevel, _
            ByVal penName As SocketOptionName, ByVal piValue As Integer)
        Try
            poSocket.SetSocketOption(penLevel, penName, piValue)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Resolves the configured "host:port" and starts an asynchronous connect. mbConnecting blocks
    ''' overlapping attempts until Socket_Connect or the Catch clears it.
    ''' </summary>
    Private Sub OnConnectRequest()

        If Not mbConnecting Then

            Try
                mbConnecting = True

                msHostAddress = moConfig.HostAddress
                Dim loIP As IPAddress
                Dim loEndPoint As IPEndPoint
                Dim liPort As Integer
                Dim lsHostIP As String
                Dim firstArray As String()

                ' E.g. "somehost:9000" splits into "somehost" and port 9000. A value without a
                ' colon throws on firstArray(1); the Catch reports the disconnect and clears
                ' mbConnecting.
                firstArray = Split(msHostAddress, ":")

                lsHostIP = firstArray(0)
                liPort = Convert.ToInt32(firstArray(1))

                ' Only IPv4 addresses are accepted. A Nothing result makes the IPEndPoint
                ' constructor throw, and the Catch handles that like any other connect failure.
                loIP = GetHostIPAddress(lsHostIP, Sockets.AddressFamily.InterNetwork)

                loEndPoint = New IPEndPoint(loIP, liPort)
                moSocket = New Socket(loIP.AddressFamily, SocketType.Stream, ProtocolType.Tcp)

                ' Send and receive buffers are each set to 65535 bytes.
                SetSocketOption(moSocket, SocketOptionLevel.Socket, SocketOptionName.SendBuffer, 65535)
                SetSocketOption(moSocket, SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, 65535)
                If Not UCase(System.Configuration.ConfigurationManager.AppSettings("DisableUrgent")) = "TRUE" Then
                    SetSocketOption(moSocket, SocketOptionLevel.Tcp, SocketOptionName.Debug, -1)
                    SetSocketOption(moSocket, SocketOptionLevel.Tcp, SocketOptionName.AcceptConnection, -1)
                    SetSocketOption(moSocket, SocketOptionLevel.Tcp, SocketOptionName.AcceptConnection, -1)
                End If
                moSocket.BeginConnect(loEndPoint, AddressOf Socket_Connect, Nothing)

            Catch ex As Exception
                Trace.WriteLine("TraceConnection::OnConnectRequest Error: " & ex.ToString, "Trace")
                RaiseDisconnected("Error: " & ex.ToString)
                mbConnecting = False

            End Try

        End If

    End Sub


#End Region

#Region " Message Send/Receive "
    ''' <summary>
    ''' A literal address is parsed and returned as is. Otherwise the name is resolved through DNS,
    ''' addresses of the wrong family are dropped, and element 0 of what remains is returned. It
    ''' returns Nothing when no address matches.
    ''' </summary>
    Protected Function GetHostIPAddress(ByVal psIPAddress As String, _
                                     ByVal penAddressFamily As AddressFamily) As IPAddress

        Dim loIP As IPAddress = Nothing
        If Not IPAddress.TryParse(psIPAddress, loIP) Then
            Dim laAddresses As IPAddress() = Dns.GetHostAddresses(psIPAddress)
            Dim loRand As New RandomArrayList
            For Each loAddress As IPAddress In laAddresses
                If loAddress.AddressFamily = penAddressFamily Then
                    loRand.Add(loAddress)
                    Trace.WriteLine("TraceConnection::GetHostIPAddress DNS of " & _
                                    psIPAddress & " has available ip of " & loAddress.ToString, "Trace")
                End If
            Next
            If loRand.Count > 0 Then
                loIP = CType(loRand(0), IPAddress)
                Trace.WriteLine("TraceConnection::GetHostIPAddress DNS of " & _
                                psIPAddress & " returning ip " & loIP.ToString, "Trace")
            Else
                Trace.WriteLine("TraceConnection::GetHostIPAddress DNS of " & _
                                psIPAddress & " has NO available ip!", "ERROR")
            End If
        Else
            Trace.WriteLine("TraceConnection::GetHostIPAddress DNS of " & _
                            psIPAddress & " returning ip " & loIP.ToString, "Trace")
        End If
        Return loIP

    End Function


    ''' <summary>
    ''' Completes the asynchronous connect. moSocket can already be Nothing if Disconnect ran in the
    ''' meantime; in that case nothing is ended. mbConnecting is cleared on every path.
    ''' </summary>
    Private Sub Socket_Connect(ByVal ar As IAsyncResult)


        If moSocket IsNot Nothing Then
            Try
                moSocket.EndConnect(ar)
                Me.StartSocket()
            Catch ex As Exception
                Trace.WriteLine("TraceConnection::Socket_Connect Error: " & ex.ToString, "Trace")
                Me.RaiseDisconnected("Error: " & ex.ToString)
            End Try
        End If

        mbConnecting = False

    End Sub

    ''' <summary>
    ''' The order matters: the streams, reader and writer must exist before RaiseConnected, because
    ''' the queue flush writes through moWriter. Both sequence counters restart at 0, so each new
    ''' connection numbers its frames from 0.
    ''' </summary>
    Private Sub StartSocket()
        moWriteStream = New MemoryStream
        moReadStream = New MemoryStream

        moWriter = New BinaryWriter(moWriteStream, Encoding.UTF8)
        moReader = New BinaryReader(moReadStream, Encoding.UTF8)

        mlSeqSend = 0
        mlSeqRec = 0

        Me.RaiseConnected()

        ' Starts the receive loop; each completion re-arms itself in Socket_Read. It reads at most
        ' 100000 bytes into a buffer that holds one more.
        moSocket.BeginReceive(mbReadBuffer, 0, mciReadBufferSize, SocketFlags.None, AddressOf Socket_Read, Nothing)

    End Sub

    ''' <summary>
    ''' A zero-length read means the peer closed the socket. Otherwise the bytes are appended under
    ''' the read-stream lock, parsed, and the next receive is posted. After an exception the loop is
    ''' not re-armed.
    ''' </summary>
    Private Sub Socket_Read(ByVal ar As IAsyncResult)

        Try

            Dim liLen As Integer = moSocket.EndReceive(ar)

            If liLen < 1 Then
                'No bytes read - Closed connection
                If mbShouldBeConnected Then
                    Me.RaiseDisconnected("Socket_Read: No bytes read - Connection closed")
                End If

            Else
                SyncLock moReadStream
                    ' Seeking to the end first matters because ProcessBuffer leaves the position
                    ' mid-stream after parsing.
                    moReadStream.Seek(0, SeekOrigin.End)
                    moReadStream.Write(mbReadBuffer, 0, liLen)
                End SyncLock

                ProcessBuffer()

                moSocket.BeginReceive(mbReadBuffer, 0, mciReadBufferSize, _
                    SocketFlags.None, AddressOf Socket_Read, Nothing)
            End If

        Catch ex As Exception
            If mbShouldBeConnected Then
                Trace.WriteLine("TraceConnection::Socket_Read Error: " & ex.ToString, "Trace")
                Me.RaiseDisconnected("Socket_Read Error: " & ex.ToString)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Parses complete frames from the start of the read stream. The expected layout is the 11-byte
    ''' ASCII begin marker, an Int64 sequence number, Int16 type, Int16 version, Int32 length, the
    ''' payload, and an Int32 checksum. That is 27 header bytes plus 4 trailer bytes, so a 10-byte
    ''' payload takes 41 bytes.
    ''' </summary>
    Private Sub ProcessBuffer()
        Dim liLen As Integer
        Dim lbBeginString As String
        Dim llSeqNum As Long
        Dim liMsgType As Short
        Dim liMsgVer As Short
        Dim lbData As [Byte]()
        Dim liHashCode As Integer
        Dim liCalcCode As Integer

        Try

            Do While moReadStream.Length > 0

                SyncLock moReadStream

                    ' Parsing always restarts at offset 0, because consumed frames are cut from
                    ' the front of the stream below. A partial frame left from an earlier receive
                    ' is therefore read again from its beginning.
                    moReadStream.Seek(0, SeekOrigin.Begin)

                    lbBeginString = Encoding.UTF8.GetString(moReader.ReadBytes(mbBeginString.Length))

                    If lbBeginString.Length < mcBeginString.Length Then
                        Return
                    End If

                    If String.Compare(lbBeginString, mcBeginString) <> 0 Then
                        Me.RaiseDisconnected("ProcessBuffer: Begin string [8=DALLEDEX|] expected, but [" _
                                & lbBeginString & "] received")
                    End If

                    ' If the header is cut short, this read or a later one throws at the end of
                    ' the stream. The empty outer Catch ends the pass and leaves the bytes
                    ' buffered until more arrive.
                    llSeqNum = moReader.ReadInt64
                    If llSeqNum <> mlSeqRec Then
                        Me.RaiseDisconnected("ProcessBuffer: Sequence number [" & mlSeqRec _
                                & "] expected, but [" & llSeqNum & "] received")
                    End If

                    liMsgType = moReader.ReadInt16
                    liMsgVer = moReader.ReadInt16
                    liLen = moReader.ReadInt32

                    If liLen < 0 Then
                        Me.RaiseDisconnected("ProcessBuffer: Invalid message length [" & liLen & "] received")
                        Return
                    End If

                    ' The payload is not all here yet; this returns without consuming anything, so
                    ' mlSeqRec is unchanged and the same frame is retried next time.
                    If liLen > moReadStream.Length - moReadStream.Position Then
                        Return
                    End If

                    lbData = moReader.ReadBytes(liLen)

                    If lbData.Length < liLen Then
                        Return
                    End If

                    liHashCode = moReader.ReadInt32
                    liCalcCode = Me.CalcChecksum(lbData)
                    If liHashCode <> liCalcCode Then
                        Me.RaiseDisconnected("ProcessBuffer Hash code [" & liHashCode _
                                             & "] does not match calculated hash [" & liCalcCode & "]")
                        Return
                    End If

                    ' The expected sequence number advances only after a whole frame has passed
                    ' every check.
                    mlSeqRec = llSeqNum + 1

                    ' All OK so we remove these bytes from the cache

                    If moReadStream.Length = moReadStream.Position Then

                        moReadStream.SetLength(0)

                    Else

                        ' VB arrays take an upper bound, so this array is one byte longer than the
                        ' remainder. Only liRead bytes, the true remainder, are written back.
                        Dim lbArray(Convert.ToInt32(moReadStream.Length - moReadStream.Position)) As Byte

                        Dim liRead As Integer = moReadStream.Read(lbArray, 0, lbArray.Length)

                        moReadStream.SetLength(0)
                        moReadStream.Write(lbArray, 0, liRead)

                    End If

                End SyncLock

                ' The frame is dispatched outside the lock, so message handling never holds the
                ' read stream.
                ProcessMessage(liMsgType, liMsgVer, lbData)

            Loop

        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region " Receive "

    ''' <summary>
    ''' Builds a message object from the type and version and gives it the payload. An unknown type
    ''' drops the connection. The function's result is not used by ProcessBuffer.
    ''' </summary>
    Private Function ProcessMessage(ByVal piMsgType As Short, ByVal piMsgVer As Short, _
                                       ByVal pbData As Byte()) As Boolean

        'Returns true if able to read message from buffer

        Try
            Dim loMessage As Message = Message.GetMessageFromMessageType(piMsgType, piMsgVer)

            If Not loMessage Is Nothing Then
                loMessage.Bytes = pbData
                ProcessMessage = True
                Me.ReceiveMessage(loMessage)
            Else
                Me.RaiseDisconnected("ProcessMessage: Unrecognised message type: " & piMsgType)
                ProcessMessage = False
            End If

        Catch ex As Exception
            Trace.WriteLine("TraceConnection::ProcessMessage Error: " & ex.ToString, "Trace")
            Me.RaiseDisconnected("ProcessMessage [" & msHostAddress & "] Error: " & ex.ToString)

        End Try
    End Function

    ''' <summary>
    ''' Every message refreshes mdLastMsgReceivedTime, which resets the silence check. Heartbeat
    ''' types are handled here; data messages go out directly only when ready and nothing is already
    ''' held, so they keep their arrival order.
    ''' </summary>
    Protected Sub ReceiveMessage(ByVal poMessage As Message)
        mdLastMsgReceivedTime = Now

        Dim lbHandled As Boolean = False

        Select Case poMessage.MessageType
            Case MessageType.HeartbeatResponse

                Me.ProcessHeartbeatResponse(poMessage)
                lbHandled = True

            Case MessageType.Heartbeat

                Me.ProcessHeartbeat(poMessage)
                lbHandled = True

        End Select

        If Not lbHandled Then

            ' Allow data messages through only when ready.

            Dim lbDirect As Boolean = False

            If mbReadyForMessages AndAlso moPendingMessages.Count = 0 Then
                lbDirect = True

            Else

                SyncLock moPendingMessages.SyncRoot
                    moPendingMessages.Enqueue(poMessage)
                    lbDirect = False
                End SyncLock

                ' More than miMaxNotReadyMessages held (over 100) drops the connection. Until
                ' then, held messages wait for OnTimer to deliver them after ReadyForMessages is
                ' set.
                If moPendingMessages.Count > miMaxNotReadyMessages Then
                    Me.Disconnect()
                    RaiseDisconnected("ReceiveMessage: Exceeded MaxNotReadyMessage limit")
                End If

            End If

            If lbDirect Then
                Me.RaiseMessage(poMessage)
            End If

        End If

    End Sub

    Private Sub RaiseMessage(ByVal poMessage As Message)
    End Sub
#End Region

#Region " Send "

    ''' <summary>
    ''' Appends one frame to the write stream under its lock. A socket send starts only if the
    ''' stream was empty beforehand; otherwise a send is already in flight, and Socket_Write picks
    ''' up the new bytes. Returns True once queued, and False (by default) after an exception.
    ''' </summary>
    Private Function OnSendMessage(ByVal poMessage As Message) As Boolean

        Try
            SyncLock moWriteStream

                moWriteStream.Seek(0, SeekOrigin.End)
                Dim liPosition As Integer = Convert.ToInt32(moWriteStream.Length)

                moWriter.Write(mbBeginString)
                moWriter.Write(mlSeqSend)
                mlSeqSend += 1
                moWriter.Write(CShort(poMessage.MessageType))
                moWriter.Write(poMessage.MessageVersion)
                moWriter.Write(poMessage.Length)
                moWriter.Write(poMessage.Bytes)
                moWriter.Write(Me.CalcChecksum(poMessage.Bytes))

                ' E.g. with an empty stream, a 41-byte frame is sent at once. A second frame
                ' written before that send completes goes to offset 41 and waits for Socket_Write.
                If liPosition = 0 Then
                    Dim liWrote As Integer = Convert.ToInt32(moWriteStream.Length) - liPosition

                    moWriteStream.Seek(liPosition, SeekOrigin.Begin)
                    liWrote = moWriteStream.Read(mbWriteBuffer, 0, mbWriteBuffer.Length)

                    moSocket.BeginSend(mbWriteBuffer, 0, liWrote, SocketFlags.None, AddressOf Socket_Write, Nothing)
                End If
            End SyncLock
            Return True
        Catch ex As Exception
            Trace.WriteLine("TraceConnection::OnSendMessage Error: " & ex.ToString, "Trace")
            Me.RaiseDisconnected("OnSendMessage Error: " & ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Completes a send and cuts the sent bytes from the front of the write stream. If bytes
    ''' remain, it shifts them to offset 0 and sends up to one buffer's worth, so the chain
    ''' continues until the stream is empty.
    ''' </summary>
    Private Sub Socket_Write(ByVal ar As IAsyncResult)
        Try

            Dim liWrote As Integer = moSocket.EndSend(ar)
            If liWrote < 1 Then
                'Conection Closed
                Me.RaiseDisconnected("Socket_Write: No bytes written - Connection Closed")
            Else

                SyncLock moWriteStream

                    ' E.g. 41 bytes sent of an 82-byte stream leaves 41 bytes, which are moved
                    ' down and sent next. Had all 82 been sent, the stream would just be cleared
                    ' and the chain would stop.
                    If liWrote = moWriteStream.Length Then

                        moWriteStream.SetLength(0)

                    Else

                        moWriteStream.Seek(liWrote, SeekOrigin.Begin)
                        Dim lbTempArray(Convert.ToInt32(moWriteStream.Length) - liWrote) As [Byte]

                        Dim liTempCount As Integer
                        liTempCount = moWriteStream.Read(lbTempArray, 0, lbTempArray.Length)

                        moWriteStream.SetLength(0)
                        moWriteStream.Write(lbTempArray, 0, liTempCount)
                        moWriteStream.Seek(0, SeekOrigin.Begin)
                        liTempCount = moWriteStream.Read(mbWriteBuffer, 0, mbWriteBuffer.Length)

                        moSocket.BeginSend(mbWriteBuffer, 0, liTempCount, SocketFlags.None, AddressOf Socket_Write, Nothing)

                    End If

                End SyncLock
            End If

        Catch ex As Exception
            Trace.WriteLine("TraceConnection::Socket_Write Error: " & ex.ToString, "Trace")
            Me.RaiseDisconnected("Socket_Write Error: " & ex.ToString)
        End Try

    End Sub


#End Region

#Region " Properties "

    ''' <summary>
    ''' Gates delivery of incoming data messages. Setting it to True lets the next timer tick
    ''' release anything held in moPendingMessages.
    ''' </summary>
    Public Overridable Property ReadyForMessages() As Boolean
        Get
            Return mbReadyForMessages
        End Get
        Set(ByVal Value As Boolean)
            If mbReadyForMessages <> Value Then
                mbReadyForMessages = Value
            End If
        End Set
    End Property

#End Region

#Region " Heartbeats "

    Private Sub ProcessHeartbeat(ByVal poMessage As Message)

    End Sub

    Private Sub ProcessHeartbeatResponse(ByVal poMessage As Message)

    End Sub

#End Region

#Region " Utility Methods "

    ''' <summary>
    ''' XORs the payload bytes from index 0 up to GetUpperBound(0) - 1 into one byte and widens it
    ''' to Integer. E.g. {1, 2, 3} gives 1 Xor 2 = 3, and an empty array gives 0. Sender and
    ''' receiver both use it, so their results agree.
    ''' </summary>
    Private Function CalcChecksum(ByVal pbBytes As [Byte]()) As Integer

        Dim lbTot As [Byte] = CType(0, [Byte])

        For liIndex As Integer = 0 To (pbBytes.GetUpperBound(0) - 1)
            lbTot = CByte(lbTot Xor pbBytes(liIndex))
        Next

        Return Convert.ToInt32(lbTot)
    End Function
#End Region

#Region "Private Instance Variables"

    ''' <summary>
    ''' Frame start marker; ProcessBuffer drops the connection when incoming bytes do not start with
    ''' it.
    ''' </summary>
    Private Const mcBeginString As String = "8=DALLEDEX|"
    ''' <summary>
    ''' The ASCII bytes of the marker are written raw, with no length prefix, and set how many bytes
    ''' ProcessBuffer reads for the marker.
    ''' </summary>
    Private mbBeginString As [Byte]() = System.Text.Encoding.ASCII.GetBytes(mcBeginString)

    Private msFilename As String
    Private moSocket As Socket
    Private Const mciReadBufferSize As Integer = 100000
    Private Const mciWriteBufferSize As Integer = 100000
    ''' <summary>
    ''' Declared with upper bound 100000, so it holds 100001 bytes; receives fill at most 100000 of
    ''' them.
    ''' </summary>
    Private mbReadBuffer(mciReadBufferSize) As [Byte]
    ''' <summary>
    ''' Send staging buffer; each BeginSend carries at most its full length from the front of the
    ''' write stream.
    ''' </summary>
    Private mbWriteBuffer(mciWriteBufferSize) As [Byte]
    Private moWriter As BinaryWriter
    Private moReader As BinaryReader
    ''' <summary>
    ''' Bytes framed but not yet confirmed sent; the first byte is always the next one to send.
    ''' </summary>
    Private moWriteStream As MemoryStream
    ''' <summary>
    ''' Bytes received but not yet parsed into complete frames.
    ''' </summary>
    Private moReadStream As MemoryStream
    Private mbConnecting As Boolean = False
    ''' <summary>
    ''' Outgoing and expected incoming sequence numbers; both reset to 0 in StartSocket on each new
    ''' connection.
    ''' </summary>
    Private mlSeqSend As Long = 0
    Private mlSeqRec As Long = 0
    Private moConfig As TraceConfiguration
    Private mbConnected As Boolean = False
    Private mdLastConnectionAttempt As Date
    Private mdLastHeartbeatAttempt As Date
    Private mdLastMsgSentTime As Date
    Private mdLastMsgReceivedTime As Date
    Private mbShouldBeConnected As Boolean = False
    Private mbReadyForMessages As Boolean = False
    ''' <summary>
    ''' Incoming data messages held until ReadyForMessages is set; locked on its SyncRoot when
    ''' changed.
    ''' </summary>
    Private moPendingMessages As New Queue
    Private miPendingHeartbeats As Integer = 0
    Private miHeartbeatInterval As Integer
    Private miMaxPendingHeartbeats As Integer
    Private miPingTime As Integer = 0
    Private miMaxNotReadyMessages As Integer

#End Region

End Class

End Namespace
