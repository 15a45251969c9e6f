Option Strict On
Option Explicit On

Imports T4.Messages

Namespace T4.Connections

   Partial Public Class ICEImpactSSLConnection

      ''' <summary>
      ''' Takes one message from the buffer, as ICEImpactSocketConnection does.
      ''' </summary>
      Protected Overrides Function ProcessBufferImp() As Boolean
         Dim lbFrame() As Byte = ICEImpactSocketConnection.ReadICEFrame(moReadStream)
         If lbFrame Is Nothing Then Return False
         ProcessMessage(New MsgRawData(lbFrame))
         Return True
      End Function

   End Class

End Namespace
