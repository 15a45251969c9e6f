Imports System.Configuration
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.MemoryStream
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading
Imports System.TimeZone
Imports System.Web
Imports System.Xml
Imports System.Management
Imports T4.Messages
Imports System.Timers
Imports T4.Connection
Imports T4.Utils

''' <summary>
''' Host connects the API to its trading servers and routes everything that comes back from them.
''' The constructor checks that the native zip and SQLite libraries work, then fetches XML
''' configuration over HTTP (GetServerConfig → GetServerFile → GetServerConfigFile), then builds the
''' market data, account and user lists and the master user. After that it either schedules a
''' NewVersionRequired login failure or opens one or two HostConnections. Connection events are
''' tagged with their connection and either handled at once or queued with a priority.
''' OnReceiveQueue then drains each batch under SyncRoot and dispatches every message by type.
''' EnterLock/ExitLock must be paired by the same thread, and SendMessage picks which connection
''' carries an outgoing message.
''' </summary>
Public Class Host
  Implements System.IDisposable

  ''' <summary>
  ''' Pairs a candidate configuration URL with whether a failed fetch of it is logged at Error level
  ''' (Important) or only at API level by GetServerConfigFile.
  ''' </summary>
  Private Class ServerFile
    Public ReadOnly Filename As String
    Public ReadOnly Important As Boolean
    Public Sub New(ByVal psFilename As String, ByVal pbImportant As Boolean)
      Filename = psFilename
      Important = pbImportant
    End Sub
  End Class


#Region " Events "

  Public Event LoginSuccess()
  ''' <summary>
  ''' Raised from several paths: forwarded from the master user, from the NewVersionRequired timer,
  ''' from ProcessDisconnected with NotConnected, and from OnReceiveQueue with NoResponseFromServer
  ''' when delayed messages keep arriving.
  ''' </summary>
  Public Event LoginFailure(ByVal penReason As LoginResult)
  Public Event Notification(ByVal psText As String, ByVal pbImportant As Boolean, ByVal psExchangeID As String, ByVal psMarketID As String)

#End Region

#Region " Member Variables "

  ''' <summary>
  ''' Holds at most 30 characters, because the constructor truncates it; the same value is sent in
  ''' MsgLogin and used in configuration file names.
  ''' </summary>
  Private msFirm As String
  Private msAppName As String
  Private msAppLicense As String
  ''' <summary>
  ''' Created by UserList.CreateMasterUser in the constructor; its LoginSuccess and LoginFailure
  ''' events are re-raised as this class's events.
  ''' </summary>
  Private WithEvents moMasterUser As User
  ''' <summary>
  ''' Non-empty only when the firm is ADMIN and the app name carried a "|" suffix; in that case
  ''' SetupConnections opens a single connection aimed at this server.
  ''' </summary>
  Private msSpecificServer As String
  ''' <summary>
  ''' moConQuote is only created when the configuration lists both quote-only and exec-only
  ''' connections; otherwise moConMain carries all traffic.
  ''' </summary>
  Private WithEvents moConMain As HostConnection
  Private WithEvents moConQuote As HostConnection
  Private moAccountList As AccountList
  Private moMarketData As MarketData
  Private moPerformance As Performance
  Private moConfig As APIConfiguration
  Private moBrand As New Brand
  Private moPerformanceMonitor As PerformanceMonitor
  ''' <summary>
  ''' One or more base URLs joined by "|"; GetServerFile splits it and tries each base in order.
  ''' </summary>
  Private msServerURL As String
  Private menServer As APIServerType
  ''' <summary>
  ''' The initializer and the constructor both set Host, so the host-wide locking branches in
  ''' OnReceiveQueue and ProcessDisconnected are the ones taken.
  ''' </summary>
  Friend ReadOnly Locking As LockingMode = LockingMode.Host
  ''' <summary>
  ''' Used only when a newer version is required. Raising LoginFailure from this one-shot timer a
  ''' second later, rather than inside the constructor, lets a caller that attaches handlers after
  ''' New still receive it.
  ''' </summary>
  Private WithEvents moNewVersionRequired As System.Timers.Timer
  Private msConnectionDesc As String = ""
  ''' <summary>
  ''' Bandwidth and compression are sent to the servers in MsgConnectionSettings after each master
  ''' login and again whenever SetConnectionSettings is called.
  ''' </summary>
  Private menBandwidth As BandwidthType = 0
  Private mbCompressed As Boolean = False
  Private moUserList As UserList
  ''' <summary>
  ''' Starts True and is cleared after the first master LoginSuccess.
  ''' </summary>
  Private mbFirstConnect As Boolean = True
  ''' <summary>
  ''' Stays Nothing when the UseReceiveQueue setting is "0"; in that case each connection event is
  ''' processed immediately on the thread that raised it.
  ''' </summary>
  Private moReceiveQueue As EventQueue
  Private mbPwdComplexity As Boolean
  ''' <summary>
  ''' Counts messages found more than 30 seconds old in OnReceiveQueue; once it exceeds 5, the host
  ''' disconnects instead of retrying the connections.
  ''' </summary>
  Private mlAPIMessageBacklogFailedCount As Long = 0

  ''' <summary>
  ''' Both values are packed by GetVersion into one comparable Long; the server's value is set on
  ''' each master login response and compared in SupportsSubmission2.
  ''' </summary>
  Private mlServerVersion As Long = 0
  Private mlVersion_4_0_10 As Long
#End Region

#Region " Login Methods "

  ''' <summary>
  ''' Same as the four-argument overload with account subscription turned off.
  ''' </summary>
  Public Shared Function Login(ByVal penServer As APIServerType, ByVal psAppName As String, _
                        ByVal psAppLicense As String) As Host
    Return Login(penServer, psAppName, psAppLicense, False)

  End Function

  ''' <summary>
  ''' Shows the login form and returns whatever Host it produces; any exception is traced, shown to
  ''' the user in a critical message box, and the result is Nothing.
  ''' </summary>
  Public Shared Function Login(ByVal penServer As APIServerType, ByVal psAppName As String, _
                        ByVal psAppLicense As String, ByVal pbSubscribeToAccounts As Boolean) As Host

    Try
      Dim loFrom As New frmLogin
      Login = loFrom.Display(penServer, psAppName, psAppLicense, pbSubscribeToAccounts)


      loFrom.Dispose()
      loFrom = Nothing
    Catch ex As Exception
      Trace.WriteLineIf(goSwitchTrace.TraceError, "Host::Login Error: " & ex.ToString, "Error")
      MsgBox(ResourceManager.GetResourceString("Error occurred while logging in") & ": " & ex.ToString, MsgBoxStyle.Critical, ResourceManager.GetResourceString("Login Error"))
      Return Nothing
    End Try

  End Function

#End Region

