Imports System.IO
Imports T4.Messages

Namespace T4.Connections
    Partial Public Class ConnectionLog

        ''' <summary>
        ''' Appends one line per message: UTC time, direction, type, the bytes in Base64 and the
        ''' message as XML, tab-separated. A new file is opened first, and again once the current
        ''' one reaches the maximum size.
        ''' </summary>
        Private Sub WriteItem(ByVal poItem As LogItem)
            Try
                If moFileStream Is Nothing OrElse mlFileSize >= mlMaxFileSize Then NewStream()
                If moFileStream Is Nothing Then Return
                Dim lsData As String = ""
                If poItem.Data IsNot Nothing Then lsData = Convert.ToBase64String(poItem.Data)
                Dim lbLine As Byte() = System.Text.Encoding.UTF8.GetBytes(String.Format("{0:yyyy-MM-dd HH:mm:ss.fff}{1}{2}{1}{3}{1}{4}{1}{5}{6}", poItem.Time, ControlChars.Tab, poItem.Type, poItem.Message.MessageType, lsData, poItem.Message.ToXML, ControlChars.NewLine))
                moFileStream.Write(lbLine, 0, lbLine.Length)
                moFileStream.Flush()
                mlFileSize += lbLine.Length
            Catch ex As Exception
                Trace.WriteLine("ConnectionLog::WriteItem Error: " & ex.ToString, "Error")
            End Try
        End Sub

    End Class
End Namespace
