' Writes chart market data to a stream in a compact binary format. Each record is built in its own
' MemoryStream, then written to the output as a length prefix followed by the record bytes; the
' first encoded integer in each record is its type code. A start-of-file record (written once by
' WriteSOF) and an instrument record (CheckForDataChange) come before the data they describe.
' Prices and times are mostly written as differences from the previously written value, so the
' Last* fields here and the base-class fields must be updated after every write. Trades are either
' written one by one (Tick) or passed to base-class aggregators, which later call the SaveCurrent*
' overrides.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.IO
Imports System.Text

Public Class ChartDataWriterBin

    Inherits ChartDataWriter

''' <summary>
''' Receives every record in this format; the constructor wraps the caller's stream with UTF-8 for
''' string writes.
''' </summary>
Private ReadOnly moWriter As BinaryWriter
''' <summary>
''' Time of the last bar or tick-change record written; the next such record stores its time
''' relative to this value. Bar and tick-change writers both read and update it.
''' </summary>
Private mlLastBarStartTime As Long = 0
''' <summary>
''' Low price of the last bar written; the next bar's low is stored as a step count from it.
''' </summary>
Private miLastBarLowTicks As Integer = 0
''' <summary>
''' Start time and base price of the last TPO set written; the next set header is stored relative to
''' these two fields.
''' </summary>
Private mlLastTPOStartTime As Long = 0
Private miLastTPOBaseTicks As Integer = 0
''' <summary>
''' Bid price of the last full quote record; used only to take the bid difference in SaveQuote.
''' </summary>
Private miLastBidTicks As Integer = 0

    '#########################################################################

    Friend Sub New(ByVal poStream As Stream, ByVal pdTradeDate As DateTime, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType)
        MyBase.New(pdTradeDate, psMarketID, penFormatType, penDataType)
        moWriter = New BinaryWriter(poStream, Encoding.UTF8)
    End Sub

    '#########################################################################

    Public Overrides Sub Dispose()
        ' Base disposal runs first, then buffered bytes are flushed; any flush exception is
        ' swallowed so Dispose does not throw.
        MyBase.Dispose()
        Try
            moWriter.Flush()
        Catch
        End Try
    End Sub

    '#########################################################################
    '# Write chart data.
    '#########################################################################

    Public Overrides Sub SaveTrade(ByVal pTimeTicks As Long, ByVal pLastTradeVolume As Integer, ByVal pLastTradeTicks As Integer, _
                                   ByVal pTotalTradedVolume As Integer, ByVal pNumerator As Integer, ByVal pDenominator As Integer, _
                                   ByVal pPriceCode As String, ByVal pTickValue As Double, ByVal pDueToSpread As Boolean, _
                                   ByVal pAtBidOrOffer As BuySell)

        'Ignore subscription trades if a TTV is specified.  (We get duplicate trades if two instruments are subscribed to,
        'an index and the front).
        If pLastTradeVolume > 0 AndAlso miLastTTV <> pTotalTradedVolume AndAlso pTotalTradedVolume > 0 Then
            ' Must run before the division below, because it sets miNumerator, the price step
            ' every tick difference is divided by, and it writes a new instrument record if the
            ' price settings changed.
            CheckForDataChange(pNumerator, pDenominator, pPriceCode, pTickValue)
            If (DataType = ChartDataType.Tick) Then

                ' Price change since the last written trade, in steps of miNumerator, using
                ' integer division that truncates toward zero. Example: last 1000, new 1025,
                ' numerator 25 gives 1; new 975 gives -1.
                Dim iTickDif As Integer = (pLastTradeTicks - miLastTicks) \ miNumerator
                Dim oAttributes = ChartFormat.TradeAttributes.None
                ' A spread-caused trade sets the attribute bit with value 1; Buy adds AtBid and
                ' Sell adds AtOffer, so the reader can rebuild the side.
                oAttributes = oAttributes Or CType(If(pDueToSpread, 1, 0), ChartFormat.TradeAttributes)
                Select Case pAtBidOrOffer
                    Case BuySell.Buy : oAttributes = oAttributes Or ChartFormat.TradeAttributes.AtBid
                    Case BuySell.Sell : oAttributes = oAttributes Or ChartFormat.TradeAttributes.AtOffer
                End Select

                Dim oStream As MemoryStream = New MemoryStream(256)
                Dim oW As BinaryWriter = New BinaryWriter(oStream, Encoding.UTF8)
                ' The sign goes into the record code (11 for up, 12 for zero or down), so the
                ' value written is never negative. Example: a difference of -1 writes code 12
                ' followed by 1.
                If iTickDif > 0 Then
                    EncodingUtil.Encode7BitInt(11, oW)
                    EncodingUtil.Encode7BitLong(pTimeTicks - mlLastTimeTicks, oW)
                    EncodingUtil.Encode7BitInt(pLastTradeVolume, oW)
                    EncodingUtil.Encode7BitInt(iTickDif, oW)
                    ' Total traded volume is stored as the increase since the previous accepted
                    ' trade, not as the running total.
                    EncodingUtil.Encode7BitInt(pTotalTradedVolume - miLastTTV, oW)
                    EncodingUtil.Encode7BitInt(CInt(oAttributes), oW)
                Else
                    EncodingUtil.Encode7BitInt(12, oW)
                    EncodingUtil.Encode7BitLong(pTimeTicks - mlLastTimeTicks, oW)
                    EncodingUtil.Encode7BitInt(pLastTradeVolume, oW)
                    EncodingUtil.Encode7BitInt(-1 * iTickDif, oW)
                    EncodingUtil.Encode7BitInt(pTotalTradedVolume - miLastTTV, oW)
                    EncodingUtil.Encode7BitInt(CInt(oAttributes), oW)
                End If
                ' The length prefix is the byte count of the finished record buffer, so a reader
                ' can skip a record whose code it does not handle.
                EncodingUtil.Encode7BitLong(oStream.Length, moWriter)
                moWriter.Write(oStream.ToArray)
                oW.Close()

                ' These become the base for the next trade's time and price differences; if they
                ' were skipped, later differences would be taken from stale values.
                mlLastTimeTicks = pTimeTicks
                miLastTicks = pLastTradeTicks
                ' Only this per-trade path flushes the writer after each record; the other writers
                ' leave flushing to Dispose.
                moWriter.Flush()

            ElseIf (DataType = ChartDataType.TickChange) Then
                ' Tick-change aggregation receives the trade volume split by side and a trade
                ' count of 1, with the side counts set to 1 only for Buy or Sell.
                AggregateTickChange(pTimeTicks, pLastTradeTicks, _
                                    pLastTradeVolume, If(pAtBidOrOffer = BuySell.Buy, pLastTradeVolume, 0), If(pAtBidOrOffer = BuySell.Sell, pLastTradeVolume, 0), _
                                    1, If(pAtBidOrOffer = BuySell.Buy, 1, 0), If(pAtBidOrOffer = BuySell.Sell, 1, 0), _
                                    pDueToSpread)

            ElseIf (DataType = ChartDataType.TPO) Then
                AggregateTPO(pTimeTicks, pLastTradeTicks, pLastTradeVolume, pDueToSpread, pAtBidOrOffer)


            Else
                ' For bar aggregation a single trade serves as open, high, low and close, and its
                ' time is passed as both start and close.
                AggregateTrade(pTimeTicks, pTimeTicks, pLastTradeTicks, pLastTradeTicks, pLastTradeTicks, pLastTradeTicks, _
                               pLastTradeVolume, If(pAtBidOrOffer = BuySell.Buy, pLastTradeVolume, 0), If(pAtBidOrOffer = BuySell.Sell, pLastTradeVolume, 0), _
                               1, If(pAtBidOrOffer = BuySell.Buy, 1, 0), If(pAtBidOrOffer = BuySell.Sell, 1, 0), _
                               pDueToSpread)
            End If

            ' Updated only for accepted trades, so the next trade's TTV check and volume increase
            ' are measured against the last trade that got through.
            miLastTTV = pTotalTradedVolume
        End If
    End Sub

    Public Overrides Sub SaveMarketMode(ByVal pTimeTicks As Long, ByVal pMode As MarketMode)
        ' A mode record (code 100) is written only when the mode differs from the last one saved;
        ' repeated calls with the same mode write nothing.
        If menMode <> pMode Then
            WriteSOF()
            Dim oStream As MemoryStream = New MemoryStream(256)
            Dim oW As BinaryWriter = New BinaryWriter(oStream, Encoding.UTF8)
            EncodingUtil.Encode7BitInt(100, oW)
            EncodingUtil.Encode7BitLong(pTimeTicks - mlLastTimeTicks, oW)
            EncodingUtil.Encode7BitInt(CInt(pMode), oW)
            EncodingUtil.Encode7BitLong(oStream.Length, moWriter)
            moWriter.Write(oStream.ToArray)
            oW.Close()
            mlLastTimeTicks = pTimeTicks
            menMode = pMode
        End If
    End Sub

    Public Overrides Sub SaveQuote(ByVal pTimeTicks As Long, _
                                   ByVal pBidTicks As Integer, ByVal pBidRealVolume As Integer, ByVal pBidImpliedVolume As Integer, _
                                   ByVal pOfferTicks As Integer, ByVal pOfferRealVolume As Integer, ByVal pOfferImpliedVolume As Integer, _
                                   ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)

        ' Quotes are recorded only for Tick data; for all other data types this method writes
        ' nothing.
        If DataType = ChartDataType.Tick Then

            ' A full quote record is written when either price or either implied volume changes; a
            ' change in real volume alone leads to the shorter record 52 below.
            If miBidTicks <> pBidTicks OrElse miOfferTicks <> pOfferTicks OrElse miBidImpliedVolume <> pBidImpliedVolume OrElse miOfferImpliedVolume <> pOfferImpliedVolume Then
                CheckForDataChange(pNumerator, pDenominator, pPriceCode, pTickValue)
                ' Bid change since the last full quote, in price steps. Example: last bid 1000,
                ' new bid 1050, numerator 25 gives 2 and code 50; a drop or no change uses code 51
                ' with the magnitude.
                Dim iTickDif As Integer = (pBidTicks - miLastBidTicks) \ miNumerator

                Dim oStream As MemoryStream = New MemoryStream(64)
                Dim oW As BinaryWriter = New BinaryWriter(oStream, Encoding.UTF8)
                If iTickDif > 0 Then
                    EncodingUtil.Encode7BitInt(50, oW)
                    EncodingUtil.Encode7BitLong(pTimeTicks - mlLastTimeTicks, oW)
                    EncodingUtil.Encode7BitInt(iTickDif, oW)

                    EncodingUtil.Encode7BitInt(pBidRealVolume, oW)
                    EncodingUtil.Encode7BitInt(pBidImpliedVolume, oW)
                    ' The offer is stored relative to the current bid, not to the previous offer.
                    ' Example: bid 1000, offer 1025, numerator 25 writes 1.
                    EncodingUtil.Encode7BitInt((pOfferTicks - pBidTicks) \ miNumerator, oW)
                    EncodingUtil.Encode7BitInt(pOfferRealVolume, oW)
                    EncodingUtil.Encode7BitInt(pOfferImpliedVolume, oW)
                Else
                    EncodingUtil.Encode7BitInt(51, oW)
                    EncodingUtil.Encode7BitLong(pTimeTicks - mlLastTimeTicks, oW)
                    EncodingUtil.Encode7BitInt(-1 * iTickDif, oW)

                    EncodingUtil.Encode7BitInt(pBidRealVolume, oW)
                    EncodingUtil.Encode7BitInt(pBidImpliedVolume, oW)
                    EncodingUtil.Encode7BitInt((pOfferTicks - pBidTicks) \ miNumerator, oW)
                    EncodingUtil.Encode7BitInt(pOfferRealVolume, oW)
                    EncodingUtil.Encode7BitInt(pOfferImpliedVolume, oW)
                End If
                EncodingUtil.Encode7BitLong(oStream.Length, moWriter)
                moWriter.Write(oStream.ToArray)
                oW.Close()

                ' Every quote field is stored so the change tests above compare against what was
                ' last written.
                miBidTicks = pBidTicks
                miBidRealVolume = pBidRealVolume
                miBidImpliedVolume = pBidImpliedVolume
                miOfferTicks = pOfferTicks
                miOfferRealVolume = pOfferRealVolume
                miOfferImpliedVolume = pOfferImpliedVolume

                mlLastTimeTicks = pTimeTicks
                miLastBidTicks = pBidTicks

            ElseIf miBidTicks <> pBidTicks OrElse miBidRealVolume <> pBidRealVolume OrElse miOfferTicks <> pOfferTicks OrElse miOfferRealVolume <> pOfferRealVolume Then

                CheckForDataChange(pNumerator, pDenominator, pPriceCode, pTickValue)

                Dim oStream As MemoryStream = New MemoryStream(64)
                Dim oW As BinaryWriter = New BinaryWriter(oStream, Encoding.UTF8)
                ' Record 52 holds only the time delta and the two real volumes; prices and implied
                ' volumes are taken as unchanged from the last full quote.
                EncodingUtil.Encode7BitInt(52, oW)
                EncodingUtil.Encode7BitLong(pTimeTicks - mlLastTimeTicks, oW)
                EncodingUtil.Encode7BitInt(pBidRealVolume, oW)
                EncodingUtil.Encode7BitInt(pOfferRealVolume, oW)
                EncodingUtil.Encode7BitLong(oStream.Length, moWriter)
                moWriter.Write(oStream.ToArray)
                oW.Close()

                miBidRealVolume = pBidRealVolume
                miOfferRealVolume = pOfferRealVolume
                mlLastTimeTicks = pTimeTicks
            End If

        End If

    End Sub

    ''' <summary>
    ''' No start-of-file call is made here; the header is written through CheckForDataChange only if
    ''' the price settings change on this call.
    ''' </summary>
    Public Overrides Sub SaveSettlement(ByVal pTimeTicks As Long, ByVal pSettlementTicks As Integer, ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)
        CheckForDataChange(pNumerator, pDenominator, pPriceCode, pTickValue)

        Dim oStream As MemoryStream = New MemoryStream(256)
        Dim oW As BinaryWriter = New BinaryWriter(oStream, Encoding.UTF8)
        EncodingUtil.Encode7BitInt(101, oW)
        EncodingUtil.Encode7BitLong(pTimeTicks - mlLastTimeTicks, oW)
        ' The settlement price is written as an absolute number of price steps, not as a
        ' difference. Example: 2500 ticks with numerator 25 writes 100.
        EncodingUtil.Encode7BitInt(pSettlementTicks \ miNumerator, oW)
        EncodingUtil.Encode7BitLong(oStream.Length, moWriter)
        moWriter.Write(oStream.ToArray)
        oW.Close()
        mlLastTimeTicks = pTimeTicks
        miSettlementTicks = pSettlementTicks
    End Sub

    Public Overrides Sub SaveHeldSettlement(ByVal pTimeTicks As Long, ByVal piSettlementHeldTicks As Integer, ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)
        CheckForDataChange(pNumerator, pDenominator, pPriceCode, pTickValue)

        Dim oStream As MemoryStream = New MemoryStream(256)
        Dim oW As BinaryWriter = New BinaryWriter(oStream, Encoding.UTF8)
        EncodingUtil.Encode7BitInt(102, oW)
        EncodingUtil.Encode7BitLong(pTimeTicks - mlLastTimeTicks, oW)
        ' Like settlement, the held settlement is written as an absolute step count under code
        ' 102.
        EncodingUtil.Encode7BitInt(piSettlementHeldTicks \ miNumerator, oW)
        EncodingUtil.Encode7BitLong(oStream.Length, moWriter)
        moWriter.Write(oStream.ToArray)
        oW.Close()
        mlLastTimeTicks = pTimeTicks
        miSettlementHeldTicks = piSettlementHeldTicks
    End Sub

    Public Overrides Sub SaveClearedVolume(ByVal pTimeTicks As Long, ByVal piClearedVolume As Integer)
        ' Cleared volume, open interest and VWAP (codes 103 to 105) each write their value as
        ' given, with only the time as a difference.
        WriteSOF()

        Dim oStream As MemoryStream = New MemoryStream(256)
        Dim oW As BinaryWriter = New BinaryWriter(oStream, Encoding.UTF8)
        EncodingUtil.Encode7BitInt(103, oW)
        EncodingUtil.Encode7BitLong(pTimeTicks - mlLastTimeTicks, oW)
        EncodingUtil.Encode7BitInt(piClearedVolume, oW)
        EncodingUtil.Encode7BitLong(oStream.Length, moWriter)
        moWriter.Write(oStream.ToArray)
        oW.Close()
        mlLastTimeTicks = pTimeTicks
        miClearedVolume = piClearedVolume
    End Sub

    Public Overrides Sub SaveOpenInterest(ByVal pTimeTicks As Long, ByVal piOpenInterest As Integer)
        WriteSOF()

        Dim oStream As MemoryStream = New MemoryStream(256)
        Dim oW As BinaryWriter = New BinaryWriter(oStream, Encoding.UTF8)
        EncodingUtil.Encode7BitInt(104, oW)
        EncodingUtil.Encode7BitLong(pTimeTicks - mlLastTimeTicks, oW)
        EncodingUtil.Encode7BitInt(piOpenInterest, oW)
        EncodingUtil.Encode7BitLong(oStream.Length, moWriter)
        moWriter.Write(oStream.ToArray)
        oW.Close()
        mlLastTimeTicks = pTimeTicks
        miOpenInterest = piOpenInterest
    End Sub

    Public Overrides Sub SaveVWAP(ByVal pTimeTicks As Long, ByVal piVWAP As Integer)
        WriteSOF()

        Dim oStream As MemoryStream = New MemoryStream(256)
        Dim oW As BinaryWriter = New BinaryWriter(oStream, Encoding.UTF8)
        EncodingUtil.Encode7BitInt(105, oW)
        EncodingUtil.Encode7BitLong(pTimeTicks - mlLastTimeTicks, oW)
        EncodingUtil.Encode7BitInt(piVWAP, oW)
        EncodingUtil.Encode7BitLong(oStream.Length, moWriter)
        moWriter.Write(oStream.ToArray)
        oW.Close()
        mlLastTimeTicks = pTimeTicks
        miVWAP = piVWAP
    End Sub

    Public Overrides Sub SaveRFQ(ByVal pTimeTicks As Long, ByVal pBuySell As BuySell, ByVal pVolume As Integer)
        WriteSOF()

        ' The request side is stored with the same attribute flags as trades: Buy as AtBid, Sell
        ' as AtOffer, anything else as None.
        Dim oAttributes As ChartFormat.TradeAttributes = ChartFormat.TradeAttributes.None
        Select Case pBuySell
            Case BuySell.Buy : oAttributes = oAttributes Or ChartFormat.TradeAttributes.AtBid
            Case BuySell.Sell : oAttributes = oAttributes Or ChartFormat.TradeAttributes.AtOffer
        End Select

        Dim oStream As MemoryStream = New MemoryStream(256)
        Dim oW As BinaryWriter = New BinaryWriter(oStream, Encoding.UTF8)
        EncodingUtil.Encode7BitInt(106, oW)
        EncodingUtil.Encode7BitLong(pTimeTicks - mlLastTimeTicks, oW)
        EncodingUtil.Encode7BitInt(CInt(oAttributes), oW)
        EncodingUtil.Encode7BitInt(pVolume, oW)
        EncodingUtil.Encode7BitLong(oStream.Length, moWriter)
        moWriter.Write(oStream.ToArray)
        oW.Close()
        mlLastTimeTicks = pTimeTicks
    End Sub

    Protected Overrides Sub SaveCurrentBar()
        ' A bar is written only if it has closed at a positive time and has volume; otherwise
        ' nothing is written and the Last* bases stay as they were.
        If mlBarCloseTime > 0 AndAlso miBarVolume > 0 Then
            WriteSOF()

            ' The bar low is stored as a step difference from the previous bar's low, with the
            ' sign given by the code (21 up, 22 zero or down).
            Dim iTickDif As Integer = (miBarLowTicks - miLastBarLowTicks) \ miNumerator
            Dim oStream As MemoryStream = New MemoryStream(512)
            Dim oW As BinaryWriter = New BinaryWriter(oStream, Encoding.UTF8)
            If iTickDif > 0 Then
                EncodingUtil.Encode7BitInt(21, oW)
                ' Bar time is the close time minus the previous bar's close time, because
                ' mlLastBarStartTime is set to the close time after each write.
                EncodingUtil.Encode7BitLong(mlBarCloseTime - mlLastBarStartTime, oW)
                ' Open, high and close are step counts above this bar's low. Example: low 1000,
                ' open 1050, high 1100, close 1075, numerator 25 writes 2, 4 and 3.
                EncodingUtil.Encode7BitInt((miBarOpenTicks - miBarLowTicks) \ miNumerator, oW)
                EncodingUtil.Encode7BitInt((miBarHighTicks - miBarLowTicks) \ miNumerator, oW)
                EncodingUtil.Encode7BitInt(iTickDif, oW)
                EncodingUtil.Encode7BitInt((miBarCloseTicks - miBarLowTicks) \ miNumerator, oW)
                EncodingUtil.Encode7BitInt(miBarVolume, oW)
                EncodingUtil.Encode7BitInt(miBarBidVolume, oW)
                EncodingUtil.Encode7BitInt(miBarOfferVolume, oW)
                EncodingUtil.Encode7BitInt(miBarTrades, oW)
                EncodingUtil.Encode7BitInt(miBarTradesAtBid, oW)
                EncodingUtil.Encode7BitInt(miBarTradesAtOffer, oW)
            Else
                EncodingUtil.Encode7BitInt(22, oW)
                EncodingUtil.Encode7BitLong(mlBarCloseTime - mlLastBarStartTime, oW)
                EncodingUtil.Encode7BitInt((miBarOpenTicks - miBarLowTicks) \ miNumerator, oW)
                EncodingUtil.Encode7BitInt((miBarHighTicks - miBarLowTicks) \ miNumerator, oW)
                EncodingUtil.Encode7BitInt(-1 * iTickDif, oW)
                EncodingUtil.Encode7BitInt((miBarCloseTicks - miBarLowTicks) \ miNumerator, oW)
                EncodingUtil.Encode7BitInt(miBarVolume, oW)
                EncodingUtil.Encode7BitInt(miBarBidVolume, oW)
                EncodingUtil.Encode7BitInt(miBarOfferVolume, oW)
                EncodingUtil.Encode7BitInt(miBarTrades, oW)
                EncodingUtil.Encode7BitInt(miBarTradesAtBid, oW)
                EncodingUtil.Encode7BitInt(miBarTradesAtOffer, oW)
            End If
            EncodingUtil.Encode7BitLong(oStream.Length, moWriter)
            moWriter.Write(oStream.ToArray)
            oW.Close()

            ' Becomes the base for the next bar's time and low differences.
            mlLastBarStartTime = mlBarCloseTime
            miLastBarLowTicks = miBarLowTicks
        End If
    End Sub

    Protected Overrides Sub SaveCurrentTickChange()
        ' Same guard as SaveCurrentBar: only a closed period with volume is written.
        If mlBarCloseTime > 0 AndAlso miBarVolume > 0 Then
            WriteSOF()

            ' The close price is measured against miLastTicks, the same base that the per-trade
            ' Tick path uses, in steps (14 for up, 15 for zero or down).
            Dim iTickDif As Integer = (miBarCloseTicks - miLastTicks) \ miNumerator
            Dim oStream As MemoryStream = New MemoryStream(512)
            Dim oW As BinaryWriter = New BinaryWriter(oStream, Encoding.UTF8)
            If iTickDif > 0 Then
                EncodingUtil.Encode7BitInt(14, oW)
                ' Two times are written: the start relative to the previous record's close, then
                ' this period's length from start to close.
                EncodingUtil.Encode7BitLong(mlBarStartTime - mlLastBarStartTime, oW)
                EncodingUtil.Encode7BitLong(mlBarCloseTime - mlBarStartTime, oW)
                EncodingUtil.Encode7BitInt(iTickDif, oW)
                EncodingUtil.Encode7BitInt(miBarVolume, oW)
                EncodingUtil.Encode7BitInt(miBarBidVolume, oW)
                EncodingUtil.Encode7BitInt(miBarOfferVolume, oW)
                EncodingUtil.Encode7BitInt(miBarTrades, oW)
                EncodingUtil.Encode7BitInt(miBarTradesAtBid, oW)
                EncodingUtil.Encode7BitInt(miBarTradesAtOffer, oW)
            Else
                EncodingUtil.Encode7BitInt(15, oW)
                EncodingUtil.Encode7BitLong(mlBarStartTime - mlLastBarStartTime, oW)
                EncodingUtil.Encode7BitLong(mlBarCloseTime - mlBarStartTime, oW)
                EncodingUtil.Encode7BitInt(-1 * iTickDif, oW)
                EncodingUtil.Encode7BitInt(miBarVolume, oW)
                EncodingUtil.Encode7BitInt(miBarBidVolume, oW)
                EncodingUtil.Encode7BitInt(miBarOfferVolume, oW)
                EncodingUtil.Encode7BitInt(miBarTrades, oW)
                EncodingUtil.Encode7BitInt(miBarTradesAtBid, oW)
                EncodingUtil.Encode7BitInt(miBarTradesAtOffer, oW)
            End If
            EncodingUtil.Encode7BitLong(oStream.Length, moWriter)
            moWriter.Write(oStream.ToArray)
            oW.Close()

            ' The period close time and price become the bases for the next tick-change record.
            mlLastBarStartTime = mlBarCloseTime
            miLastTicks = miBarCloseTicks
        End If
    End Sub

    Protected Overrides Sub SaveCurrentTPOSet()

        ' A TPO set is written only when it has a start time and at least one pending price entry.
        If mlTPOStartTime > 0 AndAlso moPendingTPOs IsNot Nothing AndAlso moPendingTPOs.Count > 0 Then

            WriteSOF()

            Dim oStream As MemoryStream = New MemoryStream(64)
            Dim oW As BinaryWriter = New BinaryWriter(oStream, Encoding.UTF8)
            ' The set header stores the base price change from the previous set: code 30 when it
            ' rose, 31 when it fell or stayed the same, with the step magnitude.
            If miTPOBaseTicks > miLastTPOBaseTicks Then
                EncodingUtil.Encode7BitInt(30, oW)
                EncodingUtil.Encode7BitLong(mlTPOStartTime - mlLastTPOStartTime, oW)
                EncodingUtil.Encode7BitInt((miTPOBaseTicks - miLastTPOBaseTicks) \ miNumerator, oW)
            Else
                EncodingUtil.Encode7BitInt(31, oW)
                EncodingUtil.Encode7BitLong(mlTPOStartTime - mlLastTPOStartTime, oW)
                ' The difference is negated before division so the written step count is not
                ' negative. Example: base 1000 after 1050, numerator 25 gives 2.
                EncodingUtil.Encode7BitInt((-1 * (miTPOBaseTicks - miLastTPOBaseTicks)) \ miNumerator, oW)
            End If
            EncodingUtil.Encode7BitLong(oStream.Length, moWriter)
            moWriter.Write(oStream.ToArray)
            oW.Close()

            ' One record per pending price follows the header; a reader links them to the header
            ' that comes just before them.
            For Each oTPO As ChartFormat.TPOValue In moPendingTPOs.Values
                oStream = New MemoryStream(256)
                oW = New BinaryWriter(oStream, Encoding.UTF8)
                ' The code marks the open and close prices: 35 when the price is both open and
                ' close, 33 open only, 34 close only, 32 neither.
                If oTPO.Ticks = miTPOOpenTicks AndAlso oTPO.Ticks = miTPOCloseTicks Then
                    EncodingUtil.Encode7BitInt(35, oW)
                ElseIf oTPO.Ticks = miTPOOpenTicks Then
                    EncodingUtil.Encode7BitInt(33, oW)
                ElseIf oTPO.Ticks = miTPOCloseTicks Then
                    EncodingUtil.Encode7BitInt(34, oW)
                Else
                    EncodingUtil.Encode7BitInt(32, oW)
                End If
                ' Each price is stored as steps above the set's base price, followed by its total,
                ' bid and offer volumes.
                EncodingUtil.Encode7BitInt((oTPO.Ticks - miTPOBaseTicks) \ miNumerator, oW)
                EncodingUtil.Encode7BitInt(oTPO.Volume, oW)
                EncodingUtil.Encode7BitInt(oTPO.BidVolume, oW)
                EncodingUtil.Encode7BitInt(oTPO.OfferVolume, oW)

                EncodingUtil.Encode7BitLong(oStream.Length, moWriter)
                moWriter.Write(oStream.ToArray)
                oW.Close()
            Next

            mlLastTPOStartTime = mlTPOStartTime
            miLastTPOBaseTicks = miTPOBaseTicks

        End If

        ' The pending collection is replaced on every call, including when nothing was written, so
        ' entries never carry into the next set.
        moPendingTPOs = New Dictionary(Of Integer, ChartFormat.TPOValue)

    End Sub

    '#########################################################################

    Protected Overrides Sub CheckForDataChange(ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)
        ' An instrument record (code 2) is written only when numerator, denominator, price code or
        ' tick value differs from the stored values.
        If miNumerator <> pNumerator OrElse miDenominator <> pDenominator OrElse msPriceCode <> pPriceCode OrElse mdblTickValue <> pTickValue Then
            WriteSOF()

            Dim oStream As MemoryStream = New MemoryStream(2048)
            Dim oW As BinaryWriter = New BinaryWriter(oStream, Encoding.UTF8)
            EncodingUtil.Encode7BitInt(2, oW)
            ' Strings here use BinaryWriter's length-prefixed UTF-8 form, and the tick value is
            ' written as an 8-byte double.
            oW.Write(msMarketID)
            EncodingUtil.Encode7BitInt(pNumerator, oW)
            EncodingUtil.Encode7BitInt(pDenominator, oW)
            oW.Write(pPriceCode)
            oW.Write(pTickValue)
            EncodingUtil.Encode7BitLong(oStream.Length, moWriter)
            moWriter.Write(oStream.ToArray)
            oW.Close()
        End If
        ' The stored settings are updated on every call, changed or not; miNumerator must be
        ' non-zero before any later price division.
        miNumerator = pNumerator
        miDenominator = pDenominator
        msPriceCode = pPriceCode
        mdblTickValue = pTickValue
    End Sub

    '#########################################################################

    Private Sub WriteSOF()
        ' Once mbSOF is set, later calls write nothing, so each record path can call this before
        ' writing without duplicating the header.
        If Not mbSOF Then
            Dim oStream As MemoryStream = New MemoryStream(128)
            Dim oW As BinaryWriter = New BinaryWriter(oStream, Encoding.UTF8)
            EncodingUtil.Encode7BitInt(1, oW)
            ' The header holds a fixed 4-byte version number of 1 and the trade date as 8-byte
            ' DateTime ticks, not in the 7-bit encoding.
            oW.Write(CType(1, Int32)) 'Version
            oW.Write(mdtTradeDate.Ticks)
            ' The flag is set before the header bytes are written to the output stream.
            mbSOF = True
            EncodingUtil.Encode7BitLong(oStream.Length, moWriter)
            moWriter.Write(oStream.ToArray)
            oW.Close()
        End If
    End Sub

End Class
