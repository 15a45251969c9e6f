Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A user's accounts with their names. For Each gives the Account items.
    ''' </summary>
    Public Class MsgAccountList2 : Inherits Message
        Public UserID As String = ""
        Public ReadOnly Accounts As New List(Of Account)
        Public Sub New()
            MyBase.New(MessageType.AccountList2, MessageCategory.AccountData)
        End Sub
        Public Function GetEnumerator() As IEnumerator
            Return Accounts.GetEnumerator
        End Function
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(UserID, ""))
            poWriter.Write(Accounts.Count)
            For Each loItem As Account In Accounts
                loItem.Write(poWriter)
            Next
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            UserID = poReader.ReadString
            Accounts.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                Dim loItem As New Account
                loItem.Read(poReader)
                Accounts.Add(loItem)
            Next
        End Sub
        ''' <summary>
        ''' One account of the list: its ID and its name.
        ''' </summary>
        Public Class Account
            Public AccountID As String = ""
            Public Account As String = ""
            Friend Sub Write(ByVal poWriter As BinaryWriter)
                poWriter.Write(If(AccountID, ""))
                poWriter.Write(If(Account, ""))
            End Sub
            Friend Sub Read(ByVal poReader As BinaryReader)
                AccountID = poReader.ReadString
                Account = poReader.ReadString
            End Sub
        End Class
    End Class
End Namespace
