Imports System.IO
Imports System.IO.Compression
Imports C1.C1Zip
Imports T4
Imports Xunit

Public Class ChartDataTests

    Private Shared ReadOnly TradeDate As New Date(2024, 3, 15)
    Private Const MarketID As String = "XCME_Eq ES (M24)"

    Private Shared Function At(hour As Integer, minute As Integer, second As Integer) As Long
        Return TradeDate.AddHours(hour).AddMinutes(minute).AddSeconds(second).Ticks
    End Function

    ''' <summary>A tick data set: the open, four trades (the last two due to a spread, a buy up and
    ''' a sell down), a quote and a settlement.</summary>
    Private Shared Function WriteTicks(format As ChartDataFormat) As Byte()
        Dim data As New MemoryStream()
        Dim writer As ChartDataWriter = ChartDataWriter.CreateChartDataWriter(data, TradeDate, MarketID, format, ChartDataType.Tick)
        writer.SaveMarketMode(At(8, 30, 0), MarketMode.Open)
        writer.SaveTrade(At(8, 30, 5), 2, 450000, 2, 25, 100, "", 12.5, False, BuySell.Buy)
        writer.SaveQuote(At(8, 30, 6), 449975, 5, 1, 450000, 7, 0, 25, 100, "", 12.5)
        writer.SaveTrade(At(8, 30, 40), 3, 449950, 5, 25, 100, "", 12.5, False, BuySell.Sell)
        writer.SaveTrade(At(8, 31, 10), 1, 449975, 6, 25, 100, "", 12.5, True, BuySell.Buy)
        writer.SaveTrade(At(8, 31, 20), 1, 449950, 7, 25, 100, "", 12.5, True, BuySell.Sell)
        writer.SaveSettlement(At(15, 15, 0), 450025, 25, 100, "", 12.5)
        writer.Dispose()
        Return data.ToArray()
    End Function

    Private Shared Function OpenReader(data As Byte(), format As ChartDataFormat, type As ChartDataType) As ChartDataReader
        Return ChartDataReader.GetChartDataReader(New MemoryStream(data), TradeDate, MarketID, format, type)
    End Function

    ''' <summary>Each record read, as text; definitions and trade dates are left out.</summary>
    Private Shared Function ReadAll(reader As ChartDataReader) As List(Of String)
        Dim records As New List(Of String)
        While reader.Read()
            Select Case reader.Change
                Case ChartDataChange.MarketMode
                    records.Add(String.Format("mode {0:HH:mm:ss} {1:D}", reader.Time, reader.Mode))
                Case ChartDataChange.Trade
                    records.Add(String.Format("trade {0:HH:mm:ss} {1}@{2} ttv {3} spread {4} side {5:D}", reader.Time, reader.TradeVolume, reader.TradeTicks, reader.TotalTradedVolume, reader.DueToSpread, reader.AtBidOrOffer))
                Case ChartDataChange.Quote
                    records.Add(String.Format("quote {0:HH:mm:ss} {1}x{2}+{3} {4}x{5}+{6}", reader.Time, reader.BidRealVolume, reader.BidTicks, reader.BidImpliedVolume, reader.OfferRealVolume, reader.OfferTicks, reader.OfferImpliedVolume))
                Case ChartDataChange.Settlement
                    records.Add(String.Format("settlement {0:HH:mm:ss} {1}", reader.Time, reader.SettlementTicks))
                Case ChartDataChange.TradeBar
                    records.Add(String.Format("bar {0:HH:mm:ss} {1} {2} {3} {4} vol {5}", reader.BarStartTime, reader.BarOpenTicks, reader.BarHighTicks, reader.BarLowTicks, reader.BarCloseTicks, reader.BarVolume))
            End Select
        End While
        Return records
    End Function

    <Theory>
    <InlineData(ChartDataFormat.T4Bin)>
    <InlineData(ChartDataFormat.T4C)>
    <InlineData(ChartDataFormat.CSV)>
    Public Sub TickDataReadsBackAsWritten(format As ChartDataFormat)
        Dim reader As ChartDataReader = OpenReader(WriteTicks(format), format, ChartDataType.Tick)
        Assert.Equal(New String() {
            "mode 08:30:00 2",
            "trade 08:30:05 2@450000 ttv 2 spread False side 1",
            "quote 08:30:06 5x449975+1 7x450000+0",
            "trade 08:30:40 3@449950 ttv 5 spread False side -1",
            "trade 08:31:10 1@449975 ttv 6 spread True side 1",
            "trade 08:31:20 1@449950 ttv 7 spread True side -1",
            "settlement 15:15:00 450025"}, ReadAll(reader))
        Assert.Equal(25, reader.Numerator)
        Assert.Equal(100, reader.Denominator)
        Assert.Equal(12.5, reader.TickValue)
    End Sub

    <Theory>
    <InlineData(ChartDataFormat.T4Bin)>
    <InlineData(ChartDataFormat.T4C)>
    <InlineData(ChartDataFormat.CSV)>
    Public Sub TicksConvertToMinuteBarsWithoutSpreadTrades(format As ChartDataFormat)
        Dim bars As ChartDataReader = OpenReader(WriteTicks(format), format, ChartDataType.Tick).GetConvertedReader(ChartDataType.Minute)
        Assert.Equal(ChartDataType.Minute, bars.DataType)
        Assert.Equal(New String() {"bar 08:30:00 450000 450000 449950 449950 vol 5"}, ReadAll(bars).Where(Function(r) r.StartsWith("bar")))
    End Sub

    <Theory>
    <InlineData(ChartDataFormat.T4C, ChartDataType.TickChange, "08:30:05", "08:31:20")>
    <InlineData(ChartDataFormat.CSV, ChartDataType.TickChange, "08:30:05", "08:31:20")>
    <InlineData(ChartDataFormat.T4Bin, ChartDataType.Minute, "08:30:00", "08:31:00")>
    Public Sub ABarFlushedByCheckCurrentBarIsWrittenOnce(format As ChartDataFormat, type As ChartDataType, firstBar As String, secondBar As String)
        Dim data As New MemoryStream()
        Dim writer As ChartDataWriter = ChartDataWriter.CreateChartDataWriter(data, TradeDate, MarketID, format, type)
        writer.SaveTrade(At(8, 30, 5), 2, 450000, 2, 25, 100, "", 12.5, False, BuySell.Buy)
        writer.CheckCurrentBar(At(8, 31, 10))
        writer.SaveTrade(At(8, 31, 20), 3, 450000, 5, 25, 100, "", 12.5, False, BuySell.Buy)
        writer.Dispose()
        Assert.Equal(New String() {
            "bar " & firstBar & " 450000 450000 450000 450000 vol 2",
            "bar " & secondBar & " 450000 450000 450000 450000 vol 3"}, ReadAll(OpenReader(data.ToArray(), format, type)))
    End Sub

    <Fact>
    Public Sub RecordsAtOrAfterTheMostRecentAllowedTimeEndTheData()
        Dim reader As ChartDataReader = ChartDataReader.GetChartDataReader(WriteTicks(ChartDataFormat.T4Bin), TradeDate, MarketID, ChartDataFormat.T4Bin, ChartDataType.Tick, New Date(At(8, 30, 40)))
        Assert.Equal(3, ReadAll(reader).Count)
        Assert.False(reader.Read())
    End Sub

    <Theory>
    <InlineData("20240315.T4Bin", ChartDataFormat.T4Bin)>
    <InlineData("20240315.t4c", ChartDataFormat.T4C)>
    Public Sub ZipEntriesAreReadInTheFormatTheirExtensionNames(entryName As String, format As ChartDataFormat)
        Dim zipPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".zip")
        Using archive As ZipArchive = ZipFile.Open(zipPath, ZipArchiveMode.Create)
            Using entry As Stream = archive.CreateEntry(entryName).Open()
                Dim data As Byte() = WriteTicks(format)
                entry.Write(data, 0, data.Length)
            End Using
        End Using
        Try
            Dim zip As New C1ZipFile(zipPath)
            Using reader As ChartDataReader = ChartDataReader.GetChartDataReader(zip, zip.Entries(0), TradeDate, MarketID, ChartDataType.Tick)
                Assert.Equal(format, reader.FormatType)
                Assert.Equal(7, ReadAll(reader).Count)
            End Using
        Finally
            File.Delete(zipPath)
        End Try
    End Sub

End Class
