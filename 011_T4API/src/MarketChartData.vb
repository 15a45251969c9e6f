''' <summary>
''' Provides access to historical market-data (similar to a DataReader)
''' </summary>
Public Class MarketChartData

    ''' <summary>
    ''' Holds its own copy of the caller's messages in their original order; Read walks it by index
    ''' and builds one reader per message.
    ''' </summary>
    Private moChartDataMessages As ArrayList  'ICollection of MsgChartData, MsgChartDataDay or MsgChartDataBatch.MarketData
    ''' <summary>
    ''' MsgChartData and MsgChartDataDay messages stored in a different type are wrapped with
    ''' GetConvertedReader; batch market data is instead opened with this type passed straight to
    ''' the factory.
    ''' </summary>
    Private menRequestedDataType As ChartDataType
    ''' <summary>
    ''' Position in moChartDataMessages of the message that moReader is reading; it starts at 0 and
    ''' only grows, so the object is forward-only like a DataReader.
    ''' </summary>
    Private miCurrentMessageIndex As Integer = 0
    ''' <summary>
    ''' Reader over the current message. It stays Nothing when the collection is Nothing or empty,
    ''' or when its first item is none of the three handled message types, and most accessors fall
    ''' back to a default in that case.
    ''' </summary>
    Private moReader As ChartDataReader = Nothing

    ''' <summary>
    ''' Only the first message is opened here; the rest are opened by Read as each reader runs out.
    ''' The requested type is stored even when no messages are given, so DataType can still report
    ''' it.
    ''' </summary>
    Friend Sub New(ByVal poMessages As ICollection, ByVal penRequestedDataType As ChartDataType)
        menRequestedDataType = penRequestedDataType
        ' A Nothing or empty collection leaves moReader Nothing, so Read returns False at once and
        ' Eof is True.
        If Not poMessages Is Nothing AndAlso poMessages.Count > 0 Then
            moChartDataMessages = New ArrayList(poMessages)
            ' Each message type exposes its payload and date under different members, so each
            ' branch picks the right ones for the reader factory.
            If TypeOf moChartDataMessages(miCurrentMessageIndex) Is Messages.MsgChartData Then
                Dim loMsg As Messages.MsgChartData = DirectCast(moChartDataMessages(miCurrentMessageIndex), Messages.MsgChartData)
                ' When the stored type already matches, the reader is used as built; otherwise
                ' GetConvertedReader wraps it so it yields the requested type.
                If loMsg.DataType = menRequestedDataType Then
                    moReader = ChartDataReader.GetChartDataReader(loMsg.Data, loMsg.TradeDate, loMsg.MarketID, loMsg.DataFormat, loMsg.DataType)
                Else
                    moReader = ChartDataReader.GetChartDataReader(loMsg.Data, loMsg.TradeDate, loMsg.MarketID, loMsg.DataFormat, loMsg.DataType).GetConvertedReader(menRequestedDataType)
                End If
            ElseIf TypeOf moChartDataMessages(miCurrentMessageIndex) Is Messages.MsgChartDataDay Then
                Dim loMsg As Messages.MsgChartDataDay = DirectCast(moChartDataMessages(miCurrentMessageIndex), Messages.MsgChartDataDay)
                If loMsg.DataType = menRequestedDataType Then
                    ' Day messages carry a start date rather than a single trade date, and
                    ' TradeDateStart is what the reader receives as its date.
                    moReader = ChartDataReader.GetChartDataReader(loMsg.Data, loMsg.TradeDateStart, loMsg.MarketID, loMsg.DataFormat, loMsg.DataType)
                Else
                    moReader = ChartDataReader.GetChartDataReader(loMsg.Data, loMsg.TradeDateStart, loMsg.MarketID, loMsg.DataFormat, loMsg.DataType).GetConvertedReader(menRequestedDataType)
                End If
            ElseIf TypeOf moChartDataMessages(miCurrentMessageIndex) Is Messages.MsgChartDataBatch.MarketData Then
                Dim loMsg As Messages.MsgChartDataBatch.MarketData = DirectCast(moChartDataMessages(miCurrentMessageIndex), Messages.MsgChartDataBatch.MarketData)
                ' Batch entries keep binary payloads in BinData and other formats in Data; no
                ' conversion step follows because the requested type is given to the factory
                ' directly.
                If loMsg.DataFormat = ChartDataFormat.Binary Then
                    moReader = ChartDataReader.GetChartDataReader(loMsg.BinData, loMsg.TradeDate, loMsg.MarketID, loMsg.DataFormat, menRequestedDataType)
                Else
                    moReader = ChartDataReader.GetChartDataReader(loMsg.Data, loMsg.TradeDate, loMsg.MarketID, loMsg.DataFormat, menRequestedDataType)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves to the next record across message boundaries: when the current reader runs out it
    ''' opens a reader on the next message and tries again, so messages with no records are passed
    ''' over. Example: three messages holding 2, 0 and 1 records give True, True, True, then False;
    ''' the third call skips the empty second message.
    ''' </summary>
    Public Function Read() As Boolean
        ' Advance the underlying reader and return true if the new current record is valid

        If moReader Is Nothing Then
            Return False
        End If

        ' The loop re-tests Read on each newly opened reader; a message of an unhandled type
        ' leaves moReader as it was, and the loop calls Read on that reader again before moving
        ' on.
        While Not moReader.Read
            miCurrentMessageIndex += 1
            ' At the end, moReader is left on the final reader, so the accessors keep returning
            ' that reader's values after Read has returned False.
            If miCurrentMessageIndex >= moChartDataMessages.Count Then
                Return False
            Else
                ' Mirrors the constructor's dispatch; a change to how one message type is opened
                ' has to be made in both places.
                If TypeOf moChartDataMessages(miCurrentMessageIndex) Is Messages.MsgChartData Then
                    Dim loMsg As Messages.MsgChartData = DirectCast(moChartDataMessages(miCurrentMessageIndex), Messages.MsgChartData)
                    If loMsg.DataType = menRequestedDataType Then
                        moReader = ChartDataReader.GetChartDataReader(loMsg.Data, loMsg.TradeDate, loMsg.MarketID, loMsg.DataFormat, loMsg.DataType)
                    Else
                        moReader = ChartDataReader.GetChartDataReader(loMsg.Data, loMsg.TradeDate, loMsg.MarketID, loMsg.DataFormat, loMsg.DataType).GetConvertedReader(menRequestedDataType)
                    End If
                ElseIf TypeOf moChartDataMessages(miCurrentMessageIndex) Is Messages.MsgChartDataDay Then
                    Dim loMsg As Messages.MsgChartDataDay = DirectCast(moChartDataMessages(miCurrentMessageIndex), Messages.MsgChartDataDay)
                    If loMsg.DataType = menRequestedDataType Then
                        moReader = ChartDataReader.GetChartDataReader(loMsg.Data, loMsg.TradeDateStart, loMsg.MarketID, loMsg.DataFormat, loMsg.DataType)
                    Else
                        moReader = ChartDataReader.GetChartDataReader(loMsg.Data, loMsg.TradeDateStart, loMsg.MarketID, loMsg.DataFormat, loMsg.DataType).GetConvertedReader(menRequestedDataType)
                    End If
                ElseIf TypeOf moChartDataMessages(miCurrentMessageIndex) Is Messages.MsgChartDataBatch.MarketData Then
                    Dim loMsg As Messages.MsgChartDataBatch.MarketData = DirectCast(moChartDataMessages(miCurrentMessageIndex), Messages.MsgChartDataBatch.MarketData)
                    If loMsg.DataFormat = ChartDataFormat.Binary Then
                        moReader = ChartDataReader.GetChartDataReader(loMsg.BinData, loMsg.TradeDate, loMsg.MarketID, loMsg.DataFormat, menRequestedDataType)
                    Else
                        moReader = ChartDataReader.GetChartDataReader(loMsg.Data, loMsg.TradeDate, loMsg.MarketID, loMsg.DataFormat, menRequestedDataType)
                    End If
                End If
            End If
        End While

        Return True

    End Function

    ''' <summary>
    ''' Empty string when no reader has been opened.
    ''' </summary>
    Public ReadOnly Property MarketID() As String
        Get
            If moReader IsNot Nothing Then
                Return moReader.MarketID
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Falls back to the requested type when there is no reader; otherwise it reports whatever type
    ''' the current reader states.
    ''' </summary>
    Public ReadOnly Property DataType() As ChartDataType
        Get
            If moReader IsNot Nothing Then
                Return moReader.DataType
            Else
                Return menRequestedDataType
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returning Nothing from a DateTime property gives DateTime's default value (midnight, 1
    ''' January of year 1), not a null.
    ''' </summary>
    Public ReadOnly Property TradeDate() As DateTime
        Get
            If moReader IsNot Nothing Then
                Return moReader.TradeDate
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' True when there is no reader or when the current reader says it is at its end; it looks only
    ''' at the current message's reader, not at whether later messages remain.
    ''' </summary>
    Public ReadOnly Property Eof() As Boolean
        Get
            Return moReader Is Nothing OrElse moReader.Eof
        End Get
    End Property

    ''' <summary>
    ''' With no reader this yields the default value of the ChartDataChange type.
    ''' </summary>
    Public ReadOnly Property Change() As T4.ChartDataChange
        Get
            If moReader IsNot Nothing Then
                Return moReader.Change
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' With no reader, Nothing becomes the default value of MarketMode.
    ''' </summary>
    Public ReadOnly Property Mode() As MarketMode
        Get
            If moReader IsNot Nothing Then
                Return moReader.Mode
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' AndAlso short-circuits, so this is False when there is no reader.
    ''' </summary>
    Public ReadOnly Property DueToSpread() As Boolean
        Get
            Return moReader IsNot Nothing AndAlso moReader.DueToSpread
        End Get
    End Property

    Public ReadOnly Property AtBidOrOffer() As BuySell
        Get
            If moReader IsNot Nothing Then
                Return moReader.AtBidOrOffer
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reverses the side reported by AtBidOrOffer: Buy gives Sell and Sell gives Buy. Any other
    ''' value, and the no-reader case, gives 0.
    ''' </summary>
    Public ReadOnly Property Aggressor() As BuySell
        Get
            If moReader IsNot Nothing Then
                Select Case moReader.AtBidOrOffer
                    Case BuySell.Buy : Return BuySell.Sell
                    Case BuySell.Sell : Return BuySell.Buy
                    Case Else : Return 0
                End Select
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 without a reader. The Value properties divide by the reader's Numerator directly,
    ''' never by this property.
    ''' </summary>
    Public ReadOnly Property Numerator() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.Numerator
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property Denominator() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.Denominator
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' String.Empty without a reader, matching MarketID's empty string.
    ''' </summary>
    Public ReadOnly Property PriceCode() As String
        Get
            If moReader IsNot Nothing Then
                Return moReader.PriceCode
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Used by the Value properties as the money amount per tick, scaled by Numerator.
    ''' </summary>
    Public ReadOnly Property TickValue() As Double
        Get
            If moReader IsNot Nothing Then
                Return moReader.TickValue
            Else
                Return 0
            End If
        End Get
    End Property

    '' -----------------------------------------------------------------------------------
    '' Common Data fields.  
    '' -----------------------------------------------------------------------------------
    Public ReadOnly Property Time() As DateTime
        Get
            ' Timestamp of the current record; the DateTime default without a reader.
            If moReader IsNot Nothing Then
                Return moReader.Time
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property TradeTicks() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.TradeTicks
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Turns the integer tick count into a price with PriceConversion.ConvertTicks, using the
    ''' reader's price code and denominator; the Open, High, Low, Close, Settlement and TPO price
    ''' properties make the same call on their own tick fields.
    ''' </summary>
    Public ReadOnly Property TradePrice() As Double
        Get
            If moReader IsNot Nothing Then
                Return PriceConversion.ConvertTicks(moReader.TradeTicks, moReader.PriceCode, moReader.Denominator)
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Ticks times tick value divided by numerator. Example: 250 ticks with TickValue 12.5 and
    ''' Numerator 10 gives 250 * 12.5 / 10 = 312.5. The product is Double, so the division is
    ''' floating-point and a Numerator of 0 gives infinity or NaN rather than an exception.
    ''' </summary>
    Public ReadOnly Property TradeValue() As Double
        Get
            If moReader IsNot Nothing Then
                Return moReader.TradeTicks * moReader.TickValue / moReader.Numerator
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Start of the bar for bar records; the DateTime default without a reader.
    ''' </summary>
    Public ReadOnly Property BarStartTime() As DateTime
        Get
            If moReader IsNot Nothing Then
                Return moReader.BarStartTime
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Unlike most accessors, this one reads moReader without a Nothing check, so it needs a reader
    ''' to exist, that is, Eof must be False.
    ''' </summary>
    Public ReadOnly Property BarCloseTime() As DateTime
        Get
            Return moReader.BarCloseTime
        End Get
    End Property
    Public ReadOnly Property BarVolume() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.BarVolume
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Like BarCloseTime, this and the following bar counters read moReader directly and need a
    ''' reader to exist.
    ''' </summary>
    Public ReadOnly Property BarBidVolume() As Integer
        Get
            Return moReader.BarBidVolume
        End Get
    End Property
    Public ReadOnly Property BarOfferVolume() As Integer
        Get
            Return moReader.BarOfferVolume
        End Get
    End Property
    Public ReadOnly Property BarTradeCount() As Integer
        Get
            Return moReader.BarTradeCount
        End Get
    End Property
    Public ReadOnly Property BarTradesAtBid() As Integer
        Get
            Return moReader.BarTradesAtBid
        End Get
    End Property
    Public ReadOnly Property BarTradesAtOffer() As Integer
        Get
            Return moReader.BarTradesAtOffer
        End Get
    End Property
    '---------------------------------------------------------------------------------------------------

    Public ReadOnly Property TradeVolume() As Integer
        Get
            ' Integer properties that return Nothing give 0, so a zero here cannot by itself tell
            ' a missing reader from a zero volume; check Eof.
            If moReader IsNot Nothing Then
                Return moReader.TradeVolume
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Passed through from the reader unchanged; 0 without a reader.
    ''' </summary>
    Public ReadOnly Property TotalTradedVolume() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.TotalTradedVolume
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Bar open in ticks, read from BarOpenTicks; the High, Low and Close groups below follow the
    ''' same Ticks, Price and Value pattern.
    ''' </summary>
    Public ReadOnly Property OpenTicks() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.BarOpenTicks
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property OpenPrice() As Double
        Get
            If moReader IsNot Nothing Then
                Return PriceConversion.ConvertTicks(moReader.BarOpenTicks, moReader.PriceCode, moReader.Denominator)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing from a Double property gives 0.0, the same result SettlementValue returns
    ''' explicitly.
    ''' </summary>
    Public ReadOnly Property OpenValue() As Double
        Get
            If moReader IsNot Nothing Then
                Return moReader.BarOpenTicks * moReader.TickValue / moReader.Numerator
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property HighTicks() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.BarHighTicks
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property HighPrice() As Double
        Get
            If moReader IsNot Nothing Then
                Return PriceConversion.ConvertTicks(moReader.BarHighTicks, moReader.PriceCode, moReader.Denominator)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property HighValue() As Double
        Get
            If moReader IsNot Nothing Then
                Return moReader.BarHighTicks * moReader.TickValue / moReader.Numerator
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property LowTicks() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.BarLowTicks
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property LowPrice() As Double
        Get
            If moReader IsNot Nothing Then
                Return PriceConversion.ConvertTicks(moReader.BarLowTicks, moReader.PriceCode, moReader.Denominator)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property LowValue() As Double
        Get
            If moReader IsNot Nothing Then
                Return moReader.BarLowTicks * moReader.TickValue / moReader.Numerator
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property CloseTicks() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.BarCloseTicks
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property ClosePrice() As Double
        Get
            If moReader IsNot Nothing Then
                Return PriceConversion.ConvertTicks(moReader.BarCloseTicks, moReader.PriceCode, moReader.Denominator)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property CloseValue() As Double
        Get
            If moReader IsNot Nothing Then
                Return moReader.BarCloseTicks * moReader.TickValue / moReader.Numerator
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Settlement in ticks; SettlementPrice and SettlementValue below convert it the same way as
    ''' the bar prices.
    ''' </summary>
    Public ReadOnly Property SettlementTicks() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.SettlementTicks
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property SettlementPrice() As Double
        Get
            If moReader IsNot Nothing Then
                Return PriceConversion.ConvertTicks(moReader.SettlementTicks, moReader.PriceCode, moReader.Denominator)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property SettlementValue() As Double
        Get
            If moReader IsNot Nothing Then
                Return moReader.SettlementTicks * moReader.TickValue / moReader.Numerator
            Else
                Return 0.0
            End If
        End Get
    End Property

    ''' <summary>
    ''' A separate tick field from SettlementTicks, with its own Price and Value conversions below.
    ''' </summary>
    Public ReadOnly Property SettlementHeldTicks() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.SettlementHeldTicks
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property SettlementHeldPrice() As Double
        Get
            If moReader IsNot Nothing Then
                Return PriceConversion.ConvertTicks(moReader.SettlementHeldTicks, moReader.PriceCode, moReader.Denominator)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property SettlementHeldValue() As Double
        Get
            If moReader IsNot Nothing Then
                Return moReader.SettlementHeldTicks * moReader.TickValue / moReader.Numerator
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property ClearedVolume() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.ClearedVolume
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property OpenInterest() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.OpenInterest
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Passed through as the reader's Integer value; unlike the tick fields it gets no price
    ''' conversion here.
    ''' </summary>
    Public ReadOnly Property VWAP() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.VWAP
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' The reader's BuySell value; without a reader the enum's zero value is returned.
    ''' </summary>
    Public ReadOnly Property BuySell() As BuySell
        Get
            If moReader IsNot Nothing Then
                Return moReader.BuySell
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property Volume() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.Volume
            Else
                Return Nothing
            End If
        End Get
    End Property

    '' -----------------------------------------------------------------------------------
    '' Common TPO fields.  
    '' -----------------------------------------------------------------------------------
    Public ReadOnly Property TPOStartTime() As DateTime
        Get
            ' TPO accessors expose whichever TPO fields the reader holds for the current record,
            ' with the same defaults as the bar accessors when there is no reader.
            If moReader IsNot Nothing Then
                Return moReader.TPOStartTime
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property TPOTicks() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.TPOTicks
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property TPOPrice() As Double
        Get
            If moReader IsNot Nothing Then
                ' Same ConvertTicks call as the other price properties, applied to TPOTicks.
                Return PriceConversion.ConvertTicks(moReader.TPOTicks, moReader.PriceCode, moReader.Denominator)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property TPOValue() As Double
        Get
            If moReader IsNot Nothing Then
                ' Same ticks times TickValue divided by Numerator formula as TradeValue, applied
                ' to TPOTicks.
                Return moReader.TPOTicks * moReader.TickValue / moReader.Numerator
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property TPOVolume() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.TPOVolume
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property TPOVolumeAtBid() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.TPOVolumeAtBid
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property TPOVolumeAtOffer() As Integer
        Get
            If moReader IsNot Nothing Then
                Return moReader.TPOVolumeAtOffer
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' AndAlso short-circuits, so with no reader this and TPOIsClosing are False.
    ''' </summary>
    Public ReadOnly Property TPOIsOpening() As Boolean
        Get
            Return moReader IsNot Nothing AndAlso moReader.TPOIsOpening
        End Get
    End Property
    Public ReadOnly Property TPOIsClosing() As Boolean
        Get
            Return moReader IsNot Nothing AndAlso moReader.TPOIsClosing
        End Get
    End Property


End Class
