Imports System.IO
Namespace Messages
    ''' <summary>
    ''' A market's recent trades of one trade date, the newest first. Trades in a row at one price
    ''' share an entry.
    ''' </summary>
    Public Class MsgMarketTradeHistory : Inherits Message
        Public MarketID As String = ""
        Public TradeDate As Date
        Public ReadOnly Trades As New List(Of TradeHistory)
        Public Sub New()
            MyBase.New(MessageType.MARKET_TRADEHISTORY, MessageCategory.DepthData)
        End Sub
        Default Public ReadOnly Property Item(ByVal index As Integer) As TradeHistory
            Get
                Return Trades(index)
            End Get
        End Property
        Public ReadOnly Property Count() As Integer
            Get
                Return Trades.Count
            End Get
        End Property
        Public Sub Clear()
            Trades.Clear()
        End Sub
        ''' <summary>
        ''' Records the last trade: a trade at the newest entry's price updates that entry, a trade at
        ''' another price becomes the newest entry.
        ''' </summary>
        Public Sub UpdateTrade(ByVal piTicks As Integer, ByVal piVolume As Integer, ByVal pdTime As Date)
            If Trades.Count = 0 OrElse Trades(0).Ticks <> piTicks Then
                Trades.Insert(0, New TradeHistory)
                Trades(0).Ticks = piTicks
            End If
            Trades(0).Volume = piVolume
            Trades(0).Time = pdTime
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(TradeDate.Ticks)
            poWriter.Write(Trades.Count)
            For Each loItem As TradeHistory In Trades
                poWriter.Write(loItem.Ticks)
                poWriter.Write(loItem.Volume)
                poWriter.Write(loItem.Time.Ticks)
            Next
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MarketID = poReader.ReadString
            TradeDate = New Date(poReader.ReadInt64)
            Trades.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                Dim loItem As New TradeHistory
                loItem.Ticks = poReader.ReadInt32
                loItem.Volume = poReader.ReadInt32
                loItem.Time = New Date(poReader.ReadInt64)
                Trades.Add(loItem)
            Next
        End Sub
        ''' <summary>
        ''' One entry: price, volume and time.
        ''' </summary>
        Public Class TradeHistory
            Public Ticks As Integer
            Public Volume As Integer
            Public Time As Date
        End Class
    End Class
End Namespace
