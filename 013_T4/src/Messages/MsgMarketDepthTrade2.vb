Imports System.IO

Namespace Messages
    ''' <summary>
    ''' One trade. A negative TotalTradedVolume means the message carries no total.
    ''' </summary>
    Public Class MsgMarketDepthTrade2 : Inherits Message
        Public MarketID As String = ""
        Public Time As Date
        Public Sequence As Long
        Public LastTradeTicks As Integer
        Public LastTradeVolume As Integer
        Public TotalTradedVolume As Integer
        Public DueToSpread As Boolean
        Public AtBidOrOffer As BuySell
        Public Sub New()
            MyBase.New(MessageType.MARKET_DEPTH_TRADE, MessageCategory.DepthData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(Time.Ticks)
            poWriter.Write(Sequence)
            poWriter.Write(LastTradeTicks)
            poWriter.Write(LastTradeVolume)
            poWriter.Write(TotalTradedVolume)
            poWriter.Write(DueToSpread)
            poWriter.Write(CInt(AtBidOrOffer))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MarketID = poReader.ReadString
            Time = New Date(poReader.ReadInt64)
            Sequence = poReader.ReadInt64
            LastTradeTicks = poReader.ReadInt32
            LastTradeVolume = poReader.ReadInt32
            TotalTradedVolume = poReader.ReadInt32
            DueToSpread = poReader.ReadBoolean
            AtBidOrOffer = CType(poReader.ReadInt32, BuySell)
        End Sub
    End Class
End Namespace
