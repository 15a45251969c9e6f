' Sends each message's bytes unchanged over a plain TCP socket with no added header, so any
' framing must already be in the bytes.
Option Strict On
Option Explicit On

Imports System.Security.Cryptography
Imports System.Collections.Concurrent
Imports System.Net.Sockets

Namespace T4.Connections

   Public Class LiffeXDPSocketConnection
      Inherits BaseSocketConnection

#Region " Constructor "

      Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
         MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue, 250000, 100000)
         Batching = BatchSetting.None
      End Sub

#End Region

#Region " Overrides "

      ''' <summary>
      ''' A failure in the send path goes through StandardDisconnectOnError, and the function then
      ''' returns the default False.
      ''' </summary>
      Protected Overrides Function OnSendMessage(ByVal poMessage As T4.Messages.Message) As Boolean
         Try
            Return OnSendMessageImp(poMessage.Bytes) ' returns false if disconnected
         Catch loEx As Exception
            StandardDisconnectOnError("LiffeXDPSocketConnection::OnSendMessage", "Error", loEx)
         End Try
      End Function

#End Region

   End Class

End Namespace
