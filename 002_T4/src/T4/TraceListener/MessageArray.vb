' Holds a list of messages and serializes them as one message. The payload is a count followed by
' a header and body for each entry. Building writes each child's type, version, length and bytes,
' and reading each child's Bytes makes the child build its own payload. Parsing reverses this: it
' creates each child through the factory and hands it its slice of bytes, so nested arrays are
' handled by recursion through the same Bytes setter. The XML form wraps each child's ToXML in an
' element named after the array's type.
Imports System.IO
Namespace T4.TraceListener
    'A non-polymorphic array of messages.
    Class MessageArray : Inherits Message
        ''' <summary>
        ''' Adding, removing or clearing entries does not reset the cached bytes, so call Unprepared
        ''' if Bytes was already read.
        ''' </summary>
        Private moCol As New ArrayList
        Public Sub New()
            MyBase.New(MessageType.MessageArray, MessageCategory.Misc)
        End Sub
        ''' <summary>
        ''' Lets a subclass reuse this list layout under a different type code and category.
        ''' </summary>
        Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory)
            MyBase.New(penType, penCategory)
        End Sub
        'Collection.
        Public Overloads Sub Add(ByVal poMessage As Message)
            If poMessage IsNot Nothing Then
                moCol.Add(poMessage)
            End If
        End Sub
        Default Public ReadOnly Property Item(ByVal index As Integer) As Message
            Get
                Return CType(moCol(index), Message)
            End Get
        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Return moCol.Count
            End Get
        End Property
        ''' <summary>
        ''' The enumerator yields entries as Object; callers cast them to Message.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator
            Return moCol.GetEnumerator
        End Function
        Public Sub Remove(ByVal index As Integer)
            moCol.RemoveAt(index)
        End Sub
        Public Sub Clear()
            moCol.Clear()
        End Sub
        '------------------------------------------------------------------------------------------------------
        'Build the data array.
        Protected Overrides Function BuildMessageBytes() As Byte()
            'Already locked by Bytes.
            Dim loStream As New MemoryStream
            Dim loWriter As New BinaryWriter(loStream, System.Text.Encoding.UTF8)
            BaseBuildMessageBytes(loWriter)
            Return loStream.ToArray
        End Function
        ''' <summary>
        ''' The layout is an Int16 count, then for each entry an Int16 type, an Int16 version, an
        ''' Int32 length and the raw bytes. One heartbeat gives 2 + (2 + 2 + 4 + 12) = 22 bytes.
        ''' More than 32767 entries overflows the Short conversion and throws.
        ''' </summary>
        Protected Sub BaseBuildMessageBytes(ByVal poWriter As BinaryWriter)
            'Already locked by BuildMessageBytes.
            poWriter.Write(CType(moCol.Count, Short))
            Dim lbMessage As Message
            For liIndex As Integer = 0 To moCol.Count - 1
                lbMessage = CType(moCol(liIndex), Message)
                poWriter.Write(CType(lbMessage.MessageType, Short))
                poWriter.Write(lbMessage.MessageVersion)
                ' Length reads the child's Bytes first, and the next write returns the same cached
                ' array. BinaryWriter writes a byte array with no length prefix, which is why the
                ' length is written here explicitly.
                poWriter.Write(lbMessage.Length)
                poWriter.Write(lbMessage.Bytes)
            Next
        End Sub
        'Init from data.
        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
            Dim loStream As New MemoryStream(pbData)
            Dim loReader As New BinaryReader(loStream, System.Text.Encoding.UTF8)
            BaseParseMessageBytes(loReader)
        End Sub
        ''' <summary>
        ''' Parsing reads only as far as the count requires, and any trailing bytes are left unread.
        ''' </summary>
        Protected Sub BaseParseMessageBytes(ByVal poReader As BinaryReader)
            'Already locked by ParseMessageBytes.
            'Message count.
            Dim lsCount As Short = poReader.ReadInt16
            moCol.Clear()
            'Read in message data.
            For liIndex As Integer = 0 To lsCount - 1
                'Message data.
                Dim lsMsgType As Short = poReader.ReadInt16
                Dim lsMsgVer As Short = poReader.ReadInt16
                Dim liMsgLength As Integer = poReader.ReadInt32
                ' The body is always read, even for entries that end up skipped, so the reader
                ' stays aligned on the next entry's header.
                Dim lbMsgBytes() As Byte = poReader.ReadBytes(liMsgLength)
                ' A nested MessageArray is built here; any other entry whose type code maps to
                ' Nothing is skipped.
                Dim loMessage As Message = Message.GetMessageFromMessageType(lsMsgType, lsMsgVer)
                If loMessage Is Nothing AndAlso lsMsgType = CType(MessageType.MessageArray, Short) Then loMessage = New MessageArray
                If loMessage IsNot Nothing Then
                    ' This runs the child's ParseMessageBytes; for a nested MessageArray it
                    ' recurses into this method.
                    loMessage.Bytes = lbMsgBytes
                    ' The list was cleared before the loop, so it holds only the parsed messages.
                    moCol.Add(loMessage)
                End If
            Next
        End Sub
        '------------------------------------------------------------------------------------------------------
        'Return a message list as XML.
        Protected Function ListToXML() As String
            Dim lsXML As String = ""
            Dim loMessage As Message
            For liIndex As Integer = 0 To moCol.Count - 1
                loMessage = Me.Item(liIndex)
                lsXML = String.Format("{0}{1}{2}", lsXML, loMessage.ToXML, ControlChars.NewLine)
            Next
            Return lsXML
        End Function
        'Return the collection to an XML string.
        Protected Overrides Function BuildMessageXML() As String
            Return String.Format("<{0}>{1}{2}{3}</{4}>", Me.MessageType.ToString, ControlChars.NewLine, Me.ListToXML, ControlChars.NewLine, Me.MessageType.ToString)
        End Function
    End Class
End Namespace