#Region " Constructors / Destructor "


  ''' <summary>
  ''' Same as the full constructor with an empty new password, so no password change is requested.
  ''' </summary>
  Public Sub New(ByVal penServer As APIServerType, ByVal psAppName As String, ByVal psAppLicense As String, ByVal psFirm As String, ByVal psUsername As String, ByVal psPassword As String)
    Me.New(penServer, psAppName, psAppLicense, psFirm, psUsername, psPassword, "")
  End Sub

  ''' <summary>
  ''' The order matters: CheckInstall fails fast on missing native libraries, and GetServerConfig
  ''' must fill moConfig before NewVersionRequired and SetupConnections read it. The lists must
  ''' exist before CreateMasterUser, and any failure disposes whatever was built and rethrows.
  ''' </summary>
  Public Sub New(ByVal penServer As APIServerType, ByVal psAppName As String, ByVal psAppLicense As String, ByVal psFirm As String, ByVal psUsername As String, ByVal psPassword As String, ByVal psNewPassword As String)

    Try
      CheckInstall()

      menServer = penServer
      Locking = LockingMode.Host


      ' GetVersion packs "4.0.10" as "00004" & "00000" & "00010", which gives 40000000010; server
      ' versions are compared against this value.
      mlVersion_4_0_10 = GetVersion("4.0.10")

      ' Simulator, Test and Mirror each get one base URL; Live and any other value get two,
      ' separated by "|", which GetServerFile tries in order.
      Select Case menServer
        Case APIServerType.Simulator
          msServerURL = "https://server.sim.platform.example"
        Case APIServerType.Test
          msServerURL = "https://server-test.platform.example"
        Case APIServerType.Mirror
          msServerURL = "https://server-mirror.platform.example"
        Case Else
          msServerURL = "https://server.platform.example|https://www.platform.example"
      End Select

      Trace.WriteLine("Host::New Using ServerURL: " & msServerURL, "API")

      msFirm = Left(psFirm, 30)
      ' Parsing as a Guid makes a malformed license throw FormatException, which disposes the Host
      ' and rethrows. A valid one is normalised to Guid's default hyphenated text.
      msAppLicense = New Guid(psAppLicense).ToString

      ' For the ADMIN firm (any case), an app name such as "App1|srv1" gives msAppName "App1" and
      ' msSpecificServer "srv1". For other firms the whole string, "|" included, is kept as the
      ' name, cut to 30 characters.
      Dim laSplit() As String = Split(psAppName, "|")
      If UCase(msFirm) = "ADMIN" AndAlso laSplit.GetUpperBound(0) > 0 Then
        msAppName = Left(laSplit(0), 30)
        msSpecificServer = laSplit(1)
      Else
        msAppName = Left(psAppName, 30)
        msSpecificServer = ""
      End If

      ' Either sets moConfig with its connection lists or throws, which sends the constructor to
      ' its catch block.
      GetServerConfig(psUsername)

      ' A setting of "0" leaves moReceiveQueue as Nothing; "2" selects EventQueueLockFreeThread.
      ' Any other value, including a missing setting, selects the priority variant. Both queue
      ' types call OnReceiveQueue with batches.
      Select Case ConfigurationManager.AppSettings("UseReceiveQueue")
        Case "0"
        Case "2"
          moReceiveQueue = New EventQueueLockFreeThread(AddressOf OnReceiveQueue)
        Case Else
          moReceiveQueue = New EventQueueLockFreePriorityThread(AddressOf OnReceiveQueue)
      End Select

      moPerformance = New Performance

      moMarketData = New MarketData(Me)
      moAccountList = New AccountList(Me, Nothing)
      moUserList = New UserList(Me)

      moMasterUser = moUserList.CreateMasterUser(psUsername, psPassword, psNewPassword)

      ' When the configured MinVersion is above this assembly's version, no connections are
      ' opened; the one-shot timer (AutoReset False) raises LoginFailure(NewVersionRequired) after
      ' 1000 ms instead.
      If NewVersionRequired Then
        moNewVersionRequired = New System.Timers.Timer
        moNewVersionRequired.Interval = 1000
        moNewVersionRequired.AutoReset = False
        moNewVersionRequired.Start()
      Else
        SetupConnections()
      End If

    Catch ex As Exception
      ' Dispose swallows its own errors, so the original exception is the one rethrown to the
      ' caller.
      Dispose()
      Throw
    End Try


  End Sub

  ''' <summary>
  ''' Exercises both native dependencies once: it compresses a small buffer and opens and closes an
  ''' in-memory SQLite database. Each failure is wrapped in an exception that names the library
  ''' involved.
  ''' </summary>
  Private Sub CheckInstall()
    Try
      ' First test our Zip library.
      Dim lbBytes() As Byte = System.Text.Encoding.ASCII.GetBytes("Hello World")
      ' The compressed result is not used; only whether the call throws matters.
      Dim lbZip() As Byte = ZipUtil.CompressBytes(lbBytes, 1000)
    Catch ex As Exception
      Throw New Exception("Host::CheckInstall Error: zlib1.dll not found or working. Note: This file has different versions with the same name for x86 and x64 environments.", ex)
    End Try

    Try
      ' Now test our SQLite library.
      Dim loSql As New System.Data.SQLite.SQLiteConnection
      loSql.ConnectionString = "Data Source=:memory:;New=True;Compress=False;Synchronous=Off;UTF8Encoding=False;Version=3"
      loSql.Open()
      loSql.Close()
      loSql.Dispose()
    Catch ex As Exception
      Throw New Exception("Host::CheckInstall Error: System.Data.SQLite.40.DLL not found or working. Note: This file has different versions with the same name for x86 and x64 environments.", ex)
    End Try

  End Sub

  ''' <summary>
  ''' Stops the connections first so no new messages are queued, then waits for the receive queue to
  ''' finish before disposing the account list and performance data. Every error is swallowed, so
  ''' partial construction can also be cleaned up here.
  ''' </summary>
  Public Sub Dispose() Implements System.IDisposable.Dispose
    Try

      MarketData.Dispose()

      Disconnect()

      If moReceiveQueue IsNot Nothing Then moReceiveQueue.JoinAndDispose()

      If moAccountList IsNot Nothing Then
        moAccountList.Dispose()
        moAccountList = Nothing
      End If

      If moPerformance IsNot Nothing Then
        moPerformance.Dispose()
        moPerformance = Nothing
      End If

    Catch ex As Exception
    End Try

  End Sub

#End Region

