Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Text
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports T4.Messages
''' <summary>
''' Each instance holds its own file name and mode, and every cache method opens and closes its own
''' connection per call, so no connection or transaction is kept between calls.
''' </summary>
Friend Class ChartDataCacheManager

    ''' <summary>
    ''' Snapshot of sizes in bytes that CheckCacheSize uses to decide whether a write fits;
    ''' GetCacheMetrics fills the first three fields and CheckCacheSize sets ExpectedGrowth
    ''' afterwards.
    ''' </summary>
    Private Class CacheMetrics
        Public CurrentSize As Long
        Public MaxSize As Long
        ''' <summary>
        ''' Free bytes on the cache file's drive, or -1 when the disk query failed, which
        ''' CheckCacheSize treats as a reason to go read-only.
        ''' </summary>
        Public DiskFreeBytes As Long
        Public ExpectedGrowth As Long
        ''' <summary>
        ''' Room left is the smaller of the configured limit and the free disk space, minus what the
        ''' file already uses; e.g. MaxSize 5120000, DiskFreeBytes 1000000 and CurrentSize 900000
        ''' give 100000. It goes negative once the file is larger than that smaller bound.
        ''' </summary>
        Public ReadOnly Property CacheAvail As Long
            Get
                Return Math.Min(MaxSize, DiskFreeBytes) - CurrentSize
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Immutable result row of RetrieveChartTradeDates: a trade day at midnight, the queried
    ''' market, and the chart_data type found for it, or -1 when that type was null.
    ''' </summary>
    Public Class MarketInfo
        Public ReadOnly TradeDate As DateTime
        Public ReadOnly MarketID As String
        Public ReadOnly DataType As Integer

        Public Sub New(ByVal pdtTradeDate As DateTime, ByVal psMarketID As String, ByVal piDataType As Integer)
            TradeDate = pdtTradeDate
            MarketID = psMarketID
            DataType = piDataType
        End Sub
    End Class
    ''' <summary>
    ''' Immutable record that CacheActiveMarketData stores in active_market and
    ''' RetrieveActiveMarketData returns; TradeDate decides whether it gets cached, and DataType
    ''' carries the matching chart_data type or -1.
    ''' </summary>
    Public Class ActiveMarket
        Public ReadOnly TradeDate As DateTime
        Public ReadOnly ExchangeID As String
        Public ReadOnly ContractID As String
        Public ReadOnly MarketID As String
        Public ReadOnly DataType As Integer

        Public Sub New(ByVal pdtTradeDate As DateTime,
                       ByVal psExchangeID As String,
                       ByVal psContractID As String,
                       ByVal psMarketID As String,
                       ByVal piDataType As Integer)
            TradeDate = pdtTradeDate
            ExchangeID = psExchangeID
            ContractID = psContractID
            MarketID = psMarketID
            DataType = piDataType
        End Sub

        ''' <summary>
        ''' Overload for callers that have no data type; DataType is set to -1, the same value the
        ''' queries use when no chart_data row matched.
        ''' </summary>
        Public Sub New(ByVal pdtTradeDate As DateTime,
                       ByVal psExchangeID As String,
                       ByVal psContractID As String,
                       ByVal psMarketID As String)
            TradeDate = pdtTradeDate
            ExchangeID = psExchangeID
            ContractID = psContractID
            MarketID = psMarketID
            DataType = -1
        End Sub
    End Class
    ''' <summary>
    ''' The checks in the cache methods compare mCacheMode with the plain numbers 2 and 1, so these
    ''' values must stay Disabled = 2 and ReadOnly = 1.
    ''' </summary>
    Public Enum CacheMode
        Enabled = 0
        [ReadOnly] = 1
        Disabled = 2
    End Enum

    ''' <summary>
    ''' Win32 call bound to its ANSI entry point; the three ByRef Long arguments receive 64-bit byte
    ''' counts, and GetCacheMetrics uses the last one, total free bytes on the volume, as
    ''' DiskFreeBytes.
    ''' </summary>
    Public Declare Function GetDiskFreeSpaceEx Lib "kernel32" Alias "GetDiskFreeSpaceExA" (ByVal lpRootPathName As String, ByRef lpFreeBytesAvailableToCaller As Long, ByRef lpTotalNumberOfBytes As Long, ByRef lpTotalNumberOfFreeBytes As Long) As Boolean

    Private Const DATABASE_VERSION As Integer = 13
    ''' <summary>
    ''' Payloads longer than this many bytes are compressed before storing; payloads of this size or
    ''' shorter are stored as they are.
    ''' </summary>
    Private Const mciCompressThreshold As Integer = 150

    ''' <summary>
    ''' Read by every cache method: Disabled and ReadOnly both stop the writes and the batch reads,
    ''' while the trade-date and active-market reads stop only when Disabled.
    ''' </summary>
    Private mCacheMode As CacheMode = CacheMode.Enabled
    Private mCacheFile As String
    ''' <summary>
    ''' Supplies RemoteTime, which CacheActiveMarketData uses to decide which trade days are today
    ''' or later and to stamp record_date.
    ''' </summary>
    Private moHost As Host
    ''' <summary>
    ''' An empty file name forces Disabled whatever mode is passed, and mCacheFile then stays
    ''' Nothing; GetConfiguredDiskCache returns an empty string when it cannot create the cache
    ''' folder, so passing its result here turns the cache off in that case.
    ''' </summary>
    Public Sub New(ByVal poHost As Host, ByVal filename As String, Optional ByVal mode As CacheMode = CacheMode.Enabled)
        moHost = poHost
        If filename = String.Empty Then
            mCacheMode = CacheMode.Disabled
        Else
            mCacheMode = mode
            mCacheFile = filename
        End If
    End Sub
    ''' <summary>
    ''' Runs once, before the class is first used, to create the configured cache file or replace
    ''' one of the wrong version; it works only on the configured path, not on the file names later
    ''' passed to instances.
    ''' </summary>
    Shared Sub New()
        Dim lsConfiguredFile As String = GetConfiguredDiskCache()
        Call CheckCacheFile(lsConfiguredFile)
    End Sub

