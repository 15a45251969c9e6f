Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Asks for the history of one order.
    ''' </summary>
    Public Class MsgOrderHistoryRequest : Inherits Message
        Public UniqueID As String = ""
        Public TradeDate As Date
        Public Sub New()
            MyBase.New(MessageType.OrderHistoryRequest, MessageCategory.OrderData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(UniqueID, ""))
            poWriter.Write(TradeDate.Ticks)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            UniqueID = poReader.ReadString
            TradeDate = New Date(poReader.ReadInt64)
        End Sub
    End Class
End Namespace
