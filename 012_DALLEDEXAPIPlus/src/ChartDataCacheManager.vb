' Keeps a local SQLite file that caches chart batch data, the merged date ranges already fetched
' for each instrument, data type and session, the active market per contract and trade date, and a
' generation stamp per exchange. The shared constructor resolves the file path from configuration
' and checks that file once per process, recreating it on a schema version mismatch or purging
' rows past each data type's age limit. Each instance method opens its own connection through
' OpenCacheFile, does its work, usually inside one transaction, and disposes the connection.
' Writers and readers build the same id and session keys from exchange, contract, market and
' session times, so a row written by CacheChartBatchData is found again only with identical
' arguments. Most failures are logged and swallowed, so a broken cache behaves like an empty one;
' RetrieveBatchData instead rethrows.
Imports System.Configuration
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports DALLEDEX.Messages
Imports System.Runtime.InteropServices

Public Class ChartDataCacheManager

  Private Const DATABASE_VERSION As Integer = 15
  ''' <summary>
  ''' Size in bytes above which a blob is compressed before storage. For example, a 2000-byte
  ''' payload is compressed with data_compressed = 1, while a 300-byte payload is stored as is with
  ''' data_compressed = 0.
  ''' </summary>
  Private Const mciCompressThreshold As Integer = 512

  ''' <summary>
  ''' Enabled allows reads and writes. The writers and most readers here return early or empty for
  ''' both ReadOnly and Disabled; only RetrieveActiveMarketData still reads in ReadOnly mode.
  ''' </summary>
  Public Enum CacheMode
    Enabled
    [ReadOnly]
    Disabled
  End Enum

  ''' <summary>
  ''' Size figures for the cache file and its disk, filled in by GetCacheMetrics; all values are in
  ''' bytes.
  ''' </summary>
  Private Class CacheMetrics

    ''' <summary>
    ''' Room left before the cache reaches the smaller of the configured limit and the free disk
    ''' space. For example, limit 5,120,000, free 1,000,000,000 and current size 4,000,000 give
    ''' 1,120,000; a failed disk query sets DiskFreeBytes to -1, which makes the result negative.
    ''' </summary>
    Public ReadOnly Property CacheAvail() As Long
      Get
        Return Math.Min(MaxSize, DiskFreeBytes) - CurrentSize
      End Get
    End Property

    Public CurrentSize As Long
    Public MaxSize As Long
    Public DiskFreeBytes As Long
    Public ExpectedGrowth As Long

  End Class

  ''' <summary>
  ''' Immutable trade date, market and data type triple; its fields are set only by the constructor.
  ''' </summary>
  Public Class MarketInfo

    Public ReadOnly TradeDate As Date
    Public ReadOnly MarketID As String
    Public ReadOnly DataType As Integer

    Public Sub New(pdtTradeDate As Date, psMarketID As String, piDataType As Integer)
      Me.TradeDate = pdtTradeDate
      Me.MarketID = psMarketID
      Me.DataType = piDataType
    End Sub

  End Class

  ''' <summary>
  ''' One active-market entry for a contract on a trade date, as written by CacheActiveMarketData
  ''' and returned by RetrieveActiveMarketData, where DataType is the requested data type when batch
  ''' data for that market and day is cached, or -1 otherwise.
  ''' </summary>
  Public Class ActiveMarket

    Public ReadOnly TradeDate As Date
    Public ReadOnly Contract As Contract
    Public ReadOnly MarketID As String
    Public ReadOnly DataType As Integer

    Public Sub New(pdtTradeDate As Date, poContract As Contract, psMarketID As String, piDataType As Integer)
      Me.TradeDate = pdtTradeDate
      Me.Contract = poContract
      Me.MarketID = psMarketID
      Me.DataType = piDataType
    End Sub

    ''' <summary>
    ''' Leaves DataType at -1, the same marker RetrieveActiveMarketData uses for a market with no
    ''' cached batch data; CacheActiveMarketData does not store DataType.
    ''' </summary>
    Public Sub New(pdtTradeDate As Date, poContract As Contract, psMarketID As String)
      Me.TradeDate = pdtTradeDate
      Me.Contract = poContract
      Me.MarketID = psMarketID
      Me.DataType = -1
    End Sub

  End Class

  ''' <summary>
  ''' Starts Enabled and is overwritten by the constructor; each public instance method checks it
  ''' before touching the file.
  ''' </summary>
  Private mCacheMode As CacheMode = CacheMode.Enabled
  ''' <summary>
  ''' Path of the SQLite file; stays Nothing when the constructor disables the cache.
  ''' </summary>
  Private mCacheFile As String

  ''' <summary>
  ''' Win32 free-space query through the ANSI entry point; the path is marshalled as a VB by-ref
  ''' string, the three counts come back in bytes, and the result is False on failure.
  ''' </summary>
  <DllImport("kernel32", EntryPoint:="GetDiskFreeSpaceExA", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
  Public Shared Function GetDiskFreeSpaceEx(<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpRootPathName As String, ByRef lpFreeBytesAvailableToCaller As Long, ByRef lpTotalNumberOfBytes As Long, ByRef lpTotalNumberOfFreeBytes As Long) As Boolean
  End Function

  ''' <summary>
  ''' An empty or Nothing filename disables the cache regardless of mode, since in VB Nothing
  ''' compares equal to String.Empty; otherwise the given mode applies to that file.
  ''' </summary>
  Public Sub New(filename As String, Optional mode As CacheMode = CacheMode.Enabled)
    If filename = String.Empty Then
      mCacheMode = CacheMode.Disabled
    Else
      mCacheMode = mode
      mCacheFile = filename
    End If
  End Sub

  ''' <summary>
  ''' Runs once before the class is first used: resolves the configured path and creates, rebuilds
  ''' or purges that file before any instance opens it. It uses the configured path even when an
  ''' instance is later given another filename.
  ''' </summary>
  Shared Sub New()
    ChartDataCacheManager.CheckCacheFile(ChartDataCacheManager.GetConfiguredDiskCache())
  End Sub

  ''' <summary>
  ''' Stores one row per trade date from poData into chart_batch_data, then merges poDateRange with
  ''' any overlapping or adjacent stored range for the same key into one chart_batch_dates row, and
  ''' stamps pdtGeneration for the exchange. All of this runs in one transaction, so a failure
  ''' anywhere leaves the cache as it was; the exception is logged, not rethrown.
  ''' </summary>
  Public Sub CacheChartBatchData(ByVal psExchangeID As String, psContractID As String, psMarketID As String, penDataType As ChartDataType, pdtSessStartTime As DateTime, pdtSessEndTime As DateTime, poDateRange As DateRange, poData As System.Collections.IEnumerable, pdtGeneration As Date)

    ' Writes are skipped in both ReadOnly and Disabled mode.
    If mCacheMode = CacheMode.Disabled OrElse mCacheMode = CacheMode.ReadOnly Then
      Exit Sub
    End If

    ' Key shared with the readers: exchange X, contract C and market M give "X-C-M"; an empty
    ' market gives "X-C".
    Dim id As String
    If Not String.IsNullOrEmpty(psMarketID) Then
      id = String.Format("{0}-{1}-{2}", psExchangeID, psContractID, psMarketID)
    Else
      id = String.Format("{0}-{1}", psExchangeID, psContractID)
    End If

    ' Session key: start 08:30 and end 15:15 give "08:30.15:15"; a MinValue start or equal start
    ' and end give "", meaning no session.
    Dim session As String = ""
    If pdtSessStartTime <> Date.MinValue AndAlso pdtSessStartTime <> pdtSessEndTime Then
      session = String.Format("{0:HH:mm}.{1:HH:mm}", pdtSessStartTime, pdtSessEndTime)
    End If

    Tracing.InfoTrace("ChartDataCacheManager.CacheChartBatchData(), Caching {0}, {1}, {2} for dates {3}", id, penDataType, session, poDateRange)

    ' Nothing here means the file could not be created or opened or has the wrong version, and
    ' nothing is cached.
    Dim con As SQLiteConnection = OpenCacheFile()
    If con Is Nothing Then
      Exit Sub
    End If

    If con.State <> ConnectionState.Open Then
      Exit Sub
    End If

    Try
      Using tranCacheData As SQLiteTransaction = con.BeginTransaction()

        ' The REPLACE, together with the chart_batch_data primary key, overwrites any earlier row
        ' for the same exchange, id, data type, session and trade date.
        Using cmdInsertData As SQLiteCommand = con.CreateCommand()
          cmdInsertData.Transaction = tranCacheData
          'exchange_id STRING, id STRING, data_type INTEGER, session STRING, trade_date STRING, market_id STRING, ttv INTEGER, data_format INTEGER, data_len INTEGER, data_compressed INTEGER, data BLOB, PRIMARY KEY(exchange_id, id, data_type, session, trade_date) ON CONFLICT REPLACE);"
          cmdInsertData.CommandText = "REPLACE INTO chart_batch_data VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

          ' Parameters are created once, in table column order, and only their values change per
          ' row below.
          Dim pmtrExchID As SQLiteParameter
          pmtrExchID = cmdInsertData.CreateParameter()
          pmtrExchID.DbType = DbType.String
          cmdInsertData.Parameters.Add(pmtrExchID)

          Dim pmtrId As SQLiteParameter
          pmtrId = cmdInsertData.CreateParameter()
          pmtrId.DbType = DbType.String
          cmdInsertData.Parameters.Add(pmtrId)

          Dim pmtrDataType As SQLiteParameter
          pmtrDataType = cmdInsertData.CreateParameter()
          pmtrDataType.DbType = DbType.Int32
          cmdInsertData.Parameters.Add(pmtrDataType)

          Dim pmtrSession As SQLiteParameter
          pmtrSession = cmdInsertData.CreateParameter()
          pmtrSession.DbType = DbType.String
          cmdInsertData.Parameters.Add(pmtrSession)

          Dim pmtrTradeDate As SQLiteParameter
          pmtrTradeDate = cmdInsertData.CreateParameter()
          pmtrTradeDate.DbType = DbType.String
          cmdInsertData.Parameters.Add(pmtrTradeDate)

          Dim pmtrMarketID As SQLiteParameter
          pmtrMarketID = cmdInsertData.CreateParameter()
          pmtrMarketID.DbType = DbType.String
          cmdInsertData.Parameters.Add(pmtrMarketID)

          Dim pmtrTTV As SQLiteParameter
          pmtrTTV = cmdInsertData.CreateParameter()
          pmtrTTV.DbType = DbType.Int32
          cmdInsertData.Parameters.Add(pmtrTTV)

          Dim pmtrFormat As SQLiteParameter
          pmtrFormat = cmdInsertData.CreateParameter()
          pmtrFormat.DbType = DbType.Int32
          cmdInsertData.Parameters.Add(pmtrFormat)

          Dim pmtrLen As SQLiteParameter
          pmtrLen = cmdInsertData.CreateParameter()
          pmtrLen.DbType = DbType.Int32
          cmdInsertData.Parameters.Add(pmtrLen)

          Dim pmtrCompressed As SQLiteParameter
          pmtrCompressed = cmdInsertData.CreateParameter()
          pmtrCompressed.DbType = DbType.Int32
          cmdInsertData.Parameters.Add(pmtrCompressed)

          Dim pmtrData As SQLiteParameter
          pmtrData = cmdInsertData.CreateParameter()
          pmtrData.DbType = DbType.Binary
          cmdInsertData.Parameters.Add(pmtrData)

          ' Each element is cast to MarketData; an element of any other type throws, which rolls
          ' back the whole batch through the outer Catch.
          For Each poMarketData As MsgChartDataBatch.MarketData In poData

            pmtrExchID.Value = psExchangeID
            pmtrId.Value = id
            pmtrDataType.Value = penDataType
            pmtrSession.Value = session
            ' Dates are stored as yyyy-MM-dd text, so string comparisons in the SQL order them
            ' like dates.
            pmtrTradeDate.Value = poMarketData.TradeDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            pmtrMarketID.Value = poMarketData.MarketID
            pmtrTTV.Value = poMarketData.TTV
            ' The stored format is always Bin, since non-binary input is converted below.
            pmtrFormat.Value = ChartDataFormat.Bin

            Dim baData As Byte() = Nothing

            ' Non-binary payloads are re-encoded to the binary format through a converting reader
            ' that keeps trade date, TTV and market ID, and the whole converted stream is read
            ' into memory.
            If poMarketData.DataFormat <> ChartDataFormat.Bin Then

              ' We store all data in binary format in the database
              Dim convertedReader As ChartDataReaderBin = DirectCast(ChartDataReader.GetChartDataReader(poMarketData.Data, poMarketData.TradeDate, poMarketData.MarketID, poMarketData.DataFormat, penDataType, Date.MaxValue).GetConvertedReader(penDataType, ChartDataFormat.Bin, ChartFormat.Options.TradeDate Or ChartFormat.Options.TTV Or ChartFormat.Options.MarketID, Nothing), ChartDataReaderBin)
              baData = convertedReader.ReadToEnd()
              convertedReader.Dispose()

            Else

              baData = poMarketData.BinData

            End If

            ' Starts as a one-byte array, which is what gets stored for an empty payload; data_len
            ' 0 then tells RetrieveBatchData to ignore it.
            Dim baCompData(0) As Byte

            Dim iCompressed As Integer = 0

            ' Above the threshold the compressed bytes are stored with flag 1; from 1 byte up to
            ' the threshold the raw bytes are stored with flag 0.
            If baData.Length > mciCompressThreshold Then
              baCompData = ZipUtil.CompressBytes(baData, baData.Length)
              iCompressed = 1
            ElseIf baData.Length > 0 Then
              baCompData = baData
            End If

            ' data_len always records the uncompressed length, which RetrieveBatchData passes to
            ' the decompressor as the output size.
            pmtrLen.Value = baData.Length
            pmtrCompressed.Value = iCompressed
            pmtrData.Value = baCompData

            cmdInsertData.ExecuteNonQuery()

          Next

        End Using

        ' Starts as the requested range and grows to cover each stored range it overlaps or
        ' touches.
        Dim dtrExpanded As DateRange = poDateRange

        ' Get all of the overlapping (or adjacent) date ranges
        Using cmdQueryDates As SQLiteCommand = con.CreateCommand()
          cmdQueryDates.Transaction = tranCacheData
          ' The range test widens the request by a day on each side, so adjacent ranges match too:
          ' with stored days 1 to 5 and a request for days 6 to 10, the bounds are day 5 and day
          ' 11, the stored row matches (1 <= 11 and 5 >= 5), and the merged range becomes days 1
          ' to 10. Only placeholders 2, 4 and 5 are filled by Format; exchange, id and session are
          ' bound parameters.
          cmdQueryDates.CommandText = String.Format("SELECT start_date, end_date FROM chart_batch_dates WHERE exchange_id = @exchange_id AND id = @id AND data_type = {2} AND session = @session AND start_date <= '{5:yyyy-MM-dd}' AND end_date >= '{4:yyyy-MM-dd}'", psExchangeID, id, Convert.ToInt32(penDataType), session, poDateRange.StartDate.AddDays(-1), poDateRange.EndDate.AddDays(1))
          cmdQueryDates.Parameters.AddWithValue("@exchange_id", psExchangeID)
          cmdQueryDates.Parameters.AddWithValue("@id", id)
          cmdQueryDates.Parameters.AddWithValue("@session", session)
          Using dtrDates As SQLiteDataReader = cmdQueryDates.ExecuteReader()

            While dtrDates.Read()

              ' The provider converts the stored yyyy-MM-dd text to DateTime.
              Dim dtStart As DateTime = dtrDates.GetDateTime(0)
              Dim dtEnd As DateTime = dtrDates.GetDateTime(1)

              dtrExpanded = dtrExpanded.Expanded(New DateRange(dtStart, dtEnd))

            End While

          End Using
        End Using

        ' Delete all overlapping dates (or adjacent
        Using cmdDeleteDates As SQLiteCommand = con.CreateCommand()
          cmdDeleteDates.Transaction = tranCacheData
          ' Uses exactly the filter of the query above, so every row folded into dtrExpanded is
          ' removed before the merged row is inserted; without this step the old overlapping rows
          ' would remain beside the merged one.
          cmdDeleteDates.CommandText = String.Format("DELETE FROM chart_batch_dates WHERE exchange_id = @exchange_id AND id = @id AND data_type = {2} AND session = @session AND start_date <= '{5:yyyy-MM-dd}' AND end_date >= '{4:yyyy-MM-dd}'", psExchangeID, id, Convert.ToInt32(penDataType), session, poDateRange.StartDate.AddDays(-1), poDateRange.EndDate.AddDays(1))
          cmdDeleteDates.Parameters.AddWithValue("@exchange_id", psExchangeID)
          cmdDeleteDates.Parameters.AddWithValue("@id", id)
          cmdDeleteDates.Parameters.AddWithValue("@session", session)
          cmdDeleteDates.ExecuteNonQuery()
        End Using

        ' Insert the newly merged date range
        Using cmdInsertDates As SQLiteCommand = con.CreateCommand()
          cmdInsertDates.Transaction = tranCacheData
          ' Writes the single merged range, with six positional parameters in table column order.
          cmdInsertDates.CommandText = "INSERT INTO chart_batch_dates VALUES (?, ?, ?, ?, ?, ?)"

          Dim pmtrExchange As SQLiteParameter
          pmtrExchange = cmdInsertDates.CreateParameter()
          pmtrExchange.DbType = DbType.String
          cmdInsertDates.Parameters.Add(pmtrExchange)

          Dim pmtrId As SQLiteParameter
          pmtrId = cmdInsertDates.CreateParameter()
          pmtrId.DbType = DbType.String
          cmdInsertDates.Parameters.Add(pmtrId)

          Dim pmtrDataType As SQLiteParameter
          pmtrDataType = cmdInsertDates.CreateParameter()
          pmtrDataType.DbType = DbType.Int32
          cmdInsertDates.Parameters.Add(pmtrDataType)

          Dim pmtrSession As SQLiteParameter
          pmtrSession = cmdInsertDates.CreateParameter()
          pmtrSession.DbType = DbType.String
          cmdInsertDates.Parameters.Add(pmtrSession)

          Dim pmtrStart As SQLiteParameter
          pmtrStart = cmdInsertDates.CreateParameter()
          pmtrStart.DbType = DbType.String
          cmdInsertDates.Parameters.Add(pmtrStart)

          Dim pmtrEnd As SQLiteParameter
          pmtrEnd = cmdInsertDates.CreateParameter()
          pmtrEnd.DbType = DbType.String
          cmdInsertDates.Parameters.Add(pmtrEnd)

          pmtrExchange.Value = psExchangeID
          pmtrId.Value = id
          pmtrDataType.Value = penDataType
          pmtrSession.Value = session
          ' Stored as yyyy-MM-dd text, matching the string comparisons used in every date query.
          pmtrStart.Value = dtrExpanded.StartDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
          pmtrEnd.Value = dtrExpanded.EndDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)

          cmdInsertDates.ExecuteNonQuery()

        End Using ' cmdInsertDates

        ' Record the generation of this exchange's cache
        Using cmdExchangeGen As SQLiteCommand = con.CreateCommand()
          cmdExchangeGen.Transaction = tranCacheData
          ' One row per exchange; REPLACE overwrites its previous generation.
          cmdExchangeGen.CommandText = "REPLACE INTO cache_generation VALUES (?, ?)"

          Dim pmtrExchangeID = cmdExchangeGen.CreateParameter()
          pmtrExchangeID.DbType = DbType.String
          cmdExchangeGen.Parameters.Add(pmtrExchangeID)

          Dim pmtrGeneration = cmdExchangeGen.CreateParameter()
          pmtrGeneration.DbType = DbType.String
          cmdExchangeGen.Parameters.Add(pmtrGeneration)

          pmtrExchangeID.Value = psExchangeID
          ' Invariant MM/dd/yyyy HH:mm:ss text, the exact format RetrieveMaxCacheGeneration parses
          ' back.
          pmtrGeneration.Value = pdtGeneration.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture)

          cmdExchangeGen.ExecuteNonQuery()
        End Using ' cmdExchangeGen

        ' Commit happens only after rows, ranges and generation are all written; on an exception
        ' the transaction is disposed uncommitted, which rolls it back.
        tranCacheData.Commit()

      End Using ' tranCacheData
    Catch e As Exception
      Tracing.ErrorTrace("ChartDataCacheManager.CacheChartBatchData(), Error caching batch data: {0}", e)
    Finally
      ' The caller of OpenCacheFile owns the connection, so it is disposed here on both success
      ' and failure.
      con.Dispose()
    End Try

  End Sub

  ''' <summary>
  ''' Returns the latest generation stamp across all exchanges. Disabled, ReadOnly, an unopenable
  ''' file or an empty table give DateTime.MinValue, since Nothing for a DateTime is its default
  ''' value.
  ''' </summary>
  Public Function RetrieveMaxCacheGeneration() As DateTime

    If mCacheMode = CacheMode.Disabled OrElse mCacheMode = CacheMode.ReadOnly Then
      Return Nothing
    End If

    Dim _cn As SQLiteConnection = OpenCacheFile()
    If _cn Is Nothing Then Return Nothing
    If _cn.State <> ConnectionState.Open Then Return Nothing

    Dim dtMaxGen As DateTime = DateTime.MinValue

    Try

      Using _cm As SQLiteCommand = _cn.CreateCommand()
        'exchange_id STRING, generation STRING, PRIMARY KEY(exchange_id)
        _cm.CommandText = "SELECT generation FROM cache_generation"

        Using _dr As SQLiteDataReader = _cm.ExecuteReader()
          While _dr.Read()
            If Not _dr.IsDBNull(0) Then
              Dim genString As String = _dr.GetString(0)
              ' A stamp in any other format throws and ends the loop; the maximum found before it
              ' is still returned after the error is logged.
              Dim dtGen As DateTime = Date.ParseExact(genString, "MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
              If dtGen > dtMaxGen Then dtMaxGen = dtGen
            End If
          End While
        End Using ' _dr

      End Using ' _cm

    Catch ex As Exception
      Tracing.ErrorTrace("ChartDataCacheManager.RetrieveCacheGeneration(), Error retrieving data: {0}", ex)
    Finally
      _cn.Dispose()
    End Try

    Return dtMaxGen

  End Function

  ''' <summary>
  ''' Returns the stored ranges for the key that intersect poDateRange, without merging or clipping
  ''' them, so a caller can see which parts of a request are already cached. A failure is logged and
  ''' yields the ranges read before it.
  ''' </summary>
  Public Function RetrieveBatchDateRanges(ByVal psExchangeID As String, psContractID As String, psMarketID As String, penDataType As ChartDataType, pdtSessStartTime As DateTime, pdtSessEndTime As DateTime, poDateRange As DateRange) As List(Of DateRange)

    Dim ranges As New List(Of DateRange)

    If mCacheMode = CacheMode.Disabled OrElse mCacheMode = CacheMode.ReadOnly Then
      Return ranges
    End If

    Dim id As String
    If Not String.IsNullOrEmpty(psMarketID) Then
      id = String.Format("{0}-{1}-{2}", psExchangeID, psContractID, psMarketID)
    Else
      id = String.Format("{0}-{1}", psExchangeID, psContractID)
    End If

    Dim session As String = ""
    If pdtSessStartTime <> Date.MinValue AndAlso pdtSessStartTime <> pdtSessEndTime Then
      session = String.Format("{0:HH:mm}.{1:HH:mm}", pdtSessStartTime, pdtSessEndTime)
    End If

    Dim _cn As SQLiteConnection = OpenCacheFile()
    If _cn Is Nothing Then Return ranges
    If _cn.State <> ConnectionState.Open Then Return ranges

    Try

      Dim dtrRequest As DateRange = poDateRange

      Using _cm As SQLiteCommand = _cn.CreateCommand()
        ' Plain intersection test with no one-day widening: a stored range counts when it starts
        ' on or before the requested end and ends on or after the requested start. The exchange
        ' appears only as part of id.
        _cm.CommandText = String.Format("SELECT start_date, end_date FROM chart_batch_dates WHERE id = @id AND data_type = {1} AND session = @session AND start_date <= '{4:yyyy-MM-dd}' AND end_date >= '{3:yyyy-MM-dd}'", id, Convert.ToInt32(penDataType), session, poDateRange.StartDate, poDateRange.EndDate)
        _cm.Parameters.AddWithValue("@id", id)
        _cm.Parameters.AddWithValue("@session", session)

        Using _dr As SQLiteDataReader = _cm.ExecuteReader()

          While _dr.Read()

            Dim dtStart As DateTime = _dr.GetDateTime(0)
            Dim dtEnd As DateTime = _dr.GetDateTime(1)

            ranges.Add(New DateRange(dtStart, dtEnd))

          End While

        End Using ' _dr

      End Using ' _cm

    Catch ex As Exception
      Tracing.ErrorTrace("ChartDataCacheManager.RetrieveBatchDateRanges(), Error retrieving data: {0}", ex)
    Finally
      _cn.Dispose()
    End Try

    Return ranges

  End Function


  ''' <summary>
  ''' Returns the cached rows for the key with trade dates inside poDateRange, both ends inclusive,
  ''' decompressing each blob. Unlike the other readers, any failure, including an undecodable blob,
  ''' is logged and rethrown as ApplicationException, so callers get an exception rather than a
  ''' partial list.
  ''' </summary>
  Public Function RetrieveBatchData(ByVal psExchangeID As String, psContractID As String, psMarketID As String, penDataType As ChartDataType, pdtSessStartTime As DateTime, pdtSessEndTime As DateTime, poDateRange As DateRange) As List(Of MsgChartDataBatch.MarketData)

    Dim marketData As New List(Of MsgChartDataBatch.MarketData)

    If mCacheMode = CacheMode.Disabled OrElse mCacheMode = CacheMode.ReadOnly Then
      Return marketData
    End If

    Dim id As String
    If Not String.IsNullOrEmpty(psMarketID) Then
      id = String.Format("{0}-{1}-{2}", psExchangeID, psContractID, psMarketID)
    Else
      id = String.Format("{0}-{1}", psExchangeID, psContractID)
    End If

    Dim session As String = ""
    If pdtSessStartTime <> Date.MinValue AndAlso pdtSessStartTime <> pdtSessEndTime Then
      session = String.Format("{0:HH:mm}.{1:HH:mm}", pdtSessStartTime, pdtSessEndTime)
    End If

    Dim _cn As SQLiteConnection = OpenCacheFile()
    If _cn Is Nothing Then Return marketData
    If _cn.State <> ConnectionState.Open Then Return marketData

    Try

      Dim dtrRequest As DateRange = poDateRange

      Using _cm As SQLiteCommand = _cn.CreateCommand()
        ' Columns come back in the order the loop reads them by index: market, date, TTV, format,
        ' length, compressed flag, blob.
        _cm.CommandText = String.Format("SELECT market_id, trade_date, ttv, data_format, data_len, data_compressed, data FROM chart_batch_data WHERE id = @id AND data_type = {1} AND session = @session AND trade_date >= '{3:yyyy-MM-dd}' AND trade_date <= '{4:yyyy-MM-dd}'", id, Convert.ToInt32(penDataType), session, poDateRange.StartDate, poDateRange.EndDate)
        _cm.Parameters.AddWithValue("@id", id)
        _cm.Parameters.AddWithValue("@session", session)

        Using _dr As SQLiteDataReader = _cm.ExecuteReader()

          While _dr.Read()

            Dim poMarketData As New MsgChartDataBatch.MarketData

            poMarketData.MarketID = _dr.GetString(0)
            poMarketData.TradeDate = _dr.GetDateTime(1)
            poMarketData.TTV = _dr.GetInt32(2)
            poMarketData.DataFormat = _dr.GetInt32(3)

            Dim iLen As Integer = _dr.GetInt32(4)
            Dim iCompressed As Integer = _dr.GetInt32(5)
            ' Item returns a Byte array for a BLOB value; any other value, such as DBNull, fails
            ' the type checks below and aborts the whole read.
            Dim objData As Object = _dr.Item(6)

            If poMarketData.DataFormat = ChartDataFormat.Bin Then
              If objData.GetType Is GetType(Byte()) Then
                ' A nonzero flag means compressed; iLen is the original length written by
                ' CacheChartBatchData and sizes the output.
                If iCompressed Then
                  Dim baCompData As Byte() = DirectCast(objData, Byte())
                  poMarketData.BinData = ZipUtil.UncompressBytes(baCompData, iLen, False)
                Else
                  ' A zero length marks the placeholder byte written for empty data, so BinData
                  ' stays unset.
                  If iLen > 0 Then
                    poMarketData.BinData = DirectCast(objData, Byte())
                  End If
                End If
              Else
                Throw New ApplicationException("ChartDataCacheManager.RetrieveBatchData(), Invalid data format encountered decoding cached data.")
              End If
            Else
              ' CacheChartBatchData always writes Bin, so this branch serves only rows with
              ' another data_format; their bytes are decoded as UTF-8 text into Data instead of
              ' BinData.
              Tracing.WarnTrace("ChartDataCacheManager.RetrieveBatchData(), Cached data not in binary format (using it anyway)")
              If objData.GetType Is GetType(Byte()) Then

                If iCompressed Then
                  Dim baCompData As Byte() = DirectCast(objData, Byte())
                  Dim baUncompData As Byte() = ZipUtil.UncompressBytes(baCompData, iLen, False)
                  poMarketData.Data = UTF8Encoding.UTF8.GetString(baUncompData)
                Else
                  If iLen > 0 Then
                    poMarketData.Data = UTF8Encoding.UTF8.GetString(DirectCast(objData, Byte()))
                  End If
                End If

              Else
                Throw New ApplicationException("ChartDataCacheManager.RetrieveBatchData(), Invalid data format encountered decoding cached data.")
              End If
            End If

            marketData.Add(poMarketData)

          End While

        End Using ' _dr

      End Using ' _cm

    Catch ex As Exception
      Tracing.ErrorTrace("ChartDataCacheManager.RetrieveBatchData(), Error retrieving data: {0}", ex)
      Throw New ApplicationException("Error retrieving data from local cache.", ex)
    Finally
      _cn.Dispose()
    End Try

    Return marketData

  End Function

  ''' <summary>
  ''' Records which market each contract traded on each past trade date. All inserts share one
  ''' transaction; any failure rolls back the whole batch and is logged as a warning.
  ''' </summary>
  Public Sub CacheActiveMarketData(poMarkets As ICollection(Of ActiveMarket))

    If mCacheMode = CacheMode.Disabled OrElse mCacheMode = CacheMode.ReadOnly Then
      Exit Sub
    End If

    ' Using accepts a Nothing connection, so the early exits below need no extra cleanup.
    Using _cn As SQLiteConnection = OpenCacheFile()

      If _cn Is Nothing Then Exit Sub
      If _cn.State <> ConnectionState.Open Then Exit Sub

      Using _tranCacheData As SQLiteTransaction = _cn.BeginTransaction()


        Using _cmInsert As SQLiteCommand = _cn.CreateCommand()
          _cmInsert.Transaction = _tranCacheData
          _cmInsert.CommandText = "INSERT INTO active_market VALUES (?, ?, ?, ?, ?);"

          Dim pmtr As SQLiteParameter

          Try
            Dim iTotal As Integer = 0
            For Each rec As ActiveMarket In poMarkets
              'exchange_id STRING, contract_id STRING, trade_date STRING, market_id STRING, record_date STRING
              Dim dtEndDate As Date = rec.Contract.GetTradeDate()
              ' Entries on or after the contract's current trade date are skipped as possibly
              ' partial: with a current trade date of day 10, entries for day 10 and later are
              ' dropped.
              If rec.TradeDate >= dtEndDate Then
                Tracing.Trace("ChartDataCacheManager.CacheActiveMarketData(), Not caching potential partial data. Trade Date: {0:MM/dd/yyyy}", rec.TradeDate)
                Continue For
              End If

              ' Parameters are rebuilt for each record, in table column order, instead of being
              ' reused.
              _cmInsert.Parameters.Clear()

              pmtr = _cmInsert.CreateParameter()
              pmtr.DbType = DbType.String
              pmtr.Value = rec.Contract.ExchangeID
              _cmInsert.Parameters.Add(pmtr)

              pmtr = _cmInsert.CreateParameter()
              pmtr.DbType = DbType.String
              pmtr.Value = rec.Contract.ContractID
              _cmInsert.Parameters.Add(pmtr)


              pmtr = _cmInsert.CreateParameter()
              pmtr.DbType = DbType.String
              pmtr.Value = rec.TradeDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
              _cmInsert.Parameters.Add(pmtr)

              pmtr = _cmInsert.CreateParameter()
              pmtr.DbType = DbType.String
              pmtr.Value = rec.MarketID
              _cmInsert.Parameters.Add(pmtr)

              ' record_date stores the contract's trade date at the moment of caching.
              pmtr = _cmInsert.CreateParameter()
              pmtr.DbType = DbType.String
              pmtr.Value = rec.Contract.GetTradeDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
              _cmInsert.Parameters.Add(pmtr)

              ' The table's primary key with ON CONFLICT REPLACE means a second entry for the same
              ' exchange, contract and trade date replaces the first, so the latest market ID
              ' wins.
              Dim iDone As Integer = _cmInsert.ExecuteNonQuery()
              iTotal += iDone

            Next

            _tranCacheData.Commit()

            Tracing.InfoTrace("ChartDataCacheManager.CacheActiveMarketData(), Inserted {0} records into Active_Market cache as a batch.", iTotal)

          Catch ex As Exception
            _tranCacheData.Rollback()
            Tracing.WarnTrace("ChartDataCacheManager.CacheActiveMarketData(), Cache Insertion Failed: {0}", ex)
          End Try

        End Using ' _cmInsert

      End Using ' _tranCacheData


    End Using

  End Sub

  ''' <summary>
  ''' Delegates to the full overload over the inclusive trade-date range pdtStartDate to pdtEndDate.
  ''' </summary>
  Public Function RetrieveActiveMarketData(poContract As Contract, penDataType As ChartDataType, pdtStartDate As Date, pdtEndDate As Date) As ICollection(Of ActiveMarket)

    Dim dt2001 As New DateTime(2001, 1, 1, 0, 0, 0)
    ' Start and end times are the same value, so the query matches data cached with no session.
    Return RetrieveActiveMarketData(poContract, penDataType, dt2001, dt2001, pdtStartDate, pdtEndDate)

  End Function

  ''' <summary>
  ''' Lists every active_market entry for the contract within the inclusive date range, marking
  ''' whether batch data of penDataType for the session is cached for that market and day. Disabled
  ''' or an unopenable file returns Nothing rather than an empty list. A failed query is logged and
  ''' returns the rows gathered so far.
  ''' </summary>
  Public Function RetrieveActiveMarketData(poContract As Contract, penDataType As ChartDataType, pdtStartTime As DateTime, pdtEndTime As DateTime, pdtStartDate As Date, pdtEndDate As Date) As ICollection(Of ActiveMarket)

    If mCacheMode = CacheMode.Disabled Then Return Nothing

    Using _cn As SQLiteConnection = OpenCacheFile()

      If _cn Is Nothing Then Return Nothing
      If _cn.State <> ConnectionState.Open Then Return Nothing

      Dim uRecords As New List(Of ActiveMarket)

      Dim sCmd As String
      Try
        'exchange_id STRING, contract_id STRING, trade_date STRING, market_id STRING, record_date STRING
        sCmd = String.Format("SELECT a.market_id, a.trade_date, b.data_type FROM active_market a LEFT OUTER JOIN ( " &
                             "SELECT a.market_id market_id, a.trade_date trade_date, max(b.data_type) data_type " &
                             "FROM active_market a LEFT OUTER JOIN chart_batch_data b " &
                             "ON a.market_id = b.market_id AND a.trade_date = b.trade_date " &
                             "WHERE b.data_type = {4} " &
                             "AND b.session = @session " &
                             "GROUP BY a.market_id, a.trade_date " &
                             "HAVING a.exchange_id = @exchange_id AND a.contract_id = @contract_id AND a.trade_date >= '{2:yyyy-MM-dd}' AND a.trade_date <= '{3:yyyy-MM-dd}' " &
                             ") b ON b.market_id = a.market_id AND b.trade_date = a.trade_date " &
                             "WHERE a.exchange_id = @exchange_id AND a.contract_id = @contract_id AND a.trade_date >= '{2:yyyy-MM-dd}' AND a.trade_date <= '{3:yyyy-MM-dd}';",
                             poContract.ExchangeID, poContract.ContractID, pdtStartDate, pdtEndDate, CInt(penDataType), pdtStartTime, pdtEndTime)

        ' The inner query pairs active_market rows with chart_batch_data rows of the requested
        ' type and session on market and trade date, keeping the highest data_type per market and
        ' day; the outer LEFT JOIN keeps every active_market row in range, leaving data_type NULL
        ' where no batch row matched. Format fills placeholders 2, 3 and 4; ids and session are
        ' bound.
        Using dt As New DataTable
          Using da As New SQLiteDataAdapter(sCmd, _cn)
            da.SelectCommand.Parameters.AddWithValue("@exchange_id", poContract.ExchangeID)
            da.SelectCommand.Parameters.AddWithValue("@contract_id", poContract.ContractID)
            ' Session key built the same way as in the batch methods, so the join matches rows
            ' written by CacheChartBatchData.
            da.SelectCommand.Parameters.AddWithValue("@session", If(pdtStartTime <> Date.MinValue AndAlso pdtStartTime <> pdtEndTime, String.Format("{0:HH:mm}.{1:HH:mm}", pdtStartTime, pdtEndTime), ""))
            da.Fill(dt)
          End Using

          For Each r As DataRow In dt.Rows
            ' Each row is parsed on its own; a bad row is logged and skipped without losing the
            ' rest.
            Try
              Dim sMarketID As String = CStr(r(0))
              Dim sDate As String = CStr(r(1))
              ' The data type is -1 when no chart_batch_data row matched the type and session.
              Dim iDataFormat As Integer = CInt(IIf(r(2) Is DBNull.Value, -1, r(2)))
              ' Stored dates are yyyy-MM-dd text; ParseExact throws on anything else, sending the
              ' row to the warning below.
              Dim dtDate As Date = Date.ParseExact(sDate, "yyyy-MM-dd", CultureInfo.InvariantCulture)
              dtDate = New DateTime(dtDate.Year, dtDate.Month, dtDate.Day, 0, 0, 0) ' Remove time part so that it's a simple Date
              Dim oRecord As New ActiveMarket(dtDate, poContract, sMarketID, iDataFormat)
              uRecords.Add(oRecord)
            Catch ex As Exception
              Tracing.WarnTrace("ChartDataCacheManager.RetrieveActiveMarketData(), Error parsing row data from active_market: {0}", ex.ToString)
            End Try
          Next ' r

        End Using ' dt

      Catch ex As Exception
        Tracing.ErrorTrace("ChartDataCacheManager.RetrieveActiveMarketData() Query Failed. ExchangeID: {0}, ContractID: {1}, StartDate: {2:yyyy-MM-dd}, EndDate: {3:yyyy-MM-dd}, Error: {4}", poContract.ExchangeID, poContract.ContractID, pdtStartDate, pdtEndDate, ex.ToString)
      End Try

      Return uRecords

    End Using

  End Function


  ''' <summary>
  ''' Validates the cache file at startup: a missing file is created, a file with another
  ''' user_version is deleted and rebuilt, and a matching file has old rows purged per data type.
  ''' Errors are only logged.
  ''' </summary>
  Public Shared Sub CheckCacheFile(psCacheFile As String)

    If Not File.Exists(psCacheFile) Then
      CreateCacheFile(psCacheFile)
      Return
    End If

    Dim con As New SQLiteConnection
    con.ConnectionString = String.Format("Data Source={0};New=False;Compress=False;Synchronous=Off;UTF8Encoding=False;Version=3", psCacheFile)

    Try
      con.Open()

      ' Check that the DB is the version we're expecting
      Dim iVersion As Integer = 0

      Using cmd As SQLiteCommand = con.CreateCommand()
        cmd.CommandText = "PRAGMA user_version;"
        Dim oVersion As Object = cmd.ExecuteScalar()
        If oVersion IsNot Nothing AndAlso IsNumeric(oVersion) Then
          iVersion = CInt(oVersion)
        End If
      End Using ' cmd

      If iVersion <> DATABASE_VERSION Then
        Tracing.ErrorTrace("ChartDataCacheManager.CheckCacheFile(), Existing cache file is version {0}, version {1} is required. Deleting old cache file.", iVersion, DATABASE_VERSION)
        ' The connection is closed before deleting, since Windows will not delete a file that is
        ' still open.
        con.Dispose()
        con = Nothing
        ' Delete the old DB because of version mis-match
        Try
          File.Delete(psCacheFile)
          ' The new open connection replaces con so the Finally block disposes it.
          con = ChartDataCacheManager.CreateCacheFile(psCacheFile)
        Catch ex As Exception
          Tracing.ErrorTrace("ChartDataCacheManager.CheckCacheFile(), Failed to delete/re-create existing cache file. Please delete the file manually. {0}", ex)
        End Try
      Else
        ' Purge anything older than rules dictate
        ChartDataCacheManager.PurgeOldData(con, ChartDataType.Daily, 90)
        ' Retention: daily, intraday and trades keep 90 days; high-resolution daily keeps 365.
        ChartDataCacheManager.PurgeOldData(con, ChartDataType.HighResDaily, 365)
        ChartDataCacheManager.PurgeOldData(con, ChartDataType.Intraday, 90)
        ChartDataCacheManager.PurgeOldData(con, ChartDataType.Trades, 90)
      End If

    Catch ex As Exception
      Tracing.ErrorTrace("ChartDataCacheManager.CheckCacheFile(), Failed to open cache file '{0}' : {1}", psCacheFile, ex)
    Finally
      If con IsNot Nothing Then con.Dispose()
    End Try

  End Sub

  ''' <summary>
  ''' Opens the instance's cache file for a caller that must dispose it. A missing file is created
  ''' with its schema and returned already open; a version mismatch or an open failure returns
  ''' Nothing. Callers also check State, so any connection that isn't open is treated as no cache.
  ''' </summary>
  Private Function OpenCacheFile() As SQLiteConnection

    If Not File.Exists(mCacheFile) Then
      Return CreateCacheFile(mCacheFile)
    End If

    Dim _cn As New SQLiteConnection
    _cn.ConnectionString = String.Format("Data Source={0};New=False;Compress=False;Synchronous=Off;UTF8Encoding=False;Version=3", mCacheFile)

    Try
      _cn.Open()

      ' Check that the DB is the version we're expecting
      Dim iVersion As Integer = 0

      Using _cm As SQLiteCommand = _cn.CreateCommand()
        _cm.CommandText = "PRAGMA user_version;"
        Dim oVersion As Object = _cm.ExecuteScalar()
        If oVersion IsNot Nothing AndAlso IsNumeric(oVersion) Then
          iVersion = CInt(oVersion)
        End If
      End Using ' _cm

      ' On mismatch the connection is dropped and Nothing returned, so the caller skips the cache
      ' for this call.
      If iVersion <> DATABASE_VERSION Then
        Tracing.ErrorTrace("ChartDataCacheManager.OpenCacheFile(), Existing cache file is version {0}, version {1} is required. Deleting old cache file.", iVersion, DATABASE_VERSION)
        _cn.Dispose()
        _cn = Nothing
      End If

    Catch ex As Exception
      _cn.Dispose()
      _cn = Nothing
      Tracing.ErrorTrace("ChartDataCacheManager.OpenCacheFile(), Failed to open cache file '{0}' : {1}", mCacheFile, ex)
    End Try

    Return _cn

  End Function

  ''' <summary>
  ''' Closes and disposes a connection, ignoring Nothing and swallowing any error from either step.
  ''' </summary>
  Public Sub CloseConnection(poConn As SQLiteConnection)

    If poConn Is Nothing Then
      Exit Sub
    End If

    Try
      If poConn.State = ConnectionState.Open Then
        poConn.Close()
      End If
    Catch ex As Exception
    End Try

    Try
      poConn.Dispose()
    Catch ex As Exception
    End Try

  End Sub

  ''' <summary>
  ''' Creates a fresh database, deleting any existing file first, and returns it open with its
  ''' schema, or Nothing on failure. On a schema error the partial file is removed so the next open
  ''' starts over.
  ''' </summary>
  Private Shared Function CreateCacheFile(psCacheFile As String) As SQLiteConnection

    If File.Exists(psCacheFile) Then
      Try
        File.Delete(psCacheFile)
      Catch ex As Exception
        Tracing.ErrorTrace("ChartDataCacheManager.CreateCacheFile(), Attempt to delete stale cache file failed: {0}", ex)
        Return Nothing
      End Try
    End If

    Dim con As New SQLiteConnection
    ' New=True creates the file; this string omits the Synchronous=Off and Compress=False settings
    ' used when reopening.
    con.ConnectionString = String.Format("Data Source={0};New=True;UTF8Encoding=False;Version=3", psCacheFile)

    Try
      con.Open()
    Catch ex As Exception
      con.Dispose()
      Tracing.ErrorTrace("ChartDataCacheManager.CreateCacheFile(), Failed to create cache file '{0}' : {1}", psCacheFile, ex)
      Return Nothing
    End Try

    Try

      Dim cmd As SQLiteCommand = con.CreateCommand()

      ' auto_vacuum can only be switched on before the first table is created, so it is set first;
      ' in full mode SQLite shrinks the file as rows are deleted.
      cmd.CommandText = "PRAGMA auto_vacuum=full;"
      cmd.ExecuteNonQuery()

      ' Initialize DB version
      cmd.CommandText = "PRAGMA user_version=" & DATABASE_VERSION.ToString() & ";"
      ' Stamps the schema version that CheckCacheFile and OpenCacheFile compare against.
      cmd.ExecuteNonQuery()

      ' Every table uses ON CONFLICT REPLACE on its primary key, so plain INSERTs overwrite
      ' matching rows. active_market keeps one market per exchange, contract and trade date.
      cmd.CommandText = "CREATE TABLE active_market (exchange_id STRING, contract_id STRING, trade_date STRING, " &
                                                    "market_id STRING, record_date STRING, " &
                                                    "PRIMARY KEY(exchange_id, contract_id, trade_date) " &
                                                    "ON CONFLICT REPLACE);"
      cmd.ExecuteNonQuery()

      ' One row per key and trade date; data_len is the uncompressed size and data_compressed the
      ' 0 or 1 flag.
      cmd.CommandText = "CREATE TABLE chart_batch_data (exchange_id STRING, id STRING, data_type INTEGER, session STRING, " &
                        "trade_date STRING, market_id STRING, ttv INTEGER, data_format INTEGER, data_len INTEGER, " &
                        "data_compressed INTEGER, data BLOB, " &
                        "PRIMARY KEY(exchange_id, id, data_type, session, trade_date) " &
                        "ON CONFLICT REPLACE);"
      cmd.ExecuteNonQuery()

      ' Merged date ranges known to be cached per key; start_date is part of the primary key, so
      ' several disjoint ranges can coexist.
      cmd.CommandText = "CREATE TABLE chart_batch_dates (exchange_id STRING, id STRING, data_type INTEGER, session STRING, start_date STRING, end_date STRING, " &
                        "PRIMARY KEY(exchange_id, id, data_type, session, start_date) " &
                        "ON CONFLICT REPLACE);"
      cmd.ExecuteNonQuery()

      ' One generation stamp per exchange.
      cmd.CommandText = "CREATE TABLE cache_generation (exchange_id STRING, generation STRING, " &
                        "PRIMARY KEY(exchange_id) " &
                        "ON CONFLICT REPLACE);"
      cmd.ExecuteNonQuery()

    Catch ex As Exception
      Tracing.ErrorTrace("ChartDataCacheManager.CreateCacheFile(), Error initializing cache file '{0}' : {1}", psCacheFile, ex)
      con.Dispose()
      con = Nothing
      If File.Exists(psCacheFile) Then
        Try
          File.Delete(psCacheFile)
        Catch ex2 As Exception
        End Try
      End If
      Return Nothing
    End Try

    Return con

  End Function

  ''' <summary>
  ''' Deletes batch rows of one data type older than piDays days and trims its range rows, all in
  ''' one transaction; a failure is logged and rolled back when the transaction is disposed
  ''' uncommitted. The caller owns the connection.
  ''' </summary>
  Private Shared Sub PurgeOldData(poConn As SQLiteConnection, penDataType As ChartDataType, piDays As Integer)

    Dim tranCacheData As SQLiteTransaction = poConn.BeginTransaction()

    Try
      ' Anything older than piDays days is purged
      Dim dtWhereDate As Date = HighResolutionDateTime.Now.AddDays(-1 * piDays)

      ' Delete data for this data type
      Using cmdDeleteData As SQLiteCommand = poConn.CreateCommand()
        cmdDeleteData.Transaction = tranCacheData
        ' With piDays 90, rows whose trade_date text sorts before the date 90 days ago are
        ' removed; the cutoff day itself is kept.
        cmdDeleteData.CommandText = String.Format("DELETE FROM chart_batch_data WHERE data_type = {0} AND trade_date < '{1:yyyy-MM-dd}';", CInt(penDataType), dtWhereDate)

        cmdDeleteData.ExecuteNonQuery()
      End Using

      ' Delete cached dates for this data type
      Using cmdDeleteDates As SQLiteCommand = poConn.CreateCommand()
        cmdDeleteDates.Transaction = tranCacheData
        ' A range that begins before the cutoff is removed whole, even if it ends after it.
        cmdDeleteDates.CommandText = String.Format("DELETE FROM chart_batch_dates WHERE data_type = {0} AND start_date < '{1:yyyy-MM-dd}';", CInt(penDataType), dtWhereDate)

        cmdDeleteDates.ExecuteNonQuery()
      End Using

      ' Reduce cached end dates
      Using cmdDeleteDates As SQLiteCommand = poConn.CreateCommand()
        cmdDeleteDates.Transaction = tranCacheData
        cmdDeleteDates.CommandText = String.Format("UPDATE chart_batch_dates SET end_date = '{1:yyyy-MM-dd}' WHERE data_type = {0} AND end_date < '{1:yyyy-MM-dd}';", CInt(penDataType), dtWhereDate)

        cmdDeleteDates.ExecuteNonQuery()
      End Using

      tranCacheData.Commit()

      If modTrace.goSwitchTrace.TraceInfo Then Tracing.InfoTrace("ChartDataCacheManager.PurgeOldData(), Purged data type {0} older than {1} days.", penDataType, piDays)

    Catch ex As Exception
      Tracing.ErrorTrace("ChartDataCacheManager.PurgeOldData(), Query failed purging data type {0} older than {1} days. Error: {2}", penDataType, piDays, ex)
    Finally
      tranCacheData.Dispose()
    End Try

  End Sub

  ''' <summary>
  ''' Applies a generation message: for each listed exchange, drops all its batch rows, date ranges
  ''' and active-market rows, then records the new generation. All exchanges are handled in one
  ''' transaction, so one failure leaves every one of them untouched.
  ''' </summary>
  Public Sub PurgeExpiredCacheGenerations(poMsg As MsgChartCacheGeneration)

    If mCacheMode = CacheMode.Disabled OrElse mCacheMode = CacheMode.ReadOnly Then
      Exit Sub
    End If

    Dim con As SQLiteConnection = OpenCacheFile()
    If con Is Nothing Then
      Exit Sub
    End If

    If con.State <> ConnectionState.Open Then
      Exit Sub
    End If

    Dim tranCacheData As SQLiteTransaction = con.BeginTransaction()

    Try

      For Each _expGen As MsgChartCacheGeneration.ExchangeGeneration In poMsg.ExchangeGenerations

        Tracing.InfoTrace("ChartDataCacheManager.PurgeExpiredCacheGenerations(), Purging ExchangeID: {0}, Generation: {1:MM/dd/yyyy HH:mm:ss}", _expGen.ExchangeID, _expGen.Generation)

        Using cmdDeleteData As SQLiteCommand = con.CreateCommand()
          cmdDeleteData.Transaction = tranCacheData
          ' Deletes across every data type, session and id of the exchange.
          cmdDeleteData.CommandText = "DELETE FROM chart_batch_data WHERE exchange_id = @exchange_id"
          cmdDeleteData.Parameters.AddWithValue("@exchange_id", _expGen.ExchangeID)

          cmdDeleteData.ExecuteNonQuery()
        End Using

        ' Delete cached dates for this exchange
        Using cmdDeleteDates As SQLiteCommand = con.CreateCommand()
          cmdDeleteDates.Transaction = tranCacheData
          cmdDeleteDates.CommandText = "DELETE FROM chart_batch_dates WHERE exchange_id = @exchange_id"
          cmdDeleteDates.Parameters.AddWithValue("@exchange_id", _expGen.ExchangeID)

          cmdDeleteDates.ExecuteNonQuery()
        End Using

        ' Remove from active market
        Using cmdDeleteARec As SQLiteCommand = con.CreateCommand()
          cmdDeleteARec.Transaction = tranCacheData
          cmdDeleteARec.CommandText = "DELETE FROM active_market WHERE exchange_id = @exchange_id"
          cmdDeleteARec.Parameters.AddWithValue("@exchange_id", _expGen.ExchangeID)

          cmdDeleteARec.ExecuteNonQuery()
        End Using

        ' Record the generation of this exchange's cache
        Using cmdExchangeGen As SQLiteCommand = con.CreateCommand()
          cmdExchangeGen.Transaction = tranCacheData
          cmdExchangeGen.CommandText = "REPLACE INTO cache_generation VALUES (?, ?)"

          Dim pmtrExchangeID = cmdExchangeGen.CreateParameter()
          pmtrExchangeID.DbType = DbType.String
          cmdExchangeGen.Parameters.Add(pmtrExchangeID)

          Dim pmtrGeneration = cmdExchangeGen.CreateParameter()
          pmtrGeneration.DbType = DbType.String
          cmdExchangeGen.Parameters.Add(pmtrGeneration)

          pmtrExchangeID.Value = _expGen.ExchangeID
          ' Same invariant text format that CacheChartBatchData writes, so
          ' RetrieveMaxCacheGeneration can parse it.
          pmtrGeneration.Value = _expGen.Generation.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture)

          cmdExchangeGen.ExecuteNonQuery()
        End Using ' cmdExchangeGen
      Next ' Each _expGen

      tranCacheData.Commit()

    Catch ex As Exception
      Tracing.ErrorTrace("ChartDataCacheManager.PurgeExpiredCacheGenerations(),  Error: {0}", ex)
    Finally
      tranCacheData.Dispose()
      con.Dispose()
    End Try

  End Sub


  ''' <summary>
  ''' Collects the configured limit, the current file size and the free disk space into a
  ''' CacheMetrics. A failed disk query is logged and leaves DiskFreeBytes at -1.
  ''' </summary>
  Private Function GetCacheMetrics() As CacheMetrics

    Dim oMets As New CacheMetrics()
    oMets.MaxSize = ChartDataCacheManager.GetConfiguredDiskCacheLimit()
    oMets.CurrentSize = ChartDataCacheManager.GetCacheDiskSize(mCacheFile)

    Dim iLongNull As Long
    Dim iTotalBytes As Long

    Dim sRoot As String = Path.GetPathRoot(mCacheFile)
    ' The root of the cache path is queried; the fourth argument, total free bytes on the volume,
    ' fills DiskFreeBytes, and the caller-available figure is ignored.
    Dim bSuccess As Boolean = GetDiskFreeSpaceEx(sRoot, iLongNull, iTotalBytes, oMets.DiskFreeBytes)

    If bSuccess Then
      If modTrace.goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("ChartDataCacheManager::CheckCacheSize Disk Total Bytes: {0}, Free Bytes Available: {1}", iTotalBytes, oMets.DiskFreeBytes), "T4APIPlus")
    Else
      Trace.WriteLine("ChartDataCacheManager::CheckCacheSize Error reading available disk space. Placing cache in read-only mode.", "Error")
      oMets.DiskFreeBytes = -1
    End If

    Return oMets

  End Function

  ''' <summary>
  ''' Resolves the cache file path: the ChartDataCachePath setting, else a folder derived from the
  ''' DataPath setting, else a Cache folder beside the assembly. The folder is created if needed and
  ''' chart_data.dat appended; a folder that can't be created yields String.Empty.
  ''' </summary>
  Public Shared Function GetConfiguredDiskCache() As String

    Dim sCacheFile As String = ConfigurationManager.AppSettings("ChartDataCachePath")

    If sCacheFile Is Nothing OrElse sCacheFile = String.Empty Then
      sCacheFile = GetCommonAppDataPath()
    End If

    ' Try legacy path discovery if there was no config setting
    If sCacheFile Is Nothing OrElse sCacheFile = String.Empty Then
      sCacheFile = GetLegacyPath()
    End If

    ' GetFullPath resolves relative paths; the appended separator lets the file name be
    ' concatenated below.
    sCacheFile = Path.GetFullPath(sCacheFile) & Path.DirectorySeparatorChar

    If Not Directory.Exists(sCacheFile) Then
      Try
        Directory.CreateDirectory(sCacheFile)
      Catch ex As Exception
        Trace.WriteLine("ChartDataManager::GetConfiguredDiskCache Error: Unable to create folder for cache file: " & ex.ToString(), "Error")
        Return String.Empty
      End Try
    End If

    sCacheFile = sCacheFile & "chart_data.dat"
    sCacheFile = Path.GetFullPath(sCacheFile)

    Return sCacheFile

  End Function

  ''' <summary>
  ''' Returns the Cache folder beside the assembly's code base when that is a file URI, or
  ''' String.Empty for any other scheme.
  ''' </summary>
  Private Shared Function GetLegacyPath() As String

    Dim sCacheFile As String = String.Empty

    ' Cache file is stored under Codebase
    Dim ulcDirName As New Uri(System.Reflection.Assembly.GetCallingAssembly().GetName().CodeBase)
    If ulcDirName.Scheme = Uri.UriSchemeFile Then
      sCacheFile = Path.GetDirectoryName(ulcDirName.LocalPath)
    Else
      Return String.Empty
    End If

    sCacheFile = sCacheFile & Path.DirectorySeparatorChar & "Cache\"

    Return sCacheFile

  End Function


  ''' <summary>
  ''' Expands the %CommonApplicationData%, %LocalApplicationData% and %ServerType% tokens in the
  ''' DataPath setting and appends \Cache\. For example, "%LocalApplicationData%\App\%ServerType%"
  ''' with ServerType "Live" becomes the local application data folder followed by \App\Live\Cache\.
  ''' A missing or empty DataPath, or any error, returns String.Empty.
  ''' </summary>
  Private Shared Function GetCommonAppDataPath() As String

    Dim sCacheFile As String = String.Empty

    Try
      ' Load DataPath from config
      Dim sPath = ConfigurationManager.AppSettings("DataPath")
      ' A missing setting is Nothing, which VB compares equal to "", so it skips the block too.
      If sPath <> "" Then
        ' Look for special folders to replace
        sPath = sPath.Replace("%CommonApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).TrimEnd("\"c))
        sPath = sPath.Replace("%LocalApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).TrimEnd("\"c))

        Dim sServerType As String = Trim(ConfigurationManager.AppSettings("ServerType"))
        sPath = sPath.Replace("%ServerType%", sServerType)
        ' ensure trailing back slash
        sCacheFile = sPath.TrimEnd("\"c) & "\Cache\"
      End If
    Catch ex As Exception
      Tracing.ErrorTrace("ChartDataCacheManager.GetCommonAppDataPath(), Error: {0}", ex)
    End Try

    Return sCacheFile

  End Function

  ''' <summary>
  ''' Reads ChartDataCacheDiskLimit as kilobytes and returns bytes: "2048" gives 2,097,152. Missing
  ''' or non-numeric values give 5 * 1024 * 1000 = 5,120,000, and so does text that IsNumeric
  ''' accepts but Long.Parse rejects, such as "1.5".
  ''' </summary>
  Public Shared Function GetConfiguredDiskCacheLimit() As Long

    Dim sCacheFileSize As String = ConfigurationManager.AppSettings("ChartDataCacheDiskLimit")

    If sCacheFileSize Is Nothing OrElse Not IsNumeric(sCacheFileSize) Then
      Return 5 * 1024 * 1000
    End If

    Try
      Dim iK As Long = Long.Parse(sCacheFileSize)
      Return iK * 1024
    Catch ex As Exception
      Return 5 * 1024 * 1000
    End Try

  End Function

  ''' <summary>
  ''' Only the text "false", in any case, disables; a missing value or anything else counts as
  ''' enabled.
  ''' </summary>
  Public Shared Function GetConfiguredDiskCacheEnabled() As Boolean

    Dim sEnabled As String = ConfigurationManager.AppSettings("ChartDataCacheEnabled")

    If sEnabled Is Nothing OrElse sEnabled.ToLower() <> "false" Then
      Return True
    End If

    Return False

  End Function

  ''' <summary>
  ''' Length in bytes of the file, or 0 when it doesn't exist.
  ''' </summary>
  Public Shared Function GetCacheDiskSize(ByVal filename As String) As Long
    Dim fiCacheFileInfo As New FileInfo(filename)
    If fiCacheFileInfo.Exists Then
      Return fiCacheFileInfo.Length
    End If
    Return 0
  End Function

End Class