#Region " Message Sending / Receiving "

  ''' <summary>
  ''' Builds the login request from the stored firm, app name and license, the client IP and
  ''' fingerprint, and this assembly's file version. Version is left unset when the assembly has no
  ''' AssemblyFileVersionAttribute.
  ''' </summary>
  Friend Function GenerateLoginMessage() As MsgLogin
    Dim loMessage As New MsgLogin
    loMessage.Firm = msFirm
    loMessage.AppName = msAppName
    loMessage.AppLicense = msAppLicense
    GetClientIPAndMacAddress(loMessage)

    ' Set current version in message

    Dim loAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
    For Each loAttribute As System.Attribute In System.Attribute.GetCustomAttributes(loAssembly)
      If TypeOf loAttribute Is System.Reflection.AssemblyFileVersionAttribute Then
        Dim loVerAttrib As System.Reflection.AssemblyFileVersionAttribute = loAttribute
        loMessage.Version = loVerAttrib.Version
        Exit For
      End If
    Next

    Return loMessage
  End Function

  ''' <summary>
  ''' Naming the thread is wrapped in Try because a thread's Name can only be set once, and timer
  ''' threads are reused. The timer is stopped and released before the event is raised.
  ''' </summary>
  Private Sub moNewVersionRequired_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles moNewVersionRequired.Elapsed
    Try
      System.Threading.Thread.CurrentThread.Name = "Host-NewVersionRequired"
    Catch ex As Exception
    End Try

    moNewVersionRequired.Stop()
    moNewVersionRequired.Dispose()
    moNewVersionRequired = Nothing
    If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Host::moNewVersionRequired_Elapsed raising LoginFailure", "API")
    RaiseEvent LoginFailure(LoginResult.NewVersionRequired)

  End Sub

  ''' <summary>
  ''' Both fields start empty and are filled independently, so a failure in the WMI query does not
  ''' stop the fingerprint lookup. Either one still empty at the end becomes "&lt;unknown&gt;".
  ''' </summary>
  Private Sub GetClientIPAndMacAddress(ByVal poMessage As MsgLogin)

    poMessage.MACAddress = ""
    poMessage.ClientIP = ""
    Try
      Dim loManagement As New ManagementClass("Win32_NetworkAdapterConfiguration")
      For Each loMo As ManagementObject In loManagement.GetInstances
        ' Only IP-enabled adapters with at least one default gateway count; the loop stops at the
        ' first such adapter and takes its first IP address.
        If CBool(loMo("ipEnabled")) Then
          Dim laAddresses() As String = CType(loMo("DefaultIPGateway"), String())
          If laAddresses IsNot Nothing AndAlso laAddresses.Length > 0 Then
            Dim laClientIPs() As String = CType(loMo("IPAddress"), String())
            If laClientIPs.Length > 0 Then
              poMessage.ClientIP = laClientIPs(0)
            End If
            Exit For
          End If
        End If
      Next
    Catch ex As Exception
      Trace.WriteLine("Host::GetClientIPAndMacAddress ManagementClass Error: " & ex.ToString, "API")
    End Try

    Try
      ' MACAddress is filled from FingerPrint.Value rather than from the adapter.
      poMessage.MACAddress = FingerPrint.Value
    Catch ex As Exception
      Trace.WriteLine("Host::GetClientIPAndMacAddress FingerPrint Error: " & ex.ToString, "API")
    End Try

    If String.IsNullOrEmpty(poMessage.ClientIP) Then poMessage.ClientIP = "<unknown>"
    If String.IsNullOrEmpty(poMessage.MACAddress) Then poMessage.MACAddress = "<unknown>"

  End Sub

#End Region

#Region " Communications "

  ''' <summary>
  ''' Existing connections are torn down first. Three layouts are possible: one connection to a
  ''' specific server; an exec-only main connection plus a quote-only connection when both lists are
  ''' non-empty; or one standard connection.
  ''' </summary>
  Private Sub SetupConnections()
    Disconnect()

    If msSpecificServer <> "" Then
      ' A specific server has been specified. We will use just this connection.
      moConMain = New HostConnection(Me, DriverMode.StandardAccount, moConfig.Connections, moConfig.AdminConnections, msSpecificServer)
      moConMain.Start()
    ElseIf moConfig.QuoteOnlyConnections.Count > 0 AndAlso moConfig.ExecOnlyConnections.Count > 0 Then
      ' Only the exec-only main connection receives the admin connection list; the quote
      ' connection gets Nothing.
      moConMain = New HostConnection(Me, DriverMode.ExecOnly, moConfig.ExecOnlyConnections, moConfig.AdminConnections, "")
      moConMain.Start()
      moConQuote = New HostConnection(Me, DriverMode.QuoteOnly, moConfig.QuoteOnlyConnections, Nothing, "")
      moConQuote.Start()
    Else
      moConMain = New HostConnection(Me, DriverMode.StandardAccount, moConfig.Connections, moConfig.AdminConnections, "")
      moConMain.Start()
    End If

  End Sub

  Private Sub OnConnected(ByVal poCon As HostConnection) Handles moConMain.Connected, moConQuote.Connected
    If goSwitchTrace.TraceInfo Then Trace.WriteLine("Host::OnConnected Connected", "API")
  End Sub

  ''' <summary>
  ''' The disconnect is not handled here; it is wrapped in a MsgDisconnecting that carries the
  ''' connection and reason, so it passes through the same queue and lock as other messages.
  ''' OnReceiveQueue then routes it by its message type.
  ''' </summary>
  Private Sub OnDisconnected(ByVal poCon As HostConnection, ByVal psReason As String) Handles moConMain.Disconnected, moConQuote.Disconnected
    If goSwitchTrace.TraceError Then Trace.WriteLine("Host::OnDisconnected Disconnected: " & psReason, "Error")

    Dim loMessage As New MsgDisconnecting
    loMessage.TagData1 = poCon
    loMessage.TagData2 = psReason
    If moReceiveQueue Is Nothing Then
      OnReceiveQueue(New Message() {loMessage})
    Else
      moReceiveQueue.Enqueue(loMessage, 1)
    End If

  End Sub

  ''' <summary>
  ''' Raises NotConnected, then clears only the data that the dropped connection's mode served.
  ''' StandardAccount clears accounts, market data and the monitor; ExecOnly clears accounts;
  ''' QuoteOnly clears market data. When called from OnReceiveQueue the lock is already held, and
  ''' Monitor re-entry lets this nested EnterLock succeed.
  ''' </summary>
  Private Sub ProcessDisconnected(ByVal poMessage As Message)

    Try

      If Locking = LockingMode.Host Then EnterLock("Host::ProcessDisconnected")
      If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Host::ProcessDisconnected raising LoginFailure", "API")
      RaiseEvent LoginFailure(LoginResult.NotConnected)

      Select Case CType(poMessage.TagData1, HostConnection).Mode
        Case DriverMode.StandardAccount
          moAccountList.DeInitialiseConnectionData()
          moMarketData.DeInitialiseConnectionData()
          If moPerformanceMonitor IsNot Nothing Then moPerformanceMonitor.DeInitialiseConnectionData()
        Case DriverMode.ExecOnly
          moAccountList.DeInitialiseConnectionData()
        Case DriverMode.QuoteOnly
          moMarketData.DeInitialiseConnectionData()
      End Select

    Finally
      If Locking = LockingMode.Host Then ExitLock("Host::ProcessDisconnected")
    End Try

  End Sub

  ''' <summary>
  ''' Login responses always get priority 1 and carry their connection in TagData1, which
  ''' ProcessMasterLoginResponse later reads back.
  ''' </summary>
  Private Sub OnLoginResponse(ByVal poCon As HostConnection, ByVal poMessage As MsgLoginResponse) Handles moConMain.LoginResponse, moConQuote.LoginResponse
    poMessage.TagData1 = poCon
    If moReceiveQueue Is Nothing Then
      OnReceiveQueue(New Message() {poMessage})
    Else
      moReceiveQueue.Enqueue(poMessage, 1)
    End If

  End Sub

  ''' <summary>
  ''' Sends the current bandwidth and compression settings to the connection that just logged in,
  ''' records the server version, and then initialises data for that connection's mode. Quote-only
  ''' connections only initialise market data.
  ''' </summary>
  Private Sub ProcessMasterLoginResponse(ByVal poMessage As Message)
    Dim loCon As HostConnection = poMessage.TagData1
    Dim loMessage As New MsgConnectionSettings
    loMessage.Bandwidth = menBandwidth
    loMessage.Compressed = mbCompressed
    loCon.SendMessage(loMessage)

    ' For example, "4.0.12" packs to 40000000012, which is at least 40000000010, so
    ' SupportsSubmission2 returns True; a string with fewer than three parts gives 0.
    mlServerVersion = GetVersion(CType(poMessage, MsgLoginResponse).ServerVersion)
    moMarketData.InitialiseConnectionData(loCon.Mode)
    Select Case loCon.Mode
      Case DriverMode.StandardAccount
        moUserList.ProcessLoginResponse(poMessage)
        moAccountList.InitialiseConnectionData()
        moUserList.InitialiseConnectionData()
        If moPerformanceMonitor IsNot Nothing Then moPerformanceMonitor.InitialiseConnectionData()
      Case DriverMode.ExecOnly
        moUserList.ProcessLoginResponse(poMessage)
        moAccountList.InitialiseConnectionData()
        moUserList.InitialiseConnectionData()
      Case DriverMode.QuoteOnly
        ' Do nothing for now.

    End Select

  End Sub

  ''' <summary>
  ''' Without a queue the message is processed at once. Otherwise the listed market, notification,
  ''' monitoring and trade-request types are queued with 1 and everything else, including account
  ''' and order messages, with 0. How the two levels are ordered is decided by the queue class.
  ''' </summary>
  Private Sub OnMessage(ByVal poCon As HostConnection, ByVal poMessage As T4.Messages.Message) Handles moConMain.Message, moConQuote.Message
    poMessage.TagData1 = poCon
    If moReceiveQueue Is Nothing Then
      OnReceiveQueue(New Message() {poMessage})
    Else
      Select Case poMessage.MessageType
        Case MessageType.MarketOrderChain, _
             MessageType.MarketOrderBook, _
             MessageType.MarketPrice, _
             MessageType.MarketChange, _
             MessageType.MarketResetBuffers, _
             MessageType.MarketExchange, _
             MessageType.MarketAggregatedDepth, _
             MessageType.MarketDepth, _
             MessageType.MarketTrade, _
             MessageType.MarketTradeAggregated, _
             MessageType.MarketVolume, _
             MessageType.MarketBook, _
             MessageType.MarketLevel1Changes, _
             MessageType.MarketHeartbeat
          moReceiveQueue.Enqueue(poMessage, 1)

        Case MessageType.Notification
          moReceiveQueue.Enqueue(poMessage, 1)

        Case MessageType.PerformanceCounter, _
             MessageType.PerformanceUpdate, _
             MessageType.HostingMessage, _
             MessageType.TraceMessage, _
             MessageType.UserLoginAttempts
          moReceiveQueue.Enqueue(poMessage, 1)

        Case MessageType.MarketTradeCondition, _
             MessageType.MarketTradeRequest, _
             MessageType.MarketTradeResponse, _
             MessageType.MarketRequestComplete
          moReceiveQueue.Enqueue(poMessage, 1)

        Case Else
          moReceiveQueue.Enqueue(poMessage, 0)
      End Select
    End If

  End Sub

  ''' <summary>
  ''' Receives either a batch from the queue or a one-element array from a direct call. It takes the
  ''' host lock for the whole batch, checks each message's age, then dispatches it. Each dispatch
  ''' has its own Try, so one failing message does not stop the rest of the batch.
  ''' </summary>
  Private Sub OnReceiveQueue(ByVal poMsgs As ICollection)
    Dim lnMessagesProcessed As Integer = 0

    Dim loTimer As New PerformanceTimer(True)
    Dim lnLockTime As Decimal = 0

    Try
      ' moReceiveQueue is only assigned in the constructor, so this test gives the same answer
      ' here and in the Finally below, and the lock stays balanced.
      If Locking = LockingMode.Host OrElse moReceiveQueue Is Nothing Then
        Dim loLockTimer As New PerformanceTimer(True)
        EnterLock("Host::OnMessage")
        lnLockTime = loLockTimer.ElapsedMilliseconds
        Tracing.Trace("Host::OnReceiveQueue(), Lock acquisition time: {0} ms", lnLockTime)
      End If

      Try
        For Each loMessage As Message In poMsgs

          lnMessagesProcessed += 1

          ''''''''''''''''''''''''''''''''''''''''''''''''''
          ' This section alerts on delayed messages.
          ''''''''''''''''''''''''''''''''''''''''''''''''''

          Dim lnMessageDelayedMs = Convert.ToDouble(loMessage.TagAge)

          ' A message more than 30 s old is treated as a stalled link, and the rest of the batch
          ' is abandoned. The first five times both connections are failed and retried; on the
          ' sixth the host disconnects and raises NoResponseFromServer.
          If lnMessageDelayedMs > 30000 Then
            If goSwitchTrace.TraceError Then
              Trace.WriteLine(String.Format( _
                              "Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}, disconnecting.", _
                              loMessage.MessageType, _
                              lnMessageDelayedMs, _
                              lnMessagesProcessed), _
                              "Error")
            End If

            mlAPIMessageBacklogFailedCount += 1

            If mlAPIMessageBacklogFailedCount > 5 Then
              Disconnect()
              RaiseEvent LoginFailure(LoginResult.NoResponseFromServer)
              Exit For
            End If

            'Fail and retry to close faulty TCP connection.

            If moConMain IsNot Nothing Then moConMain.FailAndRetry()
            If moConQuote IsNot Nothing Then moConQuote.FailAndRetry()

            Exit For

          ElseIf lnMessageDelayedMs > 1000 Then
            ' Moderately delayed
            If goSwitchTrace.TraceWarning Then Trace.WriteLine(String.Format( _
                              "Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2} of {3}", _
                              loMessage.MessageType, _
                              lnMessageDelayedMs, _
                              lnMessagesProcessed, _
                              poMsgs.Count), _
                              "Warning")

          ElseIf lnMessageDelayedMs > 10 Then
            ' Expected if high message throughput.
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format( _
                              "Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2} of {3}", _
                              loMessage.MessageType, _
                              lnMessageDelayedMs, _
                              lnMessagesProcessed, _
                              poMsgs.Count), _
                              "API")

          ElseIf lnMessageDelayedMs > 1 Then
            ' Expected if high message throughput.
            If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format( _
                              "Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2} of {3}", _
                              loMessage.MessageType, _
                              lnMessageDelayedMs, _
                              lnMessagesProcessed, _
                              poMsgs.Count), _
                              "API")

          End If


          Try
          Select Case loMessage.MessageType

            Case MessageType.Disconnected
              ProcessDisconnected(loMessage)

            Case MessageType.LoginResponse
              ' A response goes through the master path when its UserID matches the master user's,
              ' or while the master user has no UserID yet (its first login). Responses for other
              ' users are handed to the user list.
              If CType(loMessage, MsgLoginResponse).UserID = UserID OrElse UserID = "" Then
                ProcessMasterLoginResponse(loMessage)
              Else
                moUserList.ProcessLoginResponse(loMessage)
              End If
            Case MessageType.ChangePasswordResponse
              moUserList.ProcessChangePasswordResponse(loMessage)

            Case MessageType.Notification
              ProcessNotification(loMessage)

            Case MessageType.AccountList
              moUserList.ProcessAccountList(loMessage)

            Case MessageType.AccountList2
              moUserList.ProcessAccountList2(loMessage)

            Case MessageType.AccountListComplete
              moUserList.ProcessAccountListComplete(loMessage)

            Case MessageType.AccountUpdate, MessageType.BulkAccountRow, MessageType.ResetPosition, MessageType.TradeRow, MessageType.AccountPosition, MessageType.PositionRow, MessageType.ResetTrade, MessageType.SubscribeCompleted
              moAccountList.Message(loMessage)
              moPerformance.IncrementAccountUpdates()

            ' Order revise and pull messages are consumed without any action.
            Case MessageType.OrderRevise, MessageType.OrderPull

            Case MessageType.OrderRow, MessageType.OrderMgmt, MessageType.Order, MessageType.OrderUpdate, MessageType.OrderUpdateMulti
              moAccountList.Message(loMessage)
              moPerformance.IncrementOrderUpdates()

            Case MessageType.Exchange, MessageType.MarketBook, MessageType.MarketOrderBook, MessageType.MarketDepth, MessageType.MarketExchange, MessageType.MarketTrade, MessageType.MarketVolume, MessageType.MarketChange, MessageType.MarketOrderChain, MessageType.MarketAggregatedDepth, MessageType.MarketLevel1Changes, MessageType.MarketHeartbeat
              moMarketData.Message(loMessage)
              moPerformance.IncrementMarketUpdates()

            ' These two types are passed on only when they came from a current connection, so ones
            ' still queued from a connection already replaced by Disconnect or SetupConnections
            ' are dropped.
            Case MessageType.MarketResetBuffers, MessageType.MarketTradeAggregated
              If loMessage.TagData1 Is moConMain OrElse loMessage.TagData1 Is moConQuote Then
                moMarketData.Message(loMessage)
                moPerformance.IncrementMarketUpdates()
              End If

            Case MessageType.UserSettings
              moUserList.ProcessUserSettings(loMessage)

            Case MessageType.PerformanceCounter
              ' Monitoring messages are ignored until the PerformanceMonitor property has created
              ' the monitor.
              If moPerformanceMonitor IsNot Nothing Then moPerformanceMonitor.ProcessPerformanceCounter(loMessage)

            Case MessageType.PerformanceUpdate
              If moPerformanceMonitor IsNot Nothing Then moPerformanceMonitor.ProcessPerformanceUpdate(loMessage)

            Case MessageType.HostingMessage, MessageType.TraceMessage, MessageType.UserLoginAttempts

              If moPerformanceMonitor IsNot Nothing Then
                moPerformanceMonitor.ProcessTrace(loMessage)
              End If

            ' Trade condition and request messages are consumed without any action.
            Case MessageType.MarketTradeCondition, MessageType.MarketTradeRequest, MessageType.MarketTradeResponse, MessageType.MarketRequestComplete

            ' Any type not listed above goes to market data, but it is not counted as a market
            ' update.
            Case Else
              moMarketData.Message(loMessage)
          End Select
          Catch ex As Exception
            Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Error: {1}", loMessage.MessageType, ex.ToString), "Error")
          End Try
        Next
      Catch ex As Exception
        Trace.WriteLine(String.Format("Host::OnReceiveQueue Error: {0}", ex.ToString), "Error")

      End Try

    Finally
      If Locking = LockingMode.Host OrElse moReceiveQueue Is Nothing Then ExitLock("Host::OnMessage")
    End Try

    ' Batch durations above 1000 ms are traced as warnings, above 1 ms at info level, and
    ' otherwise only at verbose level.
    If loTimer.StopMilliseconds > 1000 Then
      ' Higher numbers indicate a bottleneck if there is one.

      If goSwitchTrace.TraceWarning Then
        Trace.WriteLine(String.Format("Host::OnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", loTimer.ElapsedMilliseconds, lnMessagesProcessed), "Warning")
      End If

    ElseIf loTimer.ElapsedMilliseconds > 1 Then
      If goSwitchTrace.TraceInfo Then
        Trace.WriteLine(String.Format("Host::OnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", loTimer.ElapsedMilliseconds, lnMessagesProcessed), "Timing")
      End If
    Else
      If goSwitchTrace.TraceVerbose Then
        Trace.WriteLine(String.Format("Host::OnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", loTimer.ElapsedMilliseconds, lnMessagesProcessed), "Timing")
      End If

    End If

  End Sub

  ''' <summary>
  ''' Order submissions use the main connection when it is StandardAccount or All, and otherwise the
  ''' quote connection; in the split layout the main connection is ExecOnly, so orders go to
  ''' moConQuote. Everything else uses moConMain, and False is returned when the chosen connection
  ''' does not exist.
  ''' </summary>
  Friend Function SendMessage(ByVal poMessage As Message, Optional ByVal pbCompressed As Boolean = False) As Boolean
    Dim loCon As HostConnection

    Select Case poMessage.MessageType
      Case MessageType.SubmitOrder
        If moConMain IsNot Nothing AndAlso (moConMain.Mode = DriverMode.StandardAccount OrElse moConMain.Mode = DriverMode.All) Then
          loCon = moConMain
        Else
          loCon = moConQuote
        End If
      Case Else
        loCon = moConMain
    End Select

    If loCon Is Nothing Then
      If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("Host::SendMessage No Connection to send message: {0}", poMessage.MessageType.ToString), "Error")
      Return False
    Else
      Return loCon.SendMessage(poMessage)
    End If

  End Function

  ''' <summary>
  ''' Stops and then disposes each connection, ignoring errors from either step, and clears the
  ''' fields. Calling it with no connections does nothing.
  ''' </summary>
  Friend Sub Disconnect()

    If moConMain IsNot Nothing Then
      Try
        moConMain.Stop()
      Catch ex As Exception
      End Try

      Try
        moConMain.Dispose()
      Catch ex As Exception
      End Try

      moConMain = Nothing
    End If

    If moConQuote IsNot Nothing Then
      Try
        moConQuote.Stop()
      Catch ex As Exception
      End Try

      Try
        moConQuote.Dispose()
      Catch ex As Exception
      End Try

      moConQuote = Nothing
    End If

  End Sub

