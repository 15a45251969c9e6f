Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Tells the client that the listed accounts are fully loaded. For Each gives the IDs.
    ''' </summary>
    Public Class MsgAccountComplete : Inherits Message
        Public ReadOnly AccountIDs As New List(Of String)
        Public Sub New()
            MyBase.New(MessageType.AccountComplete, MessageCategory.AccountData)
        End Sub
        Public Function GetEnumerator() As IEnumerator
            Return AccountIDs.GetEnumerator
        End Function
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(AccountIDs.Count)
            For Each lsItem As String In AccountIDs
                poWriter.Write(If(lsItem, ""))
            Next
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            AccountIDs.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                AccountIDs.Add(poReader.ReadString)
            Next
        End Sub
    End Class
End Namespace
