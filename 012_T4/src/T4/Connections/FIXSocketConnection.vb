' Sends FIX tag=value messages over a plain TCP socket, framed the same way as the SSL variant.
' Begin string, body length (9) and message type (35) fields go before the already encoded body,
' and a checksum field (10) ends the message. Any exception while building or sending disconnects
' through StandardDisconnectOnError.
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

   Public Class FIXSocketConnection
      Inherits BaseSocketConnection

#Region " Member Variables "
      Protected menFixMessageVersion As FixMessageVersion
      ''' <summary>
      ''' The first field of each outgoing message, as set through FixBeginString.
      ''' </summary>
      Protected msFixBegingString As String = "8=FIX.4.2"
#End Region

#Region " Constructor "

      ''' <summary>
      ''' Opens from configuration only; unlike the SSL class, there is no constructor that takes an
      ''' accepted socket.
      ''' </summary>
      Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
         MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue, 1000000, 100000)
         Batching = BatchSetting.None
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

      Protected Overrides Function OnSendMessage(ByVal poMessage As T4.Messages.Message) As Boolean
         Try
            Dim lsMsgType As String = MsgTypeToFIX(poMessage.MessageType)
            ' An empty code from MsgTypeToFIX means the type has no FIX form, so the function
            ' returns False having sent nothing.
            If lsMsgType <> "" Then
               ' Start Message
               Dim loMessage As New Text.StringBuilder
               loMessage.Append(FixBeginString)
               loMessage.Append(ChrW(1))

               ' Body Lenght
               Dim lnLength As Integer = poMessage.Bytes.Length + lsMsgType.Length + 4
               ' The added 4 counts "35=" and the SOH after the type code; e.g. type "0" with a
               ' 20-byte body gives 20 + 1 + 4 = 25.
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
               ' The checksum input is the whole message up to here, so the 10 field must be
               ' appended afterwards.
               lsChecksum = CalcChecksum(lsMsg)
               lsMsg = lsMsg & "10=" & lsChecksum & ChrW(1)

               If goSwitchTrace.TraceInfo Then Trace.WriteLine("FIXSocketConnection::OnSendMessage " & GetDescription() & " " & lsMsg, "Connection")
               Return OnSendMessageImp(System.Text.Encoding.ASCII.GetBytes(lsMsg)) ' returns false if disconnected
            End If
         Catch loEx As Exception
            StandardDisconnectOnError("FIXSocketConnection::OnSendMessage", "Error", loEx)
         End Try
      End Function

#End Region

   End Class

End Namespace
