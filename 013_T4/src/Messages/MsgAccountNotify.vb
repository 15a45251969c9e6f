Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A text notice about one account.
    ''' </summary>
    Public Class MsgAccountNotify : Inherits Message
        Public AccountID As String = ""
        Public Text As String = ""
        Public Important As Boolean
        Public Sub New()
            MyBase.New(MessageType.AccountNotify, MessageCategory.AccountData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(AccountID, ""))
            poWriter.Write(If(Text, ""))
            poWriter.Write(Important)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            AccountID = poReader.ReadString
            Text = poReader.ReadString
            Important = poReader.ReadBoolean
        End Sub
    End Class
End Namespace
