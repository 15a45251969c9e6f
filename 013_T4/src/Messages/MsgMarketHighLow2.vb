Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The open, high and low for the market of a MarketIdent.
    ''' </summary>
    Public Class MsgMarketHighLow2 : Inherits Message
        Public MarketIdent As Integer
        Public HighLow As New MsgMarketHighLow
        Public Sub New()
            MyBase.New(MessageType.MARKET_HIGHLOW2, MessageCategory.DepthData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(MarketIdent)
            Message.WriteMessage(poWriter, HighLow)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MarketIdent = poReader.ReadInt32
            HighLow = CType(Message.ReadMessage(poReader, New MsgMarketHighLow), MsgMarketHighLow)
        End Sub
    End Class
End Namespace
