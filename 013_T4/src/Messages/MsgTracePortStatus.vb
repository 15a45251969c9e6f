Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The traffic figures of one network port.
    ''' </summary>
    Public Class MsgTracePortStatus : Inherits Message
        Public Group As String = ""
        Public PortName As String = ""
        Public PortStatus As PortStatus
        Public Time As Date
        Public OctetPerSecondLimit As Long
        Public InOctetsPerSecond As Long
        Public InUPacketsPerSecond As Long
        Public InMPacketsPerSecond As Long
        Public InErrorsPerSecond As Long
        Public OutOctetsPerSecond As Long
        Public OutUPacketsPerSecond As Long
        Public OutMPacketsPerSecond As Long
        Public OutErrorsPerSecond As Long
        Public OutQueueDropsPerSecond As Long
        Public Sub New()
            MyBase.New(MessageType.UserLoginAttempts, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(Group, ""))
            poWriter.Write(If(PortName, ""))
            poWriter.Write(CInt(PortStatus))
            poWriter.Write(Time.Ticks)
            poWriter.Write(OctetPerSecondLimit)
            poWriter.Write(InOctetsPerSecond)
            poWriter.Write(InUPacketsPerSecond)
            poWriter.Write(InMPacketsPerSecond)
            poWriter.Write(InErrorsPerSecond)
            poWriter.Write(OutOctetsPerSecond)
            poWriter.Write(OutUPacketsPerSecond)
            poWriter.Write(OutMPacketsPerSecond)
            poWriter.Write(OutErrorsPerSecond)
            poWriter.Write(OutQueueDropsPerSecond)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            Group = poReader.ReadString
            PortName = poReader.ReadString
            PortStatus = CType(poReader.ReadInt32, PortStatus)
            Time = New Date(poReader.ReadInt64)
            OctetPerSecondLimit = poReader.ReadInt64
            InOctetsPerSecond = poReader.ReadInt64
            InUPacketsPerSecond = poReader.ReadInt64
            InMPacketsPerSecond = poReader.ReadInt64
            InErrorsPerSecond = poReader.ReadInt64
            OutOctetsPerSecond = poReader.ReadInt64
            OutUPacketsPerSecond = poReader.ReadInt64
            OutMPacketsPerSecond = poReader.ReadInt64
            OutErrorsPerSecond = poReader.ReadInt64
            OutQueueDropsPerSecond = poReader.ReadInt64
        End Sub
    End Class
End Namespace
