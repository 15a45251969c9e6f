' Frames outgoing messages for a Eurex ETI socket link by putting an 8-byte header before each
' message body. The header holds a 4-byte length, a 2-byte template number looked up from the
' message type, and 2 spare zero bytes. The framed bytes go to the base send path, and any failure
' while framing or sending disconnects the connection.
Option Strict On
Option Explicit On

Imports System.Security.Cryptography
Imports System.Collections.Concurrent
Imports System.Net.Sockets


Namespace T4.Connections

   Public Class EurexETISocketConnection
      Inherits BaseSocketConnection

#Region " Constructor "

      Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
         MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue, 250000, 100000)
         Batching = BatchSetting.None
      End Sub

#End Region

#Region " Overrides "
      ''' <summary>
      ''' When the connection is not ready for messages, the function ends without a Return, so it
      ''' sends nothing and returns False.
      ''' </summary>
      Protected Overrides Function OnSendMessage(ByVal poMessage As T4.Messages.Message) As Boolean
         If ReadyForMessages Then
            Try
               Dim loStream As New System.IO.MemoryStream
               Dim loWriter As New System.IO.BinaryWriter(loStream)
               ' Add message lenght
               Dim lnTemplate As UInt16 = 0
               lnTemplate = Convert.ToUInt16(Messages.EurexETI.GetTemplateForMessageType(poMessage.MessageType))
               ' The length counts the header too, so a 100-byte body is written with length 108;
               ' BinaryWriter stores both integers little-endian.
               loWriter.Write(Convert.ToUInt32(poMessage.Bytes.Length + 8))
               ' Add in template number
               loWriter.Write(lnTemplate)
               ' Add in 2 bytes of spare
               loWriter.Write(Convert.ToUInt16(0))
               ' Write out the message
               loWriter.Write(poMessage.Bytes)
               Return OnSendMessageImp(loStream.ToArray()) ' returns false if disconnected
            Catch loEx As Exception
               StandardDisconnectOnError("EurexETISocketConnection::OnSendMessage", "Error", loEx)
            End Try
         End If
      End Function

#End Region

   End Class

End Namespace
