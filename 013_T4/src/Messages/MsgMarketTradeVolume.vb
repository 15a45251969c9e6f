Imports System.IO
Namespace Messages
    ''' <summary>
    ''' The volume traded at each price of a market, in price order from the lowest. Complete marks
    ''' a full set rather than a set of changes.
    ''' </summary>
    Public Class MsgMarketTradeVolume : Inherits Message
        Public MarketID As String = ""
        Public Complete As Boolean
        Public ReadOnly Volumes As New List(Of TradeVolume)
        Public Sub New()
            MyBase.New(MessageType.MARKET_TRADEVOLUME, MessageCategory.DepthData)
        End Sub
        Public ReadOnly Property Count() As Integer
            Get
                Return Volumes.Count
            End Get
        End Property
        ''' <summary>
        ''' The entry at an index, or Nothing past the end.
        ''' </summary>
        Public Function GetByIndex(ByVal piIndex As Integer) As TradeVolume
            If piIndex < 0 OrElse piIndex >= Volumes.Count Then Return Nothing
            Return Volumes(piIndex)
        End Function
        ''' <summary>
        ''' The entry at a price, or Nothing.
        ''' </summary>
        Public Function GetByTicks(ByVal piTicks As Integer) As TradeVolume
            Return Volumes.Find(Function(poItem) poItem.Ticks = piTicks)
        End Function
        ''' <summary>
        ''' Adds a trade's volume at its price and returns the new total there.
        ''' </summary>
        Public Function IncrementVolume(ByVal piTicks As Integer, ByVal piVolume As Integer, ByVal pdTime As Date) As Integer
            Dim loItem As TradeVolume = GetOrAdd(piTicks)
            loItem.Volume += piVolume
            loItem.Time = pdTime
            Return loItem.Volume
        End Function
        ''' <summary>
        ''' Sets the total volume at a price.
        ''' </summary>
        Public Sub UpdateVolume(ByVal piTicks As Integer, ByVal piVolume As Integer, ByVal pdTime As Date)
            Dim loItem As TradeVolume = GetOrAdd(piTicks)
            loItem.Volume = piVolume
            loItem.Time = pdTime
        End Sub
        Private Function GetOrAdd(ByVal piTicks As Integer) As TradeVolume
            Dim loItem As TradeVolume = GetByTicks(piTicks)
            If loItem Is Nothing Then
                loItem = New TradeVolume
                loItem.Ticks = piTicks
                Dim liIndex As Integer = Volumes.FindIndex(Function(poItem) poItem.Ticks > piTicks)
                If liIndex < 0 Then liIndex = Volumes.Count
                Volumes.Insert(liIndex, loItem)
            End If
            Return loItem
        End Function
        Protected Overrides Sub WriteFields(ByVal poWriter As BinaryWriter)
            poWriter.Write(If(MarketID, ""))
            poWriter.Write(Complete)
            poWriter.Write(Volumes.Count)
            For Each loItem As TradeVolume In Volumes
                poWriter.Write(loItem.Ticks)
                poWriter.Write(loItem.Volume)
                poWriter.Write(loItem.Time.Ticks)
            Next
        End Sub
        Protected Overrides Sub ReadFields(ByVal poReader As BinaryReader)
            MarketID = poReader.ReadString
            Complete = poReader.ReadBoolean
            Volumes.Clear()
            For liIndex As Integer = 1 To poReader.ReadInt32
                Dim loItem As New TradeVolume
                loItem.Ticks = poReader.ReadInt32
                loItem.Volume = poReader.ReadInt32
                loItem.Time = New Date(poReader.ReadInt64)
                Volumes.Add(loItem)
            Next
        End Sub
        ''' <summary>
        ''' The volume at one price and the time of its last trade.
        ''' </summary>
        Public Class TradeVolume
            Public Ticks As Integer
            Public Volume As Integer
            Public Time As Date
        End Class
    End Class
End Namespace
