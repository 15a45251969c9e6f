Imports T4.Messages
Imports System.IO

Namespace T4.Connections

    Partial Public Class SSLConnection

        ''' <summary>
        ''' Writes the frame that ProcessBufferImp reads: Int32 sequence, Int16 type, Int16 version,
        ''' Int32 payload length, the payload and the Int32 checksum.
        ''' </summary>
        Protected Overrides Function OnSendMessage(ByVal poMessage As Message) As Boolean
            Try
                Dim lbData() As Byte = poMessage.Bytes
                Dim loStream As New MemoryStream
                Dim loWriter As New BinaryWriter(loStream)
                loWriter.Write(miSeqSend)
                loWriter.Write(CShort(poMessage.MessageType))
                loWriter.Write(poMessage.MessageVersion)
                loWriter.Write(lbData.Length)
                loWriter.Write(lbData)
                loWriter.Write(CalcChecksum(lbData))
                miSeqSend += 1
                Return OnSendMessageImp(loStream.ToArray)
            Catch loEx As Exception
                StandardDisconnectOnError("SSLConnection::OnSendMessage", "Error", loEx)
            End Try
            Return False
        End Function

    End Class

End Namespace
