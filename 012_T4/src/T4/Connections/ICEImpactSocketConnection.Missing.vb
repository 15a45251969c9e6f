Option Strict On
Option Explicit On

Imports System.IO
Imports T4.Messages

Namespace T4.Connections

   Partial Public Class ICEImpactSocketConnection

      ''' <summary>
      ''' Takes one message from the buffer, as OnSendMessage frames it, and passes the frame on as
      ''' raw data.
      ''' </summary>
      Protected Overrides Function ProcessBufferImp() As Boolean
         Dim lbFrame() As Byte = ReadICEFrame(moReadStream)
         If lbFrame Is Nothing Then Return False
         ProcessMessage(New MsgRawData(lbFrame))
         Return True
      End Function

      ''' <summary>
      ''' Returns the next frame, a type byte, a big-endian Int16 body length and the body, and
      ''' moves past it; Nothing when it has not all arrived.
      ''' </summary>
      Friend Shared Function ReadICEFrame(ByVal poStream As MemoryStream) As Byte()
         Dim llStart As Long = poStream.Position
         If poStream.Length - llStart < 3 Then Return Nothing
         Dim lbHeader(2) As Byte
         poStream.Read(lbHeader, 0, 3)
         Dim liFrameLength As Integer = 3 + (CInt(lbHeader(1)) << 8 Or lbHeader(2))
         If poStream.Length - llStart < liFrameLength Then Return Nothing
         Dim lbFrame(liFrameLength - 1) As Byte
         poStream.Position = llStart
         poStream.Read(lbFrame, 0, liFrameLength)
         Return lbFrame
      End Function

   End Class

End Namespace
