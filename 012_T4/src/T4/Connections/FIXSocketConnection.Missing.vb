Option Strict On
Option Explicit On

Imports System.IO
Imports T4.Messages
Imports T4.Messages.FIXUtil

Namespace T4.Connections

   Partial Public Class FIXSocketConnection

      ''' <summary>
      ''' Takes one FIX message from the buffer, as OnSendMessage frames it, and passes it on as raw
      ''' data. A frame with a wrong BodyLength tag or CheckSum drops the connection.
      ''' </summary>
      Protected Overrides Function ProcessBufferImp() As Boolean
         Try
            Dim lbFrame() As Byte = ReadFIXFrame(moReadStream)
            If lbFrame Is Nothing Then Return False
            ProcessMessage(New MsgRawData(lbFrame))
            Return True
         Catch loEx As InvalidDataException
            RaiseDisconnected("ProcessBufferImp: " & loEx.Message)
            Return False
         End Try
      End Function

      ''' <summary>
      ''' Returns the next whole frame, begin string to CheckSum, and moves past it; Nothing when the
      ''' buffer does not hold the whole frame yet.
      ''' </summary>
      Friend Shared Function ReadFIXFrame(ByVal poStream As MemoryStream) As Byte()
         Dim lbBuffer() As Byte = poStream.GetBuffer()
         Dim liStart As Integer = CInt(poStream.Position)
         Dim liLength As Integer = CInt(poStream.Length)
         Dim liBeginEnd As Integer = Array.IndexOf(lbBuffer, CByte(1), liStart, liLength - liStart)
         If liBeginEnd < 0 Then Return Nothing
         Dim liLengthEnd As Integer = Array.IndexOf(lbBuffer, CByte(1), liBeginEnd + 1, liLength - liBeginEnd - 1)
         If liLengthEnd < 0 Then Return Nothing
         Dim lsLengthField As String = System.Text.Encoding.ASCII.GetString(lbBuffer, liBeginEnd + 1, liLengthEnd - liBeginEnd - 1)
         Dim liBodyLength As Integer
         If Not lsLengthField.StartsWith("9=") OrElse Not Integer.TryParse(lsLengthField.Substring(2), liBodyLength) Then
            Throw New InvalidDataException("BodyLength expected, but [" & lsLengthField & "] received")
         End If
         ' The body is followed by "10=nnn" and SOH, seven bytes.
         Dim liEnd As Integer = liLengthEnd + 1 + liBodyLength + 7
         If liEnd > liLength Then Return Nothing
         Dim lsFrame As String = System.Text.Encoding.ASCII.GetString(lbBuffer, liStart, liEnd - liStart)
         Dim lsChecked As String = lsFrame.Substring(0, lsFrame.Length - 7)
         If lsFrame.Substring(lsFrame.Length - 7) <> "10=" & CalcChecksum(lsChecked) & ChrW(1) Then
            Throw New InvalidDataException("CheckSum [" & lsFrame.Substring(lsFrame.Length - 7, 6) & "] does not match calculated [" & CalcChecksum(lsChecked) & "]")
         End If
         poStream.Position = liEnd
         Return System.Text.Encoding.ASCII.GetBytes(lsFrame)
      End Function

   End Class

End Namespace
