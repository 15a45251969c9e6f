' Builds FIX tag=value messages for a connection over SSL, opened either from configuration or
' around a socket a server has accepted. OnSendMessage wraps the already encoded body with the
' begin string, body length (9) and message type (35) fields in front and a checksum field (10) at
' the end. Each field ends with the SOH character, and the ASCII bytes are passed to the base send
' path.
Option Strict On
Option Explicit On

Imports System.Text
Imports System.Security.Cryptography
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates

Imports T4.Connections.ConnectionSvrConfiguration
Imports T4.Messages.FIXUtil

Namespace T4.Connections

   Public Class FIXSSLConnection
      Inherits BaseSSLConnection

#Region " Member Variables "
      Protected menFixMessageVersion As FixMessageVersion
      ''' <summary>
      ''' Written verbatim as the first field of every message; the FixBeginString property reads
      ''' and replaces it.
      ''' </summary>
      Protected msFixBegingString As String = "8=FIX.4.2"
#End Region

#Region " Constructor "

      Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
         MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue, 1000000, 100000)
         Batching = BatchSetting.None
      End Sub

      ''' <summary>
      ''' Used for inbound connections: it takes an already accepted socket and the server
      ''' certificate, and, unlike the other constructor, does not set Batching.
      ''' </summary>
      Friend Sub New(ByVal poSocket As Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal poCertificate As X509Certificate, ByVal pbUseReceiveQueue As Boolean)
         MyBase.New(poSocket, poConfig, poCertificate, "Connection", False, pbUseReceiveQueue)
      End Sub

#End Region

#Region " Properties "
      Public Property FixMessageVersion() As FixMessageVersion
         Get
            Return menFixMessageVersion
         End Get
         Set(ByVal value As FixMessageVersion)
            menFixMessageVersion = value
         End Set
      End Property

      Public Property FixBeginString() As String
         Get
            Return msFixBegingString
         End Get
         Set(ByVal psFixBeginString As String)
            msFixBegingString = psFixBeginString
         End Set
      End Property
#End Region

#Region " Overrides "

      ''' <summary>
      ''' Message types with no FIX code from MsgTypeToFIX are skipped, so nothing is sent and the
      ''' function returns the default False.
      ''' </summary>
      Protected Overrides Function OnSendMessage(ByVal poMessage As T4.Messages.Message) As Boolean
         Try
            Dim lsMsgType As String = MsgTypeToFIX(poMessage.MessageType)
            If lsMsgType <> "" Then
               ' Start Message
               Dim loMessage As New Text.StringBuilder
               loMessage.Append(FixBeginString)
               loMessage.Append(ChrW(1))

               ' Body Lenght
               Dim lnLength As Integer = poMessage.Bytes.Length + lsMsgType.Length + 4
               ' The body length covers "35=" (3 chars), the type code, its SOH (1) and the body;
               ' for type "D" and a 50-byte body it is 50 + 1 + 4 = 55.
               loMessage.Append("9=")
               loMessage.Append(lnLength)
               loMessage.Append(ChrW(1))

               'MsgType
               loMessage.Append("35=")
               loMessage.Append(lsMsgType)
               loMessage.Append(ChrW(1))

               ' Contents
               loMessage.Append(System.Text.Encoding.ASCII.GetString(poMessage.Bytes))

               ' Calculate Checksum
               Dim lsChecksum As String
               Dim lsMsg As String = loMessage.ToString
               ' The checksum is computed over everything built so far, begin string and length
               ' included, so the 10 field has to be appended after it.
               lsChecksum = CalcChecksum(lsMsg)
               lsMsg = lsMsg & "10=" & lsChecksum & ChrW(1)

               If goSwitchTrace.TraceInfo Then Trace.WriteLine("FIXSSLConnection::OnSendMessage " & GetDescription() & " " & lsMsg, "Connection")
               Return OnSendMessageImp(System.Text.Encoding.ASCII.GetBytes(lsMsg)) ' returns false if disconnected
            End If
         Catch loEx As Exception
            StandardDisconnectOnError("FIXSSLConnection::OnSendMessage", "Error", loEx)
         End Try
      End Function

#End Region

   End Class

End Namespace