#End Region

#Region " Properties "

  Public ReadOnly Property Accounts() As AccountList
    Get
      Return moAccountList
    End Get
  End Property

  Public ReadOnly Property Users() As UserList
    Get
      Return moUserList
    End Get
  End Property

  Public ReadOnly Property MarketData() As MarketData
    Get
      Return moMarketData
    End Get
  End Property

  Public ReadOnly Property Firm() As String
    Get
      Return msFirm
    End Get
  End Property

  Public ReadOnly Property AppName() As String
    Get
      Return msAppName
    End Get
  End Property

  Public ReadOnly Property Username() As String
    Get
      Return moMasterUser.Username
    End Get
  End Property

  Public ReadOnly Property UserID() As String
    Get
      Return moMasterUser.UserID
    End Get
  End Property

  Friend ReadOnly Property Performance() As Performance
    Get
      Return moPerformance
    End Get
  End Property

  Friend ReadOnly Property Config() As APIConfiguration
    Get
      Return moConfig
    End Get
  End Property

  ''' <summary>
  ''' True only when at least one connection exists and every existing connection reports that it is
  ''' connected.
  ''' </summary>
  Public ReadOnly Property IsConnected() As Boolean
    Get
      Dim lbConnected As Boolean = (moConMain IsNot Nothing OrElse moConQuote IsNot Nothing)
      If moConMain IsNot Nothing Then lbConnected = lbConnected And moConMain.IsConnected
      If moConQuote IsNot Nothing Then lbConnected = lbConnected And moConQuote.IsConnected
      Return lbConnected
    End Get
  End Property

  ''' <summary>
  ''' Created on first access, and only when the master user is in the Monitor role; until then the
  ''' receive path skips performance and trace messages.
  ''' </summary>
  Public ReadOnly Property PerformanceMonitor() As PerformanceMonitor
    Get
      If moPerformanceMonitor Is Nothing AndAlso IsInRole("Monitor") Then moPerformanceMonitor = New PerformanceMonitor(Me)
      Return moPerformanceMonitor
    End Get
  End Property

  Public Property UserSettings() As XmlDocument
    Get
      Return moMasterUser.UserSettings
    End Get
    Set(ByVal Value As XmlDocument)
      moMasterUser.UserSettings = Value
    End Set
  End Property

  Public ReadOnly Property Brand() As Brand
    Get
      Return moBrand
    End Get
  End Property

  Public ReadOnly Property Roles() As String()
    Get
      Return moMasterUser.Roles
    End Get
  End Property

  Public ReadOnly Property Server() As APIServerType
    Get
      Return menServer
    End Get
  End Property

