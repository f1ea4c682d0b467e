Imports Microsoft.Data.Sqlite
''' <summary>
''' Every public method opens its own connection from the stored connection string, runs its
''' statements and disposes the connection before returning. No connection or transaction is held
''' between calls, and the connection string is the only instance state. InitializeAsync creates the
''' tables the other methods read and write, so on a new database file it has to run before them.
''' </summary>
Public Class DatabaseService
    Private ReadOnly _connectionString As String

    ''' <summary>
    ''' ReadWriteCreate makes SQLite create the file when it does not exist yet. Shared cache lets
    ''' the short-lived connections that each method opens in the same process share one page cache.
    ''' </summary>
    Public Sub New(databaseFilePath As String)
        _connectionString = New SqliteConnectionStringBuilder With {
            .DataSource = databaseFilePath,
            .Mode = SqliteOpenMode.ReadWriteCreate,
            .Cache = SqliteCacheMode.Shared
        }.ToString()
    End Sub

    ''' <summary>
    ''' Binds an item's values to the parameter names used by the INSERT and UPDATE statements
    ''' below. Segments is raised to at least 1, so 0 or -2 is stored as 1. ScheduledAt is written
    ''' as round-trip text or NULL. An ErrorMessage that is empty or only spaces becomes NULL, which
    ''' MapItem turns back into String.Empty.
    ''' </summary>
    Private Shared Sub FillItemParameters(command As SqliteCommand, item As DownloadItem)
        command.Parameters.AddWithValue("@url", item.Url)
        command.Parameters.AddWithValue("@fileName", item.FileName)
        command.Parameters.AddWithValue("@outputFolder", item.OutputFolder)
        ' Status is stored as its integer value, and every query below compares status against
        ' CInt of an enum member. The enum's numeric values must therefore stay stable for
        ' existing rows to keep their meaning.
        command.Parameters.AddWithValue("@status", CInt(item.Status))
        AddNullable(command, "@totalBytes", item.TotalBytes)
        command.Parameters.AddWithValue("@downloadedBytes", item.DownloadedBytes)
        command.Parameters.AddWithValue("@progress", item.Progress)
        ' Booleans are stored as 1 or 0; MapItem reads only 1 as True.
        command.Parameters.AddWithValue("@supportsResume", If(item.SupportsResume, 1, 0))
        command.Parameters.AddWithValue("@segments", Math.Max(item.Segments, 1))
        AddNullable(command, "@scheduledAt", If(item.ScheduledAt.HasValue, item.ScheduledAt.Value.ToString("O"), Nothing))
        AddNullable(command, "@errorMessage", If(String.IsNullOrWhiteSpace(item.ErrorMessage), Nothing, item.ErrorMessage))
        command.Parameters.AddWithValue("@createdAt", item.CreatedAt.ToString("O"))
        command.Parameters.AddWithValue("@updatedAt", item.UpdatedAt.ToString("O"))
    End Sub

    ''' <summary>
    ''' Nothing becomes DBNull.Value, so the column is written as SQL NULL rather than being left
    ''' without a value.
    ''' </summary>
    Private Shared Sub AddNullable(command As SqliteCommand, name As String, value As Object)
        command.Parameters.AddWithValue(name, If(value Is Nothing, DBNull.Value, value))
    End Sub

    ''' <summary>
    ''' Reads columns by position, so every SELECT that feeds it must list the fourteen columns in
    ''' exactly the order used in GetByIdAsync, GetByIdsAsync, GetRunnableDownloadsAsync and
    ''' GetPagedAsync. A NULL total_bytes or scheduled_at reads as no value and a NULL
    ''' error_message as String.Empty. The date columns are parsed from the round-trip text that
    ''' FillItemParameters and the update methods write.
    ''' </summary>
    Private Shared Function MapItem(reader As SqliteDataReader) As DownloadItem
        Return New DownloadItem With {
            .Id = reader.GetInt64(0),
            .Url = reader.GetString(1),
            .FileName = reader.GetString(2),
            .OutputFolder = reader.GetString(3),
            .Status = CType(reader.GetInt32(4), DownloadStatus),
            .TotalBytes = If(reader.IsDBNull(5), CType(Nothing, Long?), reader.GetInt64(5)),
            .DownloadedBytes = reader.GetInt64(6),
            .Progress = reader.GetDouble(7),
            .SupportsResume = reader.GetInt32(8) = 1,
            .Segments = reader.GetInt32(9),
            .ScheduledAt = If(reader.IsDBNull(10), CType(Nothing, DateTime?), DateTime.Parse(reader.GetString(10))),
            .ErrorMessage = If(reader.IsDBNull(11), String.Empty, reader.GetString(11)),
            .CreatedAt = DateTime.Parse(reader.GetString(12)),
            .UpdatedAt = DateTime.Parse(reader.GetString(13))
        }
    End Function

    ''' <summary>
    ''' Sets one status on many rows. Ids are de-duplicated and processed in chunks of 900, and each
    ''' chunk is updated with one IN statement; if that statement throws, the chunk is retried one
    ''' id at a time, and once every chunk has been tried the last error of such a single update is
    ''' thrown, so the caller learns that some ids were not set. There is no transaction
    ''' around the chunks, so chunks already done stay written. scheduled_at is always overwritten
    ''' and becomes NULL when scheduledAt is not given; error_message is set to NULL only when
    ''' clearError is True.
    ''' </summary>
    Public Async Function SetStatusAsync(ids As IEnumerable(Of Long), status As DownloadStatus,
        Optional clearError As Boolean = False,
        Optional scheduledAt As DateTime? = Nothing) As Task
        Dim list = ids.Distinct().ToList()
        ' An empty id list returns before any connection is opened, so nothing changes.
        If list.Count = 0 Then Return
        Dim singleError As Exception = Nothing
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            ' Each statement carries at most 900 id parameters plus three others, which stays
            ' under SQLite's long-standing default of 999 bound variables. For 2000 ids, i takes
            ' 0, 900 and 1800, giving chunks of 900, 900 and 200.
            For i = 0 To list.Count - 1 Step 900
                Dim chunk = list.Skip(i).Take(900).ToList()
                If chunk.Count = 0 Then Continue For
                Dim usedSingle = False
                Try
                    ' Parameter names are numbered by position inside the chunk, @id0 up to
                    ' @id899, so every chunk's new command reuses the same names.
                    Dim names = chunk.Select(Function(itemId, index) $"@id{index}").ToArray()
                    Using command = connection.CreateCommand()
                        ' The error_message part is spliced in as fixed SQL text: either NULL, or
                        ' the column itself, which leaves the current message unchanged. No caller
                        ' text reaches the statement string.
                        command.CommandText = $"UPDATE downloads SET status = @status, error_message = {If(clearError, "NULL", "error_message")}, scheduled_at = @scheduledAt, updated_at = @updatedAt WHERE id IN ({String.Join(", ", names)});"
                        command.Parameters.AddWithValue("@status", CInt(status))
                        AddNullable(command, "@scheduledAt", If(scheduledAt.HasValue, scheduledAt.Value.ToString("O"), Nothing))
                        command.Parameters.AddWithValue("@updatedAt", DateTime.UtcNow.ToString("O"))
                        For index = 0 To chunk.Count - 1
                            command.Parameters.AddWithValue(names(index), chunk(index))
                        Next
                        Await command.ExecuteNonQueryAsync()
                    End Using
                Catch
                    ' Any exception from building or running the batch statement switches this
                    ' chunk to the per-id path below instead of ending the method.
                    usedSingle = True
                End Try
                If usedSingle Then
                    For Each itemId In chunk
                        Try
                            Using command = connection.CreateCommand()
                                ' Same update as the batch form but limited to one id, with a
                                ' fresh updated_at taken for each row.
                                command.CommandText = $"UPDATE downloads SET status = @status, error_message = {If(clearError, "NULL", "error_message")}, scheduled_at = @scheduledAt, updated_at = @updatedAt WHERE id = @id;"
                                command.Parameters.AddWithValue("@status", CInt(status))
                                AddNullable(command, "@scheduledAt", If(scheduledAt.HasValue, scheduledAt.Value.ToString("O"), Nothing))
                                command.Parameters.AddWithValue("@updatedAt", DateTime.UtcNow.ToString("O"))
                                command.Parameters.AddWithValue("@id", itemId)
                                Await command.ExecuteNonQueryAsync()
                            End Using
                        Catch ex As Exception
                            singleError = ex
                        End Try
                    Next
                End If
            Next
        End Using
        If singleError IsNot Nothing Then Throw singleError
    End Function

    ''' <summary>
    ''' Removes all given ids with a single IN statement over the de-duplicated list, and ids that
    ''' have no row are simply not matched. An exception from the statement reaches the caller.
    ''' </summary>
    Public Async Function DeleteDownloadsAsync(ids As IEnumerable(Of Long)) As Task
        Dim list = ids.Distinct().ToList()
        If list.Count = 0 Then Return
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            Dim names = list.Select(Function(itemId, index) $"@id{index}").ToArray()
            Using command = connection.CreateCommand()
                command.CommandText = $"DELETE FROM downloads WHERE id IN ({String.Join(", ", names)});"
                For index = 0 To list.Count - 1
                    command.Parameters.AddWithValue(names(index), list(index))
                Next
                Await command.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the row with this id, mapped through MapItem, or Nothing when no row has it.
    ''' </summary>
    Public Async Function GetByIdAsync(id As Long) As Task(Of DownloadItem)
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            Using command = connection.CreateCommand()
                command.CommandText =
                    "SELECT id, url, file_name, output_folder, status, total_bytes, downloaded_bytes, progress, supports_resume, segments, scheduled_at, error_message, created_at, updated_at FROM downloads WHERE id = @id;"
                command.Parameters.AddWithValue("@id", id)
                Using reader = Await command.ExecuteReaderAsync()
                    If Await reader.ReadAsync() Then
                        Return MapItem(reader)
                    End If
                End Using
            End Using
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads several rows by id in one IN query. An empty list returns an empty result without
    ''' touching the database, and ids with no row add nothing. The SQL has no ORDER BY, so the
    ''' order of the returned items is not tied to the order of ids.
    ''' </summary>
    Public Async Function GetByIdsAsync(ids As IEnumerable(Of Long)) As Task(Of List(Of DownloadItem))
        Dim list = ids.Distinct().ToList()
        Dim items As New List(Of DownloadItem)()
        If list.Count = 0 Then Return items
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            Dim names = list.Select(Function(itemId, index) $"@id{index}").ToArray()
            Using command = connection.CreateCommand()
                command.CommandText = $"SELECT id, url, file_name, output_folder, status, total_bytes, downloaded_bytes, progress, supports_resume, segments, scheduled_at, error_message, created_at, updated_at FROM downloads WHERE id IN ({String.Join(", ", names)});"
                For index = 0 To list.Count - 1
                    command.Parameters.AddWithValue(names(index), list(index))
                Next
                Using reader = Await command.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        items.Add(MapItem(reader))
                    End While
                End Using
            End Using
        End Using
        Return items
    End Function

    ''' <summary>
    ''' Picks rows that may start now: every Queued row, plus Scheduled rows whose scheduled_at has
    ''' passed. Rows come oldest id first, at most limit of them, and limit is raised to at least 1,
    ''' so 0 acts as 1. A Scheduled row with NULL scheduled_at is never returned.
    ''' </summary>
    Public Async Function GetRunnableDownloadsAsync(limit As Integer) As Task(Of List(Of DownloadItem))
        Dim items As New List(Of DownloadItem)()
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            Using command = connection.CreateCommand()
                command.CommandText =
                    "SELECT id, url, file_name, output_folder, status, total_bytes, downloaded_bytes, progress, supports_resume, segments, scheduled_at, error_message, created_at, updated_at FROM downloads WHERE status = @queued OR (status = @scheduled AND scheduled_at IS NOT NULL AND scheduled_at <= @now) ORDER BY id ASC LIMIT @limit;"
                command.Parameters.AddWithValue("@queued", CInt(DownloadStatus.Queued))
                command.Parameters.AddWithValue("@scheduled", CInt(DownloadStatus.Scheduled))
                ' scheduled_at and @now are compared as text. The round-trip format writes year,
                ' month, day and time at fixed width, so for values written in the same form, text
                ' order follows time order.
                command.Parameters.AddWithValue("@now", DateTime.UtcNow.ToString("O"))
                command.Parameters.AddWithValue("@limit", Math.Max(limit, 1))
                Using reader = Await command.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        items.Add(MapItem(reader))
                    End While
                End Using
            End Using
        End Using
        Return items
    End Function

    ''' <summary>
    ''' Returns the ids of every row that is neither Completed nor Downloading, in ascending order.
    ''' That takes in Queued, Paused, Failed and Scheduled rows and any other stored status value.
    ''' </summary>
    Public Async Function GetNotCompletedDownloadIdsAsync() As Task(Of List(Of Long))
        Dim ids As New List(Of Long)()
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            Using command = connection.CreateCommand()
                command.CommandText =
                    "SELECT id FROM downloads WHERE status <> @completed AND status <> @downloading ORDER BY id ASC;"
                command.Parameters.AddWithValue("@completed", CInt(DownloadStatus.Completed))
                command.Parameters.AddWithValue("@downloading", CInt(DownloadStatus.Downloading))
                Using reader = Await command.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        ids.Add(reader.GetInt64(0))
                    End While
                End Using
            End Using
        End Using
        Return ids
    End Function

    ''' <summary>
    ''' True when at least one row is Queued, Downloading, Paused or Scheduled; Completed and Failed
    ''' rows never count as pending.
    ''' </summary>
    Public Async Function HasPendingWorkAsync() As Task(Of Boolean)
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            Using command = connection.CreateCommand()
                command.CommandText =
                    "SELECT COUNT(*) FROM downloads WHERE status IN (@queued, @downloading, @paused, @scheduled);"
                command.Parameters.AddWithValue("@queued", CInt(DownloadStatus.Queued))
                command.Parameters.AddWithValue("@downloading", CInt(DownloadStatus.Downloading))
                command.Parameters.AddWithValue("@paused", CInt(DownloadStatus.Paused))
                command.Parameters.AddWithValue("@scheduled", CInt(DownloadStatus.Scheduled))
                Return Convert.ToInt32(Await command.ExecuteScalarAsync()) > 0
            End Using
        End Using
    End Function

    ''' <summary>
    ''' ExecuteScalar gives Nothing when no row has this key and DBNull when the stored value is
    ''' NULL. DBNull.ToString is empty, so both cases come back as String.Empty, and a caller cannot
    ''' tell a missing key from an empty value.
    ''' </summary>
    Public Async Function GetSettingAsync(key As String) As Task(Of String)
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            Using command = connection.CreateCommand()
                command.CommandText = "SELECT setting_value FROM app_settings WHERE setting_key = @key;"
                command.Parameters.AddWithValue("@key", key)
                Dim value = Await command.ExecuteScalarAsync()
                Return If(value?.ToString(), String.Empty)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Upsert: the first save inserts the key, and later saves replace setting_value through
    ''' excluded, which names the row the INSERT tried to add. A value of Nothing is stored as NULL
    ''' and reads back as String.Empty through GetSettingAsync.
    ''' </summary>
    Public Async Function SaveSettingAsync(key As String, value As String) As Task
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            Using command = connection.CreateCommand()
                command.CommandText =
                    "INSERT INTO app_settings (setting_key, setting_value) VALUES (@key, @value) " &
                    "ON CONFLICT(setting_key) DO UPDATE SET setting_value = excluded.setting_value;"
                command.Parameters.AddWithValue("@key", key)
                AddNullable(command, "@value", value)
                Await command.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Prepares the database in three ordered steps. It creates both tables if they are absent,
    ''' moves every Downloading, Queued or Scheduled row to Paused, then writes the two settings
    ''' where they are missing.
    ''' Because of the status reset, GetRunnableDownloadsAsync returns nothing right after this
    ''' until some row is set to Queued or Scheduled again.
    ''' </summary>
    Public Async Function InitializeAsync() As Task
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            ' total_bytes, scheduled_at and error_message are the only nullable columns, matching
            ' the places where FillItemParameters and MapItem handle NULL. Dates are TEXT holding
            ' round-trip strings.
            Dim downloads =
                "
