Option Strict On
Option Explicit On

Imports System
Imports System.IO
Imports System.Net
Imports System.Collections.Concurrent
Imports Microsoft.VisualBasic
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms

Imports T4.Connections.ConnectionSvrConfiguration


Namespace T4.Connections

   Public Class FIXSSLConnectionSvr
      Inherits ConnectionSvr

#Region " Member Variables "

      ''' <summary>
      ''' The listening socket; OnListen replaces it, and it is set to Nothing when listening stops
      ''' or fails.
      ''' </summary>
      Private moSocket As Socket
      Private mbIsListening As Boolean = False
      ''' <summary>
      ''' Loaded by OnListen; while it is Nothing, accepted sockets are closed instead of becoming
      ''' connections.
      ''' </summary>
      Private moCertificate As X509Certificate = Nothing

#End Region

#Region " Constructor "

      Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
         MyBase.New(poConfig)
      End Sub

#End Region

#Region " Overrides "

      ''' <summary>
      ''' HostAddress has the form host:port:certificateFile, with an optional fourth part as the
      ''' certificate password, e.g. "host:9000:server.pfx:pw". The socket binds to IPAddress.Any on
      ''' that port.
      ''' </summary>
      Protected Overrides Function OnListen() As Boolean
         Dim lsHostAddress As String = Config("HostAddress")
         ' Traces in this method use this copy, so the password part shows as ****.
         Dim lsTraceAddress As String = HideCertificatePassword(lsHostAddress)
         Try
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("FIXSSLConnectionSvr::OnListen Going to Listen on " & lsTraceAddress, "Connection")

            ' expected form is ip_address:port:certificate_file_location
            ' if there is a optional 4 entry it is taken as the password to the certificate file
            Dim larParts() As String = Strings.Split(lsHostAddress, ":")
            Dim lsHost As String = larParts(0)
            ' A missing or non-numeric port throws here and lands in the Catch, which closes any
            ' socket and returns False.
            Dim lsPort As Integer = Convert.ToInt32(larParts(1))
            Dim lsCertificateFile As String = larParts(2)
            Dim lsCertificatePassword As String = ""
            If larParts.Length > 3 Then
               lsCertificatePassword = larParts(3)
            End If


            ' Look for certificate 
            If Strings.Right(System.Windows.Forms.Application.StartupPath, 1) <> "\" Then
               lsCertificateFile = System.Windows.Forms.Application.StartupPath & "\" & lsCertificateFile
            Else
               lsCertificateFile = System.Windows.Forms.Application.StartupPath & lsCertificateFile
            End If

            ' A missing certificate file is only traced and listening still starts; while
            ' moCertificate is Nothing, Socket_Accept closes each accepted socket.
            If System.IO.File.Exists(lsCertificateFile) Then
               If lsCertificatePassword <> "" Then
                  moCertificate = New X509Certificate(lsCertificateFile, lsCertificatePassword)
               Else
                  moCertificate = New X509Certificate(lsCertificateFile)
               End If

               If moCertificate Is Nothing Then
                  If goSwitchTrace.TraceError Then Trace.WriteLine("FIXSSLConnectionSvr::OnListen Certificate file does not contain any server certificates", "EMail")
               Else
                  If goSwitchTrace.TraceInfo Then Trace.WriteLine("FIXSSLConnectionSvr::OnListen Using Certificate: " & moCertificate.ToString(True), "Connection")
               End If
            Else
               If goSwitchTrace.TraceError Then Trace.WriteLine("FIXSSLConnectionSvr::OnListen No certificate found", "EMail")
            End If

            Dim loEndPoint As New IPEndPoint(System.Net.IPAddress.Any, lsPort)
            moSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            moSocket.Bind(loEndPoint)
            moSocket.Listen(1000) ' Max pending set at 1000 to allow for stress test
            ' Only one accept is queued here; Socket_Accept queues each following one.
            moSocket.BeginAccept(New AsyncCallback(AddressOf Socket_Accept), Nothing)
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("FIXSSLConnectionSvr::OnListen Listening on " & lsTraceAddress, "Connection")
            mbIsListening = True
         Catch loEx As Exception
            If goSwitchTrace.TraceError Then Trace.WriteLine("FIXSSLConnectionSvr::OnListen [" & lsTraceAddress & "] Error: " & loEx.ToString, "EMail")
            mbIsListening = False
            ' Closing the partly set up socket is best-effort: an error from Close is ignored and
            ' the field is cleared either way.
            Try
               If moSocket IsNot Nothing Then
                  moSocket.Close()
               End If
            Catch
            Finally
               moSocket = Nothing
            End Try
         End Try

         Return mbIsListening
      End Function

      ''' <summary>
      ''' Closing the socket completes the pending BeginAccept, and EndAccept then throws inside
      ''' Socket_Accept, which stops re-arming.
      ''' </summary>
      Protected Overrides Sub OnStopListening()
         If goSwitchTrace.TraceInfo Then Trace.WriteLine("FIXSSLConnectionSvr::OnStopListening", "Connection")
         Try
            If moSocket IsNot Nothing Then
               moSocket.Close()
               moSocket = Nothing
            End If
         Catch
         End Try
         mbIsListening = False
      End Sub

      Public Overrides ReadOnly Property IsListening() As Boolean
         Get
            Return mbIsListening
         End Get
      End Property

      ''' <summary>
      ''' Runs as the callback of each completed accept. Sockets accepted after ShouldBeListening
      ''' turns false are closed, and new connections get no receive queue (False).
      ''' </summary>
      Private Sub Socket_Accept(ByVal ar As IAsyncResult)
         Try
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("FIXSSLConnectionSvr::Socket_Accept New Connection", "Connection")
            Dim loNewSocket As Socket = moSocket.EndAccept(ar)
            If ShouldBeListening Then
               If loNewSocket IsNot Nothing Then
                  If moCertificate IsNot Nothing Then
                     Dim loConnection As Connection = New FIXSSLConnection2(loNewSocket, Config, moCertificate, False)
                     If goSwitchTrace.TraceInfo Then Trace.WriteLine("FIXSSLConnectionSvr::Socket_Accept New Connection from " & loConnection.HostAddress, "Connection")
                     RaiseConnection(loConnection)
                  Else
                     If goSwitchTrace.TraceError Then Trace.WriteLine("FIXSSLConnectionSvr::Socket_Accept No Certificate is loaded", "Error")
                     loNewSocket.Close()
                  End If
               Else
                  If goSwitchTrace.TraceError Then Trace.WriteLine("FIXSSLConnectionSvr::Socket_Accept No Socket was obtained", "Error")
               End If
            ElseIf loNewSocket IsNot Nothing Then
               loNewSocket.Close()
            End If
         Catch loEx As Exception
            If ShouldBeListening Then
               If goSwitchTrace.TraceError Then Trace.WriteLine("FIXSSLConnectionSvr::Socket_Accept Error: " & loEx.ToString, "Connection")
            End If
         Finally
            ' Re-arming in Finally keeps accepting after an error on one connection; after a stop,
            ' errors are not traced and no new accept is queued.
            If ShouldBeListening Then
               moSocket.BeginAccept(New AsyncCallback(AddressOf Socket_Accept), Nothing)
            End If
         End Try
      End Sub

#End Region

#Region " Private "

      ' Returns the host address with the optional certificate password hidden
      Private Shared Function HideCertificatePassword(ByVal psHostAddress As String) As String
         ' Keeps the first three parts and replaces the rest with ****, so
         ' "host:9000:server.pfx:pw" becomes "host:9000:server.pfx:****"; strings with three or
         ' fewer parts come back unchanged.
         Dim larParts() As String = Strings.Split(psHostAddress, ":")
         If larParts.Length > 3 Then
            Return String.Join(":", larParts, 0, 3) & ":****"
         End If
         Return psHostAddress
      End Function

#End Region

   End Class

End Namespace