#End Region

#Region " Version Properties "

  Public ReadOnly Property Version() As String
    Get
      Dim loAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
      Dim lsVersion As String = "0.0.0.0"
      For Each loAttribute As System.Attribute In System.Attribute.GetCustomAttributes(loAssembly)
        If TypeOf loAttribute Is System.Reflection.AssemblyFileVersionAttribute Then
          Dim loVerAttrib As System.Reflection.AssemblyFileVersionAttribute = loAttribute
          lsVersion = loVerAttrib.Version
          Exit For
        End If
      Next

      Return lsVersion
    End Get
  End Property

  Public ReadOnly Property NewVersion() As String
    Get
      ' Unlike the URL properties below, this does not catch errors, so a missing configuration
      ' value propagates to the caller.
      Return Config.NewVerion("Version")
    End Get
  End Property

  Public ReadOnly Property NewVersionURL() As String
    Get
      Try
        Return Config.NewVerion("URL")
      Catch
        Return ""
      End Try
    End Get
  End Property

  Friend ReadOnly Property NewVersionUpgradeURL() As String
    Get
      Try
        Return Config.NewVerion("UpgradeURL")
      Catch
        Return ""
      End Try
    End Get
  End Property

  Public ReadOnly Property NewVersionAvailable() As Boolean
    Get
      Try
        Dim lsURL As String = Config.NewVerion("Version")
        Dim laURL() As String = Split(lsURL, ".")
        Dim lnMajorVer, lnMinorVer, lnBuild As Integer
        Dim loAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim lsVersion As String = "0.0.0.0"
        For Each loAttribute As System.Attribute In System.Attribute.GetCustomAttributes(loAssembly)
          If TypeOf loAttribute Is System.Reflection.AssemblyFileVersionAttribute Then
            Dim loVerAttrib As System.Reflection.AssemblyFileVersionAttribute = loAttribute
            lsVersion = loVerAttrib.Version
            Exit For
          End If
        Next
        Dim laVersion() As String = Split(lsVersion, ".")
        lnMajorVer = Convert.ToInt32(laVersion(0))
        lnMinorVer = Convert.ToInt32(laVersion(1))
        lnBuild = Convert.ToInt32(laVersion(2))
        If Convert.ToInt32(laURL(0)) > lnMajorVer Then
          Return True
        ElseIf Convert.ToInt32(laURL(0)) = lnMajorVer AndAlso Convert.ToInt32(laURL(1)) > lnMinorVer Then
          Return True
        ElseIf Convert.ToInt32(laURL(0)) = lnMajorVer AndAlso Convert.ToInt32(laURL(1)) = lnMinorVer AndAlso Convert.ToInt32(laURL(2)) > lnBuild Then
          Return True
        Else
          Return False
        End If
      Catch
        Return False
      End Try
    End Get

  End Property

  Public ReadOnly Property NewVersionRequired() As Boolean
    Get
      Try
        Dim lsURL As String = Config.NewVerion("MinVersion")
        Dim laURL() As String = Split(lsURL, ".")
        Dim lnMajorVer, lnMinorVer, lnBuild As Integer
        Dim loAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim lsVersion As String = "0.0.0.0"
        For Each loAttribute As System.Attribute In System.Attribute.GetCustomAttributes(loAssembly)
          If TypeOf loAttribute Is System.Reflection.AssemblyFileVersionAttribute Then
            Dim loVerAttrib As System.Reflection.AssemblyFileVersionAttribute = loAttribute
            lsVersion = loVerAttrib.Version
            Exit For
          End If
        Next
        Dim laVersion() As String = Split(lsVersion, ".")
        lnMajorVer = Convert.ToInt32(laVersion(0))
        lnMinorVer = Convert.ToInt32(laVersion(1))
        lnBuild = Convert.ToInt32(laVersion(2))
        If Convert.ToInt32(laURL(0)) > lnMajorVer Then
          Return True
        ElseIf Convert.ToInt32(laURL(0)) = lnMajorVer AndAlso Convert.ToInt32(laURL(1)) > lnMinorVer Then
          Return True
        ElseIf Convert.ToInt32(laURL(0)) = lnMajorVer AndAlso Convert.ToInt32(laURL(1)) = lnMinorVer AndAlso Convert.ToInt32(laURL(2)) > lnBuild Then
          Return True
        Else
          Return False
        End If
      Catch
        Return False
      End Try
    End Get
  End Property

  Public ReadOnly Property FirmURL() As String
    Get
      Return Config.URL
    End Get
  End Property

