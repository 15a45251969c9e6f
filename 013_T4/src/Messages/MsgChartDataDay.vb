Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The chart data of one market over a range of trade dates.
    ''' </summary>
    Public Class MsgChartDataDay : Inherits MsgChartDataResponseBase
        Public MarketID As String = ""
        Public TradeDateStart As Date
        Public TradeDateEnd As Date
        Public DataType As ChartDataType
        Public DataFormat As ChartDataFormat
        Public Data As String = ""
        Public Sub New()
            MyBase.New(MessageType.ChartBarDataResponse, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            MyBase.WriteFields(poWriter)
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(TradeDateStart.Ticks)
            poWriter.Write(TradeDateEnd.Ticks)
            poWriter.Write(CInt(DataType))
            poWriter.Write(CInt(DataFormat))
            poWriter.Write(If(Data, ""))
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MyBase.ReadFields(poReader)
            MarketID = poReader.ReadString
            TradeDateStart = New Date(poReader.ReadInt64)
            TradeDateEnd = New Date(poReader.ReadInt64)
            DataType = CType(poReader.ReadInt32, ChartDataType)
            DataFormat = CType(poReader.ReadInt32, ChartDataFormat)
            Data = poReader.ReadString
        End Sub
    End Class
End Namespace
