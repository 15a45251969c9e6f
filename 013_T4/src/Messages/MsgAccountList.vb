Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Sent with only UserID it asks for the user's accounts; the answer lists their IDs.
    ''' </summary>
    Public Class MsgAccountList : Inherits Message
        Public UserID As String = ""
        Public ReadOnly AccountIDs As New List(Of String)
        Public Sub New()
            MyBase.New(MessageType.AccountList, MessageCategory.AccountData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(UserID, ""))
            poWriter.Write(AccountIDs.Count)
            For Each lsItem As String In AccountIDs
                poWriter.Write(If(lsItem, ""))
            Next
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            UserID = poReader.ReadString
            AccountIDs.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                AccountIDs.Add(poReader.ReadString)
            Next
        End Sub
    End Class
End Namespace
