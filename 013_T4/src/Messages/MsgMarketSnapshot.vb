Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A market's depth, high and low, limits, settlement, trade volume and trade history in one
    ''' message, applied in order.
    ''' </summary>
    Public Class MsgMarketSnapshot : Inherits MessageArray
        Public MarketID As String = ""
        Public Sub New()
            MyBase.New(MessageType.MARKET_SNAPSHOT, MessageCategory.DepthData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(MarketID, ""))
            MyBase.WriteFields(poWriter)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MarketID = poReader.ReadString
            MyBase.ReadFields(poReader)
        End Sub
    End Class
End Namespace
