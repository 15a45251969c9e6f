Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The performance figures of one server.
    ''' </summary>
    Public Class MsgTracePerformance : Inherits Message
        Public MachineName As String = ""
        Public Group As String = ""
        Public Time As Date
        Public NumberOfCPUs As Integer
        Public CPUUsage As Single
        Public MemoryUsage As Single
        Public AvailableMemory As Single
        Public NICBandwidth As Single
        Public NICUsage As Single
        Public SystemThreads As Single
        Public Connections As Integer
        Public Ping As Long
        Public Sub New()
            MyBase.New(MessageType.TracePerformance, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(MachineName, ""))
            poWriter.Write(If(Group, ""))
            poWriter.Write(Time.Ticks)
            poWriter.Write(NumberOfCPUs)
            poWriter.Write(CPUUsage)
            poWriter.Write(MemoryUsage)
            poWriter.Write(AvailableMemory)
            poWriter.Write(NICBandwidth)
            poWriter.Write(NICUsage)
            poWriter.Write(SystemThreads)
            poWriter.Write(Connections)
            poWriter.Write(Ping)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MachineName = poReader.ReadString
            Group = poReader.ReadString
            Time = New Date(poReader.ReadInt64)
            NumberOfCPUs = poReader.ReadInt32
            CPUUsage = poReader.ReadSingle
            MemoryUsage = poReader.ReadSingle
            AvailableMemory = poReader.ReadSingle
            NICBandwidth = poReader.ReadSingle
            NICUsage = poReader.ReadSingle
            SystemThreads = poReader.ReadSingle
            Connections = poReader.ReadInt32
            Ping = poReader.ReadInt64
        End Sub
    End Class
End Namespace
