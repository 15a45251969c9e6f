Option Explicit On
Option Strict On

Imports System.IO
Imports C1.C1Zip
Partial Public MustInherit Class ChartDataReader
	Implements IDisposable

	''' <summary>The raw text reader.</summary>
	Protected ReadOnly TextReader As System.IO.TextReader

	''' <summary>The raw binary reader.</summary>
	Protected ReadOnly BinReader As System.IO.BinaryReader

	''' <summary>A C1ZipFile object that references the zip file that created this
	''' ChartDataReader object.</summary>
	Private moZip As C1ZipFile

	''' <summary>A string unique to the Market.</summary>
	Public ReadOnly MarketID As String

	''' <summary>The type of Format used to save the underlying data.</summary>
	Public ReadOnly FormatType As ChartDataFormat

	''' <summary>The Type of data (i.e. Tick, Bar, etc).</summary>
	Public ReadOnly DataType As ChartDataType

#Region "Read() working fields"

	''' <summary>Indicates that the underlying data source has no more
	''' information to supply.  This value is set after the last valid 
	''' <see cref="Read">Read()</see> call, not after the first failed Read() 
	''' call.</summary>
	Protected mbEof As Boolean

	''' <summary>The version of the binary data if applicable. (BinVersion record
	''' was added in a later version).</summary>
	Private miBinVersion As Int32

	''' <summary>The TradeDate.Ticks value.</summary>
	Private mlTradeDateTicks As Int64

	''' <summary>The ticks numerator for this Market.  This value should have 
	''' been set at the metadata definition for this Market.</summary>
	Private miNumerator As Int32

	''' <summary>The ticks denominator for this Market.  This value should have 
	''' been set at the metadata definition for this Market.</summary>
	Private miDenominator As Int32

	''' <summary>The PriceCode for this Market.  This value should have
	''' been set at the metadata definition for this Market.</summary>
	Private msPriceCode As String

	''' <summary>The tick value for this Market.  This value should have
	''' been set at the metadata definition for this Market.</summary>
	Private mdblTickValue As Double

	''' <summary>The time of the last entity read in from the file
	''' (.Ticks value).</summary>
	Private mlLastTimeTicks As Int64

#Region "Last data read into these variables"

	' Trade:
	' ------
	''' <summary>Count of ticks at the time and price of the last trade.</summary>
	Private miLastTicks As Int32

	''' <summary>Last known total traded volume.</summary>
	Private miLastTTV As Int32

	''' <summary>Volume of the last trade.</summary>
	Private miTradeVolume As Int32

	' MarketMode:
	' -----------
	''' <summary>The market trading session mode as of time mlLastTimeTicks.</summary>
	Private menMode As MarketMode

	' Quote:
	' ------
	''' <summary>The bid/offer and change to the underlying data.</summary>
	Private menChange As ChartDataChange

	''' <summary>The quote value in ticks.</summary>
	Private miBidTicks As Int32

	''' <summary>The real volume available for the quote.</summary>
	Private miBidRealVolume As Int32

	''' <summary>The implied volume available for the quote.</summary>
	Private miBidImpliedVolume As Int32

	''' <summary>The quote value in ticks.</summary>
	Private miOfferTicks As Int32

	''' <summary>The real volume available for the quote.</summary>
	Private miOfferRealVolume As Int32

	''' <summary>The implied volume available for the quote.</summary>
	Private miOfferImpliedVolume As Int32

	''' <summary>Denotes that the trade was at the best bid or offer.</summary>
	Private menAtBidOrOffer As BuySell

	''' <summary>Price variations and spreads are not allowed in ticks and are 
	''' absorbed before trades are sent.  This flag denotes that the 
	''' Price/Trade/TTV have been adjusted from what were actually traded to 
	''' account for the channeled excludes.</summary>
	Private mbDueToSpread As Boolean

	' Settlement:
	' -----------

	''' <summary>The last settlement value in ticks.</summary>
	Private miSettlementTicks As Int32

	''' <summary>The last held settlement value in ticks.</summary>
	Private miSettlementHeldTicks As Int32

	' ClearedVolume:
	' --------------
	''' <summary>The number of contracts cleared during the trading session.</summary>
	Private miClearedVolume As Int32

	' OpenInterest:
	' -------------
	''' <summary>The number of open contracts.</summary>
	Private miOpenInterest As Int32

	' VWAP:
	' -----
	''' <summary>The volume-weighted average price.</summary>
	Private miVWAP As Int32

	' Bar:
	' ----
	''' <summary>The beginning time of the last TradeBar.</summary>
	Private mlBarStartTime As Int64

	''' <summary>The last time that was altered by an incoming Trade, 
	''' Settlement, Bar, etc.  For trade bars, this will be 1 ticks unit
	''' greater than Settlement time.</summary>
	Private mlBarCloseTime As Int64

	''' <summary>The opening price of the last TradeBar. The actual values read
	''' in are offset from the low and then multiplied to inflate their tick
	''' count value.  These are operation order adjustments made to preserve
	''' the original values given to minimize rounding errors in translating to
	''' a different TickUnit.</summary>
	Private miBarOpenTicks As Int32

	''' <summary>The high price of the last TradeBar.</summary>
	Private miBarHighTicks As Int32

	''' <summary>The low price of the last TradeBar.</summary>
	Private miBarLowTicks As Int32

	''' <summary>The closing price of the last TradeBar.</summary>
	Private miBarCloseTicks As Int32

	''' <summary>The volume of the last TradeBar.</summary>
	Private miBarVolume As Int32

	''' <summary>The volume at the bid of the last TradeBar.</summary>
	Private miBarBidVolume As Int32

	''' <summary>The volume at the offer of the last TradeBar.</summary>
	Private miBarOfferVolume As Int32

	''' <summary>The trade count of the last TradeBar.</summary>
	Private miBarTrades As Int32

	''' <summary>The trades at the bid of the last TradeBar.</summary>
	Private miBarTradesAtBid As Int32

	''' <summary>The trades at the offer of the last TradeBar.</summary>
	Private miBarTradesAtOffer As Int32

	' RFQ
	' ---
	''' <summary>The side of the request.</summary>
	Private menRFQBuySell As BuySell

	''' <summary>The volume associated with the RFQ.</summary>
	Private miRFQVolume As Int32

	' TPO
	' ---
	''' <summary>The time the TPO was published.</summary>
	Private mlTPOStartTime As Int64

	''' <summary>The Mode Change's TPO base price.</summary>
	Private miTPOBaseTicks As Int32

	''' <summary>The price of the TPO in ticks.</summary>
	Private miTPOPriceTicks As Int32

	''' <summary>The total volume traded at the TPO.</summary>
	Private miTPOVolume As Int32

	''' <summary>The volume traded at the TPO.</summary>
	Private miTPOVolumeAtBid As Int32

	''' <summary>The volume traded at the TPO.</summary>
	Private miTPOVolumeAtOffer As Int32

	''' <summary>Denotes that the trades associated with the TPO occurred
	''' before the opening.  False indicates that trades occurred after the
	''' opening, was an intraday trade, or no trades occurred yet.</summary>
	Private mbTPOIsOpening As Boolean

	''' <summary>Denotes that the trades associated with the TPO occurred
	''' before the closing.  False indicates that trades occurred after the
	''' closing, was an intraday trade, or no trades occurred yet.</summary>
	Private mbTPOIsClosing As Boolean

#End Region

	''' <summary>This is the date to check against to see if the
	''' reader should enforce the pre-open blocks out 'ooo' data.</summary>
	Public ReadOnly mcdNoPreOpenIndicators As Date

#End Region

	''' <summary>Gets the most recent allowed time for the chart data reader (default = DateTime.MaxValue.Ticks).</summary>
	Private ReadOnly mlMostRecentAllowedTime As Int64

	''' <summary>Factory method that returns the appropriate implementation for
	''' the chart data file requested.</summary>
	''' <param name="poStream">The data stream.</param>
	''' <param name="pdTradeDate">The trade date of the data.</param>
	''' <param name="psMarketID">The T4 Market ID for the data.</param>
	''' <param name="penFormatType">The Data Format of the raw data.</param>
	''' <param name="penDataType">The Data Type of the raw data.</param>
	''' <returns>An overriden ChartDataReader object.</returns>
	Public Shared Function GetChartDataReader(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType) As ChartDataReader
		' Date.MaxValue is used when the caller sets no cutoff on record times.
		Return GetChartDataReader(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
	End Function

	Public Shared Function GetChartDataReader(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date) As ChartDataReader

		' Only T4Bin uses the binary reader. Every other format goes to the text reader.
		If penFormatType = ChartDataFormat.T4Bin Then

			Return New ChartDataReaderBin(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)

		Else

			Return New ChartDataReaderText(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)

		End If

	End Function

	''' <summary>Factory method that returns the appropriate implementation for
	''' the chart data file requested.</summary>
	''' <param name="psData">The actual Data.</param>
	''' <param name="pdTradeDate">The trade date of the data.</param>
	''' <param name="psMarketID">The T4 Market ID for the data.</param>
	''' <param name="penFormatType">The Data Format of the raw data.</param>
	''' <param name="penDataType">The Data Type of the raw data.</param>
	''' <returns>An overriden ChartDataReader object.</returns>
	Public Shared Function GetChartDataReader(ByVal psData() As Byte, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType) As ChartDataReader
		Return GetChartDataReader(psData, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
	End Function

	Public Shared Function GetChartDataReader(ByVal parrData() As Byte, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date) As ChartDataReader

		' A byte array can only hold binary data, so any text format is rejected.
		If penFormatType = ChartDataFormat.T4Bin Then
			Return New ChartDataReaderBin(parrData, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
		Else
			Throw New ApplicationException("ChartDataReader.GetChartDataReader(), Requested a text reader for binary data.")
		End If

	End Function

	''' <summary>Factory method that returns the appropriate implementation for
	''' the chart data file requested.</summary>
	''' <param name="psData">The actual Data.</param>
	''' <param name="pdTradeDate">The trade date of the data.</param>
	''' <param name="psMarketID">The T4 Market ID for the data.</param>
	''' <param name="penFormatType">The Data Format of the raw data.</param>
	''' <param name="penDataType">The Data Type of the raw data.</param>
	''' <returns>An overriden ChartDataReader object.</returns>
	Public Shared Function GetChartDataReader(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType) As ChartDataReader
		Return GetChartDataReader(psData, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
	End Function

	Public Shared Function GetChartDataReader(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date) As ChartDataReader

		' A string can only hold text data, so T4Bin is rejected.
		If penFormatType = ChartDataFormat.T4Bin Then
			Throw New ApplicationException("ChartDataReader.GetChartDataReader(), Requested a binary reader for text data.")
		Else
			Return New ChartDataReaderText(psData, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
		End If

	End Function

	''' <summary>Factory method that returns the appropriate implementation for
	''' the chart data file requested.</summary>
	''' <param name="poZipEntry">The C1ZipEntry representing the .zip file entry.
	''' The trade date and market ID shall be based on the values of the entry 
	''' file name.  Requires constant naming convention of trade date, market ID,
	''' and extension.</param>
	''' <param name="penDataType">The ChartDateType of the file data to be read.</param>
	''' <returns>An overriden ChartDataReader object.</returns>
	Public Shared Function GetChartDataReader(ByVal poZipEntry As C1ZipEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penDataType As ChartDataType) As ChartDataReader
		' The entry's file extension alone picks the reader, compared without regard to case. CSV
		' and T4C both use the text reader.
		Select Case Path.GetExtension(poZipEntry.FileName).ToUpper()

			Case "." & ChartDataFormat.T4Bin.ToString.ToUpper
				Return New ChartDataReaderBin(poZipEntry, pdTradeDate, psMarketID, penDataType)

			Case "." & ChartDataFormat.CSV.ToString.ToUpper
				Return New ChartDataReaderText(poZipEntry, pdTradeDate, psMarketID, penDataType)

			Case "." & ChartDataFormat.T4C.ToString.ToUpper
				Return New ChartDataReaderText(poZipEntry, pdTradeDate, psMarketID, penDataType)

			Case Else
				Throw New Exception(String.Format("ChartDataReader.GetChartDataReader(), File extension not supported: [{0}]", poZipEntry.FileName))

		End Select

	End Function

	''' <summary>Factory method that returns the appropriate implementation for
	''' the chart data file requested.</summary>
	''' <param name="poZip">The C1ZipFile containing the content file.</param>
	''' <param name="poZipEntry">The C1ZipEntry representing the .zip file entry.
	''' The trade date and market ID shall be based on the values of the entry 
	''' file name.  Requires constant naming convention of trade date, market ID,
	''' and extension.</param>
	''' <param name="penDataType">The ChartDateType of the file data to be read.</param>
	''' <returns>An overriden ChartDataReader object.</returns>
	Public Shared Function GetChartDataReader(ByVal poZip As C1ZipFile, ByVal poZipEntry As C1ZipEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penDataType As ChartDataType) As ChartDataReader
		Select Case Path.GetExtension(poZipEntry.FileName).ToUpper()

			Case "." & ChartDataFormat.T4Bin.ToString.ToUpper
				Return New ChartDataReaderBin(poZip, poZipEntry, pdTradeDate, psMarketID, penDataType)

			Case "." & ChartDataFormat.CSV.ToString.ToUpper
				Return New ChartDataReaderText(poZip, poZipEntry, pdTradeDate, psMarketID, penDataType)

			Case "." & ChartDataFormat.T4C.ToString.ToUpper
				Return New ChartDataReaderText(poZip, poZipEntry, pdTradeDate, psMarketID, penDataType)

			Case Else
				Throw New Exception(String.Format("ChartDataReader.GetChartDataReader(), File extension not supported: [{0}] ({1})", poZipEntry.FileName, Path.GetExtension(poZipEntry.FileName).ToUpper()))

		End Select

	End Function

	''' <summary>Creates a new ChartDataReader.</summary>
	''' <param name="poStream">The data stream.</param>
	''' <param name="pdTradeDate">The trade date for chart data.  MediumUtils
	''' is responsible for passing in this value as it is not stored in all
	''' data formats.</param>
	''' <param name="psMarketID">The T4 Market ID which shall be later translated
	''' by the child class to a unique symbol.</param>
	''' <param name="penFormatType">The format of the chart data.</param>
	''' <param name="penDataType">The type of data that is to be saved.</param>
	''' <remarks>The subclass is responsible for parsing and providing the 
	''' parsed data.</remarks>
	Protected Sub New(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType)
		Me.New(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
	End Sub

	''' <summary>Creates a new ChartDataReader.</summary>
	''' <param name="psData">The actual Data.</param>
	''' <param name="pdTradeDate">The trade date for chart data.  MediumUtils
	''' is responsible for passing in this value as it is not stored in all
	''' data formats.</param>
	''' <param name="psMarketID">The T4 Market ID which shall be later translated
	''' by the child class to a unique symbol.</param>
	''' <param name="penFormatType">The format of the chart data.</param>
	''' <param name="penDataType">The type of data that is to be saved.</param>
	''' <remarks>The subclass is responsible for parsing and providing the 
	''' parsed data.</remarks>
	Protected Sub New(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType)
		Me.New(psData, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
	End Sub

	''' <summary>Creates a new ChartDataReader.</summary>
	''' <param name="parrData">The actual Data.</param>
	''' <param name="pdTradeDate">The trade date for chart data.  MediumUtils
	''' is responsible for passing in this value as it is not stored in all
	''' data formats.</param>
	''' <param name="psMarketID">The T4 Market ID which shall be later translated
	''' by the child class to a unique symbol.</param>
	''' <param name="penFormatType">The format of the chart data.</param>
	''' <param name="penDataType">The type of data that is to be saved.</param>
	''' <remarks>The subclass is responsible for parsing and providing the 
	''' parsed data.</remarks>
	Protected Sub New(ByVal parrData() As Byte, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType)
		Me.New(parrData, pdTradeDate, psMarketID, penFormatType, penDataType, Date.MaxValue)
	End Sub

	''' <summary>Releases the underlying readers and the zip file used by this
	''' <see cref="ChartDataReader"></see>.</summary>
	Public Overloads Sub Dispose() Implements IDisposable.Dispose

		' Each close is in its own Try, so a failure in one does not stop the others from being
		' released.
		Try
			If (Not (Me.TextReader Is Nothing)) Then
				Me.TextReader.Close()
			End If
		Catch e As Exception
			' do nothing.
		End Try
		Try
			If (Not (Me.BinReader Is Nothing)) Then
				Me.BinReader.Close()
			End If
		Catch e As Exception
			' do nothing.
		End Try

		Try
			' The zip file is closed with this reader, so a zip passed to a factory belongs to the
			' reader from then on.
			If Not (moZip Is Nothing) Then moZip.Close()
		Catch ex As Exception
			' do nothing.
		End Try

	End Sub

	''' <summary>Gets a value indicating that no more data is available to Read()
	''' from the underlying stream.</summary>
	Public ReadOnly Property Eof() As Boolean
		Get
			Return mbEof
		End Get
	End Property

	''' <summary>Gets the market numerator for financial value <see cref="Ticks"></see>.
	''' Is known after the Definition change is encountered.</summary>
	Public ReadOnly Property Numerator() As Integer
		Get
			Return miNumerator
		End Get
	End Property

	''' <summary>Gets the market denominator for financial value <see cref="Ticks"></see>.
	''' Is known after the Definition change is encountered.</summary>
	Public ReadOnly Property Denominator() As Integer
		Get
			Return miDenominator
		End Get
	End Property

	''' <summary>Gets the PriceCode for financial value <see cref="Ticks"></see>.
	''' Is known after the Definition change is encountered.</summary>
	Public ReadOnly Property PriceCode() As String
		Get
			Return msPriceCode
		End Get
	End Property

	''' <summary>Gets the market TickValue for financial value <see cref="Ticks"></see>.
	''' Is known after the Definition change is encountered.</summary>
	Public ReadOnly Property TickValue() As Double
		Get
			Return mdblTickValue
		End Get
	End Property

	''' <summary>Gets the time of the last entity read in from the file.</summary>
	Public ReadOnly Property Time() As Date
		Get
			Try
				' Ticks outside the Date range make the constructor throw. The failure is logged
				' with the reader's identity and then rethrown.
				Return New Date(Me.mlLastTimeTicks)

			Catch ex As Exception
				Trace.WriteLine( _
					String.Format("ChartDataReader::Time MarketID: [{0}], " & _
						"TradeDate: {1}, FormatType: {2}, DataType: {3}, " & _
						"mlLastTimeTicks: {4}, Error: {5}", Me.MarketID, _
						Me.TradeDate, Me.FormatType.ToString, _
						Me.DataType.ToString, Me.mlLastTimeTicks, ex.ToString), _
					"Error")
				Throw
			End Try


		End Get
	End Property

	''' <summary>Gets the number of ticks at the time of last trade.
	''' May flag a trade, settlemetn, etc.</summary>
	Public ReadOnly Property TradeTicks() As Integer
		Get
			Return miLastTicks
		End Get
	End Property

	''' <summary>Gets the last trade volume.</summary>
	Public ReadOnly Property TradeVolume() As Integer
		Get
			Return miTradeVolume
		End Get
	End Property

	''' <summary>Gets the last total traded volume, not including cleared volume.</summary>
	Public ReadOnly Property TotalTradedVolume() As Integer
		Get
			Return miLastTTV
		End Get
	End Property

	''' <summary>Gets the type of data is represented by this reader and available for 
	''' consumption on next Read() call.</summary>
	Public ReadOnly Property Change() As ChartDataChange
		Get
			Return menChange
		End Get
	End Property

#Region "Change() = MarketMode"
	''' <summary>Gets the most recent MarketMode value.</summary>
	Public ReadOnly Property Mode() As MarketMode
		Get
			Return menMode
		End Get
	End Property

#End Region

#Region "Change() = Quote"
	''' <summary>Gets the bid Ticks most recently read from the file.</summary>
	Public ReadOnly Property BidTicks() As Integer
		Get
			Return miBidTicks
		End Get
	End Property

	''' <summary>Gets the bid real volume most recently read from the file.</summary>
	Public ReadOnly Property BidRealVolume() As Integer
		Get
			Return miBidRealVolume
		End Get
	End Property

	''' <summary>Gets the bid implied volume most recently read from the file.</summary>
	Public ReadOnly Property BidImpliedVolume() As Integer
		Get
			Return miBidImpliedVolume
		End Get
	End Property

	''' <summary>Gets the offer Ticks most recently read from the file.</summary>
	Public ReadOnly Property OfferTicks() As Integer
		Get
			Return miOfferTicks
		End Get
	End Property

	''' <summary>Gets the offer real volume most recently read from the file.</summary>
	Public ReadOnly Property OfferRealVolume() As Integer
		Get
			Return miOfferRealVolume
		End Get
	End Property

	''' <summary>Gets the offer implied volume most recently read from the file.</summary>
	Public ReadOnly Property OfferImpliedVolume() As Integer
		Get
			Return miOfferImpliedVolume
		End Get
	End Property

#End Region


	''' <summary>Gets whether the last trade was at the bid or offer.</summary>
	Public ReadOnly Property AtBidOrOffer() As BuySell
		Get
			Return menAtBidOrOffer
		End Get
	End Property

	''' <summary>Gets whether the last trade was a spread or variation.</summary>
	Public ReadOnly Property DueToSpread() As Boolean
		Get
			Return mbDueToSpread
		End Get
	End Property

#Region "Change() = Settlement"
	''' <summary>Gets the settlement Ticks most recently read from the file.</summary>
	Public ReadOnly Property SettlementTicks() As Integer
		Get
			Return miSettlementTicks
		End Get
	End Property

	''' <summary>Gets the held settlement Ticks most recently read from the file.</summary>
	Public ReadOnly Property SettlementHeldTicks() As Integer
		Get
			Return miSettlementHeldTicks
		End Get
	End Property
#End Region

	''' <summary>Can hold the cleared volume from T4.</summary>
	Public ReadOnly Property ClearedVolume() As Integer
		Get
			Return miClearedVolume
		End Get
	End Property

	''' <summary>Can hold the open interest from T4.</summary>
	Public ReadOnly Property OpenInterest() As Integer
		Get
			Return miOpenInterest
		End Get
	End Property

	''' <summary>Can hold the VWAP from T4.</summary>
	Public ReadOnly Property VWAP() As Integer
		Get
			Return miVWAP
		End Get
	End Property

#Region "Change() = Bar"
	''' <summary>Gets the beginning time of the last record read in.
	''' Only applicable if Change = TradeBar</summary>
	Public ReadOnly Property BarStartTime() As Date
		Get
			Return New Date(mlBarStartTime)
		End Get
	End Property

	''' <summary>Gets the close time of the last record read in.
	''' Only applicable if Change = TradeBar.  Depending on format and
	''' bar interval it can be the open time of the next interval.</summary>
	Public ReadOnly Property BarCloseTime() As Date
		Get
			Return New Date(mlBarCloseTime)
		End Get
	End Property

	''' <summary>Gets the Open Ticks value of the last record read in.
	''' Only applicable if Change = TradeBar.</summary>
	Public ReadOnly Property BarOpenTicks() As Integer
		Get
			Return miBarOpenTicks
		End Get
	End Property

	''' <summary>Gets the High Ticks value of the last record read in.
	''' Only applicable if Change = TradeBar.</summary>
	Public ReadOnly Property BarHighTicks() As Integer
		Get
			Return miBarHighTicks
		End Get
	End Property

	''' <summary>Gets the Low Ticks value of the last record read in.
	''' Only applicable if Change = TradeBar.</summary>
	Public ReadOnly Property BarLowTicks() As Integer
		Get
			Return miBarLowTicks
		End Get
	End Property

	''' <summary>Gets the Close Ticks value of the last record read in.
	''' Only applicable if Change = TradeBar.</summary>
	Public ReadOnly Property BarCloseTicks() As Integer
		Get
			Return miBarCloseTicks
		End Get
	End Property

	''' <summary>Gets the volume value of the last record read in.  This value 
	''' includes trades at the bid and offer (or is considered to have occurred 
	''' at mid market).  Only applicable if Change = TradeBar.</summary>
	Public ReadOnly Property BarVolume() As Integer
		Get
			Return miBarVolume
		End Get
	End Property

	''' <summary>Gets the amount of volume at the bid of the last record read in.
	''' Only applicable if Change = TradeBar.</summary>
	Public ReadOnly Property BarBidVolume() As Integer
		Get
			Return miBarBidVolume
		End Get
	End Property

	''' <summary>Gets the amount of volume at the offer of the last record read in.
	''' Only applicable if Change = TradeBar.</summary>
	Public ReadOnly Property BarOfferVolume() As Integer
		Get
			Return miBarOfferVolume
		End Get
	End Property

	''' <summary>Gets the number of trades at the bid and offer of the last record read in.
	''' Only applicable if Change = TradeBar.</summary>
	Public ReadOnly Property BarTradeCount() As Integer
		Get
			Return miBarTrades
		End Get
	End Property

	''' <summary>Gets the number of trades at the bid of the last record read in.
	''' Only applicable if Change = TradeBar.</summary>
	Public ReadOnly Property BarTradesAtBid() As Integer
		Get
			Return miBarTradesAtBid
		End Get
	End Property

	''' <summary>Gets the number of trades at the offer of the last record read in.
	''' Only applicable if Change = TradeBar.</summary>
	Public ReadOnly Property BarTradesAtOffer() As Integer
		Get
			Return miBarTradesAtOffer
		End Get
	End Property

#End Region

	''' <summary>Gets the trade date of the data.</summary>
	Public ReadOnly Property TradeDate() As Date
		Get
			Return New Date(mlTradeDateTicks)
		End Get
	End Property

	''' <summary>Gets the most recent TPO's start time.</summary>
	Public ReadOnly Property TPOStartTime() As Date
		Get
			Return New Date(mlTPOStartTime)
		End Get
	End Property

	''' <summary>Gets the most recent TPO's price in ticks.</summary>
	Public ReadOnly Property TPOTicks() As Integer
		Get
			Return miTPOPriceTicks
		End Get
	End Property

	''' <summary>Gets the most recent TPO's volume.</summary>
	Public ReadOnly Property TPOVolume() As Integer
		Get
			Return miTPOVolume
		End Get
	End Property

	''' <summary>Gets the most recent TPO's volume traded at the bid.</summary>
	Public ReadOnly Property TPOVolumeAtBid() As Integer
		Get
			Return miTPOVolumeAtBid
		End Get
	End Property

	''' <summary>Gets the most recent TPO's volume traded at the offer.</summary>
	Public ReadOnly Property TPOVolumeAtOffer() As Integer
		Get
			Return miTPOVolumeAtOffer
		End Get
	End Property

	''' <summary>Gets the most recent TPO's IsOpening status.</summary>
	Public ReadOnly Property TPOIsOpening() As Boolean
		Get
			Return mbTPOIsOpening
		End Get
	End Property

	''' <summary>Gets the most recent TPO's IsClosing status.</summary>
	Public ReadOnly Property TPOIsClosing() As Boolean
		Get
			Return mbTPOIsClosing
		End Get
	End Property

	''' <summary>Gets the side on which the RFQ was executed.</summary>
	Public ReadOnly Property BuySell() As BuySell
		Get
			Return menRFQBuySell
		End Get
	End Property

	''' <summary>Gets the traded volume of the RFQ.</summary>
	Public ReadOnly Property Volume() As Integer
		Get
			Return miRFQVolume
		End Get
	End Property

	''' <summary>Attempts to read the next data entity from the underlying 
	''' stream.</summary>
	''' <returns><b>true</b>, if data was read.  <b>false</b>, if the stream  
	''' could not be read (i.e. end of file).  Check <see cref="Change"></see>
	''' after this method returns successfully to see what data fields were
	''' filled out that this time and <see cref="Time"></see> for the time.</returns>
	''' <remarks>Inheriting classes should not update the <see cref="TradeDate"></see>,
	''' <see cref="Numerator"></see>, <see cref="Denominator"></see>, or 
	''' <see cref="MarketID"></see> values.  Those values should be derived or sent 
	''' to the constructor.  All other fields should be a concern of these methods.</remarks>
	Public Function Read() As Boolean
		' Any format not listed falls through and returns the default False.
		Select Case Me.FormatType
			Case ChartDataFormat.T4Bin
				Return ReadT4Bin()
			Case ChartDataFormat.CSV
				Return ReadCSV()
			Case ChartDataFormat.T4C
				Return ReadT4C()
		End Select
	End Function

	''' <summary>Converts the contents of the reader to text writers.</summary>
	''' <param name="oWriters">The collection of writers to write all chart data to.</param>
	''' <param name="piTTV">The Total Traded Volume.</param>
	''' <remarks>Requires that the reader be at the current start of converting point.</remarks>
	Public Sub ConvertToWriters(ByVal oWriters As IList(Of ChartDataWriter), ByRef piTTV As Integer)

		Dim liIndex As Integer
		piTTV = 0
		' Reading consumes this reader, which is at end of data afterwards. Quotes are read but
		' never passed to the writers.
		While Read()
			Select Case Change
				Case ChartDataChange.MarketMode
					For liIndex = 0 To oWriters.Count - 1
						oWriters(liIndex).SaveMarketMode(Time.Ticks, Mode)
					Next
				Case ChartDataChange.Quote
					' Do nothing.
				Case ChartDataChange.Settlement
					For liIndex = 0 To oWriters.Count - 1
						oWriters(liIndex).SaveSettlement(Time.Ticks, SettlementTicks, _
							Numerator, Denominator, PriceCode, TickValue)
					Next
				Case ChartDataChange.HeldSettlement
					For liIndex = 0 To oWriters.Count - 1
						oWriters(liIndex).SaveHeldSettlement(Time.Ticks, _
							SettlementHeldTicks, Numerator, Denominator, _
							PriceCode, TickValue)
					Next
				Case ChartDataChange.ClearedVolume
					For liIndex = 0 To oWriters.Count - 1
						oWriters(liIndex).SaveClearedVolume(Time.Ticks, ClearedVolume)
					Next
				Case ChartDataChange.OpenInterest
					For liIndex = 0 To oWriters.Count - 1
						oWriters(liIndex).SaveOpenInterest(Time.Ticks, OpenInterest)
					Next
				Case ChartDataChange.VWAP
					For liIndex = 0 To oWriters.Count - 1
						oWriters(liIndex).SaveVWAP(Time.Ticks, VWAP)
					Next
				Case ChartDataChange.RFQ
					For liIndex = 0 To oWriters.Count - 1
						oWriters(liIndex).SaveRFQ(Time.Ticks, BuySell, Volume)
					Next
				Case ChartDataChange.Trade
					' Trades are kept when the trade date is after mcdNoPreOpenIndicators, or when
					' the last mode read was Open or PreClosed.
					If Me.TradeDate > Me.mcdNoPreOpenIndicators _
						OrElse Me.Mode = MarketMode.Open OrElse _
						Me.Mode = MarketMode.PreClosed Then
						' piTTV is reset to zero at the start. It counts only the volume of trades
						' handed to the writers.
						piTTV += TradeVolume
						For liIndex = 0 To oWriters.Count - 1
							oWriters(liIndex).SaveTrade(Time.Ticks, TradeVolume, _
								TradeTicks, TotalTradedVolume, Numerator, Denominator, _
								PriceCode, TickValue, DueToSpread, AtBidOrOffer)
						Next
					End If
				Case ChartDataChange.TPO
					For liIndex = 0 To oWriters.Count - 1
						oWriters(liIndex).SaveTPO(TPOStartTime.Ticks, TPOTicks, _
							TPOVolume, TPOVolumeAtBid, TPOVolumeAtOffer, _
							TPOIsOpening, TPOIsClosing)
					Next
				Case ChartDataChange.TradeBar
					For liIndex = 0 To oWriters.Count - 1
						oWriters(liIndex).SaveTradeBar(BarStartTime.Ticks, _
							BarCloseTime.Ticks, BarOpenTicks, BarHighTicks, _
							BarLowTicks, BarCloseTicks, BarVolume, BarBidVolume, _
							BarOfferVolume, BarTradeCount, BarTradesAtBid, _
							BarTradesAtOffer, Numerator, Denominator, PriceCode, _
							TickValue)
					Next
				' ChartDataChange.None, which definition records produce, is forwarded as a market
				' definition.
				Case ChartDataChange.None
					For liIndex = 0 To oWriters.Count - 1
						oWriters(liIndex).SaveMarketDef(Numerator, Denominator, _
							PriceCode, TickValue)
					Next

			End Select

		End While
		' The writers passed in are disposed here and must not be used by the caller afterwards.
		For liIndex = 0 To oWriters.Count - 1
			oWriters(liIndex).Dispose()
		Next
	End Sub

	''' <summary>Gets a new reader of the converted contents of this reader to 
	''' another data type.</summary>
	''' <param name="penNewDataType">The new data type of the reader.</param>
	''' <returns>A ChartDataReader that has the same FormatType as the current 
	''' reader.</returns>
	Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType) As ChartDataReader
		Return GetConvertedReader(penNewDataType, FormatType)
	End Function

	''' <summary>Gets a new reader of the converted contents of this reader to 
	''' another data type and/or format type.</summary>
	''' <param name="penNewDataType">The new data type of the reader.</param>
	''' <param name="penNewDataFormat">The new format of the reader.</param>
	''' <returns>A ChartDataReader of the requested data type and format.</returns>
	''' <remarks>This method is insecure in terms of number of pre and post open
	''' records.  That is, an OPEN check is not performed.</remarks>
	Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, _
			ByVal penNewDataFormat As ChartDataFormat) As ChartDataReader
		Dim Ignore As Date
		Dim liIgnore As Integer
		Return GetConvertedReader(penNewDataType, penNewDataFormat, _
			liIgnore, Ignore)
	End Function

	''' <summary>Gets a new reader of the converted contents of this reader to 
	''' another data type.</summary>
	''' <param name="penNewDataType">The new data type of the reader.</param>
	''' <param name="pdtSessionStartTime">Data items up to and including this DateTime
	''' are checked for inclusion. This DateTime should only include hours and minutes from midnight.</param>
	''' <param name="pdtSessionEndTime">Data items up to and including this DateTime
	''' are checked for inclusion. This DateTime should only include hours and minutes from midnight.</param>
	''' <returns>A ChartDataReader that has the same FormatType as the current 
	''' reader.</returns>
	''' <remarks>When converting to a new DataType from Tick, saving will occur
	''' when the market transitions into "Open", "PreClosed" to immediately 
	''' include no pre and post open values.  If the market does not transition 
	''' into "Open", that is "Closed", then the false sentinel Date of 
	''' <see cref="Market.NoPreOpenIndicators"></see> will be used to 
	''' include no pre and post open values.</remarks>
	Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, ByVal pdtSessionStartTime As Date, ByVal pdtSessionEndTime As Date) As ChartDataReader
		Return GetConvertedReader(penNewDataType, FormatType, pdtSessionStartTime, pdtSessionEndTime)
	End Function

	''' <summary>Gets a new reader of the converted contents of this reader to 
	''' another data type.</summary>
	''' <param name="penNewDataType">The new data type of the reader.</param>
	''' <param name="pdtSessionStartTime">Data items up to and including this DateTime
	''' are checked for inclusion. This DateTime should only include hours and minutes from midnight.</param>
	''' <param name="pdtSessionEndTime">Data items up to and including this DateTime
	''' are checked for inclusion. This DateTime should only include hours and minutes from midnight.</param>
	''' <returns>A ChartDataReader of the requested data type and format.</returns>
	''' <remarks>When converting to a new DataType from Tick, saving will occur
	''' when the market transitions into "Open", "PreClosed" to immediately 
	''' include no pre and post open values.  If the market does not transition 
	''' into "Open", that is "Closed", then the false sentinel Date of 
	''' <see cref="Market.NoPreOpenIndicators"></see> will be used to 
	''' include no pre and post open values.</remarks>
	Public Function GetConvertedReader( _
			ByVal penNewDataType As ChartDataType, _
			ByVal penNewFormatType As ChartDataFormat, _
			ByVal pdtSessionStartTime As Date, ByVal pdtSessionEndTime As Date) As ChartDataReader
		Return GetConvertedReader(penNewDataType, penNewFormatType, _
			pdtSessionStartTime, pdtSessionEndTime, True)
	End Function

	''' <summary>Gets a new reader of the converted contents of this reader to 
	''' another data type.</summary>
	''' <param name="penNewDataType">The new data type of the reader.</param>
	''' <param name="pdtSessionStartTime">Data items up to and including this DateTime
	''' are checked for inclusion. This DateTime should only include hours and minutes from midnight.</param>
	''' <param name="pdtSessionEndTime">Data items up to and including this DateTime
	''' are checked for inclusion. This DateTime should only include hours and minutes from midnight.</param>
	''' <returns>A ChartDataReader of the requested data type and format.</returns>
	''' <remarks>When converting to a new DataType from Tick, saving will occur
	''' when the market transitions into "Open", "PreClosed" to immediately 
	''' include no pre and post open values.  If the market does not transition 
	''' into "Open", that is "Closed", then the false sentinel Date of 
	''' <see cref="Market.NoPreOpenIndicators"></see> will be used to 
	''' include no pre and post open values.</remarks>
	Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, _
			ByVal penNewFormatType As ChartDataFormat, _
			ByVal pdtSessionStartTime As Date, _
			ByVal pdtSessionEndTime As Date, _
			ByVal pbSupportsClearedVolume As Boolean) _
			As ChartDataReader
		' The converted data is written to memory and then read back as a new reader. This reader
		' is consumed in the process.
		Dim mstmData As New MemoryStream()
		Dim mstreEnd As MemoryStream
		Dim mbyrData() As Byte
		Dim mcdwWriter As ChartDataWriter

		If penNewFormatType = ChartDataFormat.T4Bin Then
			mcdwWriter = New ChartDataWriterBin(mstmData, Me.TradeDate, _
				Me.MarketID, penNewFormatType, penNewDataType)
		Else
			mcdwWriter = New ChartDataWriterText(mstmData, Me.TradeDate, Me.MarketID, _
				penNewFormatType, penNewDataType)
		End If
		While (Me.Read())
			' I do not need to be concerned with headers and footers, since 
			' the reader and writer shall gracefully handle them for me.
			Select Case Me.Change
				Case T4.ChartDataChange.MarketMode
					mcdwWriter.SaveMarketMode(Me.Time.Ticks, Me.Mode)
				Case ChartDataChange.Quote
					' Do Nothing.
				Case T4.ChartDataChange.Settlement
					mcdwWriter.SaveSettlement(Me.Time.Ticks, _
						Me.SettlementTicks, Me.Numerator, Me.Denominator, _
						Me.PriceCode, Me.TickValue)
				Case T4.ChartDataChange.HeldSettlement
					' When pbSupportsClearedVolume is False, held settlements, cleared volume,
					' open interest, VWAP and RFQ records are dropped.
					If (pbSupportsClearedVolume) Then
						mcdwWriter.SaveHeldSettlement(Me.Time.Ticks, _
							Me.SettlementHeldTicks, Me.Numerator, _
							Me.Denominator, Me.PriceCode, Me.TickValue)
					End If
				Case T4.ChartDataChange.ClearedVolume
					If (pbSupportsClearedVolume) Then
						mcdwWriter.SaveClearedVolume(Me.Time.Ticks, _
							Me.ClearedVolume)
					End If
				Case T4.ChartDataChange.OpenInterest
					If (pbSupportsClearedVolume) Then
						mcdwWriter.SaveOpenInterest(Me.Time.Ticks, _
							Me.OpenInterest)
					End If
				Case T4.ChartDataChange.VWAP
					If (pbSupportsClearedVolume) Then
						mcdwWriter.SaveVWAP(Me.Time.Ticks, Me.VWAP)
					End If
				Case T4.ChartDataChange.RFQ
					If (pbSupportsClearedVolume) Then
						mcdwWriter.SaveRFQ(Me.Time.Ticks, Me.BuySell, Me.Volume)
					End If
				Case T4.ChartDataChange.Trade
					If (Me.TradeDate > Me.mcdNoPreOpenIndicators OrElse _
							Me.Mode = MarketMode.Open OrElse _
							Me.Mode = MarketMode.PreClosed) Then
						' Trades must pass both the open-mode check and the session check, which
						' uses the trade time.
						If Me.IsTimeInSession(pdtSessionStartTime, pdtSessionEndTime, Me.Time) Then
							mcdwWriter.SaveTrade(Me.Time.Ticks, Me.TradeVolume, _
								Me.TradeTicks, Me.TotalTradedVolume, Me.Numerator, Me.Denominator, _
								Me.PriceCode, Me.TickValue, Me.DueToSpread, Me.AtBidOrOffer)
						End If
					End If
				Case ChartDataChange.TPO
					mcdwWriter.SaveTPO(Me.TPOStartTime.Ticks, _
						Me.TPOTicks, Me.TPOVolume, Me.TPOVolumeAtBid, _
						Me.TPOVolumeAtOffer, Me.TPOIsOpening, Me.TPOIsClosing)
				Case T4.ChartDataChange.TradeBar
					' Bars are kept or dropped by their start time, not their close time.
					If Me.IsTimeInSession(pdtSessionStartTime, pdtSessionEndTime, Me.BarStartTime) Then
						mcdwWriter.SaveTradeBar(Me.BarStartTime.Ticks, _
							Me.BarCloseTime.Ticks, Me.BarOpenTicks, Me.BarHighTicks, Me.BarLowTicks, _
							Me.BarCloseTicks, Me.BarVolume, Me.BarBidVolume, _
							Me.BarOfferVolume, Me.BarTradeCount, Me.BarTradesAtBid, Me.BarTradesAtOffer, _
							Me.Numerator, Me.Denominator, Me.PriceCode, Me.TickValue)
					End If
				Case T4.ChartDataChange.None
					mcdwWriter.SaveMarketDef(Me.Numerator, Me.Denominator, Me.PriceCode, Me.TickValue)
			End Select
		End While
		' The writer is disposed before the stream is copied, so the copy includes everything the
		' writer emits when it closes.
		mcdwWriter.Dispose()
		mbyrData = mstmData.ToArray()
		mstreEnd = New MemoryStream(mbyrData)
		' The new reader gets Date.MaxValue, so no time cutoff applies to the converted data.
		Return GetChartDataReader(mstreEnd, Me.TradeDate, Me.MarketID, _
			penNewFormatType, penNewDataType, Date.MaxValue)
	End Function

	''' <summary>Attempts to read the next data entity from the underlying 
	''' binary stream</summary>
	''' <returns><b>true</b>, if data was read.  <b>false</b>, if the stream  
	''' could not be read (i.e. end of file).</returns>
	''' <remarks>Inheriting classes should not update the <see cref="TradeDate"></see>,
	''' <see cref="Numerator"></see>, <see cref="Denominator"></see>, or 
	''' <see cref="MarketID"></see> values.  Those values should be derived or sent 
	''' to the constructor.  All other fields should be a concern of these methods.</remarks>
	Private Function ReadT4Bin() As Boolean

		' Reading stops for good once mbEof is set, and also when the stream position reaches its
		' length.
		If Me.mbEof OrElse Me.BinReader.BaseStream.Position >= _
				Me.BinReader.BaseStream.Length Then Return False

		' The position before the length prefix is kept so the bytes consumed by this record can
		' be measured after the Select.
		Dim lliPos As Int64 = Me.BinReader.BaseStream.Position
		' Each binary record is a 7-bit length, then a 7-bit record ID, then the fields for that
		' ID.
		Dim llLength As Int64 = EncodingUtil.Decode7BitLong(Me.BinReader)
		Dim miRecID As Integer = EncodingUtil.Decode7BitInt(Me.BinReader)
		Dim Time As Int64

		Select Case miRecID
			Case 1 ' ebd/gbd_DataDate, mlTradeDateTicks = ebd_DataDate
				' A record longer than 12 bytes carries an Int32 version ahead of the Int64 trade
				' date. A shorter one holds only the date, and the version is taken as 0.
				If (llLength > 12) Then
					Me.miBinVersion = Me.BinReader.ReadInt32
					Me.mlTradeDateTicks = Me.BinReader.ReadInt64
				Else
					Me.miBinVersion = 0
					Me.mlTradeDateTicks = Me.BinReader.ReadInt64
				End If
				' Later records carry deltas that are added to these running values, so a new
				' trade date starts them all from zero.
				Me.miLastTicks = 0
				Me.miLastTTV = 0
				Me.miTradeVolume = 0
				Me.miBidTicks = 0
				Me.miBidRealVolume = 0
				Me.miBidImpliedVolume = 0
				Me.miOfferTicks = 0
				Me.miOfferRealVolume = 0
				Me.miOfferImpliedVolume = 0
				Me.miSettlementTicks = 0
				Me.miSettlementHeldTicks = 0
				Me.miClearedVolume = 0
				Me.miOpenInterest = 0
				Me.miVWAP = 0
				Me.mlBarStartTime = 0
				Me.miBarOpenTicks = 0
				Me.miBarHighTicks = 0
				Me.miBarLowTicks = 0
				Me.miBarCloseTicks = 0
				Me.miBarVolume = 0
				Me.miBarBidVolume = 0
				Me.miBarOfferVolume = 0
				Me.miBarTrades = 0
				Me.miBarTradesAtBid = 0
				Me.miBarTradesAtOffer = 0
				Me.miTPOBaseTicks = 0
				Me.miTPOPriceTicks = 0
				Me.miTPOVolume = 0
				Me.miTPOVolumeAtBid = 0
				Me.miTPOVolumeAtOffer = 0
				Me.mbTPOIsOpening = False
				Me.mbTPOIsClosing = False
				Me.menRFQBuySell = T4.BuySell.Undefined
				Me.miRFQVolume = 0

				Me.menChange = ChartDataChange.TradeDate

			Case 2 ' ecd/gcd_SetRecord - Define Mode, Get Defined Mode
				Dim asPriceCode As String
				asPriceCode = Me.BinReader.ReadString
				Me.miNumerator = EncodingUtil.Decode7BitInt(Me.BinReader)
				Me.miDenominator = EncodingUtil.Decode7BitInt(Me.BinReader)
				Me.msPriceCode = Me.BinReader.ReadString

				Me.mdblTickValue = Me.BinReader.ReadDouble
				' Definition records report ChartDataChange.None. The converters turn this into
				' SaveMarketDef.
				Me.menChange = ChartDataChange.None

				' Trades --------

			Case 11 ' ebt/gbt_DataTrade - Define Trade
				If Me.IncrementTimeTicks( _
						EncodingUtil.Decode7BitLong(Me.BinReader)) Then
					Me.miTradeVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					' Prices are sent as a tick delta times the numerator. The record ID carries
					' the sign: 11 adds and 12 subtracts. For example, a last price of 500 with
					' numerator 25 and delta 2 becomes 550.
					Me.miLastTicks += EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
					Me.miLastTTV += EncodingUtil.Decode7BitInt(Me.BinReader)

					Dim llAttributes As ChartFormat.TradeAttributes = _
						CType(EncodingUtil.Decode7BitInt(Me.BinReader), ChartFormat.TradeAttributes)
					' DueToSpread is tested as a single bit, so it is detected whatever other bits
					' are set.
					Me.mbDueToSpread = (llAttributes And _
						ChartFormat.TradeAttributes.DueToSpread) _
						= ChartFormat.TradeAttributes.DueToSpread
					Select Case llAttributes And (ChartFormat.TradeAttributes.AtBid Or ChartFormat.TradeAttributes.AtOffer)
						Case ChartFormat.TradeAttributes.AtBid
							Me.menAtBidOrOffer = T4.BuySell.Buy
						Case ChartFormat.TradeAttributes.AtOffer
							Me.menAtBidOrOffer = T4.BuySell.Sell
						Case Else
							Me.menAtBidOrOffer = T4.BuySell.Undefined
					End Select

					Me.menChange = ChartDataChange.Trade
				Else
					' A record at or after the most recent allowed time ends the stream. mbEof
					' stays set, so every later Read() returns False.
					Me.mbEof = True
				End If

			Case 12 ' ebT/gbT_DataTradeM - Define MTrade
				If Me.IncrementTimeTicks( _
						EncodingUtil.Decode7BitLong(Me.BinReader)) Then
					Me.miTradeVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miLastTicks -= EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
					Me.miLastTTV += EncodingUtil.Decode7BitInt(Me.BinReader)
					Dim llAttributes As ChartFormat.TradeAttributes = _
						CType(EncodingUtil.Decode7BitInt(Me.BinReader), ChartFormat.TradeAttributes)
					Me.mbDueToSpread = (llAttributes And _
						ChartFormat.TradeAttributes.DueToSpread) _
						= ChartFormat.TradeAttributes.DueToSpread
					Select Case llAttributes And (ChartFormat.TradeAttributes.AtBid Or ChartFormat.TradeAttributes.AtOffer)
						Case ChartFormat.TradeAttributes.AtBid
							Me.menAtBidOrOffer = T4.BuySell.Buy
						Case ChartFormat.TradeAttributes.AtOffer
							Me.menAtBidOrOffer = T4.BuySell.Sell
						Case Else
							Me.menAtBidOrOffer = T4.BuySell.Undefined
					End Select

					Me.menChange = ChartDataChange.Trade
				Else
					Me.mbEof = True
				End If

				' Bars - Ticks -----------

			Case 14 ' ebu/gbu_DataTickUp - Define TickUp
				' Tick-bar start times are deltas from the previous bar's close time, unless the
				' value is large enough for GetIncrementedTime to treat it as absolute.
				Time = Me.GetIncrementedTime(Me.mlBarCloseTime, _
					EncodingUtil.Decode7BitLong(Me.BinReader))
				If Time < Me.mlMostRecentAllowedTime Then
					' The second value is the bar's duration. For example, a start of 1000 with a
					' duration of 300 gives a close time of 1300.
					Me.mlBarStartTime = Time
					Me.mlBarCloseTime = Me.mlBarStartTime + _
						EncodingUtil.Decode7BitLong(Me.BinReader)
					' The close price is delta coded against the previous bar's close, times the
					' numerator. Record 15 subtracts the delta instead of adding it.
					Me.miBarCloseTicks += EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
					Me.miBarVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarBidVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarOfferVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarTrades = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarTradesAtBid = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarTradesAtOffer = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.menChange = ChartDataChange.TickChange
				Else
					Me.mbEof = True
				End If

			Case 15 ' ebU/gbU_DataTickUpM - Define TickUpM
				Time = Me.GetIncrementedTime(Me.mlBarCloseTime, _
					EncodingUtil.Decode7BitLong(Me.BinReader))
				If Time < Me.mlMostRecentAllowedTime Then
					Me.mlBarStartTime = Time
					Me.mlBarCloseTime = Me.mlBarStartTime + _
						EncodingUtil.Decode7BitLong(Me.BinReader)
					Me.miBarCloseTicks -= EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
					Me.miBarVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarBidVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarOfferVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarTrades = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarTradesAtBid = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarTradesAtOffer = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.menChange = ChartDataChange.TickChange
				Else
					Me.mbEof = True
				End If

				' Bars - DataTime -----------

			Case 21 ' ebu/gbu_DataTimeUp - Define TimeUp
				Time = Me.GetIncrementedTime(Me.mlBarCloseTime, _
					EncodingUtil.Decode7BitLong(Me.BinReader))
				If Time < Me.mlMostRecentAllowedTime Then
					Me.mlBarCloseTime = Time
					' A time bar carries only its close time. The start is derived from the close
					' time, the trade date and this reader's DataType.
					Me.mlBarStartTime = ChartFormat.GetBarStartTime( _
						Me.BarCloseTime, Me.TradeDate, Me.DataType).Ticks
					Me.miBarOpenTicks = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarHighTicks = EncodingUtil.Decode7BitInt(Me.BinReader)
					' The low is delta coded from the previous bar's low. It must be updated
					' before the open, high and close offsets are inflated below, because they are
					' added to it.
					Me.miBarLowTicks += EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
					Me.miBarCloseTicks = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					' Open, high and close arrive as offsets above the low, in units of the
					' numerator. For example, a low of 1000 with numerator 25 and an open offset
					' of 2 gives an open of 1050.
					Me.miBarOpenTicks = (Me.miBarOpenTicks * Me.Numerator) + Me.miBarLowTicks
					Me.miBarHighTicks = (Me.miBarHighTicks * Me.Numerator) + Me.miBarLowTicks
					Me.miBarCloseTicks = (Me.miBarCloseTicks * Me.Numerator) + Me.miBarLowTicks
					Me.miBarBidVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarOfferVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarTrades = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarTradesAtBid = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarTradesAtOffer = EncodingUtil.Decode7BitInt(Me.BinReader)

					Me.menChange = ChartDataChange.TradeBar
				Else
					Me.mbEof = True
				End If

			Case 22 ' ebU/gbU_DataTimeUpM - Define TimeUpM
				Time = Me.GetIncrementedTime(Me.mlBarCloseTime, _
					EncodingUtil.Decode7BitLong(Me.BinReader))
				If Time < Me.mlMostRecentAllowedTime Then
					Me.mlBarCloseTime = Time
					Me.mlBarStartTime = ChartFormat.GetBarStartTime( _
						Me.BarCloseTime, Me.TradeDate, Me.DataType).Ticks
					Me.miBarOpenTicks = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarHighTicks = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarLowTicks -= EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
					Me.miBarCloseTicks = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarOpenTicks = (Me.miBarOpenTicks * Me.Numerator) + Me.miBarLowTicks
					Me.miBarHighTicks = (Me.miBarHighTicks * Me.Numerator) + Me.miBarLowTicks
					Me.miBarCloseTicks = (Me.miBarCloseTicks * Me.Numerator) + Me.miBarLowTicks
					Me.miBarBidVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarOfferVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarTrades = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarTradesAtBid = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBarTradesAtOffer = EncodingUtil.Decode7BitInt(Me.BinReader)

					Me.menChange = ChartDataChange.TradeBar
				Else
					Me.mbEof = True
				End If

				' TPOs --------

			Case 30 ' ebt/gbt_DataTPOTicks - Define TPO, changes TPOTicks
				Time = Me.GetIncrementedTime(Me.mlTPOStartTime, _
					EncodingUtil.Decode7BitLong(Me.BinReader))
				If Time < Me.mlMostRecentAllowedTime Then
					Me.mlTPOStartTime = Time
					' Records 30 and 31 only move the TPO base price and time, and do not produce
					' a TPO. Record 31 subtracts the delta.
					Me.miTPOBaseTicks += EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
					Me.menChange = ChartDataChange.None
				Else
					Me.mbEof = True
				End If

			Case 31 ' ebt/gbt_DataTPOTicksM - Define TPOM, changes TPOTicks, mode
				Time = Me.GetIncrementedTime(Me.mlTPOStartTime, _
					EncodingUtil.Decode7BitLong(Me.BinReader))
				If Time < Me.mlMostRecentAllowedTime Then
					Me.mlTPOStartTime = Time
					Me.miTPOBaseTicks -= EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
					Me.menChange = ChartDataChange.None
				Else
					Me.mbEof = True
				End If

			Case 32 ' ebt/gbt_DataTPO - 1sec, TPO
				' A TPO price is an offset from the base price set by records 30 and 31. Records
				' 32 to 35 differ only in the opening and closing flags.
				Me.miTPOPriceTicks = Me.miTPOBaseTicks + _
					EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
				Me.miTPOVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
				Me.miTPOVolumeAtBid = EncodingUtil.Decode7BitInt(Me.BinReader)
				Me.miTPOVolumeAtOffer = EncodingUtil.Decode7BitInt(Me.BinReader)
				Me.mbTPOIsOpening = False
				Me.mbTPOIsClosing = False

				Me.menChange = ChartDataChange.TPO

			Case 33 ' ebt/gbt_DataTPOO - OpenTPO
				Me.miTPOPriceTicks = Me.miTPOBaseTicks + _
					EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
				Me.miTPOVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
				Me.miTPOVolumeAtBid = EncodingUtil.Decode7BitInt(Me.BinReader)
				Me.miTPOVolumeAtOffer = EncodingUtil.Decode7BitInt(Me.BinReader)
				Me.mbTPOIsOpening = True
				Me.mbTPOIsClosing = False

				Me.menChange = ChartDataChange.TPO

			Case 34 ' ebt/gbt_DataTPOC - CloseTPO
				Me.miTPOPriceTicks = Me.miTPOBaseTicks + _
					EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
				Me.miTPOVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
				Me.miTPOVolumeAtBid = EncodingUtil.Decode7BitInt(Me.BinReader)
				Me.miTPOVolumeAtOffer = EncodingUtil.Decode7BitInt(Me.BinReader)
				Me.mbTPOIsOpening = False
				Me.mbTPOIsClosing = True

				Me.menChange = ChartDataChange.TPO

			Case 35 ' ebT/gbT_DataTPOOC - OpenCloseTPO
				Me.miTPOPriceTicks = Me.miTPOBaseTicks + _
					EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
				Me.miTPOVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
				Me.miTPOVolumeAtBid = EncodingUtil.Decode7BitInt(Me.BinReader)
				Me.miTPOVolumeAtOffer = EncodingUtil.Decode7BitInt(Me.BinReader)
				Me.mbTPOIsOpening = True
				Me.mbTPOIsClosing = True

				Me.menChange = ChartDataChange.TPO

				' Quotes --------

			Case 50 ' ebT/gbT_DataQuote - Define Quote
				If Me.IncrementTimeTicks( _
						EncodingUtil.Decode7BitLong(Me.BinReader)) Then
					' The bid is delta coded from the previous bid. Record 51 subtracts the delta
					' instead of adding it.
					Me.miBidTicks += EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
					Me.miBidRealVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBidImpliedVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					' The offer is stored as a spread above the new bid. For example, a bid of
					' 1000 with spread 1 and numerator 25 gives an offer of 1025.
					Me.miOfferTicks = Me.miBidTicks + _
						EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
					Me.miOfferRealVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miOfferImpliedVolume = EncodingUtil.Decode7BitInt(Me.BinReader)

					Me.menChange = ChartDataChange.Quote
				Else
					Me.mbEof = True
				End If

			Case 51 ' ebt_DataQuoteM - Define QuoteM
				If Me.IncrementTimeTicks( _
						EncodingUtil.Decode7BitLong(Me.BinReader)) Then
					Me.miBidTicks -= EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
					Me.miBidRealVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miBidImpliedVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miOfferTicks = Me.miBidTicks + _
						EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
					Me.miOfferRealVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miOfferImpliedVolume = EncodingUtil.Decode7BitInt(Me.BinReader)

					Me.menChange = ChartDataChange.Quote
				Else
					Me.mbEof = True
				End If

			Case 52 ' _DataQuoteSize - QuoteSize
				If Me.IncrementTimeTicks( _
						EncodingUtil.Decode7BitLong(Me.BinReader)) Then
					' A size-only quote updates the real volumes. The bid and offer prices and the
					' implied volumes keep their earlier values.
					Me.miBidRealVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.miOfferRealVolume = EncodingUtil.Decode7BitInt(Me.BinReader)

					Me.menChange = ChartDataChange.Quote
				Else
					Me.mbEof = True
				End If

				' Generic Stuff --------

			Case 100 ' gbn_DataMode, Mode
				If Me.IncrementTimeTicks( _
						EncodingUtil.Decode7BitLong(Me.BinReader)) Then
					' The mode is stored as the MarketMode value itself. The trade filters in the
					' converters use the last mode read.
					Me.menMode = CType(EncodingUtil.Decode7BitInt(Me.BinReader), _
						MarketMode)
					Me.menChange = ChartDataChange.MarketMode
				Else
					Me.mbEof = True
				End If

			Case 101 ' gbs_DataSettlement - Settlement
				If Me.IncrementTimeTicks( _
						EncodingUtil.Decode7BitLong(Me.BinReader)) Then
					' Settlements are absolute tick counts times the numerator, not deltas from
					' the previous settlement.
					Me.miSettlementTicks = EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
					Me.menChange = ChartDataChange.Settlement
				Else
					Me.mbEof = True
				End If

			Case 102 ' gbs_DataSettlementHeld - HeldSettlement
				If Me.IncrementTimeTicks( _
						EncodingUtil.Decode7BitLong(Me.BinReader)) Then
					Me.miSettlementHeldTicks = EncodingUtil.Decode7BitInt(Me.BinReader) * Me.miNumerator
					Me.menChange = ChartDataChange.HeldSettlement
				Else
					Me.mbEof = True
				End If

			Case 103 ' gbc_DataClearedVolume - ClearedVolume
				If Me.IncrementTimeTicks( _
						EncodingUtil.Decode7BitLong(Me.BinReader)) Then
					Me.miClearedVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.menChange = ChartDataChange.ClearedVolume
				Else
					Me.mbEof = True
				End If

			Case 104 ' gbi_DataInterest - OpenInterest
				If Me.IncrementTimeTicks( _
						EncodingUtil.Decode7BitLong(Me.BinReader)) Then
					Me.miOpenInterest = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.menChange = ChartDataChange.OpenInterest
				Else
					Me.mbEof = True
				End If

			Case 105 ' gbv_DataVWAP - VWAP
				If Me.IncrementTimeTicks( _
						EncodingUtil.Decode7BitLong(Me.BinReader)) Then
					Me.miVWAP = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.menChange = ChartDataChange.VWAP
				Else
					Me.mbEof = True
				End If

			Case 106 ' gbQ_DataRFQ - RFQ
				If Me.IncrementTimeTicks( _
						EncodingUtil.Decode7BitLong(Me.BinReader)) Then
					' The RFQ side uses the same attribute codes as trades. Anything other than
					' exactly AtBid or AtOffer gives Undefined.
					Select Case CType(EncodingUtil.Decode7BitInt(Me.BinReader), ChartFormat.TradeAttributes)
						Case ChartFormat.TradeAttributes.AtBid
							Me.menRFQBuySell = T4.BuySell.Buy
						Case ChartFormat.TradeAttributes.AtOffer
							Me.menRFQBuySell = T4.BuySell.Sell
						Case Else
							Me.menRFQBuySell = T4.BuySell.Undefined
					End Select
					Me.miRFQVolume = EncodingUtil.Decode7BitInt(Me.BinReader)
					Me.menChange = ChartDataChange.RFQ
				Else
					Me.mbEof = True
				End If

			' Unknown record IDs read no fields. The seek below skips their bytes.
			Case Else
				Me.menChange = ChartDataChange.None
		End Select ' miRecID

		Dim llNewPos As Int64 = Me.BinReader.BaseStream.Position
		Dim llDiff As Int64 = llNewPos - lliPos
		' Skips whatever part of the record was not consumed, so the next read starts at the next
		' record. This covers unknown record IDs, which read nothing, and records longer than the
		' fields read here. For example, with llLength = 10 and llDiff = 7, the seek moves forward
		' 1 + 10 - 7 = 4 bytes.
		If llDiff < llLength Then
			Me.BinReader.BaseStream.Seek(1 + llLength - llDiff, _
				System.IO.SeekOrigin.Current)
		End If

		Return Not Me.mbEof
	End Function

	''' <summary>Attempts to read the next data entity from the underlying 
	''' text stream</summary>
	''' <returns><b>true</b>, if data was read.  <b>false</b>, if the stream  
	''' could not be read (i.e. end of file).</returns>
	''' <remarks>Inheriting classes should not update the <see cref="TradeDate"></see>,
	''' <see cref="Numerator"></see>, <see cref="Denominator"></see>, or 
	''' <see cref="MarketID"></see> values.  Those values should be derived or sent 
	''' to the constructor.  All other fields should be a concern of these methods.</remarks>
	Private Function ReadCSV() As Boolean

		' Lines whose first field matches no case are skipped, and the loop reads the next line.
		Do While True
			Dim lsLine As String = Me.TextReader.ReadLine()
			Dim lasFields() As String
			Dim lsID As String

			If (lsLine Is Nothing) Then

				Me.mbEof = True
				Exit Do

			Else

				lasFields = lsLine.Trim.Split(","c)
				lsID = lasFields(0)
				Select Case lsID

					Case "e"
						Me.menChange = ChartDataChange.TradeDate
						Me.mlTradeDateTicks = Convert.ToInt64(lasFields(1))

						Exit Do

					' A definition line does not exit the loop, so Read() goes on to return the
					' next data line.
					Case "d"

						' DefineModeDef() MarketID and all
						' This is a weird one.  Ideally,
						' we'd just be assigning a new Market
						' here from the data.  However, the
						' Market classes do not support munging
						' originally defined Markets.  Another
						' thought is to add a method that will
						' modify the presently created Market
						' to match this data.  That does not sit
						' well either.  :(

						If lasFields.Length = 6 Then
							' The usual definition line has six fields: d, MarketID, Numerator,
							' Denominator, PriceCode, TickValue.
							Me.miNumerator = Convert.ToInt32(lasFields(2))
							Me.miDenominator = Convert.ToInt32(lasFields(3))
							Me.msPriceCode = lasFields(4)
							Me.mdblTickValue = Double.Parse(lasFields(5), _
								Globalization.CultureInfo.InvariantCulture)

						ElseIf lasFields.Length > 6 And _
								Me.MarketID.Contains(",") Then
							' A market ID that contains commas is split into extra fields. The
							' definition values are therefore taken counting back from the end of
							' the line.
							Me.miNumerator = Convert.ToInt32( _
								lasFields(lasFields.Length - 4))
							Me.miDenominator = Convert.ToInt32( _
								lasFields(lasFields.Length - 3))
							Me.msPriceCode = lasFields(lasFields.Length - 2)
							Me.mdblTickValue = Double.Parse( _
								lasFields(lasFields.Length - 1), _
								Globalization.CultureInfo.InvariantCulture)

						Else
							Throw New IO.InvalidDataException( _
								String.Format( _
								"Market definition data is in an invalid " & _
								"CSV format. " & _
								"'d,MarketID,Numerator,Denominator,PriceCode,TickValue' " & _
								"expected. '{0}' processed.", lsLine))
						End If

					Case "m"
						' Any record at or after the most recent allowed time ends reading, even
						' if later lines exist.
						If Convert.ToInt64(lasFields(1)) < Me.mlMostRecentAllowedTime Then
							Me.menChange = ChartDataChange.MarketMode
							Me.mlLastTimeTicks = Convert.ToInt64(lasFields(1))
							Me.menMode = CType(Convert.ToInt32(lasFields(2)), _
								MarketMode)
							Exit Do
						Else
							Me.mbEof = True
							Exit Do
						End If

					Case "t"
						If Convert.ToInt64(lasFields(1)) < Me.mlMostRecentAllowedTime Then
							Me.menChange = ChartDataChange.Trade
							Me.mlLastTimeTicks = Convert.ToInt64(lasFields(1))
							Me.miTradeVolume = Convert.ToInt32(lasFields(2))
							Me.miLastTicks = Convert.ToInt32(lasFields(3))
							Me.miLastTTV = Convert.ToInt32(lasFields(4))
							' Flags are stored offset by 2 in CSV. A stored 2 gives DueToSpread
							' False, and any other value gives True.
							Me.mbDueToSpread = (Convert.ToInt32(lasFields(5)) - 2 <> 0)
							' The side is stored as the BuySell value plus 2. For example, a
							' stored 2 gives BuySell value 0.
							Me.menAtBidOrOffer = _
								CType(Convert.ToInt32(lasFields(6)) - 2, BuySell)
							Exit Do
						Else
							Me.mbEof = True
							Exit Do
						End If

					Case "u"
						If Convert.ToInt64(lasFields(1)) < Me.mlMostRecentAllowedTime Then
							Me.menChange = ChartDataChange.TradeBar
							' Only start time, OHLC and volume are in a CSV bar. The close time
							' and the bid and offer counts keep their earlier values.
							Me.mlBarStartTime = Convert.ToInt64(lasFields(1))
							Me.miBarOpenTicks = Convert.ToInt32(lasFields(2))
							Me.miBarHighTicks = Convert.ToInt32(lasFields(3))
							Me.miBarLowTicks = Convert.ToInt32(lasFields(4))
							Me.miBarCloseTicks = Convert.ToInt32(lasFields(5))
							Me.miBarVolume = Convert.ToInt32(lasFields(6))
							Exit Do
						Else
							Me.mbEof = True
							Exit Do
						End If

					Case "q"
						If Convert.ToInt64(lasFields(1)) < Me.mlMostRecentAllowedTime Then
							Me.menChange = ChartDataChange.Quote
							Me.mlLastTimeTicks = Convert.ToInt64(lasFields(1))
							' CSV prices are absolute tick counts and are not multiplied by the
							' numerator, unlike the binary and T4C formats.
							Me.miBidTicks = Convert.ToInt32(lasFields(2))
							Me.miBidRealVolume = Convert.ToInt32(lasFields(3))
							Me.miBidImpliedVolume = Convert.ToInt32(lasFields(4))
							Me.miOfferTicks = Convert.ToInt32(lasFields(5))
							Me.miOfferRealVolume = Convert.ToInt32(lasFields(6))
							Me.miOfferImpliedVolume = Convert.ToInt32(lasFields(7))
							Exit Do
						Else
							Me.mbEof = True
							Exit Do
						End If

					Case "s"
						If Convert.ToInt64(lasFields(1)) < Me.mlMostRecentAllowedTime Then
							Me.menChange = ChartDataChange.Settlement
							Me.mlLastTimeTicks = Convert.ToInt64(lasFields(1))
							Me.miSettlementTicks = Convert.ToInt32(lasFields(2))
							Exit Do
						Else
							Me.mbEof = True
							Exit Do
						End If

					Case "h"
						If Convert.ToInt64(lasFields(1)) < Me.mlMostRecentAllowedTime Then
							Me.menChange = ChartDataChange.HeldSettlement
							Me.mlLastTimeTicks = Convert.ToInt64(lasFields(1))
							Me.miSettlementHeldTicks = Convert.ToInt32(lasFields(2))
							Exit Do
						Else
							Me.mbEof = True
							Exit Do
						End If

					Case "c"
						If Convert.ToInt64(lasFields(1)) < Me.mlMostRecentAllowedTime Then
							Me.menChange = ChartDataChange.ClearedVolume
							Me.mlLastTimeTicks = Convert.ToInt64(lasFields(1))
							Me.miClearedVolume = Convert.ToInt32(lasFields(2))
							Exit Do
						Else
							Me.mbEof = True
							Exit Do
						End If

					Case "i"
						If Convert.ToInt64(lasFields(1)) < Me.mlMostRecentAllowedTime Then
							Me.menChange = ChartDataChange.OpenInterest
							Me.mlLastTimeTicks = Convert.ToInt64(lasFields(1))
							Me.miOpenInterest = Convert.ToInt32(lasFields(2))
							Exit Do
						Else
							Me.mbEof = True
							Exit Do
						End If

					Case "v"
						If Convert.ToInt64(lasFields(1)) < Me.mlMostRecentAllowedTime Then
							Me.menChange = ChartDataChange.VWAP
							Me.mlLastTimeTicks = Convert.ToInt64(lasFields(1))
							Me.miVWAP = Convert.ToInt32(lasFields(2))
							Exit Do
						Else
							Me.mbEof = True
							Exit Do
						End If

					Case "r"
						If Convert.ToInt64(lasFields(1)) < Me.mlMostRecentAllowedTime Then
							Me.menChange = ChartDataChange.RFQ
							Me.mlLastTimeTicks = Convert.ToInt64(lasFields(1))
							' The RFQ side uses the same offset of 2 as the trade side.
							Me.menRFQBuySell = CType(Convert.ToInt32(lasFields(2)) - 2, BuySell)
							Me.miRFQVolume = Convert.ToInt32(lasFields(3))
							Exit Do
						Else
							Me.mbEof = True
							Exit Do
						End If

				End Select
			End If
		Loop

		Return Not Me.mbEof		' Must be the return code.

	End Function

	''' <summary>Attempts to read the next data entity from the underlying 
	''' text stream</summary>
	''' <returns><b>true</b>, if data was read.  <b>false</b>, if the stream  
	''' could not be read (i.e. end of file).</returns>
	''' <remarks>Inheriting classes should not update the <see cref="TradeDate"></see>,
	''' <see cref="Numerator"></see>, <see cref="Denominator"></see>, or 
	''' <see cref="MarketID"></see> values.  Those values should be derived or sent 
	''' to the constructor.  All other fields should be a concern of these methods.</remarks>
	Private Function ReadT4C() As Boolean

		While True
			Dim lsLine As String = Me.TextReader.ReadLine()
			Dim lasFields() As String
			Dim lsData As String

			Try

				If (lsLine Is Nothing) Then
					Me.mbEof = True
					Exit While
				End If

				' Blank lines are skipped. Up to one CRLF pair and then one CR and one LF are
				' stripped from the front of a line before splitting on tabs.
				If lsLine.Trim() <> String.Empty Then

					' Arbitrary filter to handle the crappy air bubble data.  This
					' deals with two CR and LF groups.
					If lsLine.StartsWith(vbCrLf) Then
						lsLine = lsLine.Remove(0, 2)
					End If
					If lsLine.StartsWith(ChartFormat.CR) Then _
						lsLine = lsLine.Remove(0, 1)
					If lsLine.StartsWith(ChartFormat.LF) Then _
						lsLine = lsLine.Remove(0, 1)

					lasFields = lsLine.Split(ChartFormat.TAB)
					Select Case lasFields(0)

						Case ChartFormat.TPO_Ticks, ChartFormat.TPOO_Ticks, _
							ChartFormat.TPOC_Ticks, ChartFormat.TPOOC_Ticks

							' TPO times are absolute. They are compared directly with the cutoff
							' and do not go through IncrementTimeTicks.
							If Convert.ToInt64(ByteUtil.FromBase224(lasFields(1))) _
									< Me.mlMostRecentAllowedTime Then
								Me.menChange = ChartDataChange.TPO

								Me.mlTPOStartTime = Convert.ToInt64( _
									ByteUtil.FromBase224(lasFields(1)))
								Me.miTPOPriceTicks = Convert.ToInt32( _
									ByteUtil.FromBase224(lasFields(2))) * Me.miNumerator
								Me.miTPOVolume = Convert.ToInt32( _
									ByteUtil.FromBase224(lasFields(3)))
								Me.miTPOVolumeAtBid = Convert.ToInt32( _
									ByteUtil.FromBase224(lasFields(4)))
								Me.miTPOVolumeAtOffer = Convert.ToInt32( _
									ByteUtil.FromBase224(lasFields(5)))
								Me.mbTPOIsOpening = (lasFields(0) = ChartFormat.TPOO_Ticks _
									OrElse lasFields(0) = ChartFormat.TPOOC_Ticks)
								Me.mbTPOIsClosing = (lasFields(0) = ChartFormat.TPOC_Ticks _
									OrElse lasFields(0) = ChartFormat.TPOOC_Ticks)
								Exit While
							Else
								Me.mbEof = True
								Exit While
							End If

						Case ChartFormat.Mode

							If Me.IncrementTimeTicks( _
									Convert.ToInt64( _
									ByteUtil.FromBase224(lasFields(1)))) Then

								Me.menChange = ChartDataChange.MarketMode

								Me.menMode = CType( _
									Convert.ToInt32( _
									ByteUtil.FromBase224( _
									lasFields(2))), MarketMode)
								Exit While

							Else
								Me.mbEof = True
								Exit While
							End If

						Case ChartFormat.Quote

							If Me.IncrementTimeTicks( _
									Convert.ToInt64( _
									ByteUtil.FromBase224(lasFields(1)))) Then
								Me.menChange = ChartDataChange.Quote

								' Quote prices are offsets from the last trade price, not from the
								' previous quote.
								Me.miBidTicks = _
									Me.miLastTicks + _
									Convert.ToInt32(ByteUtil.FromBase224(lasFields(2))) * Me.miNumerator
								Me.miBidRealVolume = _
									Convert.ToInt32(ByteUtil.FromBase224(lasFields(3)))
								Me.miBidImpliedVolume = _
									Convert.ToInt32(ByteUtil.FromBase224(lasFields(4)))
								Me.miOfferTicks = _
									Me.miLastTicks + _
									Convert.ToInt32(ByteUtil.FromBase224(lasFields(5))) * Me.miNumerator
								Me.miOfferRealVolume = _
									Convert.ToInt32(ByteUtil.FromBase224(lasFields(6)))
								Me.miOfferImpliedVolume = _
									Convert.ToInt32(ByteUtil.FromBase224(lasFields(7)))
								Exit While

							Else
								Me.mbEof = True
								Exit While
							End If

						Case ChartFormat.Definition

							' A definition line sets the market values and does not exit, so the
							' loop continues to the next data line.
							Me.miNumerator = Convert.ToInt32( _
								ByteUtil.FromBase224(lasFields(2)))
							Me.miDenominator = Convert.ToInt32( _
								ByteUtil.FromBase224(lasFields(3)))
							Me.msPriceCode = lasFields(4)
							Me.mdblTickValue = Double.Parse(lasFields(5), _
								Globalization.CultureInfo.InvariantCulture)

						Case ChartFormat.Settlement

							If Me.IncrementTimeTicks( _
									Convert.ToInt64( _
									ByteUtil.FromBase224(lasFields(1)))) Then
								Me.menChange = ChartDataChange.Settlement

								Me.miSettlementTicks = _
									Convert.ToInt32( _
									ByteUtil.FromBase224(lasFields(2))) * Me.miNumerator
								Exit While
							Else
								Me.mbEof = True
								Exit While
							End If

						Case ChartFormat.TradeTick

							If Convert.ToInt64( _
									ByteUtil.FromBase224(lasFields(1))) < Me.mlMostRecentAllowedTime Then
								Me.menChange = ChartDataChange.TradeBar
								Me.mlBarStartTime = Convert.ToInt64( _
									ByteUtil.FromBase224(lasFields(1)))
								' The T4C trade-tick bar stores its open absolutely. High, low and
								' close are offsets from the open, in units of the numerator.
								Me.miBarOpenTicks = _
									Convert.ToInt32( _
									ByteUtil.FromBase224(lasFields(2))) * Me.miNumerator
								Me.miBarHighTicks = _
									Me.miBarOpenTicks + _
									Convert.ToInt32( _
									ByteUtil.FromBase224(lasFields(3))) * Me.miNumerator
								Me.miBarLowTicks = _
									Me.miBarOpenTicks + _
									Convert.ToInt32( _
									ByteUtil.FromBase224(lasFields(4))) * Me.miNumerator
								Me.miBarCloseTicks = _
									Me.miBarOpenTicks + _
									Convert.ToInt32( _
									ByteUtil.FromBase224(lasFields(5))) * Me.miNumerator
								Me.miBarVolume = _
									Convert.ToInt32(ByteUtil.FromBase224(lasFields(6)))
								Exit While
							Else
								Me.mbEof = True
								Exit While
							End If

						' This marker resets the running time, price and volume. A date field is
						' optional: without one the loop continues to the next line.
						Case ChrW(14)

							Me.mlLastTimeTicks = 0
							Me.miLastTicks = 0
							Me.miLastTTV = 0
							If lasFields.Length > 1 Then
								Me.menChange = ChartDataChange.TradeDate
								Me.mlTradeDateTicks = _
									Convert.ToInt64(ByteUtil.FromBase224(lasFields(1)))
								Exit While
							End If

						Case Else

							' Any line whose first field matches no other marker is a trade, and
							' that first field is its time.
							If Me.IncrementTimeTicks( _
									Convert.ToInt64(ByteUtil.FromBase224(lasFields(0)))) Then
								Me.menChange = ChartDataChange.Trade
								Me.miTradeVolume = Convert.ToInt32(ByteUtil.FromBase224(lasFields(1)))
								' The trade price and total traded volume are deltas added to the
								' running values.
								Me.miLastTicks = _
									Me.miLastTicks + _
									Convert.ToInt32(ByteUtil.FromBase224(lasFields(2))) * Me.miNumerator
								Me.miLastTTV = _
									Me.miLastTTV + _
									Convert.ToInt32(ByteUtil.FromBase224(lasFields(3)))

								' The decoded attribute value holds two digits, each offset by 2.
								' The first is DueToSpread and the second is the BuySell value.
								lsData = CStr(ByteUtil.FromBase224(lasFields(4)))
								Me.mbDueToSpread = (Convert.ToInt32(lsData.Substring(0, 1)) - 2 <> 0)
								Me.menAtBidOrOffer = CType(Convert.ToInt32(lsData.Substring(1, 1)) - 2, BuySell)
								Exit While
							Else
								Me.mbEof = True
								Return False
							End If

					End Select

				End If ' Not String.Empty

			Catch ex As Exception

				' A line that fails to parse is logged and skipped, and reading continues with the
				' next line. Fields assigned before the failure keep their new values.
				Trace.WriteLine( _
					String.Format("ChartDataReader::ReadT4C() MarketID: [{0}], " & _
						"TradeDate: {1}, FormatType: {2}, DataType: {3}, Error: {4}", _
						Me.MarketID, _
						Me.TradeDate, Me.FormatType, Me.DataType, ex), _
					"Error")

			End Try

		End While

		Return Not Me.mbEof

	End Function

	''' <summary>Increments the current time in the loop by a delta time
	''' value which may actually need to be incremented from the current
	''' base time#.  I.e. plTicks may represent the absolute tick number
	''' or a value added to the current time.</summary>
	''' <param name="plTicks">A date time value in ticks that to add to 
	''' the current time.</param>
	''' <returns><b>true</b> if the new time is before the most recent
	''' allowed time; otherwise <b>false</b>.</returns>
	Private Function IncrementTimeTicks(ByVal plTicks As Int64) As Boolean

		Dim llTime As Int64

		' The new time is stored only when it is before the most recent allowed time. On False the
		' last time keeps its previous value.
		llTime = Me.GetIncrementedTime(Me.mlLastTimeTicks, plTicks)
		If llTime < Me.mlMostRecentAllowedTime Then
			mlLastTimeTicks = llTime
			Return True

		Else
			Return False

		End If

	End Function

	''' <summary>Increments a time value by another time value returning
	''' the continued time.</summary>
	''' <param name="plBaseTicks">The time to add to.</param>
	''' <param name="plTicks">The time to add.</param>
	''' <returns>Returns the value of plBaseTicks + plTicks if the value
	''' plTicks value is not past midnight 1/1/1900.  Otherwise, returns
	''' the value of plTicks only.</returns>
	Private Function GetIncrementedTime(ByVal plBaseTicks As Int64, _
			ByVal plTicks As Int64) As Int64
		' Values above this threshold are taken as absolute ticks, and smaller values as deltas
		' from the base. For example, base 1000 with plTicks 50 returns 1050.
		If plTicks > 599266080000000000 Then
			Return plTicks

		Else
			Return plBaseTicks + plTicks

		End If
	End Function

	''' <summary>Returns true if the time is within the session
	''' at <paramref name="pdtSessionStartTime"/> to <paramref name="pdtSessionEndTime"/>.</summary>
	''' <param name="pdtSessionStartTime">The session start time.</param>
	''' <param name="pdtSessionEndTime">The session end time.</param>
	''' <param name="pdtTime">The time to check.</param>
	''' <returns>True if the time is within the session, False if not.</returns>
	Private Function IsTimeInSession(ByVal pdtSessionStartTime As Date, ByVal pdtSessionEndTime As Date, ByVal pdtTime As Date) As Boolean

		Dim liTimeHour As Integer
		Dim liTimeMinute As Integer
		Dim liSessionStartHour As Integer
		Dim liSessionStartMinute As Integer
		Dim liSessionEndHour As Integer
		Dim liSessionEndMinute As Integer

		' Only hours and minutes are compared. Seconds and the date part of every argument are
		' ignored.
		liSessionStartHour = pdtSessionStartTime.Hour
		liSessionStartMinute = pdtSessionStartTime.Minute
		liSessionEndHour = pdtSessionEndTime.Hour
		liSessionEndMinute = pdtSessionEndTime.Minute
		liTimeHour = pdtTime.Hour
		liTimeMinute = pdtTime.Minute

		' A Date.MinValue start, or a start equal to the end, means no session filter: every time
		' is in session.
		If pdtSessionStartTime = Date.MinValue _
			OrElse (liSessionStartHour = liSessionEndHour _
			AndAlso liSessionStartMinute = liSessionEndMinute) Then
			Return True

		Else

			' Same-day session. The start is inclusive and the end is exclusive, to the minute.
			' For example, with 08:30 to 15:15, 08:30 is in and 15:15 is out.
			If ((liSessionStartHour < liSessionEndHour) OrElse _
				(liSessionStartHour = liSessionEndHour AndAlso _
				liSessionStartMinute <= liSessionEndMinute)) Then
				If (liTimeHour < liSessionStartHour) OrElse _
					(liTimeHour = liSessionStartHour AndAlso _
					liTimeMinute < liSessionStartMinute) OrElse _
					(liTimeHour > liSessionEndHour) OrElse _
					(liTimeHour = liSessionEndHour AndAlso _
					liTimeMinute >= liSessionEndMinute) Then
					Return False

				Else
					Return True

				End If

			Else
				' The session wraps past midnight. A time is out only when it is at or after the
				' end and also before the start. For example, with 17:00 to 15:15, 16:00 is out
				' and 08:30 is in.
				If (liTimeHour > liSessionEndHour) OrElse _
					(liTimeHour = liSessionEndHour AndAlso _
					liTimeMinute >= liSessionEndMinute) Then
					If (liTimeHour < liSessionStartHour) OrElse _
							(liTimeHour = liSessionStartHour AndAlso _
							liTimeMinute < liSessionStartMinute) Then
						Return False

					End If
				End If
				Return True

			End If
		End If
	End Function
End Class
