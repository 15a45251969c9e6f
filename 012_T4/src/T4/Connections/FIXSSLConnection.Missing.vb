Option Strict On
Option Explicit On

Imports System.IO
Imports T4.Messages

Namespace T4.Connections

   Partial Public Class FIXSSLConnection

      ''' <summary>
      ''' Takes one FIX message from the buffer, as FIXSocketConnection does.
      ''' </summary>
      Protected Overrides Function ProcessBufferImp() As Boolean
         Try
            Dim lbFrame() As Byte = FIXSocketConnection.ReadFIXFrame(moReadStream)
            If lbFrame Is Nothing Then Return False
            ProcessMessage(New MsgRawData(lbFrame))
            Return True
         Catch loEx As InvalidDataException
            RaiseDisconnected("ProcessBufferImp: " & loEx.Message)
            Return False
         End Try
      End Function

   End Class

End Namespace