#End Region

#Region " Connection Properties "

  ''' <summary>
  ''' Falls back to the local clock when there is no main connection.
  ''' </summary>
  Public Function RemoteTime() As Date
    If moConMain Is Nothing Then
      Return Now
    Else
      Return moConMain.RemoteTime
    End If
  End Function

  Public Function RemoteTime(ByVal pdTime As Date) As Date
    If moConMain Is Nothing Then
      Return Now
    Else
      Return moConMain.RemoteTime(pdTime)
    End If
  End Function


  Public ReadOnly Property Bandwidth() As BandwidthType
    Get
      Return menBandwidth
    End Get
  End Property

  Public ReadOnly Property Compressed() As Boolean
    Get
      Return mbCompressed
    End Get
  End Property

#End Region

#Region " Other Publics "

  Friend ReadOnly Property MasterUser() As User
    Get
      Return moMasterUser
    End Get
  End Property

  Public ReadOnly Property ServerName() As String
    Get
      Return moMasterUser.ServerName
    End Get
  End Property


  ''' <summary>
  ''' These password helpers delegate to the master user and depend on the server rules it holds.
  ''' </summary>
  Public Function CheckPasswordComplexity(ByVal psUsername As String, ByVal psNewPassword As String) As String
    Return moMasterUser.CheckPasswordComplexity(psUsername, psNewPassword)
  End Function


  Public Function GetPasswordComplexityDescription() As XmlDocument
    Return moMasterUser.GetPasswordComplexityDescription
  End Function

  Friend Function GetPasswordComplexityDescriptionDisplay() As String
    Return moMasterUser.GetPasswordComplexityDescriptionDisplay
  End Function

#End Region

#Region " Notification "

  Private Sub ProcessNotification(ByVal poMessage As Message)
    Dim loMessage As MsgNotification = poMessage
    If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Host::ProcessNotification Text: {0}, Important: {1}, ExchangeID: {2}, MarketID: {3}", loMessage.Text, loMessage.Important, loMessage.ExchangeID, loMessage.MarketID), "API")
    If goSwitchTrace_Events.TraceVerbose Then Trace.WriteLine("Host::ProcessNotification raising Notification", "API")
    RaiseEvent Notification(loMessage.Text, loMessage.Important, loMessage.ExchangeID, loMessage.MarketID)
  End Sub

#End Region

