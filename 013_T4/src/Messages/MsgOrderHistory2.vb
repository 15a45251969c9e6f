Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The history of one order, one MsgOrderHistoryItem2 per step.
    ''' </summary>
    Public Class MsgOrderHistory2 : Inherits MessageArray
        Public AccountID As String = ""
        Public MarketID As String = ""
        Public UniqueID As String = ""
        Public Sub New()
            MyBase.New(MessageType.OrderHistory2, MessageCategory.OrderData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(AccountID, ""))
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(If(UniqueID, ""))
            MyBase.WriteFields(poWriter)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            AccountID = poReader.ReadString
            MarketID = poReader.ReadString
            UniqueID = poReader.ReadString
            MyBase.ReadFields(poReader)
        End Sub
    End Class
End Namespace