#Region " Cache Batch Data "
    Public Sub CacheChartBatchData(ByVal psExchangeID As String, _
                                   ByVal psContractID As String, _
                                   ByVal psMarketID As String, _
                                   ByVal penDataType As ChartDataType, _
                                   ByVal pdtSessStartTime As Date, _
                                   ByVal pdtSessEndTime As Date, _
                                   ByVal poDateRange As DateRange, _
                                   ByVal poData As System.Collections.IEnumerable)
        ' Disabled (2) and ReadOnly (1) both skip the write entirely, with no error raised.
        If mCacheMode = 2 OrElse mCacheMode = 1 Then Exit Sub
        Dim loConn As SQLiteConnection
        Dim lsID As String
        Dim lsSession As String = ""
        ' Key for all batch rows: exchange, contract and market joined with '-', e.g. "EX-CT-M1",
        ' or just "EX-CT" when no market is given. RetrieveBatchDateRanges and RetrieveBatchData
        ' build the key the same way, so the three must stay in step.
        If Not String.IsNullOrEmpty(psMarketID) Then
            lsID = String.Format("{0}-{1}-{2}", psExchangeID, psContractID, psMarketID)
        Else
            lsID = String.Format("{0}-{1}", psExchangeID, psContractID)
        End If
        ' The session key is empty when no start time is given or start equals end; otherwise it
        ' is the two times as 24-hour HH:mm joined by a dot, e.g. 08:30 and 15:15 give
        ' "08:30.15:15".
        If pdtSessStartTime <> Date.MinValue AndAlso pdtSessStartTime <> pdtSessEndTime Then
            lsSession = String.Format("{0:HH:mm}.{1:HH:mm}", pdtSessStartTime, pdtSessEndTime)
        End If

        Tracing.InfoTrace("ChartDataCacheManager.CacheChartBatchData(), Caching {0}, {1}, {2} for dates {3}", _
                              lsID, penDataType, lsSession, poDateRange)

        ' OpenCacheFile returns Nothing when the file cannot be opened or has the wrong version,
        ' and the method then caches nothing without reporting it.
        loConn = OpenCacheFile()
        If loConn Is Nothing Then Exit Sub
        If loConn.State <> ConnectionState.Open Then Exit Sub

        Try
            ' Data rows and the covered date range are written in one transaction; if anything
            ' throws, Commit is never reached and disposing the transaction rolls all of it back.
            Using loTrans As SQLiteTransaction = loConn.BeginTransaction
                Using loDelete As SQLiteCommand = loConn.CreateCommand
                    loDelete.Transaction = loTrans
                    ' Writes one row per trade day: chart_batch_data's key (id, data_type,
                    ' session, trade_date) with ON CONFLICT REPLACE makes a repeat of the same day
                    ' overwrite the earlier row. The placeholders are positional, so the
                    ' parameters below must be added in the table's column order from
                    ' CreateCacheFile.
                    loDelete.CommandText = "REPLACE INTO chart_batch_data VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                    Dim loIDParm As SQLiteParameter = loDelete.CreateParameter
                    loIDParm.DbType = DbType.String
                    loDelete.Parameters.Add(loIDParm)
                    Dim loTypeParam As SQLiteParameter = loDelete.CreateParameter
                    loTypeParam.DbType = DbType.Int32
                    loDelete.Parameters.Add(loTypeParam)
                    Dim loSessionParam As SQLiteParameter = loDelete.CreateParameter
                    loSessionParam.DbType = DbType.String
                    loDelete.Parameters.Add(loSessionParam)
                    Dim loDateParam As SQLiteParameter = loDelete.CreateParameter
                    loDateParam.DbType = DbType.String
                    loDelete.Parameters.Add(loDateParam)
                    Dim loMarketParam As SQLiteParameter = loDelete.CreateParameter
                    loMarketParam.DbType = DbType.String
                    loDelete.Parameters.Add(loMarketParam)
                    Dim loTTVParam As SQLiteParameter = loDelete.CreateParameter
                    loTTVParam.DbType = DbType.Int32
                    loDelete.Parameters.Add(loTTVParam)
                    Dim loFormatParam As SQLiteParameter = loDelete.CreateParameter
                    loFormatParam.DbType = DbType.Int32
                    loDelete.Parameters.Add(loFormatParam)
                    Dim loLenParam As SQLiteParameter = loDelete.CreateParameter
                    loLenParam.DbType = DbType.Int32
                    loDelete.Parameters.Add(loLenParam)
                    Dim loCompressParam As SQLiteParameter = loDelete.CreateParameter
                    loCompressParam.DbType = DbType.Int32
                    loDelete.Parameters.Add(loCompressParam)
                    Dim loDataParam As SQLiteParameter = loDelete.CreateParameter
                    loDataParam.DbType = DbType.Binary
                    loDelete.Parameters.Add(loDataParam)

                    ' Each element is cast to MsgChartDataBatch.MarketData as it is enumerated,
                    ' and any other type throws, which rolls back the batch. The parameter objects
                    ' are created once above and only their values change per item.
                    For Each loMarketItem As MsgChartDataBatch.MarketData In poData
                        loIDParm.Value = lsID
                        loTypeParam.Value = penDataType
                        loSessionParam.Value = lsSession
                        ' Dates are stored as yyyy-MM-dd text, which sorts in date order, so the
                        ' string comparisons in the range queries behave as date comparisons.
                        loDateParam.Value = loMarketItem.TradeDate.ToString("yyyy-MM-dd")
                        loMarketParam.Value = loMarketItem.MarketID
                        loTTVParam.Value = loMarketItem.TTV
                        ' The stored format is always FormatBin, because any other incoming format
                        ' is converted below before storing.
                        loFormatParam.Value = ChartDataFormat.FormatBin
                        Dim larCompressed As Byte()
                        Dim larData As Byte() = Nothing
                        Dim liCompressed As Integer
                        ' Non-binary data is parsed by a ChartDataReader for its own format and
                        ' re-read as FormatBin; the reader is disposed once its bytes have been
                        ' read.
                        If loMarketItem.DataFormat <> ChartDataFormat.FormatBin Then
                            Dim loReader As ChartDataReaderBin = ChartDataReader.GetChartDataReader(loMarketItem.Data, _
                                                                                                    loMarketItem.TradeDate, _
                                                                                                    loMarketItem.MarketID, _
                                                                                                    loMarketItem.DataFormat, _
                                                                                                    penDataType, _
                                                                                                    Date.MaxValue).GetConvertedReader(penDataType, ChartDataFormat.FormatBin)
                            larData = loReader.ReadToEnd
                            loReader.Dispose()
                        Else
                            larData = loMarketItem.BinData
                        End If

                        ' An empty payload is stored as a single zero byte with data_len 0 and no
                        ' compression; RetrieveBatchData only uses the bytes when data_len is
                        ' above 0, so that byte is never returned as data.
                        Dim larBytes As Byte() = {0}
                        larCompressed = larBytes
                        liCompressed = 0
                        ' Example: 400 bytes go through ZipUtil.CompressBytes with data_compressed
                        ' 1, while 100 bytes are stored raw with 0. In both cases data_len records
                        ' the uncompressed length, which RetrieveBatchData passes back to
                        ' UncompressBytes.
                        If larData.Length > mciCompressThreshold Then
                            larCompressed = ZipUtil.CompressBytes(larData, larData.Length)
                            liCompressed = 1
                        ElseIf larData.Length > 0 Then
                            larCompressed = larData
                        End If

                        loLenParam.Value = larData.Length
                        loCompressParam.Value = liCompressed
                        loDataParam.Value = larCompressed

                        loDelete.ExecuteNonQuery()
                    Next
                End Using

                ' The new range is merged with stored ranges for the same key that overlap it or
                ' merely touch it, because the query below moves the bounds out by one day on each
                ' side. E.g. for new days 6 to 9 the lower bound becomes day 5, so a stored range
                ' of days 3 to 5 matches.
                Dim loRange As DateRange = poDateRange
                Using loQuery As SQLiteCommand = loConn.CreateCommand
                    loQuery.Transaction = loTrans
                    loQuery.CommandText = "SELECT start_date, end_date FROM chart_batch_dates WHERE " & _
                                          "id = @id AND " & _
                                          "data_type = @data_type AND " & _
                                          "session = @session " & _
                                          "AND start_date <= @end_date AND " & _
                                          "end_date >= @start_date"
                    loQuery.Parameters.AddWithValue("@id", lsID)
                    loQuery.Parameters.AddWithValue("@data_type", Convert.ToInt32(penDataType))
                    loQuery.Parameters.AddWithValue("@session", lsSession)
                    loQuery.Parameters.AddWithValue("@start_date", poDateRange.StartDate.AddDays(-1).ToString("yyyy-MM-dd"))
                    loQuery.Parameters.AddWithValue("@end_date", poDateRange.EndDate.AddDays(1).ToString("yyyy-MM-dd"))
                    Using loReader As SQLiteDataReader = loQuery.ExecuteReader
                        Dim ldtStart As Date
                        Dim ldtEnd As Date
                        While loReader.Read
                            ldtStart = loReader.GetDateTime(0)
                            ldtEnd = loReader.GetDateTime(1)
                            ' Each matching stored range is folded into loRange through
                            ' DateRange.Expanded, and the result is the single range inserted
                            ' below.
                            loRange = loRange.Expanded(New DateRange(ldtStart, ldtEnd))
                        End While
                    End Using
                End Using

                ' Deletes exactly the rows read above, using the same filter, so the merged range
                ' replaces them instead of sitting beside them; it must run after the read and
                ' before the insert.
                Using loDelete As SQLiteCommand = loConn.CreateCommand
                    loDelete.Transaction = loTrans
                    loDelete.CommandText = "DELETE FROM chart_batch_dates WHERE " & _
                                           "id = @id AND " & _
                                           "data_type = @data_type AND " & _
                                           "session = @session " & _
                                           "AND start_date <= @end_date AND " & _
                                           "end_date >= @start_date"
                    loDelete.Parameters.AddWithValue("@id", lsID)
                    loDelete.Parameters.AddWithValue("@data_type", Convert.ToInt32(penDataType))
                    loDelete.Parameters.AddWithValue("@session", lsSession)
                    loDelete.Parameters.AddWithValue("@start_date", poDateRange.StartDate.AddDays(-1).ToString("yyyy-MM-dd"))
                    loDelete.Parameters.AddWithValue("@end_date", poDateRange.EndDate.AddDays(1).ToString("yyyy-MM-dd"))
                    loDelete.ExecuteNonQuery()
                End Using

                ' Inserts the merged range with positional parameters in table column order;
                ' RetrieveBatchDateRanges reads these rows back to tell which days are already
                ' cached.
                Using loInsert As SQLiteCommand = loConn.CreateCommand
                    loInsert.Transaction = loTrans
                    loInsert.CommandText = "INSERT INTO chart_batch_dates VALUES (?, ?, ?, ?, ?)"
                    Dim loIDParam As SQLiteParameter = loInsert.CreateParameter
                    loIDParam.DbType = DbType.String
                    loInsert.Parameters.Add(loIDParam)
                    Dim loTypeParam As SQLiteParameter = loInsert.CreateParameter
                    loTypeParam.DbType = DbType.Int32
                    loInsert.Parameters.Add(loTypeParam)
                    Dim loSessionParam As SQLiteParameter = loInsert.CreateParameter
                    loSessionParam.DbType = DbType.String
                    loInsert.Parameters.Add(loSessionParam)
                    Dim loStartParam As SQLiteParameter = loInsert.CreateParameter
                    loStartParam.DbType = DbType.String
                    loInsert.Parameters.Add(loStartParam)
                    Dim loEndParam As SQLiteParameter = loInsert.CreateParameter
                    loEndParam.DbType = DbType.String
                    loInsert.Parameters.Add(loEndParam)
                    loIDParam.Value = lsID
                    loTypeParam.Value = penDataType
                    loSessionParam.Value = lsSession
                    loStartParam.Value = loRange.StartDate.ToString("yyyy-MM-dd")
                    loEndParam.Value = loRange.EndDate.ToString("yyyy-MM-dd")
                    loInsert.ExecuteNonQuery()
                End Using

                ' Only reached when every write succeeded, so the day rows and the range become
                ' visible together.
                loTrans.Commit()
            End Using
        Catch loEx As Exception
            Tracing.ErrorTrace("ChartDataCacheManager.CacheChartBatchData(), Error caching batch data: {0}", loEx)
        Finally
            ' The connection opened above is disposed on every path, success or failure.
            loConn.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the stored covered-date ranges that overlap poDateRange, for the key and session
    ''' built as in CacheChartBatchData, without the one-day widening used when writing. Ranges come
    ''' back as stored, one per row. The list is empty when the cache is Disabled or ReadOnly, when
    ''' the file cannot be opened, or when the query fails, and that failure is only logged.
    ''' </summary>
    Public Function RetrieveBatchDateRanges(ByVal psExchangeID As String, _
                                      ByVal psContractID As String, _
                                      ByVal psMarketID As String, _
                                      ByVal penDataType As ChartDataType, _
                                      ByVal pdtSessStartTime As Date, _
                                      ByVal pdtSessEndTime As Date, _
                                      ByVal poDateRange As DateRange) As List(Of DateRange)
        Dim loList As New List(Of DateRange)
        If mCacheMode = 2 OrElse mCacheMode = 1 Then Return loList
        Dim lsID As String
        Dim lsSession As String = ""
        If Not String.IsNullOrEmpty(psMarketID) Then
            lsID = String.Format("{0}-{1}-{2}", psExchangeID, psContractID, psMarketID)
        Else
            lsID = String.Format("{0}-{1}", psExchangeID, psContractID)
        End If
        If pdtSessStartTime <> Date.MinValue AndAlso pdtSessStartTime <> pdtSessEndTime Then
            lsSession = String.Format("{0:HH:mm}.{1:HH:mm}", pdtSessStartTime, pdtSessEndTime)
        End If

        Dim loConn As SQLiteConnection = OpenCacheFile()
        If loConn Is Nothing OrElse loConn.State <> ConnectionState.Open Then Return loList
        Try
            Dim loRange As DateRange = poDateRange
            Using loQuery As SQLiteCommand = loConn.CreateCommand
                loQuery.CommandText = "SELECT start_date, end_date FROM chart_batch_dates WHERE " & _
                                      "id = @id AND " & _
                                      "data_type = @data_type AND " & _
                                      "session = @session " & _
                                      "AND start_date <= @end_date AND " & _
                                      "end_date >= @start_date"
                loQuery.Parameters.AddWithValue("@id", lsID)
                loQuery.Parameters.AddWithValue("@data_type", Convert.ToInt32(penDataType))
                loQuery.Parameters.AddWithValue("@session", lsSession)
                ' A row matches when its start_date is on or before the range end and its end_date
                ' is on or after the range start, which selects every overlapping range; with
                ' yyyy-MM-dd text this follows date order.
                loQuery.Parameters.AddWithValue("@start_date", poDateRange.StartDate.ToString("yyyy-MM-dd"))
                loQuery.Parameters.AddWithValue("@end_date", poDateRange.EndDate.ToString("yyyy-MM-dd"))

                Using loReader As SQLiteDataReader = loQuery.ExecuteReader
                    Dim ldtStart As Date
                    Dim ldtEnd As Date
                    While loReader.Read
                        ldtStart = loReader.GetDateTime(0)
                        ldtEnd = loReader.GetDateTime(1)
                        loList.Add(New DateRange(ldtStart, ldtEnd))
                    End While
                End Using
            End Using
        Catch loEx As Exception
            Tracing.ErrorTrace("ChartDataCacheManager.RetrieveBatchDateRanges(), Error retrieving data: {0}", loEx)
        Finally
            loConn.Dispose()
        End Try

        Return loList
    End Function
    ''' <summary>
    ''' Reads the cached day rows for the key, session and trade days within poDateRange, bounds
    ''' included, and rebuilds one MarketData per row. Unlike the other reads, a failure here is
    ''' logged and then rethrown wrapped in an ApplicationException, so callers must handle it. An
    ''' empty list only means the cache is Disabled or ReadOnly, the file cannot be opened, or there
    ''' are no rows.
    ''' </summary>
    Public Function RetrieveBatchData(ByVal psExchangeID As String, _
                                      ByVal psContractID As String, _
                                      ByVal psMarketID As String, _
                                      ByVal penDataType As ChartDataType, _
                                      ByVal pdtSessStartTime As Date, _
                                      ByVal pdtSessEndTime As Date, _
                                      ByVal poDateRange As DateRange) As List(Of MsgChartDataBatch.MarketData)
        Dim loList As New List(Of MsgChartDataBatch.MarketData)
        If mCacheMode = 2 OrElse mCacheMode = 1 Then Return loList
        Dim lsID As String
        Dim lsSession As String = ""
        If Not String.IsNullOrEmpty(psMarketID) Then
            lsID = String.Format("{0}-{1}-{2}", psExchangeID, psContractID, psMarketID)
        Else
            lsID = String.Format("{0}-{1}", psExchangeID, psContractID)
        End If
        If pdtSessStartTime <> Date.MinValue AndAlso pdtSessStartTime <> pdtSessEndTime Then
            lsSession = String.Format("{0:HH:mm}.{1:HH:mm}", pdtSessStartTime, pdtSessEndTime)
        End If

        Dim loConn As SQLiteConnection = OpenCacheFile()
        If loConn Is Nothing OrElse loConn.State <> ConnectionState.Open Then Return loList
        Try
            Dim loRange As DateRange = poDateRange
            Using loQuery As SQLiteCommand = loConn.CreateCommand
                loQuery.CommandText = "SELECT market_id, trade_date, ttv, data_format, data_len, data_compressed, data FROM chart_batch_data WHERE " & _
                                      "id = @id AND " & _
                                      "data_type = @data_type AND " & _
                                      "session = @session " & _
                                      "AND trade_date >= @start_date AND trade_date <= @end_date"
                loQuery.Parameters.AddWithValue("@id", lsID)
                loQuery.Parameters.AddWithValue("@data_type", Convert.ToInt32(penDataType))
                loQuery.Parameters.AddWithValue("@session", lsSession)
                loQuery.Parameters.AddWithValue("@start_date", poDateRange.StartDate.ToString("yyyy-MM-dd"))
                loQuery.Parameters.AddWithValue("@end_date", poDateRange.EndDate.ToString("yyyy-MM-dd"))
                Using loReader As SQLiteDataReader = loQuery.ExecuteReader
                    While loReader.Read
                        Dim larBytes As Byte()
                        Dim liDataLen As Integer
                        Dim liCompressed As Integer
                        Dim loData As MsgChartDataBatch.MarketData = New MsgChartDataBatch.MarketData
                        loData.MarketID = loReader.GetString(0)
                        loData.TradeDate = loReader.GetDateTime(1)
                        loData.TTV = loReader.GetInt32(2)
                        loData.DataFormat = CType(loReader.GetInt32(3), ChartDataFormat)
                        liDataLen = loReader.GetInt32(4)
                        liCompressed = loReader.GetInt32(5)

                        ' The data column is read as an object and must be a byte array; anything
                        ' else aborts the whole read through the exception thrown below.
                        Dim loObj As Object = loReader.Item(6)
                        If loData.DataFormat = ChartDataFormat.FormatBin Then
                            If loObj.GetType Is GetType(Byte()) Then
                                ' data_compressed is an integer used as a condition, so any
                                ' non-zero value counts as compressed; data_len is the
                                ' uncompressed size that UncompressBytes needs.
                                If liCompressed Then
                                    larBytes = TryCast(loObj, Byte())
                                    loData.BinData = ZipUtil.UncompressBytes(larBytes, liDataLen, False)
                                Else
                                    ' With data_len 0, BinData is left unset; this is how an empty
                                    ' payload, stored as a single zero byte, comes back.
                                    If liDataLen > 0 Then
                                        loData.BinData = TryCast(loObj, Byte())
                                    End If
                                End If
                            Else
                                Throw New ApplicationException("ChartDataCacheManager.RetrieveBatchData(), Invalid data format encountered decoding cached data.")
                            End If
                        Else
                            Tracing.WarnTrace("ChartDataCacheManager.RetrieveBatchData(), Cached data not in binary format (using it anyway)")
                            If loObj.GetType Is GetType(Byte()) Then
                                If liCompressed Then
                                    larBytes = CType(loObj, Byte())
                                    Dim larUncompressed As Byte() = ZipUtil.UncompressBytes(larBytes, liDataLen, False)
                                    loData.Data = System.Text.Encoding.UTF8.GetString(larUncompressed)
                                Else
                                    If liDataLen > 0 Then
                                        loData.Data = System.Text.Encoding.UTF8.GetString(CType(loObj, Byte()))
                                    End If
                                End If
                            Else
                                Throw New ApplicationException("ChartDataCacheManager.RetrieveBatchData(), Invalid data format encountered decoding cached data.")
                            End If
                        End If
                        ' A row whose payload was empty is still added, with its market, date, TTV
                        ' and format set.
                        loList.Add(loData)
                    End While
                End Using
            End Using
        Catch loEx As Exception
            ' The list built so far is dropped; the caller sees only the wrapped exception.
            Tracing.ErrorTrace("ChartDataCacheManager.RetrieveBatchData(), Error retrieving data: {0}", loEx)
            Throw New ApplicationException("Error retrieving data from local cache.", loEx)
        Finally
            loConn.Dispose()
        End Try

        Return loList
    End Function

#End Region
    ''' <summary>
    ''' Lists the trade days in chart_data for one market whose session times and data type match
    ''' exactly, as MarketInfo items with midnight dates. Returns Nothing when the cache is Disabled
    ''' or the file cannot be opened; ReadOnly mode still reads. A failed query is logged and yields
    ''' an empty list, and a row that fails to parse is skipped with a warning.
    ''' </summary>
    Public Function RetrieveChartTradeDates(ByVal psMarketID As String,
                              ByVal penDataType As ChartDataType,
                              ByVal pdtStartDate As Date,
                              ByVal pdtEndDate As Date,
                              ByVal pdtStartTime As Date,
                              ByVal pdtEndTime As Date) As ICollection
        If mCacheMode = 2 Then Return Nothing
        Dim loMarkets As ArrayList

        'type must match exactly as there may be mixed types in the data
        Dim loConn As SQLiteConnection = OpenCacheFile()
        If loConn Is Nothing OrElse loConn.State <> ConnectionState.Open Then
            CloseConnection(loConn)
            Return Nothing
        End If
        loMarkets = New ArrayList

        Try
            Dim lsQuery As String = "SELECT trade_date, data_type FROM chart_data WHERE market_id = @market_id AND start_time = @start_time AND end_time = @end_time AND trade_date >= @start_date AND trade_date <= @end_date AND data_type = @data_type;"

            Dim loCommand As SQLiteCommand = loConn.CreateCommand
            loCommand.CommandText = lsQuery
            loCommand.Parameters.AddWithValue("@market_id", psMarketID)
            loCommand.Parameters.AddWithValue("@start_date", pdtStartDate.ToString("yyyy-MM-dd"))
            loCommand.Parameters.AddWithValue("@end_date", pdtEndDate.ToString("yyyy-MM-dd"))
            ' Session times are matched as HH:mm text, so callers must pass the same times that
            ' were used when the chart_data row was written; only the time part of these dates
            ' matters.
            loCommand.Parameters.AddWithValue("@start_time", pdtStartTime.ToString("HH:mm"))
            loCommand.Parameters.AddWithValue("@end_time", pdtEndTime.ToString("HH:mm"))
            loCommand.Parameters.AddWithValue("@data_type", CInt(penDataType))
            Dim loAdapter As New SQLiteDataAdapter(loCommand)
            Dim loTable As New DataTable
            loAdapter.Fill(loTable)
            For Each loRow As DataRow In loTable.Rows
                Try
                    Dim lsDate As String = CStr(loRow.Item(0))
                    ' A null data_type becomes -1, but since the WHERE clause requires an equal
                    ' data_type, the requested type is what normally comes back.
                    Dim liInterval As Integer = CInt(IIf(loRow.Item(1) Is DBNull.Value, -1, loRow.Item(1)))
                    ' The trade_date text must be exactly yyyy-MM-dd or the row is skipped; the
                    ' rebuilt date drops any time part.
                    Dim ldtDate As DateTime = Date.ParseExact(lsDate, "yyyy-MM-dd", System.Globalization.CultureInfo.CurrentCulture)
                    ldtDate = New Date(ldtDate.Year, ldtDate.Month, ldtDate.Day, 0, 0, 0)
                    Dim loMarket As New MarketInfo(ldtDate, psMarketID, liInterval)
                    loMarkets.Add(loMarket)
                Catch loEx As Exception
                    Tracing.WarnTrace("ChartDataCacheManager.RetrieveActiveMarketData(), Error parsing row data from active_market: {0}", loEx.ToString())
                End Try
            Next
        Catch loEx As Exception
            If goSwitchTrace.TraceError Then Tracing.ErrorTrace("ChartDataCacheManager.RetrieveChartTradeDates() Query Failed. MarketID: {0}, StartDate: {1:yyyy-MM-dd}, EndDate: {2:yyyy-MM-dd}, Error: {3}",
                                       psMarketID,
                                       pdtStartDate,
                                       pdtEndDate,
                                       loEx.ToString())
        Finally
            ' CloseConnection accepts Nothing and swallows close errors, so this Finally block
            ' cannot throw.
            CloseConnection(loConn)
        End Try
        Return loMarkets
    End Function

    ''' <summary>
    ''' Stores each ActiveMarket whose trade day is before the host's current day into
    ''' active_market, all in one transaction; items for today or later are skipped, because their
    ''' data may still be partial. Any failure, including an element that is not an ActiveMarket,
    ''' rolls the whole batch back and is only logged.
    ''' </summary>
    Public Sub CacheActiveMarketData(ByVal poMarkets As ICollection)
        If mCacheMode = 2 OrElse mCacheMode = 1 Then Exit Sub
        Using loConn As SQLiteConnection = OpenCacheFile()
            If loConn Is Nothing OrElse loConn.State <> ConnectionState.Open Then Exit Sub

            ' Today is the host's RemoteTime cut to midnight; e.g. a remote time of 14:05 makes
            ' every item dated that day or later be skipped.
            Dim ldtToday As Date = moHost.RemoteTime
            ldtToday = New Date(ldtToday.Year, ldtToday.Month, ldtToday.Day, 0, 0, 0, 0)
            Using loTrans As SQLiteTransaction = loConn.BeginTransaction
                Using loInsert As SQLiteCommand = loConn.CreateCommand
                    loInsert.Transaction = loTrans
                    loInsert.CommandText = "INSERT INTO active_market VALUES (?, ?, ?, ?, ?);"

                    Dim loParm As SQLiteParameter
                    Try
                        Dim liRowsInserted As Integer = 0
                        ' poMarkets is enumerated untyped, so each element is cast to ActiveMarket
                        ' at run time.
                        For Each loItem As ActiveMarket In poMarkets
                            If loItem.TradeDate >= ldtToday Then
                                Tracing.Trace("ChartDataCacheManager.CacheActiveMarketData(), Not caching potential partial data. Trade Date: {0:MM/dd/yyyy}", loItem.TradeDate)
                            Else
                                ' Parameters are cleared and rebuilt per item, because the
                                ' positional placeholders bind in the order the parameters are
                                ' added: exchange, contract, trade date, market, record date.
                                loInsert.Parameters.Clear()

                                loParm = loInsert.CreateParameter()
                                loParm.DbType = DbType.String
                                loParm.Value = loItem.ExchangeID
                                loInsert.Parameters.Add(loParm)

                                loParm = loInsert.CreateParameter()
                                loParm.DbType = DbType.String
                                loParm.Value = loItem.ContractID
                                loInsert.Parameters.Add(loParm)

                                loParm = loInsert.CreateParameter()
                                loParm.DbType = DbType.String
                                ' active_market's key (exchange_id, contract_id, trade_date) with
                                ' ON CONFLICT REPLACE keeps one market per exchange, contract and
                                ' day; a later insert for the same day replaces the earlier
                                ' market.
                                loParm.Value = loItem.TradeDate.ToString("yyyy-MM-dd")
                                loInsert.Parameters.Add(loParm)

                                loParm = loInsert.CreateParameter()
                                loParm.DbType = DbType.String
                                loParm.Value = loItem.MarketID
                                loInsert.Parameters.Add(loParm)

                                loParm = loInsert.CreateParameter()
                                loParm.DbType = DbType.String
                                ' record_date is the host's current date at the time of writing,
                                ' not the trade date.
                                loParm.Value = moHost.RemoteTime.ToString("yyyy-MM-dd")
                                loInsert.Parameters.Add(loParm)

                                Dim liRows As Integer = loInsert.ExecuteNonQuery
                                liRowsInserted += liRows
                            End If
                        Next
                        ' Commit runs only after every item has been written; liRowsInserted sums
                        ' the row counts that each insert reports.
                        loTrans.Commit()
                        Tracing.InfoTrace("ChartDataCacheManager.CacheActiveMarketData(), Inserted {0} records into Active_Market cache as a batch.", liRowsInserted)
                    Catch loEx As Exception
                        loTrans.Rollback()
                        Tracing.WarnTrace("ChartDataCacheManager.CacheActiveMarketData(), Cache Insertion Failed: {0}", loEx)
                    End Try

                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Convenience overload that queries with both session times at midnight, so they are matched
    ''' as "00:00"; the fixed date part is ignored because only HH:mm is compared.
    ''' </summary>
    Public Function RetrieveActiveMarketData(ByVal psExchangeID As String,
                                             ByVal psContractID As String,
                                             ByVal penDataType As ChartDataType,
                                             ByVal pdtStartDate As Date,
                                             ByVal pdtEndDate As Date) As ICollection
        Dim ldtTimes As New Date(2001, 1, 1, 0, 0, 0, 0)
        Return RetrieveActiveMarketData(psExchangeID, psContractID, penDataType, ldtTimes, ldtTimes, pdtStartDate, pdtEndDate)
    End Function

    ''' <summary>
    ''' Returns one ActiveMarket per active_market row for the exchange and contract with trade_date
    ''' in the range, bounds included, whatever chart data exists. DataType is the requested type
    ''' when a chart_data row exists for that market, day, type and session times, and -1 otherwise.
    ''' Returns Nothing when Disabled or when the file cannot be opened; a failed query returns an
    ''' empty list after logging.
    ''' </summary>
    Public Function RetrieveActiveMarketData(ByVal psExchangeID As String,
                                             ByVal psContractID As String,
                                             ByVal penDataType As ChartDataType,
                                             ByVal pdtStartTime As Date,
                                             ByVal pdtEndTime As Date,
                                             ByVal pdtStartDate As Date,
                                             ByVal pdtEndDate As Date) As ICollection
        If mCacheMode = 2 Then Return Nothing
        Using loConn As SQLiteConnection = OpenCacheFile()
            If loConn Is Nothing OrElse loConn.State <> ConnectionState.Open Then Return Nothing

            Dim loMarkets As New ArrayList

            'type must match exactly as there may be mixed types in the data
            Dim lsQuery As String = "SELECT a.market_id, a.trade_date, b.data_type FROM active_market a LEFT OUTER JOIN ( SELECT a.market_id market_id, a.trade_date trade_date, max(b.data_type) data_type FROM active_market a LEFT OUTER JOIN chart_data b ON a.market_id = b.market_id AND a.trade_date = b.trade_date WHERE b.data_type = @data_type AND b.start_time = @start_time AND b.end_time = @end_time GROUP BY a.market_id, a.trade_date HAVING a.exchange_id = @exchange_id AND a.contract_id = @contract_id AND a.trade_date >= @start_date AND a.trade_date <= @end_date ) b ON b.market_id = a.market_id AND b.trade_date = a.trade_date WHERE a.exchange_id = @exchange_id AND a.contract_id = @contract_id AND a.trade_date >= @start_date AND a.trade_date <= @end_date;"

            ' In the query, the outer LEFT OUTER JOIN keeps every active_market row, and the inner
            ' query keeps only chart_data rows with exactly the requested type and times, so its
            ' max(data_type) is either that type or no row. E.g. asking for type 3 over five
            ' stored days, where chart_data has type 3 on two of them, gives five items: two with
            ' DataType 3 and three with -1.
            Try
                Using loTable As New DataTable
                    Using loCommand As SQLiteCommand = loConn.CreateCommand
                        loCommand.CommandText = lsQuery
                        loCommand.Parameters.AddWithValue("@exchange_id", psExchangeID)
                        loCommand.Parameters.AddWithValue("@contract_id", psContractID)
                        loCommand.Parameters.AddWithValue("@start_date", pdtStartDate.ToString("yyyy-MM-dd"))
                        loCommand.Parameters.AddWithValue("@end_date", pdtEndDate.ToString("yyyy-MM-dd"))
                        loCommand.Parameters.AddWithValue("@data_type", CInt(penDataType))
                        ' Session times are compared as HH:mm text against chart_data.start_time
                        ' and end_time.
                        loCommand.Parameters.AddWithValue("@start_time", pdtStartTime.ToString("HH:mm"))
                        loCommand.Parameters.AddWithValue("@end_time", pdtEndTime.ToString("HH:mm"))
                        Using loAdapter As New SQLiteDataAdapter(loCommand)
                            loAdapter.Fill(loTable)
                        End Using
                    End Using
                    For Each loRow As DataRow In loTable.Rows
                        Try
                            Dim lsMarketID As String = CStr(loRow.Item(0))
                            Dim lsDate As String = CStr(loRow.Item(1))
                            ' Rows with no matching chart_data have a null data_type, which
                            ' becomes -1.
                            Dim liInterval As Integer = CInt(IIf(loRow.Item(2) Is DBNull.Value, -1, loRow.Item(2)))
                            ' A trade_date that is not exactly yyyy-MM-dd causes only that row to
                            ' be skipped, with a warning.
                            Dim ldtDate As Date = Date.ParseExact(lsDate, "yyyy-MM-dd", System.Globalization.CultureInfo.CurrentCulture)
                            ldtDate = New Date(ldtDate.Year, ldtDate.Month, ldtDate.Day, 0, 0, 0)
                            Dim loMarket As New ActiveMarket(ldtDate, psExchangeID, psContractID, lsMarketID, liInterval)
                            loMarkets.Add(loMarket)
                        Catch loEx As Exception
                            Tracing.WarnTrace("ChartDataCacheManager.RetrieveActiveMarketData(), Error parsing row data from active_market: {0}", loEx.ToString())
                        End Try
                    Next
                End Using
            Catch loEx As Exception
                Tracing.ErrorTrace("ChartDataCacheManager.RetrieveActiveMarketData() Query Failed. ExchangeID: {0}, ContractID: {1}, StartDate: {2:yyyy-MM-dd}, EndDate: {3:yyyy-MM-dd}, Error: {4}",
                                           psExchangeID,
                                           psContractID,
                                           pdtStartDate,
                                           pdtEndDate,
                                           loEx.ToString())
            End Try

            ' Returned from inside the Using block, so the connection is disposed after the list
            ' is handed back; after a query error the list is empty.
            Return loMarkets
        End Using

    End Function

#Region " Cache Management "
    ''' <summary>
    ''' If the file is missing, it is created and the returned connection is disposed at once. If it
    ''' exists but its user_version is not DATABASE_VERSION (a missing or non-numeric value counts
    ''' as 0), the file is deleted and created anew. Errors are only logged, so the class still
    ''' loads when the file cannot be checked.
    ''' </summary>
    Private Shared Sub CheckCacheFile(ByVal psCacheFile As String)
        If Not File.Exists(psCacheFile) Then
            Using loNewConn As SQLiteConnection = CreateCacheFile(psCacheFile)
            End Using
        Else
            Dim loConn As New SQLiteConnection
            ' Opens the existing file without creating it (New=False); OpenCacheFile uses the same
            ' connection string.
            loConn.ConnectionString = String.Format("Data Source={0};New=False;Compress=False;Synchronous=Off;UTF8Encoding=False;Version=3", psCacheFile)
            Try
                loConn.Open()
                Dim liUserVersion As Integer = 0
                Using loCommand As SQLiteCommand = loConn.CreateCommand
                    loCommand.CommandText = "PRAGMA user_version;"
                    Dim loObj As Object = loCommand.ExecuteScalar
                    If Not loObj Is Nothing AndAlso IsNumeric(loObj) Then
                        liUserVersion = CInt(loObj)
                    End If
                End Using
                If liUserVersion <> DATABASE_VERSION Then
                    Tracing.ErrorTrace("ChartDataCacheManager.CheckCacheFile(), Existing cache file is version {0}, version {1} is required. Deleting old cache file.", liUserVersion, DATABASE_VERSION)
                    ' The connection is disposed before File.Delete so its open file handle does
                    ' not block the delete.
                    loConn.Dispose()
                    loConn = Nothing
                    Try
                        File.Delete(psCacheFile)
                        loConn = CreateCacheFile(psCacheFile)
                    Catch loEx As Exception
                        Tracing.ErrorTrace("ChartDataCacheManager.CheckCacheFile(), Failed to delete/re-create existing cache file. Please delete the file manually. {0}", loEx)
                    End Try
                End If
            Catch loEx As Exception
                Tracing.ErrorTrace("ChartDataCacheManager.CheckCacheFile(), Failed to open cache file '{0}' : {1}", psCacheFile, loEx)
            Finally
                ' loConn is either the freshly created connection or Nothing when the delete or
                ' re-creation failed; both cases end here.
                If Not loConn Is Nothing Then
                    loConn.Dispose()
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns an open connection that the caller must dispose, or Nothing. A missing file is
    ''' created through CreateCacheFile. An existing file is opened and its user_version checked,
    ''' but a mismatch or an open failure only yields Nothing and leaves the file in place.
    ''' </summary>
    Private Function OpenCacheFile() As SQLiteConnection
        If Not File.Exists(mCacheFile) Then
            Return CreateCacheFile(mCacheFile)
        Else
            Dim loConn As New SQLiteConnection
            loConn.ConnectionString = String.Format("Data Source={0};New=False;Compress=False;Synchronous=Off;UTF8Encoding=False;Version=3", mCacheFile)
            Try
                loConn.Open()
                Dim liUserVersion As Integer = 0
                Using loCommand As SQLiteCommand = loConn.CreateCommand
                    loCommand.CommandText = "PRAGMA user_version;"
                    Dim loObj As Object = loCommand.ExecuteScalar
                    If Not loObj Is Nothing AndAlso IsNumeric(loObj) Then
                        liUserVersion = CInt(loObj)
                    End If
                End Using
                If liUserVersion <> DATABASE_VERSION Then
                    Tracing.ErrorTrace("ChartDataCacheManager.OpenCacheFile(), Existing cache file is version {0}, version {1} is required. Deleting old cache file.", liUserVersion, DATABASE_VERSION)
                    loConn.Dispose()
                    ' Only the connection is dropped here; the file stays on disk, and callers
                    ' treat Nothing as no cache.
                    loConn = Nothing
                End If
            Catch loEx As Exception
                loConn.Dispose()
                loConn = Nothing
                Tracing.ErrorTrace("ChartDataCacheManager.OpenCacheFile(), Failed to open cache file '{0}' : {1}", mCacheFile, loEx)
            End Try
            Return loConn
        End If
    End Function


    ''' <summary>
    ''' Closes and disposes a connection, swallowing any error from either step; Nothing is
    ''' accepted, so it can be called from a Finally block whatever state the open left behind.
    ''' </summary>
    Public Sub CloseConnection(ByVal poConn As SQLiteConnection)
        If Not poConn Is Nothing Then
            Try
                If poConn.State = ConnectionState.Open Then poConn.Close()
            Catch loEx As Exception
            End Try
            Try
                poConn.Dispose()
            Catch loEx As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds a new empty cache file and returns its open connection, which the caller owns, or
    ''' Nothing on any failure. Any existing file at the path is deleted first, and if that delete
    ''' fails, Nothing is returned without touching the file.
    ''' </summary>
    Private Shared Function CreateCacheFile(ByVal psCacheFile As String) As SQLiteConnection

        If File.Exists(psCacheFile) Then
            Try
                File.Delete(psCacheFile)
            Catch loEx As Exception
                Tracing.ErrorTrace("ChartDataCacheManager.CreateCacheFile(), Attempt to delete stale cache file failed: {0}", loEx)
                Return Nothing
            End Try
        End If

        Dim loConn As New SQLiteConnection
        ' Uses New=True, unlike the New=False strings that CheckCacheFile and OpenCacheFile use
        ' for existing files; Synchronous is not set here.
        loConn.ConnectionString = String.Format("Data Source={0};New=True;UTF8Encoding=False;Version=3", psCacheFile)
        Try
            loConn.Open()
        Catch loEx As Exception
            loConn.Dispose()
            Tracing.ErrorTrace("ChartDataCacheManager.CreateCacheFile(), Failed to create cache file '{0}' : {1}", psCacheFile, loEx)
            Return Nothing
        End Try

        Try
            Dim loCommand As SQLiteCommand = loConn.CreateCommand
            ' Runs before any table exists, because SQLite only applies a change to auto_vacuum on
            ' a database that has no tables yet, unless a VACUUM follows.
            loCommand.CommandText = "PRAGMA auto_vacuum=full;"
            loCommand.ExecuteNonQuery()

            ' Stamps the version that CheckCacheFile and OpenCacheFile compare against.
            loCommand.CommandText = "PRAGMA user_version=" & ChartDataCacheManager.DATABASE_VERSION.ToString & ";"
            loCommand.ExecuteNonQuery()

            ' chart_data is keyed by market, trade day, session times and data type, and ON
            ' CONFLICT REPLACE lets a write with the same key overwrite the old row.
            ' last_ref_date_time is compared with DateTime tick counts by the purge methods, and
            ' the index created next serves those deletes.
            loCommand.CommandText = "CREATE TABLE chart_data (" & _
                      "market_id STRING, " & _
                      "trade_date STRING, " & _
                      "start_time STRING, " & _
                      "end_time STRING, " & _
                      "last_ref_date_time NUMERIC, " & _
                      "data_type NUMERIC, " & _
                      "data_format STRING, " & _
                      "data_len NUMERIC, " & _
                      "data BLOB, " & _
                      "data_compressed NUMERIC, " & _
                      "data_version NUMERIC, " & _
                      "PRIMARY KEY(market_id, trade_date, start_time, end_time, data_type) ON CONFLICT REPLACE);"
            loCommand.ExecuteNonQuery()

            loCommand.CommandText = "CREATE INDEX chart_data_idx2 on chart_data(last_ref_date_time);"
            loCommand.ExecuteNonQuery()

            loCommand.CommandText = "CREATE TABLE active_market (" & _
                      "exchange_id STRING, " & _
                      "contract_id STRING, " & _
                      "trade_date STRING, " & _
                      "market_id STRING, " & _
                      "record_date STRING, " & _
                      "PRIMARY KEY(exchange_id, contract_id, trade_date) ON CONFLICT REPLACE);"
            loCommand.ExecuteNonQuery()


            ' chart_batch_data holds one payload per key, data type, session and trade day; it is
            ' written by CacheChartBatchData and read by RetrieveBatchData, and its column order
            ' is the order of the positional parameters there.
            loCommand.CommandText = "CREATE TABLE chart_batch_data (" & _
                                    "id STRING, " & _
                                    "data_type INTEGER, " & _
                                    "session STRING, " & _
                                    "trade_date STRING, " & _
                                    "market_id STRING, " & _
                                    "ttv INTEGER, " & _
                                    "data_format INTEGER, " & _
                                    "data_len INTEGER, " & _
                                    "data_compressed INTEGER, " & _
                                    "data BLOB, " & _
                                    "PRIMARY KEY(id, data_type, session, trade_date) ON CONFLICT REPLACE);"
            loCommand.ExecuteNonQuery()

            ' chart_batch_dates lists covered date ranges per key, data type and session;
            ' CacheChartBatchData merges overlapping or touching ranges into one row before
            ' inserting.
            loCommand.CommandText = "CREATE TABLE chart_batch_dates (" & _
                                    "id STRING, " & _
                                    "data_type INTEGER, " & _
                                    "session STRING, " & _
                                    "start_date STRING, " & _
                                    "end_date STRING, " & _
                                    "PRIMARY KEY(id, data_type, session, start_date) ON CONFLICT REPLACE);"
            loCommand.ExecuteNonQuery()
        Catch loEx As Exception
            Tracing.ErrorTrace("ChartDataCacheManager.CreateCacheFile(), Error initializing cache file '{0}' : {1}", psCacheFile, loEx)
            loConn.Dispose()
            loConn = Nothing
            If File.Exists(psCacheFile) Then
                Try
                    File.Delete(psCacheFile)
                Catch loEx2 As Exception
                End Try
            End If
            Return Nothing
        End Try

        Return loConn
    End Function

    ''' <summary>
    ''' Decides whether a write of iDataSize bytes fits. With free space unknown the answer is
    ''' ReadOnly, and with enough room it is Enabled. Otherwise old chart_data is purged and the
    ''' metrics are read again, and if space is still short it returns ReadOnly. If the purge freed
    ''' enough, the function ends without an explicit Return and so yields the default value,
    ''' CacheMode.Enabled (0).
    ''' </summary>
    Private Function CheckCacheSize(ByVal poConn As SQLiteConnection, _
                                    ByVal poMsg As MsgChartData, _
                                    ByVal iDataSize As Integer) As CacheMode
        Dim loMetric As CacheMetrics = GetCacheMetrics()
        ' Growth is the data size plus 100 bytes; e.g. 200000 bytes of data expect 200100, and
        ' with CacheAvail at 120000 that forces a purge.
        loMetric.ExpectedGrowth = iDataSize + 100
        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("ChartDataCacheManager::CheckCacheSize ~ Current Cache: {0}, Config Limit: {1}, Disk Free Space: {2}, Expected Growth: {3}", loMetric.CurrentSize, loMetric.MaxSize, loMetric.DiskFreeBytes, loMetric.ExpectedGrowth), "API")
        If loMetric.DiskFreeBytes = -1 Then Return CacheMode.ReadOnly
        If loMetric.CacheAvail < loMetric.ExpectedGrowth Then
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("ChartDataCacheManager::CheckCacheSize  Insufficient space for expect cache growth. Purging old data.", "API")
            ' Both purges spare poMsg's market, so the data about to be written is not removed;
            ' each runs in its own transaction on the caller's connection.
            PurgeOldData(poConn, poMsg)
            PurgeOldTickData(poConn, poMsg)
            loMetric = GetCacheMetrics()
            loMetric.ExpectedGrowth = iDataSize + 100
            If loMetric.CacheAvail < loMetric.ExpectedGrowth Then
            End If
            loMetric = GetCacheMetrics()
            loMetric.ExpectedGrowth = iDataSize + 100
            If loMetric.CacheAvail < loMetric.ExpectedGrowth Then
                If goSwitchTrace.TraceWarning Then Trace.WriteLine("ChartDataCacheManager::CheckCacheSize  Data purge did not free up enough cache space. Placing cache in read-only mode.", "Warning")
                Return CacheMode.ReadOnly
            End If
        Else
            Return CacheMode.Enabled
        End If
    End Function

    ''' <summary>
    ''' Deletes chart_data rows last referenced more than 30 days before now, except rows with
    ''' poMsg's market and data type when a message is given, and then applies the same age cut to
    ''' contract_data, all in one transaction. Errors are logged, and disposing the uncommitted
    ''' transaction undoes the deletes.
    ''' </summary>
    Private Sub PurgeOldData(ByVal poConn As SQLiteConnection, ByVal poMsg As MsgChartData)

        Dim loTran As SQLiteTransaction = poConn.BeginTransaction()
        Try
            ' Uses local Now; the cut-off is written into the SQL as its Ticks value, a plain
            ' integer, to match last_ref_date_time.
            Dim ldtThreshold As Date = Now.AddDays(-30)
            Dim loDeleteCmd As SQLiteCommand = poConn.CreateCommand
            loDeleteCmd.Transaction = loTran
            If Not poMsg Is Nothing Then
                loDeleteCmd.CommandText = String.Format("DELETE FROM chart_data WHERE last_ref_date_time < {0} AND NOT (market_id = @market_id AND data_type = @data_type);", ldtThreshold.Ticks)
                loDeleteCmd.Parameters.AddWithValue("@market_id", poMsg.MarketID)
                loDeleteCmd.Parameters.AddWithValue("@data_type", CInt(poMsg.DataType))
            Else
                loDeleteCmd.CommandText = String.Format("DELETE FROM chart_data WHERE last_ref_date_time < {0};", ldtThreshold.Ticks)
            End If
            loDeleteCmd.ExecuteNonQuery()

            Dim loDeleteCorrupt As SQLiteCommand = poConn.CreateCommand
            loDeleteCorrupt.Transaction = loTran
            loDeleteCorrupt.CommandText = String.Format("DELETE FROM contract_data WHERE last_ref_date_time < {0};", ldtThreshold.Ticks)
            Try
                loDeleteCorrupt.ExecuteNonQuery()
            Catch loEx As SQLiteException
                ' CreateCacheFile makes no contract_data table, so this delete fails on the files it
                ' makes. That failure must not stop the chart_data purge above from being committed.
            End Try

            loTran.Commit()
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("ChartDataCacheManager::PurgeOldData  Purged data not used since " & ldtThreshold.ToString, "API")
        Catch loEx As Exception
            If goSwitchTrace.TraceError Then Trace.WriteLine("ChartDataCacheManager::PurgeOldData  Query failed: " & loEx.ToString, "Error")
        Finally
            loTran.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same pattern as PurgeOldData but only for data_type 0 rows, with a 7-day
    ''' cut-off, and it spares every data type of poMsg's market rather than one type.
    ''' </summary>
    Private Sub PurgeOldTickData(ByVal poConn As SQLiteConnection, ByVal poMsg As MsgChartData)

        Dim loTran As SQLiteTransaction = poConn.BeginTransaction()
        Try
            Dim ldtThreshold As Date = Now.AddDays(-7)
            Dim loDeleteCmd As SQLiteCommand = poConn.CreateCommand
            loDeleteCmd.Transaction = loTran
            If Not poMsg Is Nothing Then
                loDeleteCmd.CommandText = String.Format("DELETE FROM chart_data WHERE data_type = 0 AND last_ref_date_time < {0} AND NOT (market_id = @market_id);", ldtThreshold.Ticks)
                loDeleteCmd.Parameters.AddWithValue("@market_id", poMsg.MarketID)
            Else
                loDeleteCmd.CommandText = String.Format("DELETE FROM chart_data WHERE data_type = 0 AND last_ref_date_time < {0};", ldtThreshold.Ticks)
            End If
            loDeleteCmd.ExecuteNonQuery()

            loTran.Commit()
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("ChartDataCacheManager::PurgeOldTickData  Purged tick data not used since " & ldtThreshold.ToString, "API")
        Catch loEx As Exception
            If goSwitchTrace.TraceError Then Trace.WriteLine("ChartDataCacheManager::PurgeOldTickData  Query failed: " & loEx.ToString, "Error")
        Finally
            loTran.Dispose()
        End Try
    End Sub

    Private Sub VaccumDatabase()
    End Sub

    ''' <summary>
    ''' MaxSize comes from configuration, CurrentSize is the cache file's length (0 if absent), and
    ''' DiskFreeBytes is the free space on the file's drive root; a failed disk query leaves -1,
    ''' which CheckCacheSize reads as read-only.
    ''' </summary>
    Private Function GetCacheMetrics() As CacheMetrics
        Dim loMetrics As New CacheMetrics
        loMetrics.MaxSize = GetConfiguredDiskCacheLimit()
        loMetrics.CurrentSize = GetCacheDiskSize(mCacheFile)
        ' The disk query is made against the root of the cache file's path, e.g. "C:\" for a local
        ' file.
        Dim lsRoot As String = System.IO.Path.GetPathRoot(mCacheFile)
        Dim lbOK As Boolean
        Dim llFreeBytesAvail As Long
        Dim llTotalBytes As Long
        lbOK = GetDiskFreeSpaceEx(lsRoot, llFreeBytesAvail, llTotalBytes, loMetrics.DiskFreeBytes)
        If lbOK Then
            If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("ChartDataCacheManager::CheckCacheSize Disk Total Bytes: {0}, Free Bytes Available: {1}", llTotalBytes, loMetrics.DiskFreeBytes), "API")
        Else
            If goSwitchTrace.TraceError Then Trace.WriteLine("ChartDataCacheManager::CheckCacheSize Error reading available disk space. Placing cache in read-only mode.", "Error")
            loMetrics.DiskFreeBytes = -1
        End If

        Return loMetrics
    End Function