#Region " User Methods "

  ''' <summary>
  ''' Holds the host lock while it stores the settings and adjusts depth subscriptions for the
  ''' market of every position with a non-zero net. High bandwidth subscribes and other levels
  ''' unsubscribe. The settings are then sent on each existing connection; errors propagate after
  ''' the lock is released.
  ''' </summary>
  Public Function SetConnectionSettings(ByVal penBandwidth As BandwidthType, ByVal pbCompressed As Boolean) As Boolean
    Try
      EnterLock("Host::SetConnectionSettings")

      menBandwidth = penBandwidth
      mbCompressed = pbCompressed

      For Each loAccount As Account In moAccountList
        For Each loPos As Position In loAccount.Positions
          If loPos.Net <> 0 Then
            If menBandwidth = BandwidthType.High Then
              loPos.Market.DepthSubscribe(DepthBuffer.Recent, DepthLevels.Normal)
            Else
              loPos.Market.DepthUnsubscribe()
            End If
          End If
        Next
      Next

      Dim loMessage As New MsgConnectionSettings
      loMessage.Bandwidth = menBandwidth
      loMessage.Compressed = mbCompressed
      If moConMain IsNot Nothing Then moConMain.SendMessage(loMessage)
      If moConQuote IsNot Nothing Then moConQuote.SendMessage(loMessage)
      Return True

    Finally
      ExitLock("Host::SetConnectionSettings")
    End Try

  End Function

  Public Function SaveUserSettings() As Boolean
    Return moMasterUser.SaveUserSettings()
  End Function

  ''' <summary>
  ''' Returns False until the master user has a UserID, so role checks made before login fail.
  ''' </summary>
  Public Function IsInRole(ByVal psRole As String) As Boolean
    If moMasterUser.UserID <> "" Then
      Return moMasterUser.IsInRole(psRole)
    End If

    Return False
  End Function

#End Region

#Region " Config Methods "

  ''' <summary>
  ''' Works in two stages. The firm document's top-level T4API element becomes moConfig, then a
  ''' connection document (from GetServers.aspx when DynamicConnection is set, or from the named
  ''' ConnectionFile) is merged in. Any missing document, failure reason or returned HTML page
  ''' throws.
  ''' </summary>
  Private Sub GetServerConfig(ByVal psUsername As String)
    If goSwitchTrace.TraceInfo Then Trace.WriteLine("Host::GetServerConfig", "API")

    Dim lbHTMLShown As Boolean = False

    Try
      Dim loDoc As XmlDocument = GetServerFile("")
      If Not loDoc Is Nothing Then
        Dim loSH As IConfigurationSectionHandler = New APIConfigurationSectionHandler()

        For Each loNode As XmlNode In loDoc.ChildNodes
          If loNode.NodeType = XmlNodeType.Element Then
            Select Case loNode.Name
              Case "T4API"
                moConfig = loSH.Create(Nothing, Nothing, loNode)
              ' An html element means a web page came back instead of configuration; its message
              ' paragraph, or failing that its title, becomes the exception text.
              Case "html"
                Dim loHTMLMessage As XmlNode = loDoc.SelectSingleNode("//p[@id='apimsg']")
                If loHTMLMessage Is Nothing Then loHTMLMessage = loDoc.SelectSingleNode("//title")
                If loHTMLMessage IsNot Nothing Then
                  Dim lsHTMLMessage As String = loHTMLMessage.InnerText.Trim
                  If goSwitchTrace.TraceError Then Trace.WriteLine("Host::GetServerConfig HTML: " & lsHTMLMessage, "Error")
                  lbHTMLShown = True
                  Throw New Exception(lsHTMLMessage)
                End If
            End Select
          End If
        Next

        If moConfig IsNot Nothing Then
          Dim loConnDoc As XmlDocument = Nothing
          If moConfig.DynamicConnection Then
            ' The firm, user and app are cut to 30, 20 and 30 characters, and the server type is
            ' sent as its integer value.
            loConnDoc = GetServerFile(String.Format("GetServers.aspx?firm={0}&user={1}&app={2}&sys={3}", Left(msFirm, 30), Left(psUsername, 20), Left(msAppName, 30), CInt(menServer)))
          ElseIf moConfig.ConnectionFile <> "" Then
            loConnDoc = GetServerFile(moConfig.ConnectionFile)
          End If
          If loConnDoc IsNot Nothing Then
            For Each loNode As XmlNode In loConnDoc.ChildNodes
              If loNode.NodeType = XmlNodeType.Element Then
                Select Case loNode.Name
                  Case "T4API"
                    ' A non-empty FailReason attribute means the server refused the request, and
                    ' its text is included in the thrown message.
                    Dim lsFail As String = XMLUtil.GetAttribute(loNode, "FailReason", "")
                    If String.IsNullOrEmpty(lsFail) Then
                      moConfig.ProcessConnectionFile(loNode)
                    Else
                      Trace.WriteLine("Host::GetServerConfig Config file request failed: " + lsFail, "Error")
                      Throw New Exception("Unable to get server config detail: " + lsFail)
                    End If
                  Case "html"
                    ' At this stage only the apimsg paragraph is used; a page without it is
                    ' ignored, and the loop continues.
                    Dim loHTMLMessage As XmlNode = loConnDoc.SelectSingleNode("//p[@id='apimsg']")
                    If loHTMLMessage IsNot Nothing Then
                      Dim lsHTMLMessage As String = loHTMLMessage.InnerText.Trim
                      If goSwitchTrace.TraceError Then Trace.WriteLine("Host::GetServerConfig HTML: " & lsHTMLMessage, "Error")
                      lbHTMLShown = True
                      Throw New Exception(lsHTMLMessage)
                    End If
                End Select
              End If
            Next
          Else
            If goSwitchTrace.TraceError Then Trace.WriteLine("Host::GetServerConfig Config file not found", "Error")
            Throw New Exception("Unable to get server config details.")
          End If
          If goSwitchTrace.TraceInfo Then Trace.WriteLine("Host::GetServerConfig NewVersionAvailable: " & CStr(NewVersionAvailable) & ", NewVersionRequired: " & CStr(NewVersionRequired), "API")
        Else
          If goSwitchTrace.TraceError Then Trace.WriteLine("Host::GetServerConfig No T4API node", "Error")
          Throw New Exception("Unable to get server config details.")
        End If
      Else
        If goSwitchTrace.TraceError Then Trace.WriteLine("Host::GetServerConfig Config file not found", "Error")
        Throw New Exception("Unable to get server config details.")
      End If
    Catch ex As Exception
      If goSwitchTrace.TraceError Then Trace.WriteLine("Host::GetServerConfig Error: " & ex.ToString, "Error")
      ' When a server page supplied the message, its text is rethrown as the message so the caller
      ' sees it; other failures get a generic message with the cause as inner exception.
      If lbHTMLShown Then
        Throw New Exception(ex.Message, ex)
      End If
      Throw New Exception("Error getting server config details.", ex)
    End Try

  End Sub

  ''' <summary>
  ''' Builds an ordered list of candidate URLs, fetches them one by one, and returns the first
  ''' response that parses as XML, or Nothing if none does. With an empty filename, each base gets a
  ''' firm-and-app file first and then a firm-only file, which is marked important.
  ''' </summary>
  Private Function GetServerFile(ByVal psFilename As String) As XmlDocument
    Dim loDoc As XmlDocument = Nothing
    Dim lsXML As String = ""

    Dim loServerList As New List(Of ServerFile)
    Dim laServers() As String = Split(msServerURL, "|")
    For Each lsServer As String In laServers
      ' Trailing slashes are removed so joining "/Servers/" never gives a doubled separator. For
      ' firm "Firm1", app "App1" and a Live server this yields base/Servers/Firm1_Live_App1.xml,
      ' then base/Servers/Firm1_Live.xml.
      If Right(lsServer, 1) = "\" OrElse Right(lsServer, 1) = "/" Then lsServer = Left(lsServer, Len(lsServer) - 1)

      If psFilename = "" Then
        Select Case menServer
          Case APIServerType.Live
            loServerList.Add(New ServerFile(String.Format("{0}/Servers/{1}_Live_{2}.xml", lsServer, msFirm, msAppName), False))
            loServerList.Add(New ServerFile(String.Format("{0}/Servers/{1}_Live.xml", lsServer, msFirm), True))
          Case APIServerType.Simulator
            loServerList.Add(New ServerFile(String.Format("{0}/Servers/{1}_Simulator_{2}.xml", lsServer, msFirm, msAppName), False))
            loServerList.Add(New ServerFile(String.Format("{0}/Servers/{1}_Simulator.xml", lsServer, msFirm), True))
          Case APIServerType.Test
            loServerList.Add(New ServerFile(String.Format("{0}/Servers/{1}_Test_{2}.xml", lsServer, msFirm, msAppName), False))
            loServerList.Add(New ServerFile(String.Format("{0}/Servers/{1}_Test.xml", lsServer, msFirm), True))
          Case APIServerType.Mirror
            loServerList.Add(New ServerFile(String.Format("{0}/Servers/{1}_Mirror_{2}.xml", lsServer, msFirm, msAppName), False))
            loServerList.Add(New ServerFile(String.Format("{0}/Servers/{1}_Mirror.xml", lsServer, msFirm), True))
        End Select
      Else
        loServerList.Add(New ServerFile(String.Format("{0}/Servers/{1}", lsServer, psFilename), True))
      End If
    Next

    For Each loServer As ServerFile In loServerList
      lsXML = GetServerConfigFile(loServer.Filename, loServer.Important)
      If lsXML <> "" Then
        Try
          'Try removing anything after a closing block tag, some webservers seem to return the wrong file.
          Dim lnIndex As Integer = lsXML.IndexOf("</T4API>")

          ' For a response like "<T4API>...</T4API>extra", everything after the closing tag is cut
          ' off before parsing; the tag must not start at index 0, and must have trailing text.
          If lnIndex > 0 AndAlso (lnIndex + ("</T4API>".Length) < lsXML.Length) Then
            Dim lsClose As String = lsXML.Substring(0, lnIndex + "</T4API>".Length)
            Trace.WriteLine("Host::GetServerFile Removing content after closing </T4API> tag: " + lsXML.Substring(lnIndex + "</T4API>".Length), "Warning")
            lsXML = lsClose
          End If

          Dim loNewDoc As New XmlDocument
          ' With no resolver, loading the document does not fetch external DTDs or entities.
          loNewDoc.XmlResolver = Nothing
          loNewDoc.LoadXml(lsXML)
          loDoc = loNewDoc
          Exit For
        Catch ex As Exception
          ' A parse failure is logged with the raw text, and the next candidate URL is tried.
          If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("Host::GetServerFile [{0}], XML: [{1}], Error: {2}", loServer.Filename, lsXML, ex.ToString), "Error")
        End Try
      End If
    Next

    Return loDoc

  End Function

  ''' <summary>
  ''' Returns the trimmed response body, or "" on any failure. A failure is logged at Error or API
  ''' level according to pbImportant, and the stream and response are closed either way.
  ''' </summary>
  Private Function GetServerConfigFile(ByVal psURL As String, ByVal pbImportant As Boolean) As String

    If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Host::GetServerConfigFile [{0}]", psURL), "API")

    Dim lsResponse As String = ""
    Dim loResponse As WebResponse = Nothing
    Dim loStream As Stream = Nothing

    Try

      ' Add date stamp to URL to bypass proxy servers and ensure we get the latest version.
      If psURL.Contains("?") Then
        ' The timestamp is appended with "&" when the URL already has a query, such as the
        ' GetServers.aspx request, and with "?" otherwise.
        psURL &= "&"
      Else
        psURL &= "?"
      End If
      psURL &= String.Format("dt={0}", Now.Ticks)

      Dim loRequest As WebRequest = WebRequest.Create(psURL)
      ' Each request is given at most 10 seconds.
      loRequest.Timeout = 10000
      loResponse = loRequest.GetResponse
      loStream = loResponse.GetResponseStream
      Dim loSR As New StreamReader(loStream)
      lsResponse = loSR.ReadToEnd.Trim

    Catch ex As Exception
      If pbImportant Then
        Trace.WriteLine("Host::GetServerConfigFile [" & psURL & "] Error: " & ex.ToString, "Error")
      Else
        Trace.WriteLine("Host::GetServerConfigFile [" & psURL & "] Error: " & ex.ToString, "API")
      End If

    Finally
      If Not loStream Is Nothing Then
        Try
          loStream.Close()
        Catch ex As Exception
        End Try
      End If
      If Not loResponse Is Nothing Then
        Try
          loResponse.Close()
        Catch ex As Exception
        End Try
      End If

    End Try

    Return lsResponse

  End Function

