Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A market's price limits.
    ''' </summary>
    Public Class MsgMarketPriceLimits : Inherits Message
        Public MarketID As String = ""
        Public Time As Date
        Public HasHighLimit As Boolean
        Public HighTicks As Integer
        Public HasLowLimit As Boolean
        Public LowTicks As Integer
        Public Sub New()
            MyBase.New(MessageType.MARKET_PRICELIMITS, MessageCategory.DepthData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(Time.Ticks)
            poWriter.Write(HasHighLimit)
            poWriter.Write(HighTicks)
            poWriter.Write(HasLowLimit)
            poWriter.Write(LowTicks)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MarketID = poReader.ReadString
            Time = New Date(poReader.ReadInt64)
            HasHighLimit = poReader.ReadBoolean
            HighTicks = poReader.ReadInt32
            HasLowLimit = poReader.ReadBoolean
            LowTicks = poReader.ReadInt32
        End Sub
    End Class
End Namespace
