Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The messages that make up an account's state, applied in order, after which the account
    ''' is complete.
    ''' </summary>
    Public Class MsgAccountSnapshot : Inherits MessageArray
        Public AccountID As String = ""
        Public Sub New()
            MyBase.New(MessageType.AccountSnapshot, MessageCategory.AccountData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(AccountID, ""))
            MyBase.WriteFields(poWriter)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            AccountID = poReader.ReadString
            MyBase.ReadFields(poReader)
        End Sub
    End Class
End Namespace
