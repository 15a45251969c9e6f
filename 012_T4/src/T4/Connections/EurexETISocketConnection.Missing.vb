Option Strict On
Option Explicit On

Imports T4.Messages

Namespace T4.Connections

   Partial Public Class EurexETISocketConnection

      ''' <summary>
      ''' Takes one message from the buffer, as OnSendMessage frames it: UInt32 length of the whole
      ''' message, UInt16 template, two spare bytes and the body. The frame is passed on as raw
      ''' data; a length shorter than the header drops the connection.
      ''' </summary>
      Protected Overrides Function ProcessBufferImp() As Boolean
         Dim llStart As Long = moReadStream.Position
         If moReadStream.Length - llStart < 8 Then Return False
         Dim loReader As New System.IO.BinaryReader(moReadStream)
         Dim llLength As Long = loReader.ReadUInt32
         If llLength < 8 Then
            RaiseDisconnected("ProcessBufferImp: Invalid message length [" & llLength & "] received")
            Return False
         End If
         If moReadStream.Length - llStart < llLength Then Return False
         moReadStream.Position = llStart
         ProcessMessage(New MsgRawData(loReader.ReadBytes(CInt(llLength))))
         Return True
      End Function

   End Class

End Namespace
