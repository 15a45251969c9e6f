Imports System.IO
Namespace Messages
    ''' <summary>
    ''' A non-polymorphic array of messages. Derived batch and snapshot messages reuse the list and
    ''' its layout under their own type, writing their own fields before it.
    ''' </summary>
    Public Class MessageArray : Inherits Message
        ''' <summary>
        ''' Holds the contained messages. Add skips Nothing.
        ''' </summary>
        Private moCol As New ArrayList
        Public Sub New()
            MyBase.New(MessageType.MessageArray, MessageCategory.System)
        End Sub
        Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory)
            MyBase.New(penType, penCategory)
        End Sub
        'Collection.
        Public Overloads Sub Add(ByVal poMessage As Message)
            If poMessage IsNot Nothing Then
                moCol.Add(poMessage)
            End If
        End Sub
        Public Sub AddRange(ByVal poMessages As ICollection)
            For Each loMessage As Message In poMessages
                Add(loMessage)
            Next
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
        ''' Lets For Each iterate the array directly.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator
            Return moCol.GetEnumerator
        End Function
        '------------------------------------------------------------------------------------------------------
        ' Layout: Int16 count, then for each message an Int16 type, Int16 version, Int32 length and
        ' the bytes.
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            BaseBuildMessageBytes(poWriter)
        End Sub
        Protected Sub BaseBuildMessageBytes(ByVal poWriter As BinaryWriter)
            poWriter.Write(CType(moCol.Count, Short))
            For Each loMessage As Message In moCol
                poWriter.Write(CType(loMessage.MessageType, Short))
                poWriter.Write(loMessage.MessageVersion)
                ' Length builds and caches the child's bytes, so the Bytes call that follows
                ' returns the same array.
                poWriter.Write(loMessage.Length)
                poWriter.Write(loMessage.Bytes)
            Next
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            BaseParseMessageBytes(poReader)
        End Sub
        Protected Sub BaseParseMessageBytes(ByVal poReader As BinaryReader)
            Dim liCount As Short = poReader.ReadInt16
            moCol.Clear()
            For liIndex As Integer = 0 To liCount - 1
                Dim liMsgType As Short = poReader.ReadInt16
                Dim liMsgVer As Short = poReader.ReadInt16
                Dim liMsgLength As Integer = poReader.ReadInt32
                Dim lbMsgBytes() As Byte = poReader.ReadBytes(liMsgLength)
                If lbMsgBytes.Length < liMsgLength Then Throw New EndOfStreamException
                Dim loMessage As Message = GetItemMessage(liMsgType, liMsgVer)
                If loMessage Is Nothing Then Throw New InvalidDataException(String.Format("MessageArray: unknown message type {0}", liMsgType))
                loMessage.Bytes = lbMsgBytes
                moCol.Add(loMessage)
            Next
        End Sub
        ''' <summary>
        ''' Gives the empty message for an item's type code. A batch whose items share a code with
        ''' another class overrides this.
        ''' </summary>
        Protected Overridable Function GetItemMessage(ByVal piMsgType As Short, ByVal piMsgVer As Short) As Message
            Return Message.GetMessageFromMessageType(piMsgType, piMsgVer)
        End Function
        '------------------------------------------------------------------------------------------------------
        Protected Overrides Function BuildMessageXML() As String
            Dim loItems As New System.Text.StringBuilder
            For Each loMessage As Message In moCol
                loItems.Append(loMessage.ToXML)
            Next
            Return FieldsToXML(Me.MessageType.ToString, Me, loItems.ToString)
        End Function
    End Class
End Namespace
