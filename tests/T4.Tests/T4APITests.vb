Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Threading
Imports System.Xml
Imports T4.API
Imports T4.Connections
Imports T4.Messages
Imports Xunit

''' <summary>
''' The client API (part 011) from behind its licence check: no licence value exists, so Host is
''' built the way its constructor goes on after that check, and its connection logs in to this
''' test, which plays the broker's host on 127.0.0.1 with part 012's listener and hands the API
''' the server's messages.
''' </summary>
Public Class T4APITests
    Implements IDisposable

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Private moListener As ConnectionSvr
    Private moServer As Connection
    Private ReadOnly moConnected As New ManualResetEvent(False)
    Private ReadOnly moReceived As New List(Of Message)
    Private ReadOnly moGotMessage As New AutoResetEvent(False)
    Private moHost As Host

    Public Sub Dispose() Implements IDisposable.Dispose
        If moHost IsNot Nothing Then moHost.Dispose()
        If moListener IsNot Nothing Then moListener.StopListening()
    End Sub

#Region " The server side "

    Private Function Listen() As Integer
        Dim loProbe As New TcpListener(IPAddress.Loopback, 0)
        loProbe.Start()
        Dim liPort As Integer = CType(loProbe.LocalEndpoint, IPEndPoint).Port
        loProbe.Stop()
        Dim loSettings As New Hashtable
        loSettings("Type") = "SocketConnectionSvr"
        loSettings("HostAddress") = "127.0.0.1:" & liPort
        loSettings("Timer") = "1000"
        moListener = ConnectionSvr.CreateConnectionSvr(New ConnectionSvrConfiguration.ConnectionServer(loSettings))
        AddHandler moListener.Connection, AddressOf OnServerConnection
        Assert.True(moListener.StartListening())
        Return liPort
    End Function

    Private Sub OnServerConnection(ByVal poServer As ConnectionSvr, ByVal poConnection As Connection)
        moServer = poConnection
        AddHandler poConnection.Message, Sub(poCon As Connection, poMessage As Message)
                                             SyncLock moReceived
                                                 moReceived.Add(poMessage)
                                             End SyncLock
                                             moGotMessage.Set()
                                         End Sub
        poConnection.ReadyForMessages = True
        moConnected.Set()
    End Sub

    ''' <summary>
    ''' The next message of a kind that the API has sent to the server.
    ''' </summary>
    Private Function Sent(Of T As Message)(Optional ByVal poWhich As Func(Of T, Boolean) = Nothing) As T
        Dim ldDeadline As Date = Now.AddSeconds(10)
        Do
            SyncLock moReceived
                For Each loMessage As T In moReceived.OfType(Of T)()
                    If poWhich Is Nothing OrElse poWhich(loMessage) Then
                        moReceived.Remove(loMessage)
                        Return loMessage
                    End If
                Next
            End SyncLock
            Assert.True(Now < ldDeadline, "the API sent no " & GetType(T).Name)
            moGotMessage.WaitOne(100)
        Loop
    End Function

    Private Sub Reply(ByVal ParamArray paMessages() As Message)
        For Each loMessage As Message In paMessages
            Assert.True(moServer.SendMessage(loMessage))
        Next
    End Sub

    Private Shared Sub WaitUntil(ByVal poCondition As Func(Of Boolean), ByVal psWhat As String)
        Dim ldDeadline As Date = Now.AddSeconds(10)
        While Not poCondition()
            Assert.True(Now < ldDeadline, psWhat)
            Thread.Sleep(20)
        End While
    End Sub

#End Region

#Region " The client side, behind the licence check "

    ''' <summary>
    ''' A Host whose constructor has run up to the licence check and stopped there, as it must
    ''' with no licence value; the test then goes on with the constructor's remaining steps. The
    ''' server list is the one the configuration service would give, pointing at this machine,
    ''' and there is no receive queue (the "UseReceiveQueue" setting "0").
    ''' </summary>
    Private Function StartHost(ByVal psUsername As String) As Host
        Dim liPort As Integer = Listen()
        Dim loHost As Host = CType(FormatterServices.GetUninitializedObject(GetType(Host)), Host)
        Dim loConstructor As ConstructorInfo = GetType(Host).GetConstructors().Single(Function(c) c.GetParameters().Length = 7)
        Dim loCheck As Exception = Assert.Throws(Of TargetInvocationException)(Sub() loConstructor.Invoke(loHost, New Object() {APIServerType.Simulator, "Tests", "", "Firm", psUsername, "secret", ""}))
        Assert.True(TypeOf loCheck.InnerException Is FormatException, loCheck.InnerException.ToString())

        SetField(loHost, "msAppName", "Tests")
        SetField(loHost, "msSpecificServer", "")
        Dim loConfig As New XmlDocument
        loConfig.LoadXml(String.Format("<T4API URL='http://localhost'><Connections><Local Type='SocketConnection' HostAddress='127.0.0.1:{0}' Description='Local' Timer='1000'/></Connections></T4API>", liPort))
        SetField(loHost, "moConfig", New APIConfigurationSectionHandler().Create(Nothing, Nothing, loConfig.DocumentElement))
        SetField(loHost, "moPerformance", Make("Performance"))
        SetField(loHost, "moMarketData", Make("MarketData", loHost))
        SetField(loHost, "moAccountList", Make("AccountList", loHost, Nothing))
        Dim loUsers As Object = Make("UserList", loHost)
        SetField(loHost, "moUserList", loUsers)
        GetType(Host).GetProperty("moMasterUser", Flags).SetValue(loHost, Invoke(loUsers, "CreateMasterUser", psUsername, "secret", ""))
        moHost = loHost
        Invoke(loHost, "SetupConnections")
        Assert.True(moConnected.WaitOne(10000), "the API did not connect")
        Return loHost
    End Function

    Private Shared Function Make(ByVal psType As String, ByVal ParamArray paArgs() As Object) As Object
        Return Activator.CreateInstance(GetType(Host).Assembly.GetType("T4.API." & psType), Flags, Nothing, paArgs, Nothing)
    End Function

    Private Shared Sub SetField(ByVal poObject As Object, ByVal psName As String, ByVal poValue As Object)
        poObject.GetType().GetField(psName, Flags).SetValue(poObject, poValue)
    End Sub

    Private Shared Function Invoke(ByVal poObject As Object, ByVal psName As String, ByVal ParamArray paArgs() As Object) As Object
        Return poObject.GetType().GetMethod(psName, Flags).Invoke(poObject, paArgs)
    End Function

    Private Shared Function LoginResponse(ByVal poLogin As MsgLogin, ByVal penResult As LoginResult) As MsgLoginResponse
        Dim loResponse As New MsgLoginResponse
        loResponse.UserName = poLogin.Username
        loResponse.UserID = If(penResult = LoginResult.Success, "U1", "")
        loResponse.Result = penResult
        loResponse.Roles = "|Charting|"
        loResponse.ServerName = "Local"
        loResponse.ServerVersion = "4.0.10"
        Return loResponse
    End Function

    ''' <summary>
    ''' A logged in Host: the login response and the user settings have been handed to it.
    ''' </summary>
    Private Function LoggedIn() As Host
        Dim loHost As Host = StartHost("trader")
        Dim lbSuccess As Boolean = False
        AddHandler loHost.LoginSuccess, Sub() lbSuccess = True
        Reply(LoginResponse(Sent(Of MsgLogin)(), LoginResult.Success))
        Dim loSettings As MsgUserSettings = Sent(Of MsgUserSettings)()
        Assert.Equal("U1", loSettings.UserID)
        Reply(New MsgUserSettings With {.UserID = "U1", .Settings = "<Settings Layout='1'/>"})
        WaitUntil(Function() lbSuccess, "LoginSuccess was not raised")
        Return loHost
    End Function

