' Stand-in for the commercial zip library's C1ZipFile and C1ZipEntry that part 013 (T4) reads
' chart data files from. Only what 013 calls is here, over the framework's own zip classes.
Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Compression

Namespace C1.C1Zip

    ''' <summary>
    ''' An open zip file. Entries lists its files; Close releases the file.
    ''' </summary>
    Public Class C1ZipFile

        Private ReadOnly moArchive As ZipArchive
        Private ReadOnly moEntries As New List(Of C1ZipEntry)

        Public Sub New(ByVal psFileName As String)
            moArchive = ZipFile.OpenRead(psFileName)
            For Each loEntry As ZipArchiveEntry In moArchive.Entries
                moEntries.Add(New C1ZipEntry(loEntry))
            Next
        End Sub

        Public ReadOnly Property Entries As IList(Of C1ZipEntry)
            Get
                Return moEntries
            End Get
        End Property

        Public Sub Close()
            moArchive.Dispose()
        End Sub

    End Class

    ''' <summary>
    ''' One file in a C1ZipFile. OpenReader gives its uncompressed bytes.
    ''' </summary>
    Public Class C1ZipEntry

        Private ReadOnly moEntry As ZipArchiveEntry

        Friend Sub New(ByVal poEntry As ZipArchiveEntry)
            moEntry = poEntry
        End Sub

        Public ReadOnly Property FileName As String
            Get
                Return moEntry.FullName
            End Get
        End Property

        Public Function OpenReader() As Stream
            Return moEntry.Open()
        End Function

    End Class

End Namespace
