Imports System.IO
Namespace Messages
    ''' <summary>
    ''' A snapshot of a market's depth with its last trade. Bids run from the highest price down and
    ''' offers from the lowest up, so index 0 is the best price. The Spd fields include trades
    ''' caused by spreads; the plain last-trade fields do not.
    ''' </summary>
    Public Class MsgMarketDepth : Inherits Message
        Public MarketID As String = ""
        Public Time As Date
        Public Sequence As Long
        Public Mode As MarketMode
        Public Flags As Integer
        Public ChangeBuffer As DepthBuffer
        Public ChangeLevel As DepthLevels
        Public TotalTradedVolume As Integer
        Public LastTradeTicks As Integer
        Public LastTradeVolume As Integer
        Public LastTradeTotalVolume As Integer
        Public LastTradeSpdTicks As Integer
        Public LastTradeSpdVolume As Integer
        Public LastTradeSpdTotalVolume As Integer
        Public DueToSpread As Boolean
        Public AtBidOrOffer As BuySell
        Public ReadOnly Bids As New DepthList(True)
        Public ReadOnly Offers As New DepthList(False)
        Public ReadOnly ImpliedBids As New DepthList(True)
        Public ReadOnly ImpliedOffers As New DepthList(False)
        Public Sub New()
            MyBase.New(MessageType.MARKET_DEPTH, MessageCategory.DepthData)
        End Sub
        ''' <summary>
        ''' Sets the volume at one price of the bids or offers, or of their implied lists. Volume 0
        ''' or less removes the price. piSortKey finds the level and piTicks is stored in it.
        ''' </summary>
        Public Sub UpdateDepthItem(ByVal penBuySell As BuySell, ByVal piTicks As Integer, ByVal piVolume As Integer, ByVal piSortKey As Integer, ByVal plSequence As Long, ByVal pbImplied As Boolean)
            Dim loList As DepthList
            If penBuySell = BuySell.Buy Then
                loList = If(pbImplied, ImpliedBids, Bids)
            Else
                loList = If(pbImplied, ImpliedOffers, Offers)
            End If
            loList.Update(piSortKey, piTicks, piVolume)
            Sequence = plSequence
        End Sub
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(Time.Ticks)
            poWriter.Write(Sequence)
            poWriter.Write(CInt(Mode))
            poWriter.Write(Flags)
            poWriter.Write(CInt(ChangeBuffer))
            poWriter.Write(CInt(ChangeLevel))
            poWriter.Write(TotalTradedVolume)
            poWriter.Write(LastTradeTicks)
            poWriter.Write(LastTradeVolume)
            poWriter.Write(LastTradeTotalVolume)
            poWriter.Write(LastTradeSpdTicks)
            poWriter.Write(LastTradeSpdVolume)
            poWriter.Write(LastTradeSpdTotalVolume)
            poWriter.Write(DueToSpread)
            poWriter.Write(CInt(AtBidOrOffer))
            Bids.Write(poWriter)
            Offers.Write(poWriter)
            ImpliedBids.Write(poWriter)
            ImpliedOffers.Write(poWriter)
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MarketID = poReader.ReadString
            Time = New Date(poReader.ReadInt64)
            Sequence = poReader.ReadInt64
            Mode = CType(poReader.ReadInt32, MarketMode)
            Flags = poReader.ReadInt32
            ChangeBuffer = CType(poReader.ReadInt32, DepthBuffer)
            ChangeLevel = CType(poReader.ReadInt32, DepthLevels)
            TotalTradedVolume = poReader.ReadInt32
            LastTradeTicks = poReader.ReadInt32
            LastTradeVolume = poReader.ReadInt32
            LastTradeTotalVolume = poReader.ReadInt32
            LastTradeSpdTicks = poReader.ReadInt32
            LastTradeSpdVolume = poReader.ReadInt32
            LastTradeSpdTotalVolume = poReader.ReadInt32
            DueToSpread = poReader.ReadBoolean
            AtBidOrOffer = CType(poReader.ReadInt32, BuySell)
            Bids.Read(poReader)
            Offers.Read(poReader)
            ImpliedBids.Read(poReader)
            ImpliedOffers.Read(poReader)
        End Sub
        ''' <summary>
        ''' One price level.
        ''' </summary>
        Public Class DepthItem
            Public Ticks As Integer
            Public Volume As Integer
        End Class
        ''' <summary>
        ''' The price levels of one side, kept in price order with the best price first.
        ''' </summary>
        Public Class DepthList : Inherits List(Of DepthItem)
            ''' <summary>
            ''' True for bids, which run from the highest price down.
            ''' </summary>
            Public ReadOnly Descending As Boolean
            Public Sub New(ByVal pbDescending As Boolean)
                Descending = pbDescending
            End Sub
            ''' <summary>
            ''' The level at an index, or Nothing past the end.
            ''' </summary>
            Public Function GetByIndex(ByVal piIndex As Integer) As DepthItem
                If piIndex < 0 OrElse piIndex >= Count Then Return Nothing
                Return Item(piIndex)
            End Function
            ''' <summary>
            ''' The level at a price, or Nothing.
            ''' </summary>
            Public Function GetBySortKey(ByVal piSortKey As Integer) As DepthItem
                Return Find(Function(poItem) poItem.Ticks = piSortKey)
            End Function
            Friend Sub Update(ByVal piSortKey As Integer, ByVal piTicks As Integer, ByVal piVolume As Integer)
                Dim liIndex As Integer = FindIndex(Function(poItem) poItem.Ticks = piSortKey)
                If piVolume <= 0 Then
                    If liIndex >= 0 Then RemoveAt(liIndex)
                    Return
                End If
                If liIndex < 0 Then
                    ' Insert before the first level that is worse than the new price.
                    liIndex = FindIndex(Function(poItem) If(Descending, poItem.Ticks < piTicks, poItem.Ticks > piTicks))
                    If liIndex < 0 Then liIndex = Count
                    Insert(liIndex, New DepthItem)
                End If
                Item(liIndex).Ticks = piTicks
                Item(liIndex).Volume = piVolume
            End Sub
            Friend Sub Write(ByVal poWriter As BinaryWriter)
                poWriter.Write(Count)
                For Each loItem As DepthItem In Me
                    poWriter.Write(loItem.Ticks)
                    poWriter.Write(loItem.Volume)
                Next
            End Sub
            Friend Sub Read(ByVal poReader As BinaryReader)
                Clear()
                For liIndex As Integer = 1 To poReader.ReadInt32
                    Dim loItem As New DepthItem
                    loItem.Ticks = poReader.ReadInt32
                    loItem.Volume = poReader.ReadInt32
                    Add(loItem)
                Next
            End Sub
        End Class
    End Class
End Namespace
