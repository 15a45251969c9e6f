Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A request on an order that failed.
    ''' </summary>
    Public Class MsgOrderUpdateFailed : Inherits MsgOrderUpdateBase
        Public Change As OrderChange
        Public ResponsePending As ResponsePending
        Public StatusDetail As String = ""
        Public ExchangeSvr As String = ""
        Public AccountSvr As String = ""
        Public UserSvr As String = ""
        Public Time As Date
        Public ExchangeTime As Date
        Public Sub New()
            MyBase.New(MessageType.OrderFailed, MessageCategory.OrderData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            MyBase.WriteFields(poWriter)
            poWriter.Write(CInt(Change))
            poWriter.Write(CInt(ResponsePending))
            poWriter.Write(If(StatusDetail, ""))
            poWriter.Write(If(ExchangeSvr, ""))
            poWriter.Write(If(AccountSvr, ""))
            poWriter.Write(If(UserSvr, ""))
            poWriter.Write(Time.Ticks)
            poWriter.Write(ExchangeTime.Ticks)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MyBase.ReadFields(poReader)
            Change = CType(poReader.ReadInt32, OrderChange)
            ResponsePending = CType(poReader.ReadInt32, ResponsePending)
            StatusDetail = poReader.ReadString
            ExchangeSvr = poReader.ReadString
            AccountSvr = poReader.ReadString
            UserSvr = poReader.ReadString
            Time = New Date(poReader.ReadInt64)
            ExchangeTime = New Date(poReader.ReadInt64)
        End Sub
    End Class
End Namespace
