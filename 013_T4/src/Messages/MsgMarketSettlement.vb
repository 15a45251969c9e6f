Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A market's settlement price and the day's figures.
    ''' </summary>
    Public Class MsgMarketSettlement : Inherits Message
        Public MarketID As String = ""
        Public Time As Date
        Public Ticks As Integer
        Public OpenInterest As Integer
        Public ClearedVolume As Integer
        Public VWAP As Integer
        Public Sub New()
            MyBase.New(MessageType.MARKET_SETTLEMENT, MessageCategory.DepthData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(Time.Ticks)
            poWriter.Write(Ticks)
            poWriter.Write(OpenInterest)
            poWriter.Write(ClearedVolume)
            poWriter.Write(VWAP)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MarketID = poReader.ReadString
            Time = New Date(poReader.ReadInt64)
            Ticks = poReader.ReadInt32
            OpenInterest = poReader.ReadInt32
            ClearedVolume = poReader.ReadInt32
            VWAP = poReader.ReadInt32
        End Sub
    End Class
End Namespace
