Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Subscribes to, or with Subscribe None unsubscribes from, a batch of accounts. Each entry
    ''' carries the time of the last update the client holds.
    ''' </summary>
    Public Class MsgAccountSubscribe : Inherits Message
        Public Subscribe As AccountBuffer
        Public ReadOnly Accounts As New List(Of Account)
        Public Sub New()
            MyBase.New(MessageType.AccountSubscribe, MessageCategory.AccountData)
        End Sub
        Public Sub Add(ByVal psAccountID As String, ByVal plLastUpdate As Long)
            Dim loAccount As New Account
            loAccount.AccountID = psAccountID
            loAccount.LastUpdate = plLastUpdate
            Accounts.Add(loAccount)
        End Sub
        Public ReadOnly Property Count() As Integer
            Get
                Return Accounts.Count
            End Get
        End Property
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(CInt(Subscribe))
            poWriter.Write(Accounts.Count)
            For Each loItem As Account In Accounts
                loItem.Write(poWriter)
            Next
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            Subscribe = CType(poReader.ReadInt32, AccountBuffer)
            Accounts.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                Dim loItem As New Account
                loItem.Read(poReader)
                Accounts.Add(loItem)
            Next
        End Sub
        ''' <summary>
        ''' One account of the batch.
        ''' </summary>
        Public Class Account
            Public AccountID As String = ""
            Public LastUpdate As Long
            Friend Sub Write(ByVal poWriter As BinaryWriter)
                poWriter.Write(If(AccountID, ""))
                poWriter.Write(LastUpdate)
            End Sub
            Friend Sub Read(ByVal poReader As BinaryReader)
                AccountID = poReader.ReadString
                LastUpdate = poReader.ReadInt64
            End Sub
        End Class
    End Class
End Namespace
