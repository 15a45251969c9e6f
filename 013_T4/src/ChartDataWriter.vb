' Accumulates trades into time bars, same-price runs or per-price TPO sets, and hands each
' finished item to a subclass for writing. A factory picks the binary or text subclass. Incoming
' data enters through SaveTradeBar, SaveTickChange or SaveTPO, which call CheckForDataChange with
' the market's price settings and then update the pending item. When GetBarStartTime puts new data
' in a different bucket, or a run's price changes, the pending item is flushed through the
' matching SaveCurrent method and replaced. CheckCurrentBar flushes on time alone, and Dispose
' flushes the last item, so a writer must be disposed for its final bar to be written.
Imports System.IO

Public MustInherit Class ChartDataWriter
    Implements System.IDisposable

    Protected msMarketID As String
    Public ReadOnly FormatType As ChartDataFormat
    Public ReadOnly DataType As ChartDataType
    Protected mdtTradeDate As Date

    ''' <summary>
    ''' Market definition values kept for subclasses; this class never assigns them, it only passes
    ''' new values on to CheckForDataChange.
    ''' </summary>
    Protected miNumerator As Integer = 0
    Protected miDenominator As Integer = 0
    Protected msPriceCode As String = ""
    Protected mdblTickValue As Double = 0.0R
    Protected miLastTTV As Integer = 0

    Protected mlLastTimeTicks As Long = 0
    Protected miLastTicks As Integer = 0

    ''' <summary>
    ''' State of the pending bar, shared by time bars and tick-change runs; prices are whole tick
    ''' counts, and a start time of 0 means no bar is pending.
    ''' </summary>
    Protected mlBarStartTime As Long = 0
    Protected mlBarCloseTime As Long = 0
    Protected miBarOpenTicks As Integer = 0
    Protected miBarHighTicks As Integer = 0
    Protected miBarLowTicks As Integer = 0
    Protected miBarCloseTicks As Integer = 0
    Protected miBarVolume As Integer = 0
    Protected miBarBidVolume As Integer = 0
    Protected miBarOfferVolume As Integer = 0
    Protected miBarTrades As Integer = 0
    Protected miBarTradesAtBid As Integer = 0
    Protected miBarTradesAtOffer As Integer = 0

    ''' <summary>
    ''' Pending TPO set keyed by price in ticks, created lazily on first use. miTPOBaseTicks tracks
    ''' the lowest price seen in the current set.
    ''' </summary>
    Protected moPendingTPOs As Dictionary(Of Integer, ChartFormat.TPOValue)
    Protected mlTPOStartTime As Long = 0
    Protected miTPOOpenTicks As Integer = 0
    Protected miTPOCloseTicks As Integer = 0
    Protected miTPOBaseTicks As Integer = 0

    Protected miBidTicks As Integer = 0
    Protected miBidRealVolume As Integer = 0
    Protected miBidImpliedVolume As Integer = 0
    Protected miOfferTicks As Integer = 0
    Protected miOfferRealVolume As Integer = 0
    Protected miOfferImpliedVolume As Integer = 0
    Protected menMode As MarketMode = MarketMode.Undefined
    Protected miSettlementTicks As Integer = 0
    Protected miSettlementHeldTicks As Integer = 0
    Protected miClearedVolume As Integer = 0
    Protected miOpenInterest As Integer = 0
    Protected miVWAP As Integer = 0

    Protected mbSOF As Boolean = False

    Public MustOverride Sub SaveTrade(
        ByVal pTimeTicks As Long, ByVal pLastTradeVolume As Integer, ByVal pLastTradeTicks As Integer,
        ByVal pTotalTradedVolume As Integer, ByVal pNumerator As Integer, ByVal pDenominator As Integer,
        ByVal pPriceCode As String, ByVal pTickValue As Double, ByVal pDueToSpread As Boolean, ByVal pAtBidOrOffer As BuySell)

    Public MustOverride Sub SaveMarketMode(
        ByVal pTimeTicks As Long, ByVal pMode As MarketMode)

    Public MustOverride Sub SaveQuote(
        ByVal pTimeTicks As Long, ByVal pBidTicks As Integer, ByVal pBidRealVolume As Integer, ByVal pBidImpliedVolume As Integer,
        ByVal pOfferTicks As Integer, ByVal pOfferRealVolume As Integer, ByVal pOfferImpliedVolume As Integer,
        ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)

    Public MustOverride Sub SaveSettlement(
        ByVal pTimeTicks As Long, ByVal pSettlementTicks As Integer,
        ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)

    Public MustOverride Sub SaveHeldSettlement(
        ByVal pTimeTicks As Long, ByVal piSettlementHeldTicks As Integer,
        ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)

    Public MustOverride Sub SaveClearedVolume(
        ByVal pTimeTicks As Long, ByVal piClearedVolume As Integer)

    Public MustOverride Sub SaveOpenInterest(
        ByVal pTimeTicks As Long, ByVal piOpenInterest As Integer)

    Public MustOverride Sub SaveVWAP(
        ByVal pTimeTicks As Long, ByVal piVWAP As Integer)

    Public MustOverride Sub SaveRFQ(ByVal pTimeTicks As Long, ByVal pBuySell As BuySell, ByVal pVolume As Integer)

    ''' <summary>
    ''' The flush hooks take no arguments and read the protected bar or TPO fields. They are also
    ''' reached from Dispose and from the first aggregation, when nothing may have been accumulated
    ''' yet.
    ''' </summary>
    Protected MustOverride Sub SaveCurrentBar()
    Protected MustOverride Sub SaveCurrentTickChange()
    Protected MustOverride Sub SaveCurrentTPOSet()
    Protected MustOverride Sub CheckForDataChange(ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)

    ''' <summary>
    ''' ChartDataFormat.T4Bin selects the binary writer; every other format value, including any not
    ''' listed, falls through to the text writer.
    ''' </summary>
    Public Shared Function CreateChartDataWriter(ByVal poStream As Stream,
                                                      ByVal pdTradeDate As Date,
                                                      ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType) As ChartDataWriter
        If (penFormatType = ChartDataFormat.T4Bin) Then
            Return New ChartDataWriterBin(poStream, pdTradeDate, psMarketID, penFormatType, penDataType)
        Else
            Return New ChartDataWriterText(poStream, pdTradeDate, psMarketID, penFormatType, penDataType)
        End If
    End Function

    Protected Sub New(ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType)
        msMarketID = psMarketID
        FormatType = penFormatType
        DataType = penDataType
        ' Only the date part is kept; GetBarStartTime returns it as the single bucket for Day
        ' data.
        mdtTradeDate = pdTradeDate.Date
    End Sub

    ''' <summary>
    ''' Flushes whichever kind of item DataType accumulates. Tick data is never aggregated here, so
    ''' nothing is flushed for it.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        If (DataType = ChartDataType.TickChange) Then
            SaveCurrentTickChange()
        ElseIf (DataType = ChartDataType.TPO) Then
            SaveCurrentTPOSet()
        ElseIf (DataType <> ChartDataType.Tick) Then
            SaveCurrentBar()
        End If
    End Sub

    ''' <summary>
    ''' Trades caused by spreads are dropped entirely. If the trade's bucket differs from the
    ''' pending one, the pending bar is flushed and every field is reset from this trade. Otherwise
    ''' high takes the maximum, low the minimum, close and close time are replaced, and the counts
    ''' are summed. Example for Minute data: pending start 10:05:00, trade at 10:05:42 merges; a
    ''' trade at 10:06:03 maps to 10:06:00, so the 10:05 bar is written and a new one begins.
    ''' </summary>
    Protected Sub AggregateTrade(ByVal plTimeTicks As Long, ByVal plCloseTimeTicks As Long,
                                        ByVal piOpenTicks As Integer, ByVal piHighTicks As Integer, ByVal piLowTicks As Integer, ByVal piCloseTicks As Integer,
                                        ByVal piVolume As Integer, ByVal piBidVolume As Integer, ByVal piOfferVolume As Integer, ByVal piTradeCount As Integer, ByVal piTradesAtBid As Integer, ByVal piTradesAtOffer As Integer,
                                        ByVal pbDueToSpread As Boolean)
        If Not pbDueToSpread Then
            Dim llBarStartTime As Long = GetBarStartTime(plTimeTicks)
            ' On the very first trade mlBarStartTime is 0, so this branch runs and SaveCurrentBar
            ' is called with an empty bar.
            If (mlBarStartTime <> llBarStartTime) Then
                SaveCurrentBar()
                mlBarStartTime = llBarStartTime
                mlBarCloseTime = plCloseTimeTicks
                miBarOpenTicks = piOpenTicks
                miBarHighTicks = piHighTicks
                miBarLowTicks = piLowTicks
                miBarCloseTicks = piCloseTicks
                miBarVolume = piVolume
                miBarBidVolume = piBidVolume
                miBarOfferVolume = piOfferVolume
                miBarTrades = piTradeCount
                miBarTradesAtBid = piTradesAtBid
                miBarTradesAtOffer = piTradesAtOffer
            Else
                mlBarCloseTime = plCloseTimeTicks
                miBarHighTicks = If((piHighTicks > miBarHighTicks), piHighTicks, miBarHighTicks)
                miBarLowTicks = If((piLowTicks < miBarLowTicks), piLowTicks, miBarLowTicks)
                miBarCloseTicks = piCloseTicks
                miBarVolume += piVolume
                miBarBidVolume += piBidVolume
                miBarOfferVolume += piOfferVolume
                miBarTrades += piTradeCount
                miBarTradesAtBid += piTradesAtBid
                miBarTradesAtOffer += piTradesAtOffer
            End If
        End If
    End Sub

    ''' <summary>
    ''' Groups consecutive trades at the same price. A new run starts when none is pending or the
    ''' price differs from the run's price. Start time stays at the run's first trade, while close
    ''' time follows the latest one. Example: trades at 100, 100, 101 give one run at 100 with both
    ''' volumes summed, and then 101 flushes it and opens a new run.
    ''' </summary>
    Protected Sub AggregateTickChange(ByVal plTimeTicks As Long,
                                        ByVal piTradeTicks As Integer, ByVal piVolume As Integer, ByVal piBidVolume As Integer, ByVal piOfferVolume As Integer,
                                        ByVal piTradeCount As Integer, ByVal piTradesAtBid As Integer, ByVal piTradesAtOffer As Integer,
                                        ByVal pbDueToSpread As Boolean)
        If Not pbDueToSpread Then
            If (mlBarStartTime = 0) OrElse (miBarCloseTicks <> piTradeTicks) Then
                SaveCurrentTickChange()

                mlBarStartTime = plTimeTicks
                mlBarCloseTime = plTimeTicks
                miBarCloseTicks = piTradeTicks
                miBarVolume = piVolume
                miBarBidVolume = piBidVolume
                miBarOfferVolume = piOfferVolume
                miBarTrades = piTradeCount
                miBarTradesAtBid = piTradesAtBid
                miBarTradesAtOffer = piTradesAtOffer
            Else
                mlBarCloseTime = plTimeTicks
                miBarVolume += piVolume
                miBarBidVolume += piBidVolume
                miBarOfferVolume += piOfferVolume
                miBarTrades += piTradeCount
                miBarTradesAtBid += piTradesAtBid
                miBarTradesAtOffer += piTradesAtOffer
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one entry per price for the current bucket, which is one minute for TPO data. The
    ''' first trade of a new bucket flushes the old set and becomes open, close and base price.
    ''' Later trades either add to the entry at their price or create one, move close to their
    ''' price, and lower the base if needed. Buy-side volume counts toward BidVolume and Sell-side
    ''' toward OfferVolume; any other BuySell value adds to Volume only.
    ''' </summary>
    Protected Sub AggregateTPO(ByVal plTimeTicks As Long,
                                        ByVal piTradeTicks As Integer, ByVal piVolume As Integer,
                                        ByVal pbDueToSpread As Boolean, ByVal penAtBidOrOffer As BuySell)
        If Not pbDueToSpread Then
            If (moPendingTPOs Is Nothing) Then
                moPendingTPOs = New Dictionary(Of Integer, ChartFormat.TPOValue)
            End If

            Dim llBarStartTime As Long = GetBarStartTime(plTimeTicks)
            If (mlTPOStartTime <> llBarStartTime) Then
                SaveCurrentTPOSet()

                Dim loTPO As New ChartFormat.TPOValue
                loTPO.Ticks = piTradeTicks
                loTPO.Volume = piVolume
                loTPO.BidVolume = If((penAtBidOrOffer = BuySell.Buy), piVolume, 0)
                loTPO.OfferVolume = If((penAtBidOrOffer = BuySell.Sell), piVolume, 0)

                mlTPOStartTime = llBarStartTime
                miTPOOpenTicks = piTradeTicks
                miTPOCloseTicks = piTradeTicks
                miTPOBaseTicks = piTradeTicks
                ' Dictionary.Add throws on an existing key, so this relies on SaveCurrentTPOSet
                ' leaving no entry at this price.
                moPendingTPOs.Add(piTradeTicks, loTPO)
            Else
                Dim loTPO As ChartFormat.TPOValue = Nothing
                If (moPendingTPOs.TryGetValue(piTradeTicks, loTPO)) Then
                    loTPO.Volume += piVolume
                    loTPO.BidVolume += If((penAtBidOrOffer = BuySell.Buy), piVolume, 0)
                    loTPO.OfferVolume += If((penAtBidOrOffer = BuySell.Sell), piVolume, 0)
                    miTPOCloseTicks = piTradeTicks
                    miTPOBaseTicks = If((piTradeTicks < miTPOBaseTicks), piTradeTicks, miTPOBaseTicks)
                Else
                    loTPO = New ChartFormat.TPOValue
                    loTPO.Ticks = piTradeTicks
                    loTPO.Volume = piVolume
                    loTPO.BidVolume = If((penAtBidOrOffer = BuySell.Buy), piVolume, 0)
                    loTPO.OfferVolume = If((penAtBidOrOffer = BuySell.Sell), piVolume, 0)

                    miTPOCloseTicks = piTradeTicks
                    miTPOBaseTicks = If((piTradeTicks < miTPOBaseTicks), piTradeTicks, miTPOBaseTicks)

                    moPendingTPOs.Add(piTradeTicks, loTPO)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same bucketing as AggregateTPO, but bid and offer volumes arrive already split, and there is
    ''' no spread filter or DataType check. Open and close are set only when the caller flags them.
    ''' If neither flag is given, they keep their earlier values, which may come from the previous
    ''' set. The base price is still reset to the first price of each new set.
    ''' </summary>
    Public Sub SaveTPO(ByVal plTimeTicks As Long,
                ByVal piTradeTicks As Integer, ByVal piVolume As Integer, ByVal piBidVolume As Integer, ByVal piOfferVolume As Integer,
                ByVal pbIsOpen As Boolean, ByVal pbIsClose As Boolean)

        If (moPendingTPOs Is Nothing) Then
            moPendingTPOs = New Dictionary(Of Integer, ChartFormat.TPOValue)
        End If

        Dim llBarStartTime As Long = GetBarStartTime(plTimeTicks)
        If (mlTPOStartTime <> llBarStartTime) Then
            SaveCurrentTPOSet()

            Dim loTPO As New ChartFormat.TPOValue
            loTPO.Ticks = piTradeTicks
            loTPO.Volume = piVolume
            loTPO.BidVolume = piBidVolume
            loTPO.OfferVolume = piOfferVolume

            mlTPOStartTime = llBarStartTime
            miTPOBaseTicks = piTradeTicks
            If (pbIsOpen) Then
                miTPOOpenTicks = piTradeTicks
            End If
            If (pbIsClose) Then
                miTPOCloseTicks = piTradeTicks
            End If
            moPendingTPOs.Add(piTradeTicks, loTPO)
        Else
            Dim loTPO As ChartFormat.TPOValue = Nothing
            If (moPendingTPOs.TryGetValue(piTradeTicks, loTPO)) Then
                loTPO.Volume += piVolume
                loTPO.BidVolume += piBidVolume
                loTPO.OfferVolume += piOfferVolume
                miTPOBaseTicks = If((piTradeTicks < miTPOBaseTicks), piTradeTicks, miTPOBaseTicks)
                If (pbIsOpen) Then
                    miTPOOpenTicks = piTradeTicks
                End If
                If (pbIsClose) Then
                    miTPOCloseTicks = piTradeTicks
                End If
            Else
                loTPO = New ChartFormat.TPOValue
                loTPO.Ticks = piTradeTicks
                loTPO.Volume = piVolume
                loTPO.BidVolume = piBidVolume
                loTPO.OfferVolume = piOfferVolume

                miTPOBaseTicks = If((piTradeTicks < miTPOBaseTicks), piTradeTicks, miTPOBaseTicks)
                If (pbIsOpen) Then
                    miTPOOpenTicks = piTradeTicks
                End If
                If (pbIsClose) Then
                    miTPOCloseTicks = piTradeTicks
                End If

                moPendingTPOs.Add(piTradeTicks, loTPO)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Truncates a time to the start of its bucket. Example for 10:05:42.300: Second gives
    ''' 10:05:42, Minute and TPO give 10:05:00, and Hour gives 10:00:00. Day ignores the time and
    ''' returns the trade date at midnight. Tick and TickChange return the time unchanged, so every
    ''' distinct timestamp is its own bucket.
    ''' </summary>
    Protected Function GetBarStartTime(ByVal plTimeTicks As Long) As Long
        Dim ldtTime As New DateTime(plTimeTicks)

        Select Case DataType
            Case ChartDataType.Second
                Dim ldtBarStart As New DateTime(ldtTime.Year, ldtTime.Month, ldtTime.Day, ldtTime.Hour, ldtTime.Minute, ldtTime.Second, 0)
                Return ldtBarStart.Ticks

            Case ChartDataType.Minute, ChartDataType.TPO
                Dim ldtBarStart As New DateTime(ldtTime.Year, ldtTime.Month, ldtTime.Day, ldtTime.Hour, ldtTime.Minute, 0, 0)
                Return ldtBarStart.Ticks

            Case ChartDataType.Hour
                Dim ldtBarStart As New DateTime(ldtTime.Year, ldtTime.Month, ldtTime.Day, ldtTime.Hour, 0, 0, 0)
                Return ldtBarStart.Ticks

            Case ChartDataType.Day
                Return mdtTradeDate.Date.Ticks

            Case Else 'ChartDataType.Tick, ChartDataType.TickChange
                Return plTimeTicks
        End Select
    End Function

    ''' <summary>
    ''' Lets a caller close out the pending item when time moves past its bucket and no new trade
    ''' has arrived. The start time is reset to 0, so the next trade always differs and opens a
    ''' fresh item. When nothing is pending, the call does nothing.
    ''' </summary>
    Public Sub CheckCurrentBar(ByVal plTimeTicks As Long)
        If (DataType = ChartDataType.TPO) Then
            If (mlTPOStartTime > 0) Then
                Dim llBarStartTime As Long = GetBarStartTime(plTimeTicks)
                If (mlTPOStartTime <> llBarStartTime) Then
                    SaveCurrentTPOSet()
                    ' A fresh dictionary is created so the next set starts empty whatever
                    ' SaveCurrentTPOSet left behind.
                    moPendingTPOs = New Dictionary(Of Integer, ChartFormat.TPOValue)
                    mlTPOStartTime = 0
                End If
            End If
        ElseIf (DataType = ChartDataType.TickChange) Then
            If (mlBarStartTime > 0) Then
                ' For TickChange the bucket is the exact time, so any timestamp other than the
                ' run's first trade time ends the run here.
                Dim llBarStartTime As Long = GetBarStartTime(plTimeTicks)
                If (mlBarStartTime <> llBarStartTime) Then
                    SaveCurrentTickChange()
                    ' Resetting the start and close times to 0 marks that no bar is pending.
                    mlBarStartTime = 0
                    mlBarCloseTime = 0
                End If
            End If
        Else
            If (mlBarStartTime > 0) Then
                Dim llBarStartTime As Long = GetBarStartTime(plTimeTicks)
                If (mlBarStartTime <> llBarStartTime) Then
                    SaveCurrentBar()
                    mlBarStartTime = 0
                    mlBarCloseTime = 0
                End If
            End If
        End If
    End Sub

    Public Sub SaveTradeBar(ByVal plTimeTicks As Long, ByVal plCloseTimeTicks As Long,
                                        ByVal piOpenTicks As Integer, ByVal piHighTicks As Integer, ByVal piLowTicks As Integer, ByVal piCloseTicks As Integer,
                                        ByVal piVolume As Integer, ByVal piBidVolume As Integer, ByVal piOfferVolume As Integer, ByVal piTradeCount As Integer, ByVal piTradesAtBid As Integer, ByVal piTradesAtOffer As Integer,
                                        ByVal piNumerator As Integer, ByVal piDenominator As Integer, ByVal psPriceCode As String, ByVal pdblTickValue As Double)

        ' Zero or negative volume is ignored, as is Tick data. The market definition is checked
        ' before aggregation so that the subclass sees any price-format change before the bar is
        ' updated. Bars passed in here are never treated as spread trades.
        If (piVolume > 0) AndAlso (DataType <> ChartDataType.Tick) Then
            CheckForDataChange(piNumerator, piDenominator, psPriceCode, pdblTickValue)
            AggregateTrade(plTimeTicks, plCloseTimeTicks, piOpenTicks, piHighTicks, piLowTicks, piCloseTicks, piVolume, piBidVolume, piOfferVolume, piTradeCount, piTradesAtBid, piTradesAtOffer, False)
        End If
    End Sub

    Public Sub SaveTickChange(ByVal plTimeTicks As Long,
                                        ByVal piTradeTicks As Integer, ByVal piVolume As Integer, ByVal piBidVolume As Integer, ByVal piOfferVolume As Integer,
                                        ByVal piTradeCount As Integer, ByVal piTradesAtBid As Integer, ByVal piTradesAtOffer As Integer,
                                        ByVal piNumerator As Integer, ByVal piDenominator As Integer, ByVal psPriceCode As String, ByVal pdblTickValue As Double)

        ' Same filter and order as SaveTradeBar: no volume or Tick data means nothing is recorded,
        ' and CheckForDataChange runs before the run is updated.
        If (piVolume > 0) AndAlso (DataType <> ChartDataType.Tick) Then
            CheckForDataChange(piNumerator, piDenominator, psPriceCode, pdblTickValue)
            AggregateTickChange(plTimeTicks, piTradeTicks, piVolume, piBidVolume, piOfferVolume, piTradeCount, piTradesAtBid, piTradesAtOffer, False)
        End If
    End Sub

    Public Sub SaveMarketDef(ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)
        ' Forwards only the market definition; no bar, run or TPO state changes here.
        CheckForDataChange(pNumerator, pDenominator, pPriceCode, pTickValue)
    End Sub
End Class
