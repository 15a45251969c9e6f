Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A depth snapshot for the market of a MarketIdent.
    ''' </summary>
    Public Class MsgMarketDepth2 : Inherits Message
        Public MarketIdent As Integer
        Public Depth As New MsgMarketDepth
        Public Sub New()
            MyBase.New(MessageType.MARKET_DEPTH2, MessageCategory.DepthData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(MarketIdent)
            Message.WriteMessage(poWriter, Depth)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MarketIdent = poReader.ReadInt32
            Depth = CType(Message.ReadMessage(poReader, New MsgMarketDepth), MsgMarketDepth)
        End Sub
    End Class
End Namespace
