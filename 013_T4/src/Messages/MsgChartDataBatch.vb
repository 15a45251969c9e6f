Imports System.IO

Namespace Messages
    ''' <summary>
    ''' Chart data for a range of trade dates, one MarketData per market and trade date.
    ''' </summary>
    Public Class MsgChartDataBatch : Inherits MsgChartDataResponseBase
        Public ExchangeID As String = ""
        Public ContractID As String = ""
        Public MarketID As String = ""
        Public DataType As ChartDataType
        Public TradeDateStart As Date
        Public TradeDateEnd As Date
        Public SessionStartTime As Date
        Public SessionEndTime As Date
        Public Flags As Integer
        Public ReadOnly BatchData As New List(Of MarketData)
        Public Sub New()
            MyBase.New(MessageType.ChartTradeDataResponse, MessageCategory.Misc)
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
            poWriter.Write(Flags)
            poWriter.Write(BatchData.Count)
            For Each loItem As MarketData In BatchData
                loItem.Write(poWriter)
            Next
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
            Flags = poReader.ReadInt32
            BatchData.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                Dim loItem As New MarketData
                loItem.Read(poReader)
                BatchData.Add(loItem)
            Next
        End Sub
        ''' <summary>
        ''' The chart data of one market on one trade date: binary data in BinData, text in Data.
        ''' </summary>
        Public Class MarketData
            Public MarketID As String = ""
            Public TradeDate As Date
            Public TTV As Integer
            Public DataFormat As ChartDataFormat
            Public Data As String = ""
            Public BinData As Byte()
            Friend Sub Write(ByVal poWriter As BinaryWriter)
                poWriter.Write(If(MarketID, ""))
                poWriter.Write(TradeDate.Ticks)
                poWriter.Write(TTV)
                poWriter.Write(CInt(DataFormat))
                poWriter.Write(If(Data, ""))
                Message.WriteByteArray(poWriter, BinData)
            End Sub
            Friend Sub Read(ByVal poReader As BinaryReader)
                MarketID = poReader.ReadString
                TradeDate = New Date(poReader.ReadInt64)
                TTV = poReader.ReadInt32
                DataFormat = CType(poReader.ReadInt32, ChartDataFormat)
                Data = poReader.ReadString
                BinData = Message.ReadByteArray(poReader)
            End Sub
        End Class
    End Class
End Namespace
