Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A request for quote in a market.
    ''' </summary>
    Public Class MsgMarketRFQ : Inherits Message
        Public MarketID As String = ""
        Public RFQID As String = ""
        Public BuySell As BuySell
        Public Volume As Integer
        Public Sub New()
            MyBase.New(MessageType.MARKET_RFQ, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(If(RFQID, ""))
            poWriter.Write(CInt(BuySell))
            poWriter.Write(Volume)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MarketID = poReader.ReadString
            RFQID = poReader.ReadString
            BuySell = CType(poReader.ReadInt32, BuySell)
            Volume = poReader.ReadInt32
        End Sub
    End Class
End Namespace
