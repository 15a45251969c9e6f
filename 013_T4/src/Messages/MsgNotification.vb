Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A text notice from the server, optionally about one exchange or market.
    ''' </summary>
    Public Class MsgNotification : Inherits Message
        Public Text As String = ""
        Public Important As Boolean
        Public ExchangeID As String = ""
        Public MarketID As String = ""
        Public Sub New()
            MyBase.New(MessageType.Notification, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(Text, ""))
            poWriter.Write(Important)
            poWriter.Write(If(ExchangeID, ""))
            poWriter.Write(If(MarketID, ""))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            Text = poReader.ReadString
            Important = poReader.ReadBoolean
            ExchangeID = poReader.ReadString
            MarketID = poReader.ReadString
        End Sub
    End Class
End Namespace
