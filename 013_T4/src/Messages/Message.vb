Imports System.IO
Imports System.Reflection
Imports System.Text

Namespace Messages
    ''' <summary>
    ''' Base for messages with a binary and an XML form. The binary form is built on the first read
    ''' of Bytes and cached, so fields changed after that are not sent. Derived classes write and read their fields
    ''' in WriteFields and ReadFields, always in the same order, with a BinaryWriter over UTF-8:
    ''' strings as length-prefixed UTF-8, enums as Int32, dates as Int64 ticks.
    ''' </summary>
    Public Class Message
        'Status.
        Private menMessageType As MessageType
        Private menMessageCategory As MessageCategory
        Private miMessageVersion As Short
        Private mbPrepared As Boolean = False
        Private mbData As Byte()
        ''' <summary>
        ''' Creation time, so TagAge of a received message is the time it has waited since it was
        ''' read from the wire.
        ''' </summary>
        Private ReadOnly mlCreated As Long = Stopwatch.GetTimestamp
        ''' <summary>
        ''' Guards the build and parse of the cached bytes.
        ''' </summary>
        Public ReadOnly SyncRoot As New Object
        ''' <summary>
        ''' Slots for the receiver's own use, never sent. Host keeps the connection a message came
        ''' from in TagData1.
        ''' </summary>
        Public TagData1 As Object
        Public TagData2 As Object
        'New:
        Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, Optional ByVal piMessageVersion As Short = 1)
            menMessageType = penType
            menMessageCategory = penCategory
            miMessageVersion = piMessageVersion
        End Sub
        'New: directly from the component parts.
        Public Sub New(ByVal penMessageType As MessageType, ByVal penMessageCategory As MessageCategory, ByVal piMessageVersion As Short, ByVal pbData As Byte())
            ' Marked prepared so that the given bytes are returned as they are.
            menMessageType = penMessageType
            menMessageCategory = penMessageCategory
            miMessageVersion = piMessageVersion
            mbData = pbData
            mbPrepared = True
        End Sub
        'Type:
        Public ReadOnly Property MessageType() As MessageType
            Get
                Return menMessageType
            End Get
        End Property
        Public ReadOnly Property MessageCategory() As MessageCategory
            Get
                Return menMessageCategory
            End Get
        End Property
        Public Property MessageVersion() As Short
            Get
                Return miMessageVersion
            End Get
            Set(ByVal piValue As Short)
                miMessageVersion = piValue
            End Set
        End Property
        ''' <summary>
        ''' Milliseconds since the message was created.
        ''' </summary>
        Public ReadOnly Property TagAge() As Double
            Get
                Return (Stopwatch.GetTimestamp - mlCreated) * 1000.0R / Stopwatch.Frequency
            End Get
        End Property
        'Bytes.
        Public Property Bytes() As Byte()
            Get
                SyncLock SyncRoot
                    If Not mbPrepared Then
                        mbData = BuildMessageBytes()
                        mbPrepared = True
                    End If
                End SyncLock
                Return mbData
            End Get
            Set(ByVal pbValue As Byte())
                SyncLock SyncRoot
                    ParseMessageBytes(pbValue)
                    mbData = pbValue
                    mbPrepared = True
                End SyncLock
            End Set
        End Property
        Protected Overridable Function BuildMessageBytes() As Byte()
            Dim loStream As New MemoryStream
            Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)
            WriteFields(loWriter)
            ' Types without fields yield one zero byte, so their Length is 1.
            If loStream.Length = 0 Then loWriter.Write(CByte(0))
            Return loStream.ToArray
        End Function
        Protected Overridable Sub ParseMessageBytes(ByVal pbData As Byte())
            ' Fewer bytes than the fields need makes a read throw EndOfStreamException.
            ReadFields(New BinaryReader(New MemoryStream(pbData), Encoding.UTF8))
        End Sub
        Protected Overridable Sub WriteFields(ByVal poWriter As BinaryWriter)
        End Sub
        Protected Overridable Sub ReadFields(ByVal poReader As BinaryReader)
        End Sub
        'Field helpers, shared with the item classes.
        Friend Shared Sub WriteByteArray(ByVal poWriter As BinaryWriter, ByVal pbValue As Byte())
            ' -1 stands for Nothing.
            If pbValue Is Nothing Then
                poWriter.Write(-1)
            Else
                poWriter.Write(pbValue.Length)
                poWriter.Write(pbValue)
            End If
        End Sub
        Friend Shared Function ReadByteArray(ByVal poReader As BinaryReader) As Byte()
            Dim liLength As Integer = poReader.ReadInt32
            If liLength < 0 Then Return Nothing
            Dim lbData As Byte() = poReader.ReadBytes(liLength)
            If lbData.Length < liLength Then Throw New EndOfStreamException
            Return lbData
        End Function
        Friend Shared Sub WriteMessage(ByVal poWriter As BinaryWriter, ByVal poMessage As Message)
            If poMessage Is Nothing Then
                WriteByteArray(poWriter, Nothing)
            Else
                WriteByteArray(poWriter, poMessage.Bytes)
            End If
        End Sub
        ''' <summary>
        ''' Reads a message written by WriteMessage into poEmpty, or gives Nothing.
        ''' </summary>
        Friend Shared Function ReadMessage(ByVal poReader As BinaryReader, ByVal poEmpty As Message) As Message
            Dim lbData As Byte() = ReadByteArray(poReader)
            If lbData Is Nothing Then Return Nothing
            poEmpty.Bytes = lbData
            Return poEmpty
        End Function
        'XML.
        ''' <summary>
        ''' Gives the element named after the type with one attribute per public field and one
        ''' child element per message or item held in a field.
        ''' </summary>
        Protected Overridable Function BuildMessageXML() As String
            Return FieldsToXML(Me.MessageType.ToString, Me)
        End Function
        Friend Shared Function FieldsToXML(ByVal psName As String, ByVal poItem As Object, Optional ByVal psMoreChildren As String = "") As String
            Dim loAttributes As New StringBuilder
            Dim loChildren As New StringBuilder
            For Each loField As FieldInfo In poItem.GetType.GetFields(BindingFlags.Public Or BindingFlags.Instance)
                Dim loValue As Object = loField.GetValue(poItem)
                If loField.Name = "SyncRoot" OrElse loField.Name.StartsWith("TagData") Then Continue For
                If TypeOf loValue Is Message Then
                    loChildren.Append(CType(loValue, Message).ToXML)
                ElseIf TypeOf loValue Is Byte() Then
                    loAttributes.AppendFormat(" {0}=""{1}""", loField.Name, Convert.ToBase64String(CType(loValue, Byte())))
                ElseIf TypeOf loValue Is ICollection Then
                    For Each loChild As Object In CType(loValue, ICollection)
                        If TypeOf loChild Is Message Then
                            loChildren.Append(CType(loChild, Message).ToXML)
                        ElseIf TypeOf loChild Is String Then
                            loChildren.AppendFormat("<{0} Value=""{1}""/>", loField.Name, System.Security.SecurityElement.Escape(CStr(loChild)))
                        Else
                            loChildren.Append(FieldsToXML(loChild.GetType.Name, loChild))
                        End If
                    Next
                ElseIf loValue IsNot Nothing AndAlso loValue.GetType.IsClass AndAlso Not TypeOf loValue Is String Then
                    loChildren.Append(FieldsToXML(loField.Name, loValue))
                Else
                    loAttributes.AppendFormat(" {0}=""{1}""", loField.Name, System.Security.SecurityElement.Escape(Convert.ToString(loValue, Globalization.CultureInfo.InvariantCulture)))
                End If
            Next
            Return String.Format("<{0}{1}>{2}{3}</{0}>", psName, loAttributes, loChildren, psMoreChildren)
        End Function
        ''' <summary>
        ''' This returns only the type name. Use ToXML for the content.
        ''' </summary>
        Public NotOverridable Overrides Function ToString() As String
            Return menMessageType.ToString
        End Function
        Public Function ToXML() As String
            SyncLock SyncRoot
                Return BuildMessageXML()
            End SyncLock
        End Function
        'Length.
        Public ReadOnly Property Length() As Int32
            Get
                ' Reading the length builds the bytes if they are not yet prepared.
                Return Bytes.Length
            End Get
        End Property
        ''' <summary>
        ''' Maps a wire type code to a message read from pbData. Unknown codes give Nothing, which
        ''' callers must handle; bytes that do not hold the type's fields throw.
        ''' </summary>
        Shared Function GetMessageFromMessageType(ByVal piMsgType As Short, ByVal piMsgVer As Short, ByVal pbData As Byte()) As Message
            Dim loMessage As Message = Message.GetMessageFromMessageType(piMsgType, piMsgVer)
            If loMessage IsNot Nothing Then loMessage.Bytes = pbData
            Return loMessage
        End Function
        ''' <summary>
        ''' Maps a wire type code to an empty instance, or Nothing for a code that names no
        ''' message class.
        ''' </summary>
        Shared Function GetMessageFromMessageType(ByVal piMsgType As Short, ByVal piMsgVer As Short) As Message
            Dim loMessage As Message = NewMessage(CType(piMsgType, MessageType))
            If loMessage IsNot Nothing Then
                ' The version read from the wire replaces the constructor default of 1.
                loMessage.MessageVersion = piMsgVer
            End If
            Return loMessage
        End Function
    End Class
End Namespace
