Option Strict On
Option Explicit On

Imports System.IO
Imports T4.Messages

Namespace T4.Connections

   Partial Public Class LiffeXDPSocketConnection

      ''' <summary>
      ''' OnSendMessage adds no framing, so everything buffered becomes one raw message, as in
      ''' SocketConnectionRaw.
      ''' </summary>
      Protected Overrides Function ProcessBufferImp() As Boolean
         Dim loMsg As New MsgRawData(moReadStream.ToArray)
         moReadStream.Seek(0, SeekOrigin.End)
         ProcessMessage(loMsg)
         Return True
      End Function

   End Class

End Namespace
