Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports T4.Connections
Imports T4.Messages
Imports Xunit

''' <summary>
''' The transport (part 012): a client connection and a listener on this machine, framed as
''' SocketConnection frames them.
''' </summary>
Public Class ConnectionsTests
    Implements IDisposable

    Private moListener As ConnectionSvr
    Private miPort As Integer
    Private ReadOnly moServerSide As New List(Of Connection)
    Private ReadOnly moReceived As New List(Of Message)
    Private ReadOnly moDisconnects As New List(Of String)
    Private ReadOnly moGotMessage As New AutoResetEvent(False)
    Private ReadOnly moGotDisconnect As New AutoResetEvent(False)

    ''' <summary>
    ''' Listens on a free port of 127.0.0.1, with heartbeats every second.
    ''' </summary>
    Private Sub Listen(ByVal piMaxPendingHeartbeats As Integer)
        Dim loProbe As New TcpListener(IPAddress.Loopback, 0)
        loProbe.Start()
        miPort = CType(loProbe.LocalEndpoint, IPEndPoint).Port
        loProbe.Stop()
        moListener = ConnectionSvr.CreateConnectionSvr(Config("SocketConnectionSvr", piMaxPendingHeartbeats))
        AddHandler moListener.Connection, AddressOf OnServerConnection
        Assert.True(moListener.StartListening())
    End Sub

    Private Function Config(ByVal psType As String, ByVal piMaxPendingHeartbeats As Integer) As ConnectionSvrConfiguration.ConnectionServer
        Dim loSettings As New Hashtable
        loSettings("Type") = psType
        loSettings("HostAddress") = "127.0.0.1:" & miPort
        loSettings("Timer") = "1000"
        loSettings("MaxPendingHeartbeats") = piMaxPendingHeartbeats.ToString
        Return New ConnectionSvrConfiguration.ConnectionServer(loSettings)
    End Function

    ''' <summary>
    ''' The server side answers a login with a login response, as the broker's host does.
    ''' </summary>
    Private Sub OnServerConnection(ByVal poServer As ConnectionSvr, ByVal poConnection As Connection)
        SyncLock moServerSide
            moServerSide.Add(poConnection)
        End SyncLock
        AddHandler poConnection.Message, Sub(poCon As Connection, poMessage As Message)
                                             SyncLock moReceived
                                                 moReceived.Add(poMessage)
                                             End SyncLock
                                             If TypeOf poMessage Is MsgLogin Then
                                                 Dim loResponse As New MsgLoginResponse
                                                 loResponse.UserName = CType(poMessage, MsgLogin).Username
                                                 loResponse.UserID = "U1"
                                                 loResponse.Result = LoginResult.Success
                                                 poCon.SendMessage(loResponse)
                                             End If
                                             moGotMessage.Set()
                                         End Sub
        AddHandler poConnection.Disconnected, Sub(poCon As Connection, psReason As String, ByRef pbRetry As Boolean)
                                                  SyncLock moDisconnects
                                                      moDisconnects.Add(psReason)
                                                  End SyncLock
                                                  moGotDisconnect.Set()
                                              End Sub
        poConnection.ReadyForMessages = True
    End Sub

    <Fact>
    Public Sub ClientLogsInAndHeartbeatsKeepTheLinkUp()
        Listen(3)
        Dim loClient As Connection = Connection.CreateConnection(Config("SocketConnection", 3), True)
        Dim loResponse As MsgLoginResponse = Nothing
        Dim liHeartbeats As Integer = 0
        Dim loConnected As New ManualResetEvent(False)
        Dim loAnswered As New ManualResetEvent(False)
        AddHandler loClient.Connected, Sub(poCon As Connection) loConnected.Set()
        AddHandler loClient.Message, Sub(poCon As Connection, poMessage As Message)
                                         If TypeOf poMessage Is MsgLoginResponse Then
                                             loResponse = CType(poMessage, MsgLoginResponse)
                                             loAnswered.Set()
                                         End If
                                     End Sub
        AddHandler loClient.HeartbeatSendNeeded, Sub(poCon As Connection, poMessage As Message, ByRef pbHandled As Boolean) Interlocked.Increment(liHeartbeats)
        Try
            loClient.ReadyForMessages = True
            loClient.Connect()
            Assert.True(loConnected.WaitOne(5000), "not connected")

            Dim loLogin As New MsgLogin
            loLogin.Firm = "Firm"
            loLogin.Username = "trader"
            loLogin.Password = "secret"
            Assert.True(loClient.SendMessage(loLogin))
            Assert.True(loAnswered.WaitOne(5000), "no login response")
            Assert.Equal("trader", loResponse.UserName)
            Assert.Equal(LoginResult.Success, loResponse.Result)
            Dim loServerLogin As MsgLogin = moReceived.OfType(Of MsgLogin).Single
            Assert.Equal("secret", loServerLogin.Password)

            ' With nothing else sent, the link outlives the three silent seconds it allows only
            ' because each side answers the other's heartbeats.
            Thread.Sleep(5000)
            Assert.True(liHeartbeats >= 2, "heartbeats sent: " & liHeartbeats)
            Assert.True(loClient.IsConnected)
            Assert.Empty(moDisconnects)
        Finally
            loClient.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' A frame whose checksum does not match its payload makes the listener's connection drop the
    ''' link; the same frame with the right checksum is taken.
    ''' </summary>
    <Fact>
    Public Sub FrameWithWrongChecksumIsRefused()
        ' This client answers no heartbeats, so the listener allows it a long silence.
        Listen(30)
        Dim loNotice As New MsgNotification
        loNotice.Text = "hello"
        Using loSocket As New TcpClient()
            loSocket.Connect(IPAddress.Loopback, miPort)
            Dim loStream As NetworkStream = loSocket.GetStream
            loStream.Write(Frame(loNotice, 0, 0), 0, Frame(loNotice, 0, 0).Length)
            Assert.True(moGotMessage.WaitOne(5000), "good frame not taken")
            Assert.Equal("hello", CType(moReceived.Single, MsgNotification).Text)

            loStream.Write(Frame(loNotice, 1, 1), 0, Frame(loNotice, 1, 1).Length)
            Assert.True(moGotDisconnect.WaitOne(5000), "broken frame not refused")
            Assert.Contains("Hash code", moDisconnects.Single)
            ' The listener may still send a heartbeat or its disconnect notice, then it closes.
            loStream.ReadTimeout = 5000
            While loStream.Read(New Byte(1000) {}, 0, 1001) > 0
            End While
        End Using
        Assert.Single(moReceived)
    End Sub

    ''' <summary>
    ''' The client frame: begin string, Int64 sequence, Int16 type, Int16 version, Int32 length,
    ''' payload and Int32 checksum (XOR of the payload bytes but the last), here offset by
    ''' piChecksumError.
    ''' </summary>
    Private Shared Function Frame(ByVal poMessage As Message, ByVal plSequence As Long, ByVal piChecksumError As Integer) As Byte()
        Dim lbData() As Byte = poMessage.Bytes
        Dim lbChecksum As Byte = 0
        For liIndex As Integer = 0 To lbData.Length - 2
            lbChecksum = lbChecksum Xor lbData(liIndex)
        Next
        Dim loStream As New MemoryStream
        Dim loWriter As New BinaryWriter(loStream)
        loWriter.Write(System.Text.Encoding.ASCII.GetBytes("8=T4|"))
        loWriter.Write(plSequence)
        loWriter.Write(CShort(poMessage.MessageType))
        loWriter.Write(poMessage.MessageVersion)
        loWriter.Write(lbData.Length)
        loWriter.Write(lbData)
        loWriter.Write(lbChecksum + piChecksumError)
        Return loStream.ToArray
    End Function

    ''' <summary>
    ''' The received-message queues that connections hand their messages on through.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub JoinAndDisposeDeliversPendingMessagesAndReturns(ByVal pbPriority As Boolean)
        Dim loGot As New List(Of Object)
        Dim loInCallback As New ManualResetEventSlim(False)
        Dim loRelease As New ManualResetEventSlim(False)
        Dim loCallback As DALLEDEX.EventQueue.OnMessages = Sub(poMsgs)
                                                               SyncLock loGot
                                                                   loGot.AddRange(poMsgs.Cast(Of Object))
                                                               End SyncLock
                                                               loInCallback.Set()
                                                               loRelease.Wait(5000)
                                                           End Sub
        Dim loQueue As DALLEDEX.EventQueue = If(pbPriority, CType(New DALLEDEX.EventQueueLockFreePriorityThread(loCallback), DALLEDEX.EventQueue), New DALLEDEX.EventQueueLockFreeThread(loCallback))
        loQueue.Enqueue("a", 0)
        Assert.True(loInCallback.Wait(5000))
        ' Queued while the worker is busy, so its signal merges with the one JoinAndDispose gives.
        loQueue.Enqueue("b", 1)
        ThreadPool.QueueUserWorkItem(Sub(state)
                                         Thread.Sleep(200)
                                         loRelease.Set()
                                     End Sub)
        Dim loTimer As Stopwatch = Stopwatch.StartNew()
        loQueue.JoinAndDispose()
        Assert.True(loTimer.ElapsedMilliseconds < 5000)
        Assert.Equal(New Object() {"a", "b"}, loGot)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If moListener IsNot Nothing Then moListener.Dispose()
        SyncLock moServerSide
            For Each loConnection As Connection In moServerSide
                loConnection.Dispose()
            Next
        End SyncLock
    End Sub

End Class
