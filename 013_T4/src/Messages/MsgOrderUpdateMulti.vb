Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A batch of order updates for one account and market. Its items are MsgOrderUpdate,
    ''' MsgOrderUpdateStatus, MsgOrderUpdateTrade, MsgOrderUpdateTradeLeg and MsgOrderUpdateFailed.
    ''' </summary>
    Public Class MsgOrderUpdateMulti : Inherits MessageArray
        Public AccountID As String = ""
        Public MarketID As String = ""
        Public Historical As Boolean
        Public Sub New()
            MyBase.New(MessageType.OrderUpdate, MessageCategory.OrderData)
        End Sub
        ''' <summary>
        ''' A full order update has the batch's own type code, so it is made here.
        ''' </summary>
        Protected Overrides Function GetItemMessage(ByVal piMsgType As Short, ByVal piMsgVer As Short) As Message
            If piMsgType = MessageType.OrderUpdate Then
                Dim loMessage As New MsgOrderUpdate
                loMessage.MessageVersion = piMsgVer
                Return loMessage
            End If
            Return MyBase.GetItemMessage(piMsgType, piMsgVer)
        End Function
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(AccountID, ""))
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(Historical)
            MyBase.WriteFields(poWriter)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            AccountID = poReader.ReadString
            MarketID = poReader.ReadString
            Historical = poReader.ReadBoolean
            MyBase.ReadFields(poReader)
        End Sub
    End Class
End Namespace
