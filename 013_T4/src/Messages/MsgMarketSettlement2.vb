Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The settlement for the market of a MarketIdent.
    ''' </summary>
    Public Class MsgMarketSettlement2 : Inherits Message
        Public MarketIdent As Integer
        Public Settlement As New MsgMarketSettlement
        Public Sub New()
            MyBase.New(MessageType.MARKET_SETTLEMENT2, MessageCategory.DepthData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(MarketIdent)
            Message.WriteMessage(poWriter, Settlement)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MarketIdent = poReader.ReadInt32
            Settlement = CType(Message.ReadMessage(poReader, New MsgMarketSettlement), MsgMarketSettlement)
        End Sub
    End Class
End Namespace
