Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A user's settings XML. Sent with empty Settings it asks the server for them.
    ''' </summary>
    Public Class MsgUserSettings : Inherits Message
        Public UserID As String = ""
        Public Settings As String = ""
        Public Sub New()
            MyBase.New(MessageType.UserSettings, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(UserID, ""))
            poWriter.Write(If(Settings, ""))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            UserID = poReader.ReadString
            Settings = poReader.ReadString
        End Sub
    End Class
End Namespace
