Imports System.IO

Namespace Messages
    ''' <summary>
    ''' An account's position in one market.
    ''' </summary>
    Public Class MsgAccountPosition2 : Inherits Message
        Public AccountID As String = ""
        Public MarketID As String = ""
        Public Buys As Integer
        Public Sells As Integer
        Public WorkingBuys As Integer
        Public WorkingSells As Integer
        Public AverageOpenTicks As Double
        Public TotalBuyFillTicks As Double
        Public TotalSellFillTicks As Double
        Public RPL As Double
        Public OvernightUPL As Double
        Public Margin As Double
        Public FeesAndCommissions As Double
        Public CurrencyRate As Double
        Public Sub New()
            MyBase.New(MessageType.AccountPosition, MessageCategory.AccountData)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(AccountID, ""))
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(Buys)
            poWriter.Write(Sells)
            poWriter.Write(WorkingBuys)
            poWriter.Write(WorkingSells)
            poWriter.Write(AverageOpenTicks)
            poWriter.Write(TotalBuyFillTicks)
            poWriter.Write(TotalSellFillTicks)
            poWriter.Write(RPL)
            poWriter.Write(OvernightUPL)
            poWriter.Write(Margin)
            poWriter.Write(FeesAndCommissions)
            poWriter.Write(CurrencyRate)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            AccountID = poReader.ReadString
            MarketID = poReader.ReadString
            Buys = poReader.ReadInt32
            Sells = poReader.ReadInt32
            WorkingBuys = poReader.ReadInt32
            WorkingSells = poReader.ReadInt32
            AverageOpenTicks = poReader.ReadDouble
            TotalBuyFillTicks = poReader.ReadDouble
            TotalSellFillTicks = poReader.ReadDouble
            RPL = poReader.ReadDouble
            OvernightUPL = poReader.ReadDouble
            Margin = poReader.ReadDouble
            FeesAndCommissions = poReader.ReadDouble
            CurrencyRate = poReader.ReadDouble
        End Sub
    End Class
End Namespace
