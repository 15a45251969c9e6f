Imports System.IO
Namespace Messages
    ''' <summary>
    ''' One message, or a MessageArray of several, compressed with zlib. Layout: Int32 length of the
    ''' uncompressed frame, then the compressed frame, which is the inner message's Int16 type,
    ''' Int16 version, Int32 length and bytes.
    ''' </summary>
    Public Class MsgCompressed : Inherits Message
        Public Message As Message
        Public Sub New()
            MyBase.New(MessageType.Compressed, MessageCategory.System)
        End Sub
        Public Sub New(ByVal poMessage As Message)
            Me.New()
            Message = poMessage
        End Sub
        ''' <summary>
        ''' Compresses the messages of one send, even a single one.
        ''' </summary>
        Public Shared Function Compress(ByVal poMessages As ICollection) As Message
            If poMessages.Count = 1 Then
                For Each loMessage As Message In poMessages
                    Return New MsgCompressed(loMessage)
                Next
            End If
            Dim loArray As New MessageArray
            loArray.AddRange(poMessages)
            Return New MsgCompressed(loArray)
        End Function
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            Dim loFrame As New MemoryStream
            Dim loFrameWriter As New BinaryWriter(loFrame)
            loFrameWriter.Write(CType(Message.MessageType, Short))
            loFrameWriter.Write(Message.MessageVersion)
            loFrameWriter.Write(Message.Length)
            loFrameWriter.Write(Message.Bytes)
            Dim lbFrame As Byte() = loFrame.ToArray
            poWriter.Write(lbFrame.Length)
            poWriter.Write(ZipUtil.CompressBytes(lbFrame, lbFrame.Length))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            Dim liLength As Integer = poReader.ReadInt32
            Dim lbCompressed As Byte() = poReader.ReadBytes(CInt(poReader.BaseStream.Length - poReader.BaseStream.Position))
            Dim loFrame As New BinaryReader(New MemoryStream(ZipUtil.UncompressBytes(lbCompressed, liLength)))
            Dim liType As Short = loFrame.ReadInt16
            Dim liVersion As Short = loFrame.ReadInt16
            Dim liMsgLength As Integer = loFrame.ReadInt32
            Message = GetMessageFromMessageType(liType, liVersion, loFrame.ReadBytes(liMsgLength))
            If Message Is Nothing Then Throw New InvalidDataException(String.Format("MsgCompressed: unknown message type {0}", liType))
        End Sub
    End Class
End Namespace
