Imports System.IO

Namespace Messages
    ''' <summary>
    ''' The traded volume of each market of a contract on a trade date.
    ''' </summary>
    Public Class MsgChartContractData : Inherits MsgChartDataResponseBase
        Public TradeDate As Date
        Public ReadOnly Markets As New List(Of MarketData)
        Public Sub New()
            MyBase.New(MessageType.ChartDailyVolResponse, MessageCategory.Misc)
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            MyBase.WriteFields(poWriter)
            poWriter.Write(TradeDate.Ticks)
            poWriter.Write(Markets.Count)
            For Each loItem As MarketData In Markets
                loItem.Write(poWriter)
            Next
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MyBase.ReadFields(poReader)
            TradeDate = New Date(poReader.ReadInt64)
            Markets.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                Dim loItem As New MarketData
                loItem.Read(poReader)
                Markets.Add(loItem)
            Next
        End Sub
        ''' <summary>
        ''' One market and its total traded volume.
        ''' </summary>
        Public Class MarketData
            Public MarketID As String = ""
            Public TTV As Integer
            Friend Sub Write(ByVal poWriter As BinaryWriter)
                poWriter.Write(If(MarketID, ""))
                poWriter.Write(TTV)
            End Sub
            Friend Sub Read(ByVal poReader As BinaryReader)
                MarketID = poReader.ReadString
                TTV = poReader.ReadInt32
            End Sub
        End Class
    End Class
End Namespace