#End Region

    <Fact>
    Public Sub LoginResponseAndUserSettingsRaiseLoginSuccess()
        Dim loHost As Host = StartHost("trader")
        Dim liSuccess As Integer = 0
        AddHandler loHost.LoginSuccess, Sub() Interlocked.Increment(liSuccess)

        Dim loLogin As MsgLogin = Sent(Of MsgLogin)()
        Assert.Equal("Firm", loLogin.Firm)
        Assert.Equal("trader", loLogin.Username)
        Assert.Equal("secret", loLogin.Password)
        Assert.Equal("Tests", loLogin.AppName)
        Assert.True(loLogin.FirstLogin)
        Reply(LoginResponse(loLogin, LoginResult.Success))

        ' The API answers with its connection settings, asks for the user's settings and the
        ' user list, and is logged in only once the settings have come.
        Sent(Of MsgConnectionSettings)()
        Dim loAsk As MsgUserSettings = Sent(Of MsgUserSettings)()
        Assert.Equal("", loAsk.Settings)
        Assert.Equal("U1", Sent(Of MsgAccountList)().UserID)
        Thread.Sleep(200)
        Assert.Equal(0, liSuccess)

        Reply(New MsgUserSettings With {.UserID = "U1", .Settings = "<Settings Layout='1'/>"})
        WaitUntil(Function() liSuccess = 1, "LoginSuccess was not raised")
        Assert.Equal("U1", loHost.UserID)
        Assert.True(loHost.IsInRole("Charting"))
        Assert.Equal("1", loHost.UserSettings.DocumentElement.GetAttribute("Layout"))
    End Sub

    <Fact>
    Public Sub RefusedLoginRaisesLoginFailure()
        Dim loHost As Host = StartHost("trader")
        Dim lbSuccess As Boolean = False
        Dim lenFailure As LoginResult = LoginResult.Success
        AddHandler loHost.LoginSuccess, Sub() lbSuccess = True
        AddHandler loHost.LoginFailure, Sub(penReason As LoginResult) lenFailure = penReason

        Reply(LoginResponse(Sent(Of MsgLogin)(), LoginResult.InvalidUser))
        WaitUntil(Function() lenFailure = LoginResult.InvalidUser, "LoginFailure was not raised")
        Assert.False(lbSuccess)
        Assert.Equal("", loHost.UserID)
    End Sub

End Class
