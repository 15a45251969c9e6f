Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The short number by which the '2' market messages name a market.
    ''' </summary>
    Public Class MsgMarketIdent : Inherits Message
        Public MarketID As String = ""
        Public MarketIdent As Integer
        Public Sub New()
            MyBase.New(MessageType.MARKET_IDENT, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(MarketIdent)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MarketID = poReader.ReadString
            MarketIdent = poReader.ReadInt32
        End Sub
    End Class
End Namespace