CREATE TABLE IF NOT EXISTS downloads (
    id INTEGER PRIMARY KEY AUTOINCREMENT,
    url TEXT NOT NULL,
    file_name TEXT NOT NULL,
    output_folder TEXT NOT NULL,
    status INTEGER NOT NULL,
    total_bytes INTEGER NULL,
    downloaded_bytes INTEGER NOT NULL DEFAULT 0,
    progress REAL NOT NULL DEFAULT 0,
    supports_resume INTEGER NOT NULL DEFAULT 0,
    segments INTEGER NOT NULL DEFAULT 1,
    scheduled_at TEXT NULL,
    error_message TEXT NULL,
    created_at TEXT NOT NULL,
    updated_at TEXT NOT NULL
);"
            Dim settings =
                "
CREATE TABLE IF NOT EXISTS app_settings (
    setting_key TEXT PRIMARY KEY,
    setting_value TEXT NULL
);"
            Using command = connection.CreateCommand()
                ' Both CREATE statements run in one command. IF NOT EXISTS makes this a no-op on
                ' an existing file, so existing rows and settings survive, and an existing table
                ' is left as it is even if its columns differ.
                command.CommandText = downloads & Environment.NewLine & settings
                Await command.ExecuteNonQueryAsync()
            End Using
            ' Has to run after the tables exist. The statement matches PauseAllAsync: only status
            ' and updated_at change, and scheduled times are kept.
            Using command = connection.CreateCommand()
                command.CommandText =
                    "UPDATE downloads SET status = @paused, updated_at = @updatedAt " &
                    "WHERE status IN (@downloading, @queued, @scheduled);"
                command.Parameters.AddWithValue("@paused", CInt(DownloadStatus.Paused))
                command.Parameters.AddWithValue("@downloading", CInt(DownloadStatus.Downloading))
                command.Parameters.AddWithValue("@queued", CInt(DownloadStatus.Queued))
                command.Parameters.AddWithValue("@scheduled", CInt(DownloadStatus.Scheduled))
                command.Parameters.AddWithValue("@updatedAt", DateTime.UtcNow.ToString("O"))
                Await command.ExecuteNonQueryAsync()
            End Using
            ' Each call opens a second connection through SaveSettingAsync while this one is still
            ' open. The settings table already exists because the CREATE above ran first. Only a
            ' setting that is not stored yet gets its default, so the user's own values survive.
            If String.IsNullOrWhiteSpace(Await GetSettingAsync("max_concurrent")) Then Await SaveSettingAsync("max_concurrent", "3")
            If String.IsNullOrWhiteSpace(Await GetSettingAsync("post_action")) Then Await SaveSettingAsync("post_action", "0")
        End Using
    End Function

    ''' <summary>
    ''' Moves every Downloading, Queued and Scheduled row to Paused in one statement with one shared
    ''' updated_at. Paused, Completed and Failed rows are untouched, and scheduled_at is kept.
    ''' </summary>
    Public Async Function PauseAllAsync() As Task
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            Using command = connection.CreateCommand()
                command.CommandText =
                    "UPDATE downloads SET status = @paused, updated_at = @updatedAt " &
                    "WHERE status IN (@downloading, @queued, @scheduled);"
                command.Parameters.AddWithValue("@paused", CInt(DownloadStatus.Paused))
                command.Parameters.AddWithValue("@downloading", CInt(DownloadStatus.Downloading))
                command.Parameters.AddWithValue("@queued", CInt(DownloadStatus.Queued))
                command.Parameters.AddWithValue("@scheduled", CInt(DownloadStatus.Scheduled))
                command.Parameters.AddWithValue("@updatedAt", DateTime.UtcNow.ToString("O"))
                Await command.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns one page of rows, newest id first, together with the count of all rows that match
    ''' the same filter. pageIndex counts from 1, and both pageIndex and pageSize are raised to at
    ''' least 1, so pageIndex 0 acts as page 1.
    ''' </summary>
    Public Async Function GetPagedAsync(statusFilter As String, pageIndex As Integer, pageSize As Integer,
        Optional searchTerm As String = "") As Task(Of PagedResult(Of DownloadItem))
        Dim result As New PagedResult(Of DownloadItem) With {
            .PageIndex = Math.Max(pageIndex, 1),
            .PageSize = Math.Max(pageSize, 1)
        }
        Dim conditions As New List(Of String)()
        Dim statusValue As Integer? = Nothing
        ' searchTerm must not be Nothing, since Trim is called on it directly; the default is an
        ' empty string.
        Dim normalizedSearch = searchTerm.Trim()
        ' An empty or whitespace filter, or "All" in any case, means no status filter. Otherwise
        ' the text must be a DownloadStatus member name, matched ignoring case, so "paused"
        ' selects Paused. An unknown name makes Enum.Parse throw before any connection is opened.
        If Not String.IsNullOrWhiteSpace(statusFilter) AndAlso Not statusFilter.Equals("All", StringComparison.OrdinalIgnoreCase) Then
            conditions.Add("status = @status")
            statusValue = CInt([Enum].Parse(GetType(DownloadStatus), statusFilter, True))
        End If
        If Not String.IsNullOrWhiteSpace(normalizedSearch) Then
            ' The trimmed term is wrapped as %term% so it matches anywhere in the file name, URL
            ' or error message, and NULL messages are compared as empty text. A % or _ in the term
            ' acts as a LIKE wildcard, and SQLite's LIKE ignores case for ASCII letters.
            conditions.Add("(file_name LIKE @search OR url LIKE @search OR IFNULL(error_message, '') LIKE @search)")
        End If
        ' The same WHERE text goes into both queries, so TotalCount and the page's rows describe
        ' the same set. Each command has its own parameter list, so the parameters are added to
        ' each one separately.
        Dim where = If(conditions.Count > 0, " WHERE " & String.Join(" AND ", conditions) & " ", String.Empty)
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            Using command = connection.CreateCommand()
                ' Counting before paging lets the caller work out the number of pages; for
                ' example, 45 matches at page size 20 give 3 pages.
                command.CommandText = "SELECT COUNT(*) FROM downloads" & where & ";"
                If statusValue.HasValue Then command.Parameters.AddWithValue("@status", statusValue.Value)
                If Not String.IsNullOrWhiteSpace(normalizedSearch) Then
                    command.Parameters.AddWithValue("@search", $"%{normalizedSearch}%")
                End If
                result.TotalCount = Convert.ToInt32(Await command.ExecuteScalarAsync())
            End Using
            Using command = connection.CreateCommand()
                command.CommandText =
                    "SELECT id, url, file_name, output_folder, status, total_bytes, downloaded_bytes, progress, supports_resume, segments, scheduled_at, error_message, created_at, updated_at FROM downloads" &
                    where & " ORDER BY id DESC LIMIT @limit OFFSET @offset;"
                command.Parameters.AddWithValue("@limit", result.PageSize)
                ' Skips the earlier pages; pageIndex 3 with pageSize 20 gives OFFSET 40, which
                ' returns rows 41 to 60 of the filtered list.
                command.Parameters.AddWithValue("@offset", (result.PageIndex - 1) * result.PageSize)
                If statusValue.HasValue Then command.Parameters.AddWithValue("@status", statusValue.Value)
                If Not String.IsNullOrWhiteSpace(normalizedSearch) Then
                    command.Parameters.AddWithValue("@search", $"%{normalizedSearch}%")
                End If
                Using reader = Await command.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        result.Items.Add(MapItem(reader))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Counts rows per status with one GROUP BY. TotalCount sums every group, including status
    ''' values with no case below, so it can exceed the sum of the six named counts. A status that
    ''' has no rows is not assigned here.
    ''' </summary>
    Public Async Function GetDashboardStatsAsync() As Task(Of DashboardStats)
        Dim stats As New DashboardStats()
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            Using command = connection.CreateCommand()
                command.CommandText = "SELECT status, COUNT(*) FROM downloads GROUP BY status;"
                Using reader = Await command.ExecuteReaderAsync()
                    While Await reader.ReadAsync()
                        Dim status = CType(reader.GetInt32(0), DownloadStatus)
                        Dim count = reader.GetInt32(1)
                        stats.TotalCount += count
                        Select Case status
                            Case DownloadStatus.Queued
                                stats.QueuedCount = count
                            Case DownloadStatus.Downloading
                                stats.DownloadingCount = count
                            Case DownloadStatus.Paused
                                stats.PausedCount = count
                            Case DownloadStatus.Completed
                                stats.CompletedCount = count
                            Case DownloadStatus.Failed
                                stats.FailedCount = count
                            Case DownloadStatus.Scheduled
                                stats.ScheduledCount = count
                        End Select
                    End While
                End Using
            End Using
        End Using
        Return stats
    End Function

    ''' <summary>
    ''' Inserts the item and returns the new row id. Both statements run in one command on one
    ''' connection, and ExecuteScalar yields the value from the SELECT, so last_insert_rowid reports
    ''' this insert's id. item.Id is not written; the id comes from AUTOINCREMENT.
    ''' </summary>
    Public Async Function AddDownloadAsync(item As DownloadItem) As Task(Of Long)
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            Using command = connection.CreateCommand()
                command.CommandText =
                    "INSERT INTO downloads (url, file_name, output_folder, status, total_bytes, downloaded_bytes, progress, " &
                    "supports_resume, segments, scheduled_at, error_message, created_at, updated_at) " &
                    "VALUES (@url, @fileName, @outputFolder, @status, @totalBytes, @downloadedBytes, @progress, " &
                    "@supportsResume, @segments, @scheduledAt, @errorMessage, @createdAt, @updatedAt);" &
                    "SELECT last_insert_rowid();"
                FillItemParameters(command, item)
                Return CLng(Await command.ExecuteScalarAsync())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Inserts all items inside one transaction and returns the number of rows inserted, one per
    ''' item. If any insert throws, the transaction is disposed without a commit and none of the
    ''' items are kept. An empty sequence commits and returns 0.
    ''' </summary>
    Public Async Function BulkInsertAsync(items As IEnumerable(Of DownloadItem)) As Task(Of Integer)
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            Using transaction = connection.BeginTransaction()
                Dim inserted = 0
                For Each item In items
                    Using command = connection.CreateCommand()
                        ' Microsoft.Data.Sqlite requires a command on a connection with a pending
                        ' transaction to name that transaction, so each command is enlisted before
                        ' it runs.
                        command.Transaction = transaction
                        command.CommandText =
                            "INSERT INTO downloads (url, file_name, output_folder, status, total_bytes, downloaded_bytes, progress, " &
                            "supports_resume, segments, scheduled_at, error_message, created_at, updated_at) " &
                            "VALUES (@url, @fileName, @outputFolder, @status, @totalBytes, @downloadedBytes, @progress, " &
                            "@supportsResume, @segments, @scheduledAt, @errorMessage, @createdAt, @updatedAt);"
                        FillItemParameters(command, item)
                        inserted += Await command.ExecuteNonQueryAsync()
                    End Using
                Next
                transaction.Commit()
                Return inserted
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Rewrites every column of the row whose id equals item.Id except id and created_at.
    ''' updated_at takes item.UpdatedAt as given rather than the current time. When no row has that
    ''' id, nothing changes and no error is raised.
    ''' </summary>
    Public Async Function UpdateDownloadAsync(item As DownloadItem) As Task
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            Using command = connection.CreateCommand()
                command.CommandText =
                    "UPDATE downloads SET url = @url, file_name = @fileName, output_folder = @outputFolder, status = @status, " &
                    "total_bytes = @totalBytes, downloaded_bytes = @downloadedBytes, progress = @progress, " &
                    "supports_resume = @supportsResume, segments = @segments, scheduled_at = @scheduledAt, " &
                    "error_message = @errorMessage, updated_at = @updatedAt " &
                    "WHERE id = @id;"
                FillItemParameters(command, item)
                command.Parameters.AddWithValue("@id", item.Id)
                Await command.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Writes the fields that change while a transfer runs and leaves url, file name, folder,
    ''' schedule and created_at alone. updated_at is set to the current UTC time, and a totalBytes
    ''' of Nothing stores NULL. A blank errorMessage stores NULL, so a run that reports no error
    ''' clears the previous message.
    ''' </summary>
    Public Async Function UpdateRuntimeStateAsync(id As Long, status As DownloadStatus, downloadedBytes As Long,
        totalBytes As Long?, progress As Double, supportsResume As Boolean, segments As Integer,
        errorMessage As String) As Task
        Using connection = New SqliteConnection(_connectionString)
            Await connection.OpenAsync()
            Using command = connection.CreateCommand()
                command.CommandText =
                    "UPDATE downloads SET status = @status, downloaded_bytes = @downloadedBytes, " &
                    "total_bytes = @totalBytes, progress = @progress, supports_resume = @supportsResume, " &
                    "segments = @segments, error_message = @errorMessage, updated_at = @updatedAt WHERE id = @id;"
                command.Parameters.AddWithValue("@id", id)
                command.Parameters.AddWithValue("@status", CInt(status))
                command.Parameters.AddWithValue("@downloadedBytes", downloadedBytes)
                AddNullable(command, "@totalBytes", totalBytes)
                command.Parameters.AddWithValue("@progress", progress)
                command.Parameters.AddWithValue("@supportsResume", If(supportsResume, 1, 0))
                command.Parameters.AddWithValue("@segments", segments)
                AddNullable(command, "@errorMessage",
                    If(String.IsNullOrWhiteSpace(errorMessage), Nothing, errorMessage))
                command.Parameters.AddWithValue("@updatedAt", DateTime.UtcNow.ToString("O"))
                Await command.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function
End Class
