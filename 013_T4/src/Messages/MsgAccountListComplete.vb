Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Ends a user's account list.
    ''' </summary>
    Public Class MsgAccountListComplete : Inherits Message
        Public UserID As String = ""
        Public Sub New()
            MyBase.New(MessageType.AccountListComplete, MessageCategory.AccountData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(UserID, ""))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            UserID = poReader.ReadString
        End Sub
    End Class
End Namespace
