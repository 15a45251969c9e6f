Imports System.IO

Namespace Messages
    ''' <summary>
    ''' A fill of one leg of a strategy order.
    ''' </summary>
    Public Class MsgOrderUpdateTradeLeg : Inherits MsgOrderUpdateBase
        Public LegIndex As Integer
        Public Volume As Integer
        Public Ticks As Integer
        Public ResidualVolume As Integer
        Public ExchangeTradeID As String = ""
        Public ContraTrader As String = ""
        Public ContraBroker As String = ""
        Public ExchangeSvr As String = ""
        Public AccountSvr As String = ""
        Public UserSvr As String = ""
        Public Time As Date
        Public ExchangeTime As Date
        Public TradeDate As Date
        Public Sub New()
            MyBase.New(MessageType.OrderTradeLeg, MessageCategory.OrderData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            MyBase.WriteFields(poWriter)
            poWriter.Write(LegIndex)
            poWriter.Write(Volume)
            poWriter.Write(Ticks)
            poWriter.Write(ResidualVolume)
            poWriter.Write(If(ExchangeTradeID, ""))
            poWriter.Write(If(ContraTrader, ""))
            poWriter.Write(If(ContraBroker, ""))
            poWriter.Write(If(ExchangeSvr, ""))
            poWriter.Write(If(AccountSvr, ""))
            poWriter.Write(If(UserSvr, ""))
            poWriter.Write(Time.Ticks)
            poWriter.Write(ExchangeTime.Ticks)
            poWriter.Write(TradeDate.Ticks)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MyBase.ReadFields(poReader)
            LegIndex = poReader.ReadInt32
            Volume = poReader.ReadInt32
            Ticks = poReader.ReadInt32
            ResidualVolume = poReader.ReadInt32
            ExchangeTradeID = poReader.ReadString
            ContraTrader = poReader.ReadString
            ContraBroker = poReader.ReadString
            ExchangeSvr = poReader.ReadString
            AccountSvr = poReader.ReadString
            UserSvr = poReader.ReadString
            Time = New Date(poReader.ReadInt64)
            ExchangeTime = New Date(poReader.ReadInt64)
            TradeDate = New Date(poReader.ReadInt64)
        End Sub
    End Class
End Namespace
