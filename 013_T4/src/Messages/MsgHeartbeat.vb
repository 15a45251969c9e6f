Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Sent every heartbeat interval. TimeStamp is the sender's clock in ticks, which the receiver
    ''' uses to work out the clock difference; the response echoes it.
    ''' </summary>
    Public Class MsgHeartbeat : Inherits Message
        Public TimeStamp As Long
        Public LastPingTime As Integer
        Public Sub New()
            MyBase.New(MessageType.Heartbeat, MessageCategory.System)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(TimeStamp)
            poWriter.Write(LastPingTime)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            TimeStamp = poReader.ReadInt64
            LastPingTime = poReader.ReadInt32
        End Sub
    End Class
End Namespace
