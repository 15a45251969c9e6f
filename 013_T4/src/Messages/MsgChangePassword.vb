Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Asks the server to change a user's password.
    ''' </summary>
    Public Class MsgChangePassword : Inherits Message
        Public UserID As String = ""
        Public Password As String = ""
        Public NewPassword As String = ""
        Public Sub New()
            MyBase.New(MessageType.ChangePassword, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(UserID, ""))
            poWriter.Write(If(Password, ""))
            poWriter.Write(If(NewPassword, ""))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            UserID = poReader.ReadString
            Password = poReader.ReadString
            NewPassword = poReader.ReadString
        End Sub
    End Class
End Namespace
