' Carries messages over TCP in three wire formats. NtKNConnection2 wraps outgoing messages in a
' length-prefixed JSON envelope and can turn JSON text into an XML tree. SocketConnection reads
' binary frames, each with a begin marker, a sequence number, type and class codes, a sized
' payload and an XOR checksum. SocketConnectionRaw passes bytes through untouched. The two
' listener classes bind a port, accept clients one callback at a time and wrap each accepted
' socket in SocketConnectionRaw or SocketConnection before raising it to the base server.
Option Strict On
Option Explicit On

Imports System
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Xml
Imports T4.Messages
Imports T4.Connections.ConnectionSvrConfiguration


Namespace T4.Connections

    ''' <summary>
    ''' Base SocketConnection NtKN
    ''' </summary>
    Public Class NtKNConnection2
        Inherits BaseSocketConnection


        ''' <summary>
        ''' Counts outgoing envelopes; the first send writes sequence_number 1 because the counter
        ''' is incremented before it is written.
        ''' </summary>
        Private mlSeqSend As Int64 = 0
        Private mlSeqRec As Int64 = 0

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue, 250000, 100000)
            ' Batching is turned off so each message goes through OnSendMessage on its own.
            Batching = BatchSetting.None
        End Sub

        ''' <summary>
        ''' Only message types that MsgTypeToNtKN maps are sent; any other type skips the whole
        ''' block and the function returns its default False.
        ''' </summary>
        Protected Overrides Function OnSendMessage(ByVal poMessage As Message) As Boolean
            Try
                Dim lpType As String

                ' The empty string is the "not mapped" marker from MsgTypeToNtKN.
                lpType = MsgTypeToNtKN(poMessage.MessageType)
                If lpType <> "" Then
                    Dim lpResult As New System.Text.StringBuilder

                    lpResult.Append("{")

                    ' msg_type
                    lpResult.Append("""msg_type"":")
                    lpResult.Append("""" & lpType & """,")

                    ' sequence_number
                    mlSeqSend += 1
                    ' The counter is bumped only for mapped types, so unmapped messages leave no
                    ' gap in the numbering.
                    lpResult.Append("""sequence_number"":")
                    lpResult.Append(mlSeqSend.ToString() & ",")

                    ' values
                    lpResult.Append("""values"":")
                    ' The message bytes are decoded as UTF-8 and inserted verbatim, so they must
                    ' already be a valid JSON value, for example {} or [..].
                    lpResult.Append(System.Text.Encoding.UTF8.GetString(poMessage.Bytes))

                    lpResult.Append("}")

                    ' Prefixes the envelope with its character count padded to six digits, e.g.
                    ' {"msg_type":"LOGIN","sequence_number":1,"values":{}} is 52 characters and
                    ' goes out as 000052 followed by the JSON.
                    Dim lpString As String = String.Format("{0:000000}{1}", lpResult.Length, lpResult.ToString)
                    If goSwitchTrace.TraceInfo Then
                        System.Diagnostics.Trace.WriteLine("NtKNConnection2::OnSendMessage " + GetDescription() + " " + lpString, "Connection")
                    End If
                    ' The whole prefixed string is re-encoded as UTF-8 and handed to the base send
                    ' path, whose result is returned.
                    Return OnSendMessageImp(System.Text.Encoding.UTF8.GetBytes(lpString))
                End If
            Catch ex As Exception
                ' Any exception while building or sending drops the connection through the base
                ' error handler.
                StandardDisconnectOnError("NtKNConnection2::OnSendMessage", "Error", ex)
            End Try

        End Function

        ''' <summary>
        ''' Maps internal message types to the envelope's msg_type strings; NtKNToMsgType holds the
        ''' same six pairs in reverse.
        ''' </summary>
        Private Function MsgTypeToNtKN(ByVal penType As MessageType) As String
            Select Case penType
                Case MessageType.OTLogin
                    Return "LOGIN"
                Case MessageType.OTStat
                    Return "STATUS"
                Case MessageType.OTHBPrim
                    Return "HEARTBEAT"
                Case MessageType.OTItem
                    Return "UPDATE"
                Case MessageType.OTDel
                    Return "DELETE"
                Case MessageType.OTRefresh
                    Return "REQUEST"
                Case Else
                    Return ""
            End Select
        End Function

        ''' <summary>
        ''' Reverse of MsgTypeToNtKN; an unknown string matches no case and yields the enum's
        ''' default value.
        ''' </summary>
        Private Function NtKNToMsgType(ByVal psType As String) As T4.Messages.MessageType
            Select Case psType
                Case "LOGIN"
                    Return MessageType.OTLogin
                Case "STATUS"
                    Return MessageType.OTStat
                Case "HEARTBEAT"
                    Return MessageType.OTHBPrim
                Case "UPDATE"
                    Return MessageType.OTItem
                Case "DELETE"
                    Return MessageType.OTDel
                Case "REQUEST"
                    Return MessageType.OTRefresh
            End Select
        End Function

        ''' <summary>
        ''' Parses one JSON value into XML under a new "Root" element and returns that element, not
        ''' the document; parser exceptions reach the caller.
        ''' </summary>
        Public Shared Function GetMsgXML(ByVal psData As String) As System.Xml.XmlNode

            Dim loXD As New Xml.XmlDocument
            Dim loNodeR As System.Xml.XmlNode = loXD.CreateNode(Xml.XmlNodeType.Element, "Root", "")
            loXD.AppendChild(loNodeR)
            ' The value is parsed in non-list mode, so a top-level scalar becomes a Value
            ' attribute on Root itself.
            ReadNextMsg(loNodeR, psData, False)
            Return loNodeR

        End Function

        ''' <summary>
        ''' Recursive-descent parser: consumes one JSON value from the front of psData, adds XML for
        ''' it under poNode and returns the unread remainder with whitespace trimmed. Example
        ''' {"a":1,"b":["x",2]} gives Root/Msg with Item Key=a Value=1 and Item Key=b holding two
        ''' Value children, x and 2.
        ''' </summary>
        Private Shared Function ReadNextMsg(ByVal poNode As XmlNode, ByVal psData As String, ByVal pbList As Boolean) As String
            Dim lpData As String = psData

            ' Arrays add no element of their own; every element is parsed in list mode straight
            ' into poNode, so scalars become separate Value children.
            If lpData.StartsWith("[") Then
                lpData = TrimFirst(lpData, "["c)
                ' Each pass consumes one element and an optional comma; running out of text before
                ' "]" throws rather than looping forever.
                Do Until lpData.StartsWith("]")
                    If lpData.Length = 0 Then Throw New Exception("NTKNConnection2::ReadNextMsg Unexpected end of data while reading an array value")
                    lpData = ReadNextMsg(poNode, lpData, True)
                    lpData = TrimFirst(lpData, ","c)
                Loop
                lpData = TrimFirst(lpData, "]"c)
            ElseIf lpData.StartsWith("{") Then
                ' Each object becomes a "Msg" element, and its members are parsed into it in
                ' non-list mode.
                Dim lpNode As XmlNode
                lpNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Msg", "")
                poNode.AppendChild(lpNode)
                lpData = TrimFirst(lpData, "{"c)
                Do Until lpData.StartsWith("}")
                    If lpData.Length = 0 Then Throw New Exception("NTKNConnection2::ReadNextMsg Unexpected end of data while reading a message value")
                    lpData = ReadNextMsg(lpNode, lpData, False)
                    lpData = TrimFirst(lpData, ","c)
                Loop
                lpData = TrimFirst(lpData, "}"c)
            ElseIf psData.StartsWith("""") Then
                ' lpFirst holds the unescaped string text, which is used either as a key or as a
                ' value depending on what follows.
                Dim lpFirst As String
                ' An empty string "" is handled apart from the scan, which needs at least one
                ' character before the closing quote.
                If lpData.StartsWith("""""") Then
                    lpData = TrimFirst(lpData, """"c)
                    lpData = TrimFirst(lpData, """"c)
                    lpFirst = ""
                Else
                    lpData = TrimFirst(lpData, """"c)
                    ' Searches for the next quote, starting after the previous hit, until it finds
                    ' one not preceded by a backslash, so \" inside the text does not end the
                    ' string.
                    Dim lpEnd As Integer = -1
                    Do
                        lpEnd = lpData.IndexOf(""""c, lpEnd + 1)
                        If lpEnd < 0 Then Throw New Exception("NTKNConnection2::ReadNextMsg Unexpected end of data while reading a string value")
                        If lpEnd >= 1 AndAlso lpData.Substring(lpEnd - 1, 1) <> "\" Then Exit Do
                        If lpEnd >= 1 AndAlso lpData.Substring(lpEnd - 1, 1) <> "\" AndAlso lpEnd >= 2 AndAlso lpData.Substring(lpEnd - 2, 2) <> "\\" Then
                            Exit Do
                        End If
                    Loop
                    ' Only the text between the quotes is unescaped; the remainder starts just
                    ' after the closing quote.
                    lpFirst = NtKNFormat(lpData.Substring(0, lpEnd))
                    lpData = lpData.Substring(lpEnd + 1)
                End If

                ' A colon after the string makes it a member name: an "Item" element with a Key
                ' attribute is created and the member's value is parsed into it.
                If lpData.StartsWith(":") Then
                    Dim lpNode As XmlNode
                    lpNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Item", "")
                    XMLUtil.SaveAttribute(lpNode, "Key", lpFirst)
                    poNode.AppendChild(lpNode)
                    lpData = TrimFirst(lpData, ":"c)
                    lpData = ReadNextMsg(lpNode, lpData, False)
                Else
                    ' In list mode a string value gets its own "Value" element so array entries
                    ' stay separate; otherwise it becomes the Value attribute of the enclosing
                    ' Item.
                    If pbList Then
                        Dim lpNodeLst As XmlNode
                        lpNodeLst = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Value", "")
                        XMLUtil.SaveAttribute(lpNodeLst, "Value", lpFirst)
                        poNode.AppendChild(lpNodeLst)
                    Else
                        XMLUtil.SaveAttribute(poNode, "Value", lpFirst)
                    End If
                End If

            Else
                ' Numbers and bare words such as true or null are taken as raw text up to the next
                ' comma, closing brace, closing bracket or space, with no conversion.
                Dim lpEnd As Integer = 0
                Dim lcChar As String
                Dim lsNum As String
                Dim lpNode As XmlNode
                ' A number with no terminator after it throws, so a bare top-level value like 42
                ' with nothing following fails to parse.
                Do
                    If lpEnd >= lpData.Length Then
                        Throw New Exception("NTKNConnection2::ReadNextMsg Unexpected end of data while reading an integer or float value")
                    End If
                    lcChar = lpData.Substring(lpEnd, 1)
                    If lcChar = "," Then
                        Exit Do
                    ElseIf lcChar = "}" Then
                        Exit Do
                    ElseIf lcChar = "]" Then
                        Exit Do
                    ElseIf lcChar = " " Then
                        Exit Do
                    End If
                    lpEnd += 1
                Loop

                ' The token text is kept as is; e.g. "1.5,..." stores 1.5 and returns ",..." for
                ' the caller to drop the comma.
                lsNum = lpData.Substring(0, lpEnd)
                lpData = lpData.Substring(lpEnd)
                If pbList Then
                    lpNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Value", "")
                    XMLUtil.SaveAttribute(lpNode, "Value", lsNum)
                    poNode.AppendChild(lpNode)
                Else
                    XMLUtil.SaveAttribute(poNode, "Value", lsNum)
                End If


            End If

            ' Trimming here lets each caller check the next structural character with StartsWith.
            Return lpData.Trim() ' will we have spaces before the next char?
        End Function

        ''' <summary>
        ''' Drops one leading psChar if present and then trims whitespace; when the character is
        ''' absent it only trims, so a missing comma goes unnoticed.
        ''' </summary>
        Private Shared Function TrimFirst(ByVal psData As String, ByVal psChar As Char) As String
            If psData.StartsWith(psChar) Then
                Return psData.Substring(1).Trim()
            End If
            Return psData.Trim()
        End Function

        ''' <summary>
        ''' Turns JSON escape sequences into real characters; \n and \r\n both become a CR LF pair.
        ''' </summary>
        Private Shared Function NtKNFormat(ByVal psData As String) As String
            Dim lsData As String = psData
            Dim lpStart As Integer

            ' Replacements run in the order shown, each on the result of the one before.
            lsData = lsData.Replace("\""", """")
            lsData = lsData.Replace("\\", "\")
            lsData = lsData.Replace("\/", "/")
            lsData = lsData.Replace("\b", vbBack)
            lsData = lsData.Replace("\f", vbFormFeed)
            lsData = lsData.Replace("\r\n", vbCrLf)
            lsData = lsData.Replace("\n", vbCrLf)
            lsData = lsData.Replace("\r", vbCr)
            lsData = lsData.Replace("\t", vbTab)

            lpStart = -1
            Do
                lpStart = lsData.IndexOf("\u", lpStart + 1)
                If lpStart < 0 Then Exit Do

                Dim lsChar As String

                lsChar = lsData.Substring(lpStart + 2, 4)
                lsData = lsData.Remove(lpStart, 6)
                Dim lsNewChar As String = ChrW(Convert.ToInt32(Val("&H" & lsChar)))
                lsData = lsData.Insert(lpStart, lsNewChar)
            Loop
            Return lsData
        End Function


    End Class

    ''' <summary>
    ''' Binary framed connection: each received frame is checked for marker, size, checksum and
    ''' sequence before it is handed to ProcessMessage.
    ''' </summary>
    Public Class SocketConnection
        Inherits BaseSocketConnection

        ''' <summary>
        ''' Every frame must start with these five ASCII bytes.
        ''' </summary>
        Private Const mcBeginString As String = "8=T4|"

        Private mbBeginString() As Byte = System.Text.Encoding.ASCII.GetBytes(mcBeginString)
        Private mlSeqSend As Int64 = 0
        Private mlSeqRec As Int64 = 0

        ''' <summary>
        ''' Constructor for an outgoing connection built from configuration only.
        ''' </summary>
        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poConfig, "EMail", True, pbUseReceiveQueue, 250000, 100000)
        End Sub

        ''' <summary>
        ''' Constructor that wraps a socket already accepted by SocketConnectionSvr.
        ''' </summary>
        Friend Sub New(ByVal poSocket As System.Net.Sockets.Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poSocket, poConfig, "EMail", True, pbUseReceiveQueue)
        End Sub

        ''' <summary>
        ''' Both counters restart at zero whenever the socket starts, so the first frame received
        ''' must carry sequence 0.
        ''' </summary>
        Protected Overrides Sub StartSocketImp()
            mlSeqSend = 0
            mlSeqRec = 0
        End Sub

        ''' <summary>
        ''' Folds the payload bytes together with XOR into one byte, so the checksum always falls in
        ''' 0 to 255 and is compared against the frame's trailing Int32.
        ''' </summary>
        Private Function CalcChecksum(ByVal pbBytes() As Byte) As Int32
            Dim lbValue As Byte = 0

            For lpIndex As Integer = 0 To pbBytes.GetUpperBound(0) - 1
                lbValue = CByte(lbValue Xor pbBytes(lpIndex))
            Next

            Return Convert.ToInt32(lbValue)
        End Function

        ''' <summary>
        ''' Parses one frame from the read stream: 5-byte marker, Int64 sequence, Int16 type, Int16
        ''' class, Int32 size, payload, Int32 checksum, little-endian as BinaryReader reads. A
        ''' payload of 10 bytes makes a 35-byte frame.
        ''' </summary>
        Protected Overrides Function ProcessBufferImp() As Boolean
            Try
                Dim loReader As New BinaryReader(moReadStream, System.Text.Encoding.UTF8)
                ' ReadBytes returns fewer bytes than asked at the end of the stream, so a short
                ' result means the marker has not fully arrived.
                Dim lsBegin As String = System.Text.Encoding.UTF8.GetString(loReader.ReadBytes(mbBeginString.Length))
                ' An incomplete frame returns False without a disconnect, unlike the corrupt-frame
                ' cases below.
                If lsBegin.Length < mcBeginString.Length Then
                    If goSwitchTrace.TraceVerbose Then
                        System.Diagnostics.Trace.WriteLine("SocketConnection::ProcessBufferImp " + GetDescription() + " Incomplete Begin String", "Connection")
                    End If
                    Return False
                End If

                ' A full but different marker means the stream is out of step, so the connection
                ' is dropped.
                If String.Compare(lsBegin, mcBeginString, False) <> 0 Then
                    If goSwitchTrace.TraceError Then
                        System.Diagnostics.Trace.WriteLine("SocketConnection::ProcessBufferImp " + GetDescription() + " Begin string [8=T4|] expected, but [" + lsBegin + "] received", "EMail")
                    End If
                    RaiseDisconnected("ProcessBufferImp: Begin string [8=T4|] expected, but [" + lsBegin + "] received")
                    Return False
                End If

                ' If the stream ends inside these fixed fields, BinaryReader throws
                ' EndOfStreamException, which the catch turns into False.
                Dim llSeq As Int64 = loReader.ReadInt64
                Dim llType As Int16 = loReader.ReadInt16
                Dim llClass As Int16 = loReader.ReadInt16
                Dim liSize As Int32 = CInt(loReader.ReadInt32)
                ' A negative size can only come from corrupt data, so it disconnects instead of
                ' waiting for more bytes.
                If liSize < 0 Then
                    If goSwitchTrace.TraceError Then
                        System.Diagnostics.Trace.WriteLine("SocketConnection::ProcessBufferImp " & GetDescription() & " Invalid packet size [" & liSize & "] received", "EMail")
                    End If
                    RaiseDisconnected("ProcessBufferImp: Invalid packet size [" & liSize & "] received")
                    Return False
                End If

                ' Checks that the whole payload is already buffered before reading it; otherwise
                ' it waits for more data.
                If liSize > moReadStream.Length - moReadStream.Position Then
                    If goSwitchTrace.TraceVerbose Then
                        System.Diagnostics.Trace.WriteLine("SocketConnection::ProcessBufferImp " + GetDescription() + " Incomplete Packet", "Connection")
                    End If
                    Return False
                End If

                Dim lbData() As Byte = loReader.ReadBytes(liSize)

                If lbData.Length < liSize Then
                    If goSwitchTrace.TraceVerbose Then
                        System.Diagnostics.Trace.WriteLine("SocketConnection::ProcessBufferImp " + GetDescription() + " Incomplete Packet", "Connection")
                    End If
                    Return False
                End If

                ' The checksum field after the payload must match the value recomputed from the
                ' payload; a mismatch disconnects.
                Dim liHash As Int32 = CInt(loReader.ReadInt32)
                Dim liCalc As Int32 = CalcChecksum(lbData)
                If liHash <> liCalc Then
                    If goSwitchTrace.TraceError Then
                        System.Diagnostics.Trace.WriteLine("SocketConnection::ProcessBufferImp " & GetDescription() & " Hash code [" & liHash & "] does not match calculated hash [" & liCalc & "]", "EMail")
                    End If
                    RaiseDisconnected("ProcessBufferImp Hash code [" & liHash & "] does not match calculated hash [" & liCalc & "]")
                    Return False
                End If

                ' Exactly the expected sequence advances the counter before dispatch, e.g.
                ' expecting 5 and receiving 5 leaves 6 expected.
                If llSeq = mlSeqRec Then
                    mlSeqRec = llSeq + 1
                    ProcessMessage(llType, llClass, lbData)
                ElseIf llSeq > mlSeqRec Then
                    ' A number above the expected one, e.g. 7 while 5 is expected, means frames
                    ' were lost, so the connection is dropped.
                    System.Diagnostics.Trace.WriteLine("SocketConnection::ProcessBufferImp " & GetDescription() & " Sequence number [" & mlSeqRec & "] expected, but [" & llSeq & "] received", "EMail")
                    RaiseDisconnected("ProcessBufferImp: Sequence number [" & mlSeqRec & "] expected, but [" & llSeq & "] received")
                    Return False
                ElseIf llSeq < mlSeqRec Then
                    'this may happen, ignore but warn
                    System.Diagnostics.Trace.WriteLine("SocketConnection::ProcessBufferImp " & GetDescription() & " Sequence number [" & mlSeqRec & "] expected, but old [" & llSeq & "] received", "Warning")
                End If

                ' True is also returned for the stale-sequence case, so the old frame counts as
                ' consumed without being dispatched.
                Return True

            Catch ex As Exception
                ' Any other exception, including running out of data mid-frame, reports the frame
                ' as not processed.
                Return False
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Passes bytes through without framing; sends and receives carry MsgRawData payloads as they
    ''' are.
    ''' </summary>
    Public Class SocketConnectionRaw
        Inherits BaseSocketConnection

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poConfig, "Error", False, pbUseReceiveQueue, 250000, 100000)
            Batching = BatchSetting.None
        End Sub

        Friend Sub New(ByVal poSocket As System.Net.Sockets.Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
            MyBase.New(poSocket, poConfig, "Error", False, pbUseReceiveQueue)
            Batching = BatchSetting.None
        End Sub

        ''' <summary>
        ''' Sends only while the base reports ReadyForMessages; otherwise the function returns its
        ''' default False.
        ''' </summary>
        Protected Overrides Function OnSendMessage(ByVal poMessage As Message) As Boolean
            If ReadyForMessages Then
                Try
                    ' Only OTRawData messages carry bytes this class can send; other types are
                    ' logged and refused.
                    If poMessage.MessageType = MessageType.OTRawData Then
                        Dim loMsg As MsgRawData
                        loMsg = CType(poMessage, MsgRawData)
                        Return OnSendMessageImp(loMsg.Data)
                    Else
                        If goSwitchTrace.TraceWarning Then
                            System.Diagnostics.Trace.WriteLine("SocketConnectionRaw::OnSendMessage Unsupported Message Type: " & CInt(poMessage.MessageType), "Warning")
                        End If
                        Return False
                    End If
                Catch ex As Exception
                    ' A send failure drops the connection through the base error handler.
                    StandardDisconnectOnError("SocketConnectionRaw::OnSendMessage", "Error", ex)
                End Try
            End If
        End Function

        ''' <summary>
        ''' Treats everything in the read stream as one raw message, with no message boundaries.
        ''' </summary>
        Protected Overrides Function ProcessBufferImp() As Boolean
            Try
                ' ToArray copies the stream's contents regardless of the current position.
                Dim loMsg As New MsgRawData(moReadStream.ToArray)

                ' Moves the position past every byte just copied into the message.
                moReadStream.Seek(0, SeekOrigin.End)

                ' The message and its byte array are passed together to the base receive path.
                ReceiveMessage(loMsg, loMsg.Data)

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function


    End Class


    ''' <summary>
    ''' Listener that accepts TCP clients and wraps each one in SocketConnectionRaw.
    ''' </summary>
    Public Class SocketConnectionRawSvr
        Inherits ConnectionSvr

        Private moSocket As System.Net.Sockets.Socket
        Private mbIsListening As Boolean = False

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
            MyBase.New(poConfig)
        End Sub

        ''' <summary>
        ''' HostAddress must have the form host:port; only the port is used and the socket binds on
        ''' every local IPv4 address.
        ''' </summary>
        Protected Overrides Function OnListen() As Boolean
            Dim lsHostAddress As String = Config("HostAddress")
            Try
                If goSwitchTrace.TraceInfo Then
                    System.Diagnostics.Trace.WriteLine("SocketConnectionRawSvr::OnListen Going to Listen on " + lsHostAddress, "Connection")
                End If

                Dim lpEndPoint As System.Net.IPEndPoint
                Dim liPort As Integer
                Dim lsIPAddress As String
                Dim lpSplit() As String

                ' A value with no colon makes lpSplit(1) throw, which the catch turns into a False
                ' return.
                lpSplit = Split(lsHostAddress, ":")
                lsIPAddress = lpSplit(0)
                liPort = Convert.ToInt32(lpSplit(1))
                lpEndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Any, liPort)

                moSocket = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
                moSocket.Bind(lpEndPoint)
                ' Allows up to 1000 pending connections in the backlog before accept.
                moSocket.Listen(1000)
                ' Starts the accept chain: each completion calls Socket_Accept, which posts the
                ' next BeginAccept.
                moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)

                If goSwitchTrace.TraceInfo Then
                    System.Diagnostics.Trace.WriteLine("SocketConnectionRawSvr::OnListen Listening on " + lsHostAddress, "Connection")
                End If
                mbIsListening = True

            Catch ex As Exception
                If goSwitchTrace.TraceError Then
                    System.Diagnostics.Trace.WriteLine("SocketConnectionRawSvr::OnListen [" + lsHostAddress + "] Error: " + ex.ToString, "EMail")
                End If
                mbIsListening = False

                ' Closes any half-set-up socket and always clears the field so a later OnListen
                ' starts fresh.
                Try
                    If moSocket IsNot Nothing Then
                        moSocket.Close()
                    End If
                Catch exl As Exception
                Finally
                    moSocket = Nothing
                End Try
            End Try

            Return mbIsListening
        End Function

        ''' <summary>
        ''' Closing the listening socket completes any pending accept with an exception in
        ''' Socket_Accept, where it is logged only while still meant to listen.
        ''' </summary>
        Protected Overrides Sub OnStopListening()
            If goSwitchTrace.TraceInfo Then
                System.Diagnostics.Trace.WriteLine("SocketConnectionRawSvr::OnStopListening", "Connection")
            End If

            Try
                If moSocket IsNot Nothing Then
                    moSocket.Close()
                    moSocket = Nothing
                End If
            Catch ex As Exception

            End Try
            mbIsListening = False
        End Sub

        Public Overrides ReadOnly Property IsListening() As Boolean
            Get
                Return mbIsListening
            End Get
        End Property

        ''' <summary>
        ''' Completes one asynchronous accept, hands the new socket on and re-arms the accept while
        ''' ShouldBeListening is True.
        ''' </summary>
        Private Sub Socket_Accept(ByVal ar As System.IAsyncResult)
            Try
                Dim NewSocket As System.Net.Sockets.Socket

                ' Get the socket object for the new connection. 
                NewSocket = moSocket.EndAccept(ar)

                ' A socket accepted after listening was stopped is closed right away instead of
                ' being raised.
                If ShouldBeListening Then
                    If NewSocket IsNot Nothing Then
                        Dim loConnection As Connection
                        ' Accepted raw connections are created with the receive queue turned off.
                        loConnection = New SocketConnectionRaw(NewSocket, Config, False)
                        If goSwitchTrace.TraceInfo Then
                            System.Diagnostics.Trace.WriteLine("SocketConnectionRawSvr::Socket_Accept New Connection from " + loConnection.HostAddress, "Connection")
                        End If
                        RaiseConnection(loConnection)
                    Else
                        If goSwitchTrace.TraceError Then
                            System.Diagnostics.Trace.WriteLine("SocketConnectionRawSvr::Socket_Accept No Socket was obtained", "Error")
                        End If
                    End If
                ElseIf NewSocket IsNot Nothing Then
                    NewSocket.Close()
                End If

            Catch ex As Exception
                If ShouldBeListening Then
                    If goSwitchTrace.TraceError Then
                        System.Diagnostics.Trace.WriteLine("SocketConnectionRawSvr::Socket_Accept Error: " + ex.ToString, "Error")
                    End If
                End If
            Finally
                ' Re-arms in Finally so that one failed accept does not end the chain of accepts.
                If ShouldBeListening Then
                    moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)
                End If
            End Try
        End Sub

    End Class


    ''' <summary>
    ''' Listener for the framed SocketConnection protocol; it starts, stops and accepts exactly as
    ''' SocketConnectionRawSvr does.
    ''' </summary>
    Public Class SocketConnectionSvr
        Inherits ConnectionSvr

        Private moSocket As System.Net.Sockets.Socket
        Private mbIsListening As Boolean = False

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
            MyBase.New(poConfig)
        End Sub

        ''' <summary>
        ''' Same HostAddress host:port rule as the raw listener: only the port is used, bound on all
        ''' IPv4 addresses.
        ''' </summary>
        Protected Overrides Function OnListen() As Boolean
            Dim lsHostAddress As String = Config("HostAddress")
            Try
                If goSwitchTrace.TraceInfo Then
                    System.Diagnostics.Trace.WriteLine("SocketConnectionSvr::OnListen Going to Listen on " + lsHostAddress, "Connection")
                End If

                Dim lpEndPoint As System.Net.IPEndPoint
                Dim liPort As Integer
                Dim lsIPAddress As String
                Dim lpSplit() As String

                lpSplit = Split(lsHostAddress, ":")
                lsIPAddress = lpSplit(0)
                liPort = Convert.ToInt32(lpSplit(1))
                lpEndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Any, liPort)

                ' A new socket is created for each OnListen, and OnStopListening closes and clears
                ' it.
                moSocket = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
                moSocket.Bind(lpEndPoint)
                moSocket.Listen(1000)
                moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)

                If goSwitchTrace.TraceInfo Then
                    System.Diagnostics.Trace.WriteLine("SocketConnectionSvr::OnListen Listening on " + lsHostAddress, "Connection")
                End If
                mbIsListening = True

            Catch ex As Exception
                If goSwitchTrace.TraceError Then
                    System.Diagnostics.Trace.WriteLine("SocketConnectionSvr::OnListen [" + lsHostAddress + "] Error: " + ex.ToString, "EMail")
                End If
                mbIsListening = False

                Try
                    If moSocket IsNot Nothing Then
                        moSocket.Close()
                    End If
                Catch exl As Exception
                Finally
                    moSocket = Nothing
                End Try
            End Try

            Return mbIsListening
        End Function

        Protected Overrides Sub OnStopListening()
            If goSwitchTrace.TraceInfo Then
                System.Diagnostics.Trace.WriteLine("SocketConnectionSvr::OnStopListening", "Connection")
            End If

            Try
                If moSocket IsNot Nothing Then
                    moSocket.Close()
                    moSocket = Nothing
                End If
            Catch ex As Exception

            End Try
            mbIsListening = False
        End Sub

        Public Overrides ReadOnly Property IsListening() As Boolean
            Get
                Return mbIsListening
            End Get
        End Property

        ''' <summary>
        ''' Accept callback for framed connections; it follows the same stop and re-arm rules as the
        ''' raw listener.
        ''' </summary>
        Private Sub Socket_Accept(ByVal ar As System.IAsyncResult)
            Try
                Dim NewSocket As System.Net.Sockets.Socket

                ' Get the socket object for the new connection. 
                NewSocket = moSocket.EndAccept(ar)

                If ShouldBeListening Then
                    If NewSocket IsNot Nothing Then
                        Dim loConnection As Connection
                        ' Each client gets its own SocketConnection, whose sequence counters
                        ' restart at zero when its socket starts.
                        loConnection = New SocketConnection(NewSocket, Config, False)
                        If goSwitchTrace.TraceInfo Then
                            System.Diagnostics.Trace.WriteLine("SocketConnectionSvr::Socket_Accept New Connection from " + loConnection.HostAddress, "Connection")
                        End If
                        RaiseConnection(loConnection)
                    Else
                        If goSwitchTrace.TraceError Then
                            System.Diagnostics.Trace.WriteLine("SocketConnectionSvr::Socket_Accept No Socket was obtained", "Error")
                        End If
                    End If
                ElseIf NewSocket IsNot Nothing Then
                    NewSocket.Close()
                End If

            Catch ex As Exception
                If ShouldBeListening Then
                    If goSwitchTrace.TraceError Then
                        System.Diagnostics.Trace.WriteLine("SocketConnectionSvr::Socket_Accept Error: " + ex.ToString, "Error")
                    End If
                End If
            Finally
                ' The next accept is posted only while listening is still wanted, which ends the
                ' chain after a stop.
                If ShouldBeListening Then
                    moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)
                End If
            End Try
        End Sub

    End Class


End Namespace
