Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Changes the tag of one order.
    ''' </summary>
    Public Class MsgOrderTag : Inherits Message
        Public UniqueID As String = ""
        Public AccountID As String = ""
        Public MarketID As String = ""
        Public ExchangeID As String = ""
        Public Tag As String = ""
        Public Sub New()
            MyBase.New(MessageType.OrderTag, MessageCategory.OrderData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(UniqueID, ""))
            poWriter.Write(If(AccountID, ""))
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(If(ExchangeID, ""))
            poWriter.Write(If(Tag, ""))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            UniqueID = poReader.ReadString
            AccountID = poReader.ReadString
            MarketID = poReader.ReadString
            ExchangeID = poReader.ReadString
            Tag = poReader.ReadString
        End Sub
    End Class
End Namespace
