Option Explicit On
Option Strict On

Imports System.IO
Imports System.Text
Imports C1.C1Zip

Partial Public MustInherit Class ChartDataReader

	''' <summary>Creates a reader over a stream: T4Bin is read as binary, the other formats as
	''' UTF-8 text, as the writers write them.</summary>
	Protected Sub New(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
		Me.New(pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime, _
			If(penFormatType = ChartDataFormat.T4Bin, Nothing, New StreamReader(poStream, Encoding.UTF8)), _
			If(penFormatType = ChartDataFormat.T4Bin, New BinaryReader(poStream, Encoding.UTF8), Nothing))
	End Sub

	Protected Sub New(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
		Me.New(pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime, New StringReader(psData), Nothing)
	End Sub

	Protected Sub New(ByVal parrData() As Byte, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
		Me.New(New MemoryStream(parrData), pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
	End Sub

	''' <summary>Creates a reader over a zip entry. The entry's extension names its format, and
	''' the entry is read into memory, since the binary reader needs the length.</summary>
	Protected Sub New(ByVal poZipEntry As C1ZipEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penDataType As ChartDataType)
		Me.New(ReadEntry(poZipEntry), pdTradeDate, psMarketID, _
			CType([Enum].Parse(GetType(ChartDataFormat), Path.GetExtension(poZipEntry.FileName).TrimStart("."c), True), ChartDataFormat), _
			penDataType, Date.MaxValue)
	End Sub

	''' <summary>As the entry overload; the zip file is closed when this reader is disposed.</summary>
	Protected Sub New(ByVal poZip As C1ZipFile, ByVal poZipEntry As C1ZipEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penDataType As ChartDataType)
		Me.New(poZipEntry, pdTradeDate, psMarketID, penDataType)
		moZip = poZip
	End Sub

	Private Sub New(ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date, ByVal poTextReader As TextReader, ByVal poBinReader As BinaryReader)
		MarketID = psMarketID
		FormatType = penFormatType
		DataType = penDataType
		mlTradeDateTicks = pdTradeDate.Ticks
		mlMostRecentAllowedTime = pdMostRecentAllowedTime.Ticks
		' No trade date is known before which pre-open trades must be blocked, so the open-mode
		' check never drops a trade.
		mcdNoPreOpenIndicators = Date.MinValue
		TextReader = poTextReader
		BinReader = poBinReader
	End Sub

	Private Shared Function ReadEntry(ByVal poZipEntry As C1ZipEntry) As Stream
		Dim loData As New MemoryStream()
		Using loEntry As Stream = poZipEntry.OpenReader()
			loEntry.CopyTo(loData)
		End Using
		loData.Position = 0
		Return loData
	End Function

	''' <summary>Gets a new reader of the converted contents of this reader, and hands back the
	''' volume of the trades converted and the time of the last record read.</summary>
	''' <remarks>Like ConvertToWriters, no session filter applies and every record kind is
	''' kept.</remarks>
	Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, ByVal penNewDataFormat As ChartDataFormat, ByRef piTTV As Integer, ByRef pdtLastTime As Date) As ChartDataReader
		Dim loData As New MemoryStream()
		ConvertToWriters(New ChartDataWriter() {ChartDataWriter.CreateChartDataWriter(loData, Me.TradeDate, Me.MarketID, penNewDataFormat, penNewDataType)}, piTTV)
		pdtLastTime = Me.Time
		Return GetChartDataReader(New MemoryStream(loData.ToArray()), Me.TradeDate, Me.MarketID, penNewDataFormat, penNewDataType, Date.MaxValue)
	End Function

End Class
