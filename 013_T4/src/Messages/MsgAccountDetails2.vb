Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Account details wrapped in a second message type.
    ''' </summary>
    Public Class MsgAccountDetails2 : Inherits Message
        Public Details As New MsgAccountDetails
        Public Sub New()
            MyBase.New(MessageType.AccountDetails2, MessageCategory.AccountData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            Message.WriteMessage(poWriter, Details)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            Details = CType(Message.ReadMessage(poReader, New MsgAccountDetails), MsgAccountDetails)
        End Sub
    End Class
End Namespace
