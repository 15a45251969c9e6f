Imports System.Reflection
Imports T4.Messages
Imports Xunit

''' <summary>
''' The message layer (part 013, namespace T4.Messages): every message kind written to bytes and
''' read back, and the depth and trade-volume rules that the market objects rest on.
''' </summary>
Public Class MessagesTests

    Public Shared Function MessageKinds() As IEnumerable(Of Object())
        Return GetType(Message).Assembly.GetTypes().
            Where(Function(t) t.IsSubclassOf(GetType(Message)) AndAlso Not t.IsAbstract).
            OrderBy(Function(t) t.Name).
            Select(Function(t) New Object() {t.Name})
    End Function

    ''' <summary>
    ''' Each kind, with every field set, goes inside a batch through the wire form and through the
    ''' type-code factory, and comes back with the same fields.
    ''' </summary>
    <Theory>
    <MemberData(NameOf(MessageKinds))>
    Public Sub EachMessageKindIsReadBackAsWritten(ByVal psKind As String)
        Dim loType As Type = GetType(Message).Assembly.GetType("T4.Messages." & psKind)
        Dim loMessage As Message = CType(Fill(Activator.CreateInstance(loType), 1), Message)
        Dim loBatch As MessageArray
        If TypeOf loMessage Is MsgOrderUpdateBase Then
            loBatch = New MsgOrderUpdateMulti
        Else
            loBatch = New MessageArray
        End If
        loBatch.Add(loMessage)

        Dim loRead As Message = Message.GetMessageFromMessageType(CShort(loBatch.MessageType), loBatch.MessageVersion, loBatch.Bytes)

        Dim loItem As Message = CType(loRead, MessageArray)(0)
        Assert.IsType(loType, loItem)
        Assert.Equal(loMessage.MessageType, loItem.MessageType)
        Assert.Equal(loMessage.ToXML, loItem.ToXML)
    End Sub

    ''' <summary>
    ''' Sets every public field to a value that differs from its default and from the other fields,
    ''' filling lists with one item and held messages in turn.
    ''' </summary>
    Private Shared Function Fill(ByVal poItem As Object, ByVal piSeed As Integer) As Object
        For Each loField As FieldInfo In poItem.GetType.GetFields(BindingFlags.Public Or BindingFlags.Instance)
            If loField.Name.StartsWith("TagData") OrElse loField.Name = "SyncRoot" Then Continue For
            piSeed += 1
            Dim loFieldType As Type = loField.FieldType
            Dim loValue As Object = loField.GetValue(poItem)
            If loFieldType Is GetType(String) Then
                loField.SetValue(poItem, loField.Name & piSeed)
            ElseIf loFieldType Is GetType(Integer) Then
                loField.SetValue(poItem, piSeed * 7)
            ElseIf loFieldType Is GetType(Long) Then
                loField.SetValue(poItem, piSeed * 70000000000L)
            ElseIf loFieldType Is GetType(Double) Then
                loField.SetValue(poItem, piSeed + 0.25)
            ElseIf loFieldType Is GetType(Single) Then
                loField.SetValue(poItem, CSng(piSeed + 0.5))
            ElseIf loFieldType Is GetType(Boolean) Then
                loField.SetValue(poItem, True)
            ElseIf loFieldType Is GetType(Date) Then
                loField.SetValue(poItem, New Date(2024, 3, 1, 9, 30, 0).AddMinutes(piSeed))
            ElseIf loFieldType Is GetType(Byte()) Then
                loField.SetValue(poItem, New Byte() {1, CByte(piSeed Mod 256), 255})
            ElseIf loFieldType.IsEnum Then
                Dim laValues As Array = [Enum].GetValues(loFieldType)
                loField.SetValue(poItem, laValues.GetValue(laValues.Length - 1))
            ElseIf GetType(Message).IsAssignableFrom(loFieldType) Then
                If loValue Is Nothing Then loValue = New MsgNotification
                loField.SetValue(poItem, Fill(loValue, piSeed * 10))
            ElseIf TypeOf loValue Is IList Then
                Dim loElementType As Type = loFieldType.GetProperty("Item").PropertyType
                If loElementType Is GetType(String) Then
                    CType(loValue, IList).Add(loField.Name & piSeed)
                Else
                    CType(loValue, IList).Add(Fill(Activator.CreateInstance(loElementType), piSeed * 10))
                End If
            End If
        Next
        If TypeOf poItem Is MsgOrderUpdateMulti Then
            CType(poItem, MessageArray).Add(Fill(New MsgOrderUpdateStatus, piSeed * 10))
        ElseIf TypeOf poItem Is MessageArray Then
            CType(poItem, MessageArray).Add(Fill(New MsgNotification, piSeed * 10))
        End If
        Return poItem
    End Function

    ''' <summary>
    ''' Depth updates keep bids from the highest price down and offers from the lowest up; a zero
    ''' volume removes the price.
    ''' </summary>
    <Fact>
    Public Sub DepthUpdatesKeepTheBestPriceFirst()
        Dim loDepth As New MsgMarketDepth
        For Each liTicks As Integer In {100, 102, 101}
            loDepth.UpdateDepthItem(BuySell.Buy, liTicks, 5, liTicks, 1, False)
            loDepth.UpdateDepthItem(BuySell.Sell, liTicks + 10, 5, liTicks + 10, 1, False)
        Next
        loDepth.UpdateDepthItem(BuySell.Buy, 101, 8, 101, 2, False)
        loDepth.UpdateDepthItem(BuySell.Sell, 110, 0, 110, 3, False)

        Assert.Equal({102, 101, 100}, loDepth.Bids.Select(Function(i) i.Ticks))
        Assert.Equal(8, loDepth.Bids.GetBySortKey(101).Volume)
        Assert.Equal({111, 112}, loDepth.Offers.Select(Function(i) i.Ticks))
        Assert.Null(loDepth.Offers.GetByIndex(2))
        Assert.Equal(0, loDepth.ImpliedBids.Count)
    End Sub

    ''' <summary>
    ''' Trades add up per price; a set total replaces the sum.
    ''' </summary>
    <Fact>
    Public Sub TradeVolumeAddsUpPerPrice()
        Dim loVolume As New MsgMarketTradeVolume
        loVolume.IncrementVolume(101, 3, Date.Today)
        Assert.Equal(5, loVolume.IncrementVolume(101, 2, Date.Today))
        loVolume.IncrementVolume(99, 1, Date.Today)
        loVolume.UpdateVolume(99, 4, Date.Today)

        Assert.Equal({99, 101}, loVolume.Volumes.Select(Function(i) i.Ticks))
        Assert.Equal(4, loVolume.GetByTicks(99).Volume)
        Assert.Null(loVolume.GetByTicks(100))
    End Sub

End Class
