Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The result of a password change.
    ''' </summary>
    Public Class MsgChangePasswordResponse : Inherits Message
        Public UserID As String = ""
        Public Result As LoginResult
        Public Sub New()
            MyBase.New(MessageType.ChangePasswordResponse, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(UserID, ""))
            poWriter.Write(CInt(Result))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            UserID = poReader.ReadString
            Result = CType(poReader.ReadInt32, LoginResult)
        End Sub
    End Class
End Namespace