#End Region

#Region " Locking Methods "

  ''' <summary>
  ''' Only Host is used in this class.
  ''' </summary>
  Friend Enum LockingMode
    TreeBeneath = 0
    ObjectOnly = 1
    Host = 2
  End Enum

  Public Sub EnterLock()
    EnterLock("")
  End Sub

  ''' <summary>
  ''' Waits in one-second attempts and never gives up; each failed attempt logs the current owner.
  ''' The timer starts after the first failure, so 1000 is added to the logged wait: the first log
  ''' shows about 1000 ms, and the message switches to Error with the owner's tag once the timer
  ''' passes 5000 ms, about the seventh attempt.
  ''' </summary>
  Public Sub EnterLock(ByVal psTag As String)

    Dim loTimer As PerformanceTimer = Nothing

    While Not Monitor.TryEnter(SyncRoot, 1000)

      If loTimer Is Nothing Then loTimer = New PerformanceTimer(True)

      Dim loOwner = moLockOwner
      Dim lsOwnerStack As String
      Try
        lsOwnerStack = String.Format("[{0}, {1}]", loOwner.GetHashCode.ToString, loOwner.Name)
      Catch ex2 As Exception
        lsOwnerStack = "<error>"
      End Try

      If CInt(loTimer.StopMilliseconds) > 5000 Then
        Trace.WriteLine(String.Format("Host::EnterLock Thread [{0}, {1}] Tag [{2}] unable to obtain lock after {3}ms.{6}Lock owner: {4} {7}{6}My stack: {5}", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, CInt(loTimer.StopMilliseconds) + 1000, lsOwnerStack, "", Environment.NewLine, msLockOwnerTag), "Error")
      Else
        Trace.WriteLine(String.Format("Host::EnterLock Thread [{0}, {1}] Tag [{2}] unable to obtain lock after {3}ms.{5}Lock owner: {4}", Thread.CurrentThread.GetHashCode.ToString, Thread.CurrentThread.Name, psTag, CInt(loTimer.StopMilliseconds) + 1000, lsOwnerStack, Environment.NewLine), "Warning")
      End If

    End While
    ' Owner details are recorded only after the lock is held, for the diagnostics above.
    moLockOwner = Thread.CurrentThread
    msLockOwnerTag = psTag

  End Sub

  Private moLockOwner As Thread   'Only used for tracing. Not reliable.
  Private msLockOwnerTag As String
  ''' <summary>
  ''' The monitor object behind EnterLock and ExitLock; it is public, so outside code that locks it
  ''' directly competes for the same lock.
  ''' </summary>
  Public ReadOnly SyncRoot As New Object

  Public Sub ExitLock()
    ExitLock("")
  End Sub

  ''' <summary>
  ''' Must be called by the thread that holds the lock, once per EnterLock; Monitor.Exit throws
  ''' SynchronizationLockException otherwise. The owner details are cleared before release so the
  ''' next holder sets its own.
  ''' </summary>
  Public Sub ExitLock(ByVal psTag As String)
    moLockOwner = Nothing
    msLockOwnerTag = ""
    Monitor.Exit(SyncRoot)
  End Sub

#End Region

#Region " Login Events "

  ''' <summary>
  ''' The event is raised before mbFirstConnect is cleared, so handlers of the first success still
  ''' see it as True.
  ''' </summary>
  Private Sub moMasterUser_LoginSuccess(ByVal poUser As User) Handles moMasterUser.LoginSuccess
    RaiseEvent LoginSuccess()
    mbFirstConnect = False
  End Sub

  Private Sub moMasterUser_LoginFailure(ByVal poUser As User, ByVal penReason As LoginResult) Handles moMasterUser.LoginFailure
    RaiseEvent LoginFailure(penReason)
  End Sub

#End Region

#Region " Change Password Method"

  ''' <summary>
  ''' Shows the change-password form for the master user and returns its result. With no master
  ''' user, or after an error shown in a message box, the function's default value False is
  ''' returned.
  ''' </summary>
  Public Function ChangePassword() As Boolean
    Try
      Dim loUser As User = MasterUser
      If Not loUser Is Nothing Then
        Dim loFrom As New frmChangePassword
        Dim lbChanged As Boolean = loFrom.Display(Me, MasterUser)
        loFrom.Dispose()
        loFrom = Nothing
        Return lbChanged
      End If
    Catch ex As Exception
      MsgBox(ResourceManager.GetResourceString("Error occurred while changing password") & ": " & ex.ToString, MsgBoxStyle.Critical, ResourceManager.GetResourceString("Password Change Error"))
    End Try
  End Function

#End Region

#Region " Connection Version Compatibility "

  ''' <summary>
  ''' True when the server version recorded at master login is at least 4.0.10; before any login
  ''' mlServerVersion is 0, so it is False.
  ''' </summary>
  Friend Function SupportsSubmission2() As Boolean
    Return mlServerVersion >= mlVersion_4_0_10
  End Function

  ''' <summary>
  ''' Packs the first three numeric parts of a dotted version into one Long, each padded to five
  ''' digits, so a plain comparison orders versions. "4.0.10" becomes 40000000010, and any fourth
  ''' part is ignored. Fewer than three parts return 0, and a non-numeric part throws.
  ''' </summary>
  Private Function GetVersion(ByVal psVersion As String) As Long
    Dim lsVersion() As String = psVersion.Split(".")
    If lsVersion.Length < 3 Then Return 0
    Return Convert.ToInt64( _
                  Format(Convert.ToInt32(lsVersion(0)), "00000") & _
                  Format(Convert.ToInt32(lsVersion(1)), "00000") & _
                  Format(Convert.ToInt32(lsVersion(2)), "00000"))
  End Function

#End Region

End Class
