Imports System.IO

Namespace Messages
    ''' <summary>
    ''' An order history wrapped in a second message type.
    ''' </summary>
    Public Class MsgOrderHistory : Inherits Message
        Public History As New MsgOrderHistory2
        Public Sub New()
            MyBase.New(MessageType.OrderHistory, MessageCategory.OrderData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            Message.WriteMessage(poWriter, History)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            History = CType(Message.ReadMessage(poReader, New MsgOrderHistory2), MsgOrderHistory2)
        End Sub
    End Class
End Namespace
