Option Explicit On
Option Strict On

Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' Writes chart data in the text formats that ChartDataReader parses, one record a line. CSV lines
''' hold absolute values, sides offset by 2. T4C lines are tab-separated base-224 fields: times and
''' trade prices as deltas against the previous record (the first one absolute), quote prices
''' against the last trade, all prices divided by the numerator. T4C has no line for held
''' settlements, cleared volume, open interest, VWAP and RFQs, and CSV none for TPOs; those are
''' not written.
''' </summary>
Public Class ChartDataWriterText

    Inherits ChartDataWriter

    Private ReadOnly moWriter As StreamWriter

    Friend Sub New(ByVal poStream As Stream, ByVal pdTradeDate As DateTime, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType)
        MyBase.New(pdTradeDate, psMarketID, penFormatType, penDataType)
        moWriter = New StreamWriter(poStream, New UTF8Encoding(False))
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        Try
            ' As with the binary writer, the stream is left open.
            moWriter.Flush()
        Catch
        End Try
    End Sub

    Private ReadOnly Property IsCSV As Boolean
        Get
            Return FormatType = ChartDataFormat.CSV
        End Get
    End Property

    Private Shared Function B224(ByVal plValue As Long) As String
        Return ByteUtil.ToBase224(plValue)
    End Function

    ''' <summary>Writes one line, its fields joined by commas for CSV and tabs for T4C.</summary>
    Private Sub WriteFields(ByVal ParamArray pasFields() As String)
        WriteSOF()
        moWriter.WriteLine(String.Join(If(IsCSV, ",", ChartFormat.TAB.ToString()), pasFields))
    End Sub

    Private Sub WriteSOF()
        If Not mbSOF Then
            mbSOF = True
            If IsCSV Then
                WriteFields("e", mdtTradeDate.Ticks.ToString(CultureInfo.InvariantCulture))
            Else
                WriteFields(ChrW(14), B224(mdtTradeDate.Ticks))
            End If
        End If
    End Sub

    ''' <summary>The time field: absolute in CSV, the gap since the previous timed record in T4C.</summary>
    Private Function TimeField(ByVal plTimeTicks As Long) As String
        Dim lsField As String = If(IsCSV, plTimeTicks.ToString(CultureInfo.InvariantCulture), B224(plTimeTicks - mlLastTimeTicks))
        mlLastTimeTicks = plTimeTicks
        Return lsField
    End Function

    ''' <summary>CSV writes plain values; T4C writes base-224, prices divided by the numerator.</summary>
    Private Function Value(ByVal piValue As Integer) As String
        Return If(IsCSV, piValue.ToString(CultureInfo.InvariantCulture), B224(piValue))
    End Function

    Private Function Price(ByVal piTicks As Integer) As String
        Return If(IsCSV, piTicks.ToString(CultureInfo.InvariantCulture), B224(piTicks \ miNumerator))
    End Function

    Public Overrides Sub SaveTrade(ByVal pTimeTicks As Long, ByVal pLastTradeVolume As Integer, ByVal pLastTradeTicks As Integer,
                                   ByVal pTotalTradedVolume As Integer, ByVal pNumerator As Integer, ByVal pDenominator As Integer,
                                   ByVal pPriceCode As String, ByVal pTickValue As Double, ByVal pDueToSpread As Boolean,
                                   ByVal pAtBidOrOffer As BuySell)

        ' The same duplicate filter as the binary writer.
        If pLastTradeVolume > 0 AndAlso miLastTTV <> pTotalTradedVolume AndAlso pTotalTradedVolume > 0 Then
            CheckForDataChange(pNumerator, pDenominator, pPriceCode, pTickValue)
            If (DataType = ChartDataType.Tick) Then
                Dim liSpread As Integer = If(pDueToSpread, 3, 2)
                Dim liSide As Integer = CInt(pAtBidOrOffer) + 2
                If IsCSV Then
                    WriteFields("t", TimeField(pTimeTicks), Value(pLastTradeVolume), Value(pLastTradeTicks), Value(pTotalTradedVolume), Value(liSpread), Value(liSide))
                Else
                    ' The attribute field holds two digits, spread then side.
                    WriteFields(TimeField(pTimeTicks), B224(pLastTradeVolume), B224((pLastTradeTicks - miLastTicks) \ miNumerator),
                                B224(pTotalTradedVolume - miLastTTV), B224(liSpread * 10 + liSide))
                End If
                miLastTicks = pLastTradeTicks

            ElseIf (DataType = ChartDataType.TickChange) Then
                AggregateTickChange(pTimeTicks, pLastTradeTicks,
                                    pLastTradeVolume, If(pAtBidOrOffer = BuySell.Buy, pLastTradeVolume, 0), If(pAtBidOrOffer = BuySell.Sell, pLastTradeVolume, 0),
                                    1, If(pAtBidOrOffer = BuySell.Buy, 1, 0), If(pAtBidOrOffer = BuySell.Sell, 1, 0),
                                    pDueToSpread)

            ElseIf (DataType = ChartDataType.TPO) Then
                AggregateTPO(pTimeTicks, pLastTradeTicks, pLastTradeVolume, pDueToSpread, pAtBidOrOffer)

            Else
                AggregateTrade(pTimeTicks, pTimeTicks, pLastTradeTicks, pLastTradeTicks, pLastTradeTicks, pLastTradeTicks,
                               pLastTradeVolume, If(pAtBidOrOffer = BuySell.Buy, pLastTradeVolume, 0), If(pAtBidOrOffer = BuySell.Sell, pLastTradeVolume, 0),
                               1, If(pAtBidOrOffer = BuySell.Buy, 1, 0), If(pAtBidOrOffer = BuySell.Sell, 1, 0),
                               pDueToSpread)
            End If

            miLastTTV = pTotalTradedVolume
        End If
    End Sub

    Public Overrides Sub SaveMarketMode(ByVal pTimeTicks As Long, ByVal pMode As MarketMode)
        If menMode <> pMode Then
            WriteFields(If(IsCSV, "m", ChartFormat.Mode), TimeField(pTimeTicks), Value(CInt(pMode)))
            menMode = pMode
        End If
    End Sub

    Public Overrides Sub SaveQuote(ByVal pTimeTicks As Long,
                                   ByVal pBidTicks As Integer, ByVal pBidRealVolume As Integer, ByVal pBidImpliedVolume As Integer,
                                   ByVal pOfferTicks As Integer, ByVal pOfferRealVolume As Integer, ByVal pOfferImpliedVolume As Integer,
                                   ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)

        ' Quotes are kept with tick data only, and only when something changed.
        If DataType = ChartDataType.Tick AndAlso (miBidTicks <> pBidTicks OrElse miBidRealVolume <> pBidRealVolume OrElse miBidImpliedVolume <> pBidImpliedVolume OrElse
                miOfferTicks <> pOfferTicks OrElse miOfferRealVolume <> pOfferRealVolume OrElse miOfferImpliedVolume <> pOfferImpliedVolume) Then
            CheckForDataChange(pNumerator, pDenominator, pPriceCode, pTickValue)
            ' T4C quote prices are offsets from the last trade price.
            Dim liBase As Integer = If(IsCSV, 0, miLastTicks)
            WriteFields(If(IsCSV, "q", ChartFormat.Quote), TimeField(pTimeTicks),
                        Price(pBidTicks - liBase), Value(pBidRealVolume), Value(pBidImpliedVolume),
                        Price(pOfferTicks - liBase), Value(pOfferRealVolume), Value(pOfferImpliedVolume))
            miBidTicks = pBidTicks
            miBidRealVolume = pBidRealVolume
            miBidImpliedVolume = pBidImpliedVolume
            miOfferTicks = pOfferTicks
            miOfferRealVolume = pOfferRealVolume
            miOfferImpliedVolume = pOfferImpliedVolume
        End If
    End Sub

    Public Overrides Sub SaveSettlement(ByVal pTimeTicks As Long, ByVal pSettlementTicks As Integer, ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)
        CheckForDataChange(pNumerator, pDenominator, pPriceCode, pTickValue)
        WriteFields(If(IsCSV, "s", ChartFormat.Settlement), TimeField(pTimeTicks), Price(pSettlementTicks))
        miSettlementTicks = pSettlementTicks
    End Sub

    Public Overrides Sub SaveHeldSettlement(ByVal pTimeTicks As Long, ByVal piSettlementHeldTicks As Integer, ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)
        If IsCSV Then
            CheckForDataChange(pNumerator, pDenominator, pPriceCode, pTickValue)
            WriteFields("h", TimeField(pTimeTicks), Value(piSettlementHeldTicks))
            miSettlementHeldTicks = piSettlementHeldTicks
        End If
    End Sub

    Public Overrides Sub SaveClearedVolume(ByVal pTimeTicks As Long, ByVal piClearedVolume As Integer)
        If IsCSV Then
            WriteFields("c", TimeField(pTimeTicks), Value(piClearedVolume))
            miClearedVolume = piClearedVolume
        End If
    End Sub

    Public Overrides Sub SaveOpenInterest(ByVal pTimeTicks As Long, ByVal piOpenInterest As Integer)
        If IsCSV Then
            WriteFields("i", TimeField(pTimeTicks), Value(piOpenInterest))
            miOpenInterest = piOpenInterest
        End If
    End Sub

    Public Overrides Sub SaveVWAP(ByVal pTimeTicks As Long, ByVal piVWAP As Integer)
        If IsCSV Then
            WriteFields("v", TimeField(pTimeTicks), Value(piVWAP))
            miVWAP = piVWAP
        End If
    End Sub

    Public Overrides Sub SaveRFQ(ByVal pTimeTicks As Long, ByVal pBuySell As BuySell, ByVal pVolume As Integer)
        If IsCSV Then
            WriteFields("r", TimeField(pTimeTicks), Value(CInt(pBuySell) + 2), Value(pVolume))
        End If
    End Sub

    ''' <summary>
    ''' A bar line carries its start; CSV holds open, high, low and close, T4C the open and the
    ''' others as offsets from it. Neither format holds the close time or the bid and offer counts.
    ''' </summary>
    Private Sub WriteBar(ByVal piOpenTicks As Integer, ByVal piHighTicks As Integer, ByVal piLowTicks As Integer, ByVal piCloseTicks As Integer)
        If IsCSV Then
            WriteFields("u", mlBarStartTime.ToString(CultureInfo.InvariantCulture), Value(piOpenTicks), Value(piHighTicks), Value(piLowTicks), Value(piCloseTicks), Value(miBarVolume))
        Else
            WriteFields(ChartFormat.TradeTick, B224(mlBarStartTime), Price(piOpenTicks), Price(piHighTicks - piOpenTicks),
                        Price(piLowTicks - piOpenTicks), Price(piCloseTicks - piOpenTicks), Value(miBarVolume))
        End If
    End Sub

    Protected Overrides Sub SaveCurrentBar()
        If mlBarCloseTime > 0 AndAlso miBarVolume > 0 Then
            WriteBar(miBarOpenTicks, miBarHighTicks, miBarLowTicks, miBarCloseTicks)
        End If
    End Sub

    ''' <summary>A tick-change bar is written as a bar whose four prices are its one price.</summary>
    Protected Overrides Sub SaveCurrentTickChange()
        If mlBarCloseTime > 0 AndAlso miBarVolume > 0 Then
            WriteBar(miBarCloseTicks, miBarCloseTicks, miBarCloseTicks, miBarCloseTicks)
        End If
    End Sub

    Protected Overrides Sub SaveCurrentTPOSet()
        If Not IsCSV AndAlso mlTPOStartTime > 0 AndAlso moPendingTPOs IsNot Nothing Then
            For Each oTPO As ChartFormat.TPOValue In moPendingTPOs.Values
                Dim lsTag As String
                If oTPO.Ticks = miTPOOpenTicks AndAlso oTPO.Ticks = miTPOCloseTicks Then
                    lsTag = ChartFormat.TPOOC_Ticks
                ElseIf oTPO.Ticks = miTPOOpenTicks Then
                    lsTag = ChartFormat.TPOO_Ticks
                ElseIf oTPO.Ticks = miTPOCloseTicks Then
                    lsTag = ChartFormat.TPOC_Ticks
                Else
                    lsTag = ChartFormat.TPO_Ticks
                End If
                WriteFields(lsTag, B224(mlTPOStartTime), Price(oTPO.Ticks), Value(oTPO.Volume), Value(oTPO.BidVolume), Value(oTPO.OfferVolume))
            Next
        End If
        moPendingTPOs = New Dictionary(Of Integer, ChartFormat.TPOValue)
    End Sub

    Protected Overrides Sub CheckForDataChange(ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)
        If miNumerator <> pNumerator OrElse miDenominator <> pDenominator OrElse msPriceCode <> pPriceCode OrElse mdblTickValue <> pTickValue Then
            WriteFields(If(IsCSV, "d", ChartFormat.Definition), msMarketID, Value(pNumerator), Value(pDenominator), pPriceCode,
                        pTickValue.ToString("R", CultureInfo.InvariantCulture))
        End If
        miNumerator = pNumerator
        miDenominator = pDenominator
        msPriceCode = pPriceCode
        mdblTickValue = pTickValue
    End Sub

End Class
