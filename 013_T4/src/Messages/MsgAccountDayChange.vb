Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A new trade date for an account's market; older finished orders are dropped.
    ''' </summary>
    Public Class MsgAccountDayChange : Inherits Message
        Public AccountID As String = ""
        Public MarketID As String = ""
        Public TradeDate As Date
        Public Sub New()
            MyBase.New(MessageType.AccountDayChange, MessageCategory.AccountData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(AccountID, ""))
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(TradeDate.Ticks)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            AccountID = poReader.ReadString
            MarketID = poReader.ReadString
            TradeDate = New Date(poReader.ReadInt64)
        End Sub
    End Class
End Namespace
