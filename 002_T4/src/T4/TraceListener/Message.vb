' Defines the message type codes and a base message that keeps a cached serialized byte form of
' itself. Subclasses supply BuildMessageBytes and ParseMessageBytes. The Bytes getter builds the
' bytes lazily under SyncRoot and keeps them until Unprepared clears the flag, and the setter
' parses incoming bytes into the subclass fields before caching them. GetMessageFromMessageType
' turns a numeric type code into an empty instance, so a reader can create the right subclass
' before assigning its Bytes. ToXML takes the same lock as the byte paths.
Namespace T4.TraceListener
    ''' <summary>
    ''' MessageArray writes these values into its stream as Int16 type codes, so changing one
    ''' changes the stored byte format.
    ''' </summary>
    Enum MessageType
        Heartbeat = 0
        HeartbeatResponse = 1

        MessageArray = 50

        TraceSubscribe = 70
        TraceMessage = 71
    End Enum
    Enum MessageCategory
        Misc = 0
    End Enum
    Class Message
        'Status.
        Private menMessageType As MessageType
        Private menMessageCategory As MessageCategory
        Private miMessageVersion As Short
        ''' <summary>
        ''' When False, the next Bytes read rebuilds mbData from the current fields; when True, the
        ''' cached array is returned as is.
        ''' </summary>
        Private mbPrepared As Boolean = False
        Private mbData As Byte()
        ''' <summary>
        ''' The clone constructor, Bytes, Unprepared and ToXML all lock this object, so building,
        ''' parsing and cache resets do not interleave on one instance.
        ''' </summary>
        Public ReadOnly SyncRoot As New Object
        'New:
        Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, Optional ByVal piMessageVersion As Short = 1)
            menMessageType = penType
            menMessageCategory = penCategory
            miMessageVersion = piMessageVersion
        End Sub
        'New: clone.
        Public Sub New(ByVal poMessage As Message)
            SyncLock poMessage.SyncRoot
                menMessageType = poMessage.MessageType
                menMessageCategory = poMessage.MessageCategory
                miMessageVersion = poMessage.MessageVersion
                Bytes = poMessage.Bytes
            End SyncLock
        End Sub
        'New: directly from the component parts.
        Public Sub New(ByVal penMessageType As MessageType, ByVal penMessageCategory As MessageCategory, ByVal piMessageVersion As Short, ByVal pbData As Byte())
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
        ''' <summary>
        ''' This is writable so the factory can stamp a version read from a stream. Changing it does
        ''' not clear Prepared.
        ''' </summary>
        Public Property MessageVersion() As Short
            Get
                Return miMessageVersion
            End Get
            Set(ByVal piValue As Short)
                miMessageVersion = piValue
            End Set
        End Property
        Public ReadOnly Property Prepared() As Boolean
            Get
                Return mbPrepared
            End Get
        End Property
        ''' <summary>
        ''' Call this after changing a subclass's fields once Bytes has been read, because the
        ''' property setters do not reset the cache themselves.
        ''' </summary>
        Public Sub Unprepared()
            SyncLock SyncRoot
                mbPrepared = False
            End SyncLock
        End Sub
        'Bytes.
        Public Property Bytes() As Byte()
            Get
                SyncLock SyncRoot
                    Try
                        If Not mbPrepared Then
                            mbData = BuildMessageBytes()
                            mbPrepared = True
                        End If
                    Catch ex As Exception
                        Throw ex
                    End Try
                End SyncLock
                Return mbData
            End Get
            Set(ByVal pbValue As Byte())
                ' mbData is assigned only after parsing succeeds, so if the parse throws, the
                ' cached array and mbPrepared keep their old values.
                SyncLock SyncRoot
                    Try
                        ParseMessageBytes(pbValue)
                        mbData = pbValue
                        mbPrepared = True
                    Catch ex As Exception
                        Throw ex
                    End Try
                End SyncLock
            End Set
        End Property
        ''' <summary>
        ''' The default payload is a single zero byte, so a base Message reports a Length of 1.
        ''' </summary>
        Protected Overridable Function BuildMessageBytes() As Byte()
            Dim lbData(0) As Byte
            lbData(0) = 0
            Return lbData
        End Function
        ''' <summary>
        ''' The base ignores its input, so assigning Bytes only caches the array.
        ''' </summary>
        Protected Overridable Sub ParseMessageBytes(ByVal pbData As Byte())
        End Sub
        'XML.
        Protected Overridable Function BuildMessageXML() As String
            Return ""
        End Function
        ''' <summary>
        ''' It is sealed so every message prints its type name, for example "TraceMessage".
        ''' </summary>
        Public NotOverridable Overrides Function ToString() As String
            Return menMessageType.ToString
        End Function
        ''' <summary>
        ''' The base BuildMessageXML returns an empty string, so only subclasses that override it
        ''' produce markup.
        ''' </summary>
        Public Function ToXML() As String
            Dim lsXML As String
            SyncLock SyncRoot
                lsXML = BuildMessageXML()
                Return lsXML
            End SyncLock
        End Function
        'Length.
        Public ReadOnly Property Length() As Int32
            Get
                Return Bytes.Length
            End Get
        End Property
        Shared Function GetMessageFromMessageType(ByVal penMsgType As MessageType, ByVal piMsgVer As Short) As Message
            Return Message.GetMessageFromMessageType(CShort(penMsgType), piMsgVer)
        End Function
        ''' <summary>
        ''' Only Heartbeat, HeartbeatResponse and TraceMessage are mapped; MessageArray,
        ''' TraceSubscribe and unknown codes return Nothing, which callers must check. For example,
        ''' code 71 with version 2 gives an unprepared MsgTraceMessage whose MessageVersion is 2.
        ''' </summary>
        Shared Function GetMessageFromMessageType(ByVal piMsgType As Short, ByVal piMsgVer As Short) As Message
            Dim loMessage As Message
            Select Case piMsgType
                Case MessageType.Heartbeat
                    loMessage = New MsgHeartbeat
                Case MessageType.HeartbeatResponse
                    loMessage = New MsgHeartbeatResponse
                Case MessageType.TraceMessage
                    loMessage = New MsgTraceMessage
                Case Else
                    loMessage = Nothing
            End Select
            If loMessage IsNot Nothing Then
                loMessage.MessageVersion = piMsgVer
            End If
            Return loMessage
        End Function
    End Class
End Namespace
