Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The server's answer to a login. A client sends one with an empty UserID to log out.
    ''' </summary>
    Public Class MsgLoginResponse : Inherits Message
        Public UserID As String = ""
        Public UserName As String = ""
        Public Result As LoginResult
        Public Roles As String = ""
        Public ServerName As String = ""
        Public ServerVersion As String = ""
        Public BrandName As String = ""
        Public PwdComplexity As Boolean
        Public PwdExpireDays As Integer
        Public PwdHistoryDays As Integer
        Public PwdExpiresAt As Date
        Public Sub New()
            MyBase.New(MessageType.LoginResponse, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(UserID, ""))
            poWriter.Write(If(UserName, ""))
            poWriter.Write(CInt(Result))
            poWriter.Write(If(Roles, ""))
            poWriter.Write(If(ServerName, ""))
            poWriter.Write(If(ServerVersion, ""))
            poWriter.Write(If(BrandName, ""))
            poWriter.Write(PwdComplexity)
            poWriter.Write(PwdExpireDays)
            poWriter.Write(PwdHistoryDays)
            poWriter.Write(PwdExpiresAt.Ticks)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            UserID = poReader.ReadString
            UserName = poReader.ReadString
            Result = CType(poReader.ReadInt32, LoginResult)
            Roles = poReader.ReadString
            ServerName = poReader.ReadString
            ServerVersion = poReader.ReadString
            BrandName = poReader.ReadString
            PwdComplexity = poReader.ReadBoolean
            PwdExpireDays = poReader.ReadInt32
            PwdHistoryDays = poReader.ReadInt32
            PwdExpiresAt = New Date(poReader.ReadInt64)
        End Sub
    End Class
End Namespace
