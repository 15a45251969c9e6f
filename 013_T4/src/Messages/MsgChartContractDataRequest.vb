Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Asks for the traded volume of each market of a contract on a trade date.
    ''' </summary>
    Public Class MsgChartContractDataRequest : Inherits MsgChartDataRequestBase
        Public ExchangeID As String = ""
        Public ContractID As String = ""
        Public TradeDate As Date
        Public Sub New()
            MyBase.New(MessageType.ChartContractDataRequest, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            MyBase.WriteFields(poWriter)
            poWriter.Write(If(ExchangeID, ""))
            poWriter.Write(If(ContractID, ""))
            poWriter.Write(TradeDate.Ticks)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MyBase.ReadFields(poReader)
            ExchangeID = poReader.ReadString
            ContractID = poReader.ReadString
            TradeDate = New Date(poReader.ReadInt64)
        End Sub
    End Class
End Namespace
