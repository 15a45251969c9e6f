Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Asks for chart data of a contract or market over a range of trade dates.
    ''' </summary>
    Public Class MsgChartDataBatchRequest : Inherits MsgChartDataRequestBase
        Public ExchangeID As String = ""
        Public ContractID As String = ""
        Public MarketID As String = ""
        Public DataType As ChartDataType
        Public TradeDateStart As Date
        Public TradeDateEnd As Date
        Public SessionStartTime As Date
        Public SessionEndTime As Date
        Public RequestingApplication As ChartDataRequestApplication
        Public Sub New()
            MyBase.New(MessageType.ChartDataBatchRequest, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            MyBase.WriteFields(poWriter)
            poWriter.Write(If(ExchangeID, ""))
            poWriter.Write(If(ContractID, ""))
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(CInt(DataType))
            poWriter.Write(TradeDateStart.Ticks)
            poWriter.Write(TradeDateEnd.Ticks)
            poWriter.Write(SessionStartTime.Ticks)
            poWriter.Write(SessionEndTime.Ticks)
            poWriter.Write(CInt(RequestingApplication))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MyBase.ReadFields(poReader)
            ExchangeID = poReader.ReadString
            ContractID = poReader.ReadString
            MarketID = poReader.ReadString
            DataType = CType(poReader.ReadInt32, ChartDataType)
            TradeDateStart = New Date(poReader.ReadInt64)
            TradeDateEnd = New Date(poReader.ReadInt64)
            SessionStartTime = New Date(poReader.ReadInt64)
            SessionEndTime = New Date(poReader.ReadInt64)
            RequestingApplication = CType(poReader.ReadInt32, ChartDataRequestApplication)
        End Sub
    End Class
End Namespace
