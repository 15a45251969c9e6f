Imports System.IO

Namespace Messages
    ''' <summary>
    ''' An order update batch wrapped in a second message type.
    ''' </summary>
    Public Class MsgOrderUpdateMulti2 : Inherits Message
        Public Update As New MsgOrderUpdateMulti
        Public Sub New()
            MyBase.New(MessageType.OrderUpdate2, MessageCategory.OrderData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            Message.WriteMessage(poWriter, Update)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            Update = CType(Message.ReadMessage(poReader, New MsgOrderUpdateMulti), MsgOrderUpdateMulti)
        End Sub
    End Class
End Namespace
