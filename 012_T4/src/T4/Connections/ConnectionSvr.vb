Option Explicit On
Option Strict On

Imports System.Threading
Imports T4.Messages

Namespace T4.Connections
''' <summary>
''' Treats listening as a one-time check that the configured HostAddress answers a secure GET with a
''' recognisable web reply.
''' </summary>
Public Class WebTestConnectionSvr
    Inherits ConnectionSvr

    Private WithEvents moConnection As Connection
    Private moWait As New AutoResetEvent(False)
    Private moResponse As MsgRawData

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poConfig)
    End Sub
    ''' <summary>
    ''' Returns the result of that single check. OnStopListening has nothing to close.
    ''' </summary>
    Protected Overrides Function OnListen() As Boolean
        Dim sURL As String

        sURL = Config.Item("HostAddress")

        Try
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("WebTestConnectionSvr::OnListen Checking url [{0}]", sURL), "Connection")
            OnListen = GetSSLWebFile(sURL)
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("WebTestConnectionSvr::OnListen Listening on [{0}]", sURL), "Connection")
        Catch ex As Exception
            If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("WebTestConnectionSvr::OnListen [{0}] Error: {1}", sURL, ex.ToString), "EMail")
            Return False
        End Try
    End Function
    Private Function GetSSLWebFile(ByVal psURL As String) As Boolean
        Dim oArgs As Hashtable

        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("WebTestConnectionSvr::GetSSLWebFile [{0}]", psURL), "Connection")

        Try
            Dim sHost As String
            Dim Parts() As String
            Dim sFile As String
            Dim sHeader As String

            ' Splits at the first "/" only: "server/app/start.asp" gives host "server" and file
            ' "app/start.asp". A URL without "/" makes Parts(1) throw, which the Catch below turns
            ' into False.
            Parts = psURL.Split(New Char() {"/"c}, 2)
            sHost = Parts(0) : sFile = Parts(1)

            oArgs = New Hashtable()
            oArgs.Add("Type", "SSLConnectionRaw")
            oArgs.Add("HostAddress", sHost)
            oArgs.Add("Timer", "1000")
            oArgs.Add("MaxPendingHeartbeats", "-1")

            moConnection = T4.Connections.Connection.CreateConnection(oArgs, False)
            ' CreateConnection can return Nothing, which is reported as being unable to create a
            ' connection.
            If moConnection Is Nothing = False Then
                moConnection.Name = "WebTestConnectionSvr"
                moConnection.Batching = T4.Connections.Connection.BatchSetting.None
                moConnection.ReadyForMessages = True
                moWait.Reset()
                moConnection.Connect()
                ' One AutoResetEvent serves both waits. Connected or ConnectFailed sets it, and
                ' after 5 seconds the wait gives up. IsConnected is checked instead of the wait
                ' result, so a timeout and a refused connection both end as "Connect failed".
                moWait.WaitOne(5000, False)
                If moConnection.IsConnected Then
                    sHeader = "GET /" & sFile & " HTTP/1.1" & vbCrLf & _
                              "Host: " & sHost & vbCrLf & _
                              "Connection: keep-alive" & vbCrLf & _
                              "User-Agent: WebTestConnectionSvr" & _
                              vbCrLf & vbCrLf
                    ' Cleared before sending so that a reply left from an earlier check can't pass
                    ' this one.
                    moResponse = Nothing
                    If moConnection.SendMessage(New MsgRawData(sHeader)) Then
                        ' The Message handler sets the event on any message, so an unexpected
                        ' message type ends the wait with moResponse still Nothing. Only the raw
                        ' message stored when the wait ends is validated.
                        moWait.WaitOne(5000, False)

                        'Check that we got a response from the server.
                        If moResponse Is Nothing Then
                            If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("WebTestConnectionSvr::GetSSLWebFile [{0}] No response.", psURL), "Error")
                            Return False
                        End If

                        'Check we got a properly formed HTML response...not just a socket connection!
                        If ValidateHTTP(moResponse.Text) Then
                            'Yeay...everything's fine!
                            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("WebTestConnectionSvr::GetSSLWebFile [{0}] Request succeeded, Bytes received: {1}", psURL, moResponse.Text.Length), "Connection")
                            Return True
                        Else
                            If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("WebTestConnectionSvr::GetSSLWebFile [{0}] Request Failed: [{1}]", psURL, moResponse.Text), "Error")
                            Return False
                        End If
                    Else
                        If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("WebTestConnectionSvr::GetSSLWebFile [{0}] Send failed for host: [{1}]", psURL, sHost), "Error")
                        Return False
                    End If
                Else
                    If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("WebTestConnectionSvr::GetSSLWebFile [{0}] Connect failed for host: [{1}]", psURL, sHost), "Error")
                    Return False
                End If
            Else
                If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("WebTestConnectionSvr::GetSSLWebFile [{0}] Unable to create connection for host: [{1}]", psURL, sHost), "Error")
                Return False
            End If
        Catch ex As Exception
            If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("WebTestConnectionSvr::GetSSLWebFile [{0}] Error: {1}", psURL, ex.ToString), "Error")
            Return False
        Finally
            ' Runs on every exit path, so each check starts with a new connection. Dispose errors
            ' are swallowed so they can't replace the Boolean already being returned.
            If moConnection Is Nothing = False Then
                Try
                    moConnection.Dispose()
                Catch ex As Exception
                End Try
                moConnection = Nothing
            End If
        End Try
    End Function
    Protected Overrides Sub OnStopListening()
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("WebTestConnectionSvr::OnStopListening", "Connection")
    End Sub
    ''' <summary>
    ''' The check is a single request with nothing left open, so this never reports listening.
    ''' </summary>
    Public Overrides ReadOnly Property IsListening() As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' 200 and 302 are accepted on the status alone. Any other status is accepted if "&lt;html&gt;"
    ''' or "&lt;/html&gt;" appears anywhere in the reply, in any case.
    ''' </summary>
    Private Function ValidateHTTP(ByVal Data As String) As Boolean
        Dim sErrCode As String = GetHTTPCode(Data)

        Select Case sErrCode
            Case "200"
                Return True
            Case "302"
                Return True
            Case Else
                If InStr(Data, "<html>", vbTextCompare) > 0 OrElse _
                    InStr(Data, "</html>", vbTextCompare) > 0 Then

                    'ACTUALY, the point is that the startup page appeared...
                    'ie. it is an ASP page
                    'so that a useful test isnt failed...
                    Return True
                End If
        End Select

        Return False
    End Function
    ''' <summary>
    ''' Returns the text between the first and second spaces: "HTTP/1.1 200 OK" gives "200". With
    ''' fewer than two spaces it returns "0", which matches no accepted code.
    ''' </summary>
    Private Function GetHTTPCode(ByVal Data As String) As String
        Dim ErrStart As Integer
        Dim SubData As String

        ErrStart = InStr(Data, " ")
        If ErrStart = 0 Then Return "0"

        SubData = Mid(Data, ErrStart + 1)
        ErrStart = InStr(SubData, " ")
        If ErrStart = 0 Then Return "0"
        Return Mid(SubData, 1, ErrStart - 1)

    End Function

    Private Sub moConnection_Connected(ByVal poConnection As Connection) Handles moConnection.Connected
        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("WebTestConnectionSvr::moConnection_Connected [{0}] Connected", Config.Item("HostAddress")), "Connection")
        moWait.Set()
    End Sub
    ''' <summary>
    ''' pbRetry is left unchanged. Setting the event ends the connect wait early instead of letting
    ''' it run the full 5 seconds.
    ''' </summary>
    Private Sub moConnection_ConnectFailed(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean) Handles moConnection.ConnectFailed
        If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("WebTestConnectionSvr::moConnection_ConnectFailed [{0}] Connect failed: {1}", Config.Item("HostAddress"), psReason), "Error")
        moWait.Set()
    End Sub
    Private Sub moConnection_Message(ByVal poConnection As Connection, ByVal poMessage As Message) Handles moConnection.Message
        Select Case poMessage.MessageType
            Case MessageType.msgRawData
                moResponse = CType(poMessage, MsgRawData)
            Case Else
                If goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("WebTestConnectionSvr::moConnection_Message [{0}] Unexpected message type received: {1}", Config.Item("HostAddress"), poMessage.MessageType), "Error")
        End Select
        moWait.Set()
    End Sub
    ''' <summary>
    ''' pbValid is left as the connection supplied it. Only rejected certificates are logged.
    ''' </summary>
    Private Sub moConnection_Verify(ByVal psRemoteName As String, ByVal psDomainName As String, ByRef pbValid As Boolean) Handles moConnection.Verify
        'Keep the verification result supplied by the connection...
        If Not pbValid AndAlso goSwitchTrace.TraceError Then Trace.WriteLine(String.Format("WebTestConnectionSvr::moConnection_Verify [{0}] Certificate rejected for remote: [{1}] domain: [{2}]", Config.Item("HostAddress"), psRemoteName, psDomainName), "Error")
    End Sub
End Class
Public MustInherit Class ConnectionSvr
    Implements IDisposable

    Public Event Connection(ByVal poConnectionSvr As ConnectionSvr, ByVal poConnection As Connection)
    Public Event ConnectionError(ByVal poConnectionSvr As ConnectionSvr, ByRef Description As String, ByRef Source As String)

    Private moConfig As ConnectionSvrConfiguration.ConnectionServer
    Private mbShouldBeListening As Boolean

    Public MustOverride ReadOnly Property IsListening() As Boolean

    Protected MustOverride Function OnListen() As Boolean
    Protected MustOverride Sub OnStopListening()

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        moConfig = poConfig
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            StopListening()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The flag is set before OnListen, so ShouldBeListening stays True even when OnListen fails.
    ''' An exception is logged and the function returns the Boolean default, False.
    ''' </summary>
    Public Function StartListening() As Boolean
        Try
            mbShouldBeListening = True
            Return OnListen()
        Catch ex As Exception
            If goSwitchTrace.TraceError Then Trace.WriteLine("ConnectionSvr::StartListening Error: " & ex.ToString, "Error")
        End Try
    End Function
    ''' <summary>
    ''' Exceptions are swallowed here, so Dispose never throws from stopping.
    ''' </summary>
    Public Sub StopListening()
        Try
            mbShouldBeListening = False
            OnStopListening()
        Catch ex As Exception
        End Try
    End Sub
    Public ReadOnly Property ShouldBeListening() As Boolean
        Get
            Return mbShouldBeListening
        End Get
    End Property
    Protected Sub RaiseConnection(ByVal poConnection As Connection)
        RaiseEvent Connection(Me, poConnection)
    End Sub
    Protected Sub RaiseConnectionError(ByRef Description As String, ByRef Source As String)
        RaiseEvent ConnectionError(Me, Description, Source)
    End Sub
    Public ReadOnly Property Config() As ConnectionSvrConfiguration.ConnectionServer
        Get
            Return moConfig
        End Get
    End Property
    ''' <summary>
    ''' Type names are matched without regard to case. An unknown type is logged and Nothing is
    ''' returned, so callers must check for Nothing.
    ''' </summary>
    Public Shared Function CreateConnectionSvr(ByVal poConSvr As ConnectionSvrConfiguration.ConnectionServer) As ConnectionSvr
        Dim oRet As ConnectionSvr = Nothing

        Select Case UCase(poConSvr.Item("Type"))
            Case UCase("SocketConnectionSvr")
                oRet = New SocketConnectionSvr(poConSvr)
            Case UCase("SocketConnectionRawSvr")
                oRet = New SocketConnectionRawSvr(poConSvr)
            Case UCase("FIXSSLConnectionSvr")
                oRet = New FIXSSLConnectionSvr(poConSvr)
            Case UCase("SSLConnectionSvr")
                oRet = New SSLConnectionSvr(poConSvr)
            Case UCase("SSLConnectionRawSvr")
                oRet = New SSLConnectionRawSvr(poConSvr)
            Case UCase("WebTestConnectionSvr")
                oRet = New WebTestConnectionSvr(poConSvr)
            Case UCase("WebRedirectConnectionSvr")
                oRet = New WebRedirectConnectionSvr(poConSvr)
            Case Else
                If goSwitchTrace.TraceError Then Trace.WriteLine("ConnectionSvr::CreateConnectionSvr Error: Type [" & poConSvr.Item("Type") & "] not recognised", "Error")
        End Select
        Return oRet
    End Function
End Class
End Namespace