#Region " Static Configuration Functions "

    ''' <summary>
    ''' Resolves the full path of the cache file. It uses the ChartDataCachePath setting if present,
    ''' else the Cache folder under the DataPath setting, else the Cache folder from GetLegacyPath
    ''' beside the assembly. The folder is created if needed, and an empty string is returned when
    ''' that fails; otherwise the file name chart_data.api.dat is appended.
    ''' </summary>
    Public Shared Function GetConfiguredDiskCache() As String
        Dim lsAppPath As String = System.Configuration.ConfigurationManager.AppSettings("ChartDataCachePath")
        If lsAppPath Is Nothing OrElse lsAppPath = String.Empty Then
            lsAppPath = GetCommonAppDataPath()
        End If
        If lsAppPath Is Nothing OrElse lsAppPath = String.Empty Then
            lsAppPath = GetLegacyPath()
        End If

        ' GetFullPath resolves a relative setting against the process's current directory; the
        ' separator is added so the file name can be appended directly.
        lsAppPath = Path.GetFullPath(lsAppPath) & Path.DirectorySeparatorChar
        If Not Directory.Exists(lsAppPath) Then
            Try
                Directory.CreateDirectory(lsAppPath)
            Catch loEx As Exception
                If goSwitchTrace.TraceError Then Trace.WriteLine("ChartDataManager::GetConfiguredDiskCache Error: Unable to create folder for cache file: " & loEx.ToString, "Error")
                Return String.Empty
            End Try
        End If
        lsAppPath &= "chart_data.api.dat"
        lsAppPath = Path.GetFullPath(lsAppPath)
        Return lsAppPath
    End Function
    ''' <summary>
    ''' Uses the CodeBase of the calling assembly; only a file: URI yields a path, namely its folder
    ''' plus Cache\, and any other scheme gives an empty string.
    ''' </summary>
    Private Shared Function GetLegacyPath() As String
        Dim lsCachePath As String = String.Empty
        Dim loAsmURI As New Uri(System.Reflection.Assembly.GetCallingAssembly.GetName.CodeBase)
        If loAsmURI.Scheme = Uri.UriSchemeFile Then
            lsCachePath = Path.GetDirectoryName(loAsmURI.LocalPath)
        Else
            Return String.Empty
        End If
        lsCachePath &= Path.DirectorySeparatorChar & "Cache\"
        Return lsCachePath
    End Function
    ''' <summary>
    ''' Builds a Cache folder path from the DataPath setting after replacing the
    ''' %CommonApplicationData% and %LocalApplicationData% tokens with the real folders; e.g.
    ''' "%LocalApplicationData%\Tool" becomes that folder plus \Tool\Cache\. A missing setting
    ''' compares equal to "" in VB and so yields an empty string, as does any error.
    ''' </summary>
    Private Shared Function GetCommonAppDataPath() As String
        Dim lsCachePath As String = String.Empty
        Try
            Dim lsAppPath As String = System.Configuration.ConfigurationManager.AppSettings("DataPath")
            If lsAppPath <> "" Then
                lsAppPath = lsAppPath.Replace("%CommonApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).TrimEnd("\"c))
                lsAppPath = lsAppPath.Replace("%LocalApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).TrimEnd("\"c))
                lsCachePath = lsAppPath.TrimEnd("\"c) & "\Cache\"
            End If

        Catch ex As Exception
            Tracing.ErrorTrace("ChartDataCacheManager.GetCommonAppDataPath(), Error: {0}", ex)
        End Try
        Return lsCachePath
    End Function

    ''' <summary>
    ''' The setting is in kilobytes and is returned in bytes, e.g. "2048" gives 2097152. The result
    ''' is 5120000 when the value is missing, when IsNumeric rejects it, when Long.Parse rejects a
    ''' value IsNumeric accepted (such as "1.5"), or when the byte count overflows Long.
    ''' </summary>
    Public Shared Function GetConfiguredDiskCacheLimit() As Long
        Dim liCacheLimitK As String
        liCacheLimitK = System.Configuration.ConfigurationManager.AppSettings("ChartDataCacheDiskLimit")
        If liCacheLimitK Is Nothing OrElse Not IsNumeric(liCacheLimitK) Then
            Return 5120000
        Else
            Try
                Dim llCacheLimitK As Long = Long.Parse(liCacheLimitK)
                Return llCacheLimitK * 1024
            Catch ex As Exception
                Return 5120000
            End Try
        End If
    End Function

    ''' <summary>
    ''' Only the value "false", in any letter case, turns the cache off; a missing setting or any
    ''' other text leaves it on.
    ''' </summary>
    Public Shared Function GetConfiguredDiskCacheEnabled() As Boolean
        Dim lbEnabled As String
        lbEnabled = System.Configuration.ConfigurationManager.AppSettings("ChartDataCacheEnabled")
        If lbEnabled IsNot Nothing AndAlso lbEnabled.ToLower = "false" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the file length in bytes, or 0 when the file does not exist.
    ''' </summary>
    Public Shared Function GetCacheDiskSize(ByVal filename As String) As Long
        Dim loFileInfo As New System.IO.FileInfo(filename)
        If loFileInfo.Exists Then
            Return loFileInfo.Length
        Else
            Return 0
        End If
    End Function
#End Region

#End Region

End Class
