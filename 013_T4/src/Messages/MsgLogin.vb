Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The first message on a connection. Nothing but a heartbeat, a version request or this may
    ''' be sent before the login response.
    ''' </summary>
    Public Class MsgLogin : Inherits Message
        Public Firm As String = ""
        Public Username As String = ""
        Public Password As String = ""
        Public NewPassword As String = ""
        Public AppName As String = ""
        Public AppLicense As String = ""
        Public Version As String = ""
        Public FirstLogin As Boolean
        Public AdditionalUser As Boolean
        Public APISystem As APISystem
        Public ClientIP As String = ""
        Public MACAddress As String = ""
        Public Sub New()
            MyBase.New(MessageType.LOGIN, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(Firm, ""))
            poWriter.Write(If(Username, ""))
            poWriter.Write(If(Password, ""))
            poWriter.Write(If(NewPassword, ""))
            poWriter.Write(If(AppName, ""))
            poWriter.Write(If(AppLicense, ""))
            poWriter.Write(If(Version, ""))
            poWriter.Write(FirstLogin)
            poWriter.Write(AdditionalUser)
            poWriter.Write(CInt(APISystem))
            poWriter.Write(If(ClientIP, ""))
            poWriter.Write(If(MACAddress, ""))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            Firm = poReader.ReadString
            Username = poReader.ReadString
            Password = poReader.ReadString
            NewPassword = poReader.ReadString
            AppName = poReader.ReadString
            AppLicense = poReader.ReadString
            Version = poReader.ReadString
            FirstLogin = poReader.ReadBoolean
            AdditionalUser = poReader.ReadBoolean
            APISystem = CType(poReader.ReadInt32, APISystem)
            ClientIP = poReader.ReadString
            MACAddress = poReader.ReadString
        End Sub
    End Class
End Namespace
