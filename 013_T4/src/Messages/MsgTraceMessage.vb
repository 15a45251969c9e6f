Imports System.IO

Namespace Messages
    ''' <summary>
    ''' One trace entry from a server.
    ''' </summary>
    Public Class MsgTraceMessage : Inherits Message
        Public MessageID As String = ""
        Public MachineName As String = ""
        Public TraceFile As String = ""
        Public Time As Date
        Public Thread As String = ""
        Public Message As String = ""
        Public Category As String = ""
        Public Sub New()
            MyBase.New(MessageType.TraceMessage, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(MessageID, ""))
            poWriter.Write(If(MachineName, ""))
            poWriter.Write(If(TraceFile, ""))
            poWriter.Write(Time.Ticks)
            poWriter.Write(If(Thread, ""))
            poWriter.Write(If(Message, ""))
            poWriter.Write(If(Category, ""))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MessageID = poReader.ReadString
            MachineName = poReader.ReadString
            TraceFile = poReader.ReadString
            Time = New Date(poReader.ReadInt64)
            Thread = poReader.ReadString
            Message = poReader.ReadString
            Category = poReader.ReadString
        End Sub
    End Class
End Namespace
