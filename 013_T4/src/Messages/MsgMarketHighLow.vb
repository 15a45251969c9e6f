Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A market's open, high and low of a trade date.
    ''' </summary>
    Public Class MsgMarketHighLow : Inherits Message
        Public MarketID As String = ""
        Public TradeDate As Date
        Public OpenTicks As Integer
        Public HighTicks As Integer
        Public LowTicks As Integer
        Public Sub New()
            MyBase.New(MessageType.MARKET_HIGHLOW, MessageCategory.DepthData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(TradeDate.Ticks)
            poWriter.Write(OpenTicks)
            poWriter.Write(HighTicks)
            poWriter.Write(LowTicks)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MarketID = poReader.ReadString
            TradeDate = New Date(poReader.ReadInt64)
            OpenTicks = poReader.ReadInt32
            HighTicks = poReader.ReadInt32
            LowTicks = poReader.ReadInt32
        End Sub
    End Class
End Namespace
