Imports System.IO
Imports System.Xml
Imports T4.TraceListener
Imports Xunit

Public Class TraceListenerTests

    <Fact>
    Public Sub TraceMessagesAreWrittenToTheTraceFile()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()) & Path.DirectorySeparatorChar
        Try
            Using listener As New T4TraceListener(folder & ",5")
                listener.WriteLine("first <line>", "Error")
                listener.WriteLine("second")
            End Using
            Dim files As String() = Directory.GetFiles(folder, "*.T4TraceLog")
            Assert.Single(files)
            Dim lines As String() = File.ReadAllLines(files(0))
            Assert.Equal(2, lines.Length)
            Dim doc As New XmlDocument()
            doc.LoadXml(lines(0))
            Assert.Equal("first <line>", doc.DocumentElement.GetAttribute("m"))
            Assert.Equal("Error", doc.DocumentElement.GetAttribute("c"))
            Assert.Equal("1", doc.DocumentElement.GetAttribute("s"))
            doc.LoadXml(lines(1))
            Assert.Equal("second", doc.DocumentElement.GetAttribute("m"))
        Finally
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End Try
    End Sub

End Class
