Option Strict On
Option Explicit On

Imports System.IO
Imports System.Xml
Imports T4.Messages

Namespace T4.Connections

    Partial Public Class SocketConnection

        ''' <summary>
        ''' Writes the frame that ProcessBufferImp reads: the begin string, Int64 sequence, Int16
        ''' type, Int16 version, Int32 payload length, the payload and the Int32 checksum.
        ''' </summary>
        Protected Overrides Function OnSendMessage(ByVal poMessage As Message) As Boolean
            Try
                Dim lbData() As Byte = poMessage.Bytes
                Dim loStream As New MemoryStream
                Dim loWriter As New BinaryWriter(loStream)
                loWriter.Write(mbBeginString)
                loWriter.Write(mlSeqSend)
                loWriter.Write(CShort(poMessage.MessageType))
                loWriter.Write(poMessage.MessageVersion)
                loWriter.Write(lbData.Length)
                loWriter.Write(lbData)
                loWriter.Write(CalcChecksum(lbData))
                mlSeqSend += 1
                Return OnSendMessageImp(loStream.ToArray)
            Catch ex As Exception
                StandardDisconnectOnError("SocketConnection::OnSendMessage", "Error", ex)
            End Try
            Return False
        End Function

    End Class

    Partial Public Class NtKNConnection2

        ''' <summary>
        ''' Reads one frame as OnSendMessage writes it: six digits giving the count of JSON
        ''' characters, then {"msg_type":..,"sequence_number":..,"values":..}. The values become
        ''' the bytes of a message of the mapped type.
        ''' </summary>
        Protected Overrides Function ProcessBufferImp() As Boolean
            Try
                Dim llStart As Long = moReadStream.Position
                Dim lbCount(5) As Byte
                If moReadStream.Read(lbCount, 0, lbCount.Length) < lbCount.Length Then Return False
                Dim liLength As Integer = Convert.ToInt32(System.Text.Encoding.ASCII.GetString(lbCount))
                Dim lbRest(CInt(moReadStream.Length - moReadStream.Position) - 1) As Byte
                moReadStream.Read(lbRest, 0, lbRest.Length)
                Dim lsRest As String = System.Text.Encoding.UTF8.GetString(lbRest)
                If lsRest.Length < liLength Then Return False
                Dim lsJson As String = lsRest.Substring(0, liLength)
                moReadStream.Position = llStart + lbCount.Length + System.Text.Encoding.UTF8.GetByteCount(lsJson)

                Dim loMsg As XmlNode = GetMsgXML(lsJson).FirstChild
                Dim lsType As String = XMLUtil.GetAttribute(loMsg.SelectSingleNode("Item[@Key='msg_type']"), "Value", "")
                mlSeqRec = Convert.ToInt64(XMLUtil.GetAttribute(loMsg.SelectSingleNode("Item[@Key='sequence_number']"), "Value", "0"))
                Dim liValues As Integer = lsJson.IndexOf("""values"":") + 9
                Dim lsValues As String = lsJson.Substring(liValues, lsJson.LastIndexOf("}"c) - liValues)
                If goSwitchTrace.TraceInfo Then System.Diagnostics.Trace.WriteLine("NtKNConnection2::ProcessBufferImp " + GetDescription() + " " + lsJson, "Connection")
                ProcessMessage(New Message(NtKNToMsgType(lsType), MessageCategory.Misc, 1, System.Text.Encoding.UTF8.GetBytes(lsValues)))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

End Namespace
