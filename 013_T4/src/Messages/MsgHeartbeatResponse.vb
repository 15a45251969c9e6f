Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Answer to a heartbeat, carrying the heartbeat's TimeStamp back.
    ''' </summary>
    Public Class MsgHeartbeatResponse : Inherits Message
        Public TimeStamp As Long
        Public CPUUsage As Integer
        Public Sub New()
            MyBase.New(MessageType.HeartbeatResponse, MessageCategory.System)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(TimeStamp)
            poWriter.Write(CPUUsage)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            TimeStamp = poReader.ReadInt64
            CPUUsage = poReader.ReadInt32
        End Sub
    End Class
End Namespace
