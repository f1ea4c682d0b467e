Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.IO
Imports System.Threading

''' <summary>
''' Runs the download lifecycle. A timer-driven dispatch pass pulls runnable rows from the
''' repository, up to the concurrency limit. Each row runs on its own task with a
''' CancellationTokenSource tracked in _activeDownloads. When a task completes, is canceled or
''' fails, it writes its final state, frees its slot and starts another dispatch pass.
''' </summary>
Public Class DownloadManager
    Private ReadOnly _repository As DatabaseService
    Private ReadOnly _httpClient As HttpClient
    ''' <summary>
    ''' Maps a download id to the token source of its running task, and its Count is what the
    ''' concurrency limit is measured against. Every read or write goes through _activeLock.
    ''' ProcessDownloadAsync removes its own entry when it finishes, and StopAsync clears them all
    ''' at once.
    ''' </summary>
    Private ReadOnly _activeDownloads As New Dictionary(Of Long, CancellationTokenSource)()
    ''' <summary>
    ''' Allows only one repository runtime-state write at a time, because segment tasks and the
    ''' single-stream copy loop report progress from parallel tasks.
    ''' </summary>
    Private ReadOnly _stateWriteLock As New SemaphoreSlim(1, 1)
    Private ReadOnly _activeLock As New Object()
    Private _dispatchTimer As Threading.Timer
    ''' <summary>
    ''' A 0/1 flag swapped with Interlocked, so that timer ticks and completion-triggered calls
    ''' never run two dispatch passes at the same moment.
    ''' </summary>
    Private _isDispatching As Integer
    ''' <summary>
    ''' Stays 3 until InitializeAsync reads the stored setting. Every assignment path clamps it to
    ''' the range 1 to 10.
    ''' </summary>
    Private _maxConcurrent As Integer = 3
    ''' <summary>
    ''' Each download gets its own subfolder under this root, named by its id (see GetTempFolder).
    ''' </summary>
    Private _tempRootFolder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "BIDM", "Temp")

    ''' <summary>
    ''' Carries no payload and can be raised from thread-pool threads, so handlers must re-read
    ''' state and marshal to the UI thread themselves.
    ''' </summary>
    Public Event DownloadsChanged()

    Public Sub New(repository As DatabaseService)
        _repository = repository
        _httpClient = New HttpClient() With {
            .Timeout = TimeSpan.FromMinutes(30)
        }
        _httpClient.DefaultRequestHeaders.UserAgent.ParseAdd("IDMClone/1.0")
    End Sub

    ''' <summary>
    ''' Loads the stored settings and should run before Start. For example, a stored "25" becomes
    ''' 10, "0" becomes 1, and a missing or non-numeric value becomes 3.
    ''' </summary>
    Public Async Function InitializeAsync() As Task
        Dim value = Await _repository.GetSettingAsync("max_concurrent")
        ' TryParse writes straight into the field and sets it to 0 on failure, which is why the
        ' Else branch must restore 3.
        If Integer.TryParse(value, _maxConcurrent) Then
            _maxConcurrent = Math.Max(1, Math.Min(_maxConcurrent, 10))
        Else
            _maxConcurrent = 3
        End If

        Dim tempValue = Await _repository.GetSettingAsync("temp_folder")
        If Not String.IsNullOrWhiteSpace(tempValue) Then
            _tempRootFolder = tempValue.Trim()
        End If

        ' Creates the root up front so that per-download subfolders can later be created beneath
        ' it.
        IO.Directory.CreateDirectory(_tempRootFolder)
    End Function

    Public Sub Start()
        If _dispatchTimer Is Nothing Then
            ' The first tick comes after 1 second and then every 1.5 seconds, on thread-pool
            ' threads. The Nothing check stops a second Start from creating a second timer.
            _dispatchTimer = New Threading.Timer(AddressOf DispatchTimerCallback, Nothing, 1000, 1500)
        End If
    End Sub

    ''' <summary>
    ''' Disposes the timer first so no new pass begins, then cancels every running download. Each
    ''' canceled task catches the cancellation and writes Paused itself, and its own dispatch pass
    ''' starts nothing until Start runs again.
    ''' </summary>
    Public Async Function StopAsync() As Task
        If _dispatchTimer IsNot Nothing Then
            _dispatchTimer.Dispose()
            _dispatchTimer = Nothing
        End If

        Dim activeTokenSources As List(Of CancellationTokenSource)
        SyncLock _activeLock
            ' Takes a snapshot and clears the map inside the lock, then cancels outside it, so
            ' token callbacks never run while _activeLock is held.
            activeTokenSources = _activeDownloads.Values.ToList()
            _activeDownloads.Clear()
        End SyncLock

        For Each cts In activeTokenSources
            cts.Cancel()
            ' Because the map was already cleared, the cleanup in ProcessDownloadAsync finds no
            ' entry and does not dispose this source a second time.
            cts.Dispose()
        Next
    End Function

    Public Function GetMaxConcurrent() As Integer
        Return _maxConcurrent
    End Function

    ''' <summary>
    ''' Clamps the value (0 becomes 1, 12 becomes 10), persists it, then dispatches at once so a
    ''' raised limit fills its new slots without waiting for a tick. Lowering the limit stops
    ''' nothing that is running; it only makes LaunchDownload refuse new starts.
    ''' </summary>
    Public Async Function SetMaxConcurrentAsync(value As Integer) As Task
        _maxConcurrent = Math.Max(1, Math.Min(value, 10))
        Await _repository.SaveSettingAsync("max_concurrent", _maxConcurrent.ToString())
        RaiseEvent DownloadsChanged()
        Await DispatchQueuedDownloadsAsync()
    End Function

    ''' <summary>
    ''' Stored as the enum's integer text. ExecutePostActionIfNeededAsync reads it back on every
    ''' dispatch pass.
    ''' </summary>
    Public Async Function SetPostActionAsync(action As SchedulerPostAction) As Task
        Await _repository.SaveSettingAsync("post_action", CInt(action).ToString())
        RaiseEvent DownloadsChanged()
    End Function

    ''' <summary>
    ''' Blank input is ignored. The folder is created before the setting is saved, so a path that
    ''' cannot be created throws and is not stored.
    ''' </summary>
    Public Async Function SetTempFolderAsync(path As String) As Task
        If String.IsNullOrWhiteSpace(path) Then
            Return
        End If

        _tempRootFolder = path.Trim()
        IO.Directory.CreateDirectory(_tempRootFolder)
        Await _repository.SaveSettingAsync("temp_folder", _tempRootFolder)
    End Function

    ''' <summary>
    ''' A missing or non-numeric setting yields None.
    ''' </summary>
    Public Async Function GetPostActionAsync() As Task(Of SchedulerPostAction)
        Dim value = Await _repository.GetSettingAsync("post_action")
        Dim actionValue As Integer
        If Integer.TryParse(value, actionValue) Then
            Return CType(actionValue, SchedulerPostAction)
        End If

        Return SchedulerPostAction.None
    End Function

    ''' <summary>
    ''' After the rows are marked Queued, an immediate dispatch pass starts them if slots are free,
    ''' instead of waiting for the next timer tick.
    ''' </summary>
    Public Async Function QueueDownloadsAsync(ids As IEnumerable(Of Long)) As Task
        Await _repository.SetStatusAsync(ids, DownloadStatus.Queued, True, Nothing)
        RaiseEvent DownloadsChanged()
        Await DispatchQueuedDownloadsAsync()
    End Function

    ''' <summary>
    ''' Resuming simply re-queues the rows. The download methods then measure the .part files
    ''' already on disk and continue from them.
    ''' </summary>
    Public Async Function ResumeDownloadsAsync(ids As IEnumerable(Of Long)) As Task
        Await QueueDownloadsAsync(ids)
    End Function

    Public Async Function RetryDownloadsAsync(ids As IEnumerable(Of Long)) As Task
        Await QueueDownloadsAsync(ids)
    End Function

    ''' <summary>
    ''' Running ids get a cancellation request and ids that are not running are only marked Paused.
    ''' A canceled task also writes Paused when it stops, so the two writes agree. The entry stays
    ''' in _activeDownloads until that task's own cleanup removes it.
    ''' </summary>
    Public Async Function PauseDownloadsAsync(ids As IEnumerable(Of Long)) As Task
        Dim distinctIds = ids.Distinct().ToList()
        If distinctIds.Count = 0 Then
            Return
        End If

        SyncLock _activeLock
            For Each id In distinctIds
                If _activeDownloads.ContainsKey(id) Then
                    _activeDownloads(id).Cancel()
                End If
            Next
        End SyncLock

        Await _repository.SetStatusAsync(distinctIds, DownloadStatus.Paused, False, Nothing)
        RaiseEvent DownloadsChanged()
    End Function

    ''' <summary>
    ''' The local time is stored as UTC. Nothing is dispatched here, so a Scheduled row can only
    ''' start once the repository's GetRunnableDownloadsAsync returns it.
    ''' </summary>
    Public Async Function ScheduleDownloadsAsync(ids As IEnumerable(Of Long), scheduledAtLocal As DateTime) As Task
        Await _repository.SetStatusAsync(ids, DownloadStatus.Scheduled, True, scheduledAtLocal.ToUniversalTime())
        RaiseEvent DownloadsChanged()
    End Function

    ''' <summary>
    ''' The order matters: pause first so running tasks stop appending to their part files, wait
    ''' until those tasks have ended and closed them, then delete the temp folders, then the rows.
    ''' DeleteArtifacts removes only the temp folder, not a completed destination file.
    ''' </summary>
    Public Async Function DeleteDownloadsAsync(ids As IEnumerable(Of Long)) As Task
        Dim distinctIds = ids.Distinct().ToList()
        If distinctIds.Count = 0 Then
            Return
        End If

        Await PauseDownloadsAsync(distinctIds)
        Do
            SyncLock _activeLock
                If Not distinctIds.Any(Function(id) _activeDownloads.ContainsKey(id)) Then Exit Do
            End SyncLock
            Await Task.Delay(100)
        Loop
        Dim items = Await _repository.GetByIdsAsync(distinctIds)
        For Each item In items
            DeleteArtifacts(item)
        Next

        Await _repository.DeleteDownloadsAsync(distinctIds)
        RaiseEvent DownloadsChanged()
    End Function

    ''' <summary>
    ''' Timer callbacks cannot return a Task, so this is fire-and-forget. Overlapping ticks are
    ''' handled by the _isDispatching guard, and a pass that throws is tried again on the next tick.
    ''' </summary>
    Private Async Sub DispatchTimerCallback(state As Object)
        Try
            Await DispatchQueuedDownloadsAsync()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Example: with a limit of 3 and 1 active download, it asks the repository for up to 2
    ''' runnable rows. The post action is checked on every pass, so it fires on the first pass after
    ''' the last download ends.
    ''' </summary>
    Private Async Function DispatchQueuedDownloadsAsync() As Task
        ' A stopped manager starts nothing until Start creates the timer again.
        If _dispatchTimer Is Nothing Then
            Return
        End If
        ' A pass that is already running makes this call return immediately instead of waiting.
        ' Any work it skips is picked up by the next tick, at most 1.5 seconds later.
        If Interlocked.Exchange(_isDispatching, 1) = 1 Then
            Return
        End If

        Try
            Dim availableSlots As Integer
            SyncLock _activeLock
                availableSlots = Math.Max(0, _maxConcurrent - _activeDownloads.Count)
            End SyncLock

            If availableSlots > 0 Then
                Dim runnable = Await _repository.GetRunnableDownloadsAsync(availableSlots)
                For Each item In runnable
                    LaunchDownload(item)
                Next
            End If

            Await ExecutePostActionIfNeededAsync()
        Finally
            Interlocked.Exchange(_isDispatching, 0)
        End Try
    End Function

    ''' <summary>
    ''' Checks again under the lock, because the count may have changed since the slots were
    ''' calculated and an id that is already running must not start twice.
    ''' </summary>
    Private Sub LaunchDownload(item As DownloadItem)
        SyncLock _activeLock
            If _activeDownloads.ContainsKey(item.Id) OrElse _activeDownloads.Count >= _maxConcurrent Then
                Return
            End If

            Dim cts As New CancellationTokenSource()
            _activeDownloads.Add(item.Id, cts)
            ' The entry is added before the task starts so a pause can cancel it at once. The task
            ' is not awaited; ProcessDownloadAsync records its own errors and frees its own slot.
            Task.Run(Function() ProcessDownloadAsync(item.Id, cts))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reloads the row, fixes its file name, probes the server, marks it Downloading, downloads by
    ''' segments or as one stream, then marks it Completed. Cancellation turns into Paused and any
    ''' other exception into Failed with its message. Afterwards the slot is freed and another
    ''' dispatch pass starts.
    ''' </summary>
    Private Async Function ProcessDownloadAsync(downloadId As Long, cts As CancellationTokenSource) As Task
        Dim wasCanceled As Boolean = False
        Dim failureMessage As String = Nothing

        Try
            Dim item = Await _repository.GetByIdAsync(downloadId)
            If item Is Nothing Then
                Exit Try
            End If

            Dim storedFileName = item.FileName
            item.FileName = EnsureFileName(item)
            item.UpdatedAt = DateTime.UtcNow
            ' The file name is saved before any network traffic, so the list can show it while the
            ' probe runs. A name that was not stored is blank again for the probe, so the server's
            ' Content-Disposition name wins over the URL's, and the chosen name is saved.
            Await _repository.UpdateDownloadAsync(item)
            If String.IsNullOrWhiteSpace(storedFileName) Then item.FileName = String.Empty

            Dim probe = Await ProbeDownloadAsync(item, cts.Token)
            item.SupportsResume = probe.SupportsRanges
            item.TotalBytes = probe.TotalBytes
            item.FileName = If(String.IsNullOrWhiteSpace(item.FileName), probe.SuggestedFileName, item.FileName)
            If String.IsNullOrWhiteSpace(storedFileName) Then Await _repository.UpdateDownloadAsync(item)
            Await PersistRuntimeStateAsync(item.Id, DownloadStatus.Downloading, item.DownloadedBytes, item.TotalBytes, item.Progress, item.SupportsResume, Math.Max(item.Segments, 1), String.Empty)

            ' Example: a 50 MiB file whose server advertises byte ranges goes multi-part with 2
            ' segments. A 3 MiB file, an unknown length or no range support goes through the
            ' single stream.
            If probe.SupportsRanges AndAlso probe.TotalBytes.HasValue AndAlso probe.TotalBytes.Value >= (4L * 1024L * 1024L) Then
                Dim segmentCount = DetermineSegmentCount(probe.TotalBytes.Value)
                Await DownloadMultiPartAsync(item, probe, segmentCount, cts.Token)
            Else
                Await DownloadSinglePartAsync(item, probe, cts.Token)
            End If

            ' Progress is forced to 100. If the server never reported a length, the byte count
            ' falls back to the count stored during the transfer.
            Await PersistRuntimeStateAsync(item.Id, DownloadStatus.Completed, If(probe.TotalBytes, Await GetDownloadedBytesAsync(item.Id)), probe.TotalBytes, 100, item.SupportsResume, item.Segments, String.Empty)
        Catch ex As OperationCanceledException
            wasCanceled = True
        Catch ex As Exception
            failureMessage = ex.Message
        End Try

        If wasCanceled Then
            ' Re-reads the row so that Paused keeps the last counters persisted during the
            ' transfer, not the stale values in the local item.
            Dim item = Await _repository.GetByIdAsync(downloadId)
            If item IsNot Nothing Then
                Await PersistRuntimeStateAsync(downloadId, DownloadStatus.Paused, item.DownloadedBytes, item.TotalBytes, item.Progress, item.SupportsResume, Math.Max(item.Segments, 1), String.Empty)
            End If
        ElseIf Not String.IsNullOrWhiteSpace(failureMessage) Then
            Await PersistFailureAsync(downloadId, failureMessage)
        End If

        ' The entry is removed unless StopAsync already cleared the map.
        SyncLock _activeLock
            If _activeDownloads.ContainsKey(downloadId) Then
                _activeDownloads(downloadId).Dispose()
                _activeDownloads.Remove(downloadId)
            End If
        End SyncLock

        RaiseEvent DownloadsChanged()
        ' Fills the freed slot right away.
        Await DispatchQueuedDownloadsAsync()
    End Function

    ''' <summary>
    ''' Tries HEAD first. Any exception or non-success status from HEAD is swallowed, and the method
    ''' falls back to a GET. Only the headers of that GET are read before the response is disposed.
    ''' A failing GET propagates and fails the download.
    ''' </summary>
    Private Async Function ProbeDownloadAsync(item As DownloadItem, cancellationToken As CancellationToken) As Task(Of DownloadProbeResult)
        Dim result As New DownloadProbeResult() With {
            .SuggestedFileName = EnsureFileName(item),
            .SupportsRanges = False,
            .TotalBytes = item.TotalBytes
        }

        Using headRequest As New HttpRequestMessage(HttpMethod.Head, item.Url)
            Try
                Using response = Await _httpClient.SendAsync(headRequest, HttpCompletionOption.ResponseHeadersRead, cancellationToken)
                    If response.IsSuccessStatusCode Then
                        result.TotalBytes = response.Content.Headers.ContentLength
                        ' After a successful HEAD, range support is decided only by an
                        ' "Accept-Ranges: bytes" header.
                        result.SupportsRanges = response.Headers.AcceptRanges.Contains("bytes")
                        result.SuggestedFileName = GetSuggestedFileName(response.Content.Headers.ContentDisposition, item.Url, item.FileName)
                        Return result
                    End If
                End Using
            Catch
            End Try
        End Using

        Using getProbe As New HttpRequestMessage(HttpMethod.Get, item.Url)
            Using response = Await _httpClient.SendAsync(getProbe, HttpCompletionOption.ResponseHeadersRead, cancellationToken)
                response.EnsureSuccessStatusCode()
                result.TotalBytes = response.Content.Headers.ContentLength
                ' On the GET fallback, a Content-Range header also counts as range support.
                result.SupportsRanges = response.Headers.AcceptRanges.Contains("bytes") OrElse response.Content.Headers.ContentRange IsNot Nothing
                result.SuggestedFileName = GetSuggestedFileName(response.Content.Headers.ContentDisposition, item.Url, item.FileName)
            End Using
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Mutable because DownloadSinglePartAsync fills in TotalBytes after the probe.
    ''' </summary>
    Private Class DownloadProbeResult
        Public Property SupportsRanges As Boolean
        Public Property TotalBytes As Long?
        Public Property SuggestedFileName As String = String.Empty
    End Class

    ''' <summary>
    ''' A class, not a local, so that every segment task shares one counter by reference and updates
    ''' it with Interlocked.
    ''' </summary>
    Private Class AggregateProgress
        Public TotalDownloaded As Long
    End Class

    ''' <summary>
    ''' Streams the body into single.part inside the download's temp folder, appending to whatever
    ''' is already there, then moves the file to DestinationPath.
    ''' </summary>
    Private Async Function DownloadSinglePartAsync(item As DownloadItem, probe As DownloadProbeResult, cancellationToken As CancellationToken) As Task
        item.Segments = 1
        Dim targetPath = item.DestinationPath
        Dim tempFolder = GetTempFolder(item)
        IO.Directory.CreateDirectory(tempFolder)
        Dim partPath = IO.Path.Combine(tempFolder, "single.part")
        ' The length of the existing part file is the resume offset. For example, 1,000,000 bytes
        ' on disk leads to a request for "Range: bytes=1000000-".
        Dim initialOffset = If(IO.File.Exists(partPath), New IO.FileInfo(partPath).Length, 0L)

        Using request As New HttpRequestMessage(HttpMethod.Get, item.Url)
            If probe.SupportsRanges AndAlso initialOffset > 0 Then
                request.Headers.Range = New RangeHeaderValue(initialOffset, Nothing)
            ElseIf initialOffset > 0 Then
                initialOffset = 0
                IO.File.Delete(partPath)
            End If

            Using response = Await _httpClient.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, cancellationToken)
                ' A 200 reply to a ranged request means the server sent the whole body, so the
                ' partial file is dropped and writing starts again from zero.
                If request.Headers.Range IsNot Nothing AndAlso response.StatusCode = HttpStatusCode.OK Then
                    initialOffset = 0
                    If IO.File.Exists(partPath) Then
                        IO.File.Delete(partPath)
                    End If
                End If

                response.EnsureSuccessStatusCode()
                ' A length already known from the probe wins over this response's Content-Length.
                probe.TotalBytes = If(probe.TotalBytes, response.Content.Headers.ContentLength)
                Using source = Await response.Content.ReadAsStreamAsync()
                    ' Append mode places new bytes after any existing data, or creates the file if
                    ' it was just deleted.
                    Using destination As New IO.FileStream(partPath, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read, 65536, True)
                        Await CopyStreamWithProgressAsync(item, source, destination, initialOffset, probe.TotalBytes, probe.SupportsRanges, 1, cancellationToken)
                    End Using
                End Using
            End Using
        End Using

        ' Runs only after the streams are disposed, so the part file is no longer locked when it
        ' is moved.
        CompleteFile(partPath, targetPath)

    End Function

    ''' <summary>
    ''' Splits the file into equal byte ranges, with the last segment taking the remainder. Example:
    ''' 10,000,001 bytes in 2 segments gives segmentSize 5,000,000, so segment_00 covers 0 to
    ''' 4,999,999 and segment_01 covers 5,000,000 to 10,000,000.
    ''' </summary>
    Private Async Function DownloadMultiPartAsync(item As DownloadItem, probe As DownloadProbeResult, segmentCount As Integer, cancellationToken As CancellationToken) As Task
        item.Segments = segmentCount
        Dim tempFolder = GetTempFolder(item)
        IO.Directory.CreateDirectory(tempFolder)

        Dim totalBytes = probe.TotalBytes.GetValueOrDefault()
        Dim segmentSize = totalBytes \ segmentCount
        Dim aggregate = New AggregateProgress()
        Dim tasks As New List(Of Task)()

        For index = 0 To segmentCount - 1
            Dim startByte = index * segmentSize
            Dim endByte = If(index = segmentCount - 1, totalBytes - 1, ((index + 1) * segmentSize) - 1)
            Dim partPath = IO.Path.Combine(tempFolder, $"segment_{index:00}.part")
            ' Existing part lengths are capped at the segment size, so an oversized file counts
            ' only its own range. They are added to the total up front, so progress starts at the
            ' amount already resumed.
            Dim existingLength = If(IO.File.Exists(partPath), Math.Min(New IO.FileInfo(partPath).Length, endByte - startByte + 1), 0L)
            Interlocked.Add(aggregate.TotalDownloaded, existingLength)
            tasks.Add(DownloadSegmentAsync(item, partPath, startByte, endByte, existingLength, totalBytes, aggregate, segmentCount, cancellationToken))
        Next

        Await PersistRuntimeStateAsync(item.Id, DownloadStatus.Downloading, aggregate.TotalDownloaded, probe.TotalBytes, CalculateProgress(aggregate.TotalDownloaded, probe.TotalBytes), True, segmentCount, String.Empty)
        ' If a segment throws, the exception surfaces once all segment tasks have finished. The
        ' other segments are not canceled here.
        Await Task.WhenAll(tasks)

        Dim targetPath = item.DestinationPath
        ' Segments are concatenated in index order into assembled.tmp.
        Dim assembledPath = IO.Path.Combine(tempFolder, "assembled.tmp")
        If IO.File.Exists(assembledPath) Then
            IO.File.Delete(assembledPath)
        End If

        ' CreateNew throws if the file exists, which is why a leftover from an interrupted
        ' assembly is deleted just above.
        Using destination As New IO.FileStream(assembledPath, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None, 65536, True)
            For index = 0 To segmentCount - 1
                Dim partPath = IO.Path.Combine(tempFolder, $"segment_{index:00}.part")
                Using segmentStream As New IO.FileStream(partPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 65536, True)
                    Await segmentStream.CopyToAsync(destination, 81920, cancellationToken)
                End Using
            Next
        End Using

        CompleteFile(assembledPath, targetPath)
        ' The temp folder, with all its segment files, is removed only after the assembled file
        ' has been moved into place.
        IO.Directory.Delete(tempFolder, True)
    End Function

    ''' <summary>
    ''' Requests only the missing tail of the segment's range. Example: a segment covering 5,000,000
    ''' to 10,000,000 with 1,200,000 bytes on disk asks for "bytes=6200000-10000000". A segment that
    ''' is already complete returns without any request.
    ''' </summary>
    Private Async Function DownloadSegmentAsync(item As DownloadItem, partPath As String, startByte As Long, endByte As Long, existingLength As Long, totalBytes As Long, aggregate As AggregateProgress, segmentCount As Integer, cancellationToken As CancellationToken) As Task
        Dim segmentStart = startByte + existingLength
        If segmentStart > endByte Then
            Return
        End If

        Using request As New HttpRequestMessage(HttpMethod.Get, item.Url)
            request.Headers.Range = New RangeHeaderValue(segmentStart, endByte)
            Using response = Await _httpClient.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, cancellationToken)
                response.EnsureSuccessStatusCode()
                Using source = Await response.Content.ReadAsStreamAsync()
                    Using destination As New IO.FileStream(partPath, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read, 65536, True)
                        Dim buffer = New Byte(65535) {}
                        Dim lastPersistAt = DateTime.UtcNow
                        Do
                            Dim bytesRead = Await source.ReadAsync(buffer, 0, buffer.Length, cancellationToken)
                            If bytesRead = 0 Then
                                Exit Do
                            End If

                            Await destination.WriteAsync(buffer, 0, bytesRead, cancellationToken)
                            ' Atomic because all segments add to the same counter concurrently.
                            Interlocked.Add(aggregate.TotalDownloaded, CLng(bytesRead))

                            ' Each segment throttles its own progress writes to one per 450 ms.
                            ' With 8 segments that can mean up to 8 writes in each window, taken
                            ' one at a time by _stateWriteLock.
                            If DateTime.UtcNow - lastPersistAt >= TimeSpan.FromMilliseconds(450) Then
                                lastPersistAt = DateTime.UtcNow
                                Dim currentTotal = Interlocked.Read(aggregate.TotalDownloaded)
                                Await PersistRuntimeStateAsync(item.Id, DownloadStatus.Downloading, currentTotal, totalBytes, CalculateProgress(currentTotal, totalBytes), True, segmentCount, String.Empty)
                            End If
                        Loop
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Counting starts at existingLength, so progress includes resumed bytes. State is written once
    ''' at the start when resuming, then at most every 450 ms, then once after the final read, so
    ''' the end count is stored even when the last throttled write was skipped.
    ''' </summary>
    Private Async Function CopyStreamWithProgressAsync(item As DownloadItem, source As Stream, target As Stream, existingLength As Long, totalBytes As Long?, supportsResume As Boolean, segments As Integer, cancellationToken As CancellationToken) As Task
        Dim buffer = New Byte(65535) {}
        Dim transferred = existingLength
        Dim lastPersistAt = DateTime.UtcNow

        If existingLength > 0 Then
            Await PersistRuntimeStateAsync(item.Id, DownloadStatus.Downloading, transferred, totalBytes, CalculateProgress(transferred, totalBytes), supportsResume, segments, String.Empty)
        End If

        Do
            Dim bytesRead = Await source.ReadAsync(buffer, 0, buffer.Length, cancellationToken)
            If bytesRead = 0 Then
                Exit Do
            End If

            Await target.WriteAsync(buffer, 0, bytesRead, cancellationToken)
            transferred += bytesRead

            If DateTime.UtcNow - lastPersistAt >= TimeSpan.FromMilliseconds(450) Then
                lastPersistAt = DateTime.UtcNow
                Await PersistRuntimeStateAsync(item.Id, DownloadStatus.Downloading, transferred, totalBytes, CalculateProgress(transferred, totalBytes), supportsResume, segments, String.Empty)
            End If
        Loop

        Await PersistRuntimeStateAsync(item.Id, DownloadStatus.Downloading, transferred, totalBytes, CalculateProgress(transferred, totalBytes), supportsResume, segments, String.Empty)
    End Function

    ''' <summary>
    ''' Every runtime-state write goes through this method. WaitAsync has no token, so a download
    ''' that was just canceled can still record its state. The event is raised after the semaphore
    ''' is released.
    ''' </summary>
    Private Async Function PersistRuntimeStateAsync(id As Long, status As DownloadStatus, downloadedBytes As Long, totalBytes As Long?, progress As Double, supportsResume As Boolean, segments As Integer, errorMessage As String) As Task
        Await _stateWriteLock.WaitAsync()
        Try
            Await _repository.UpdateRuntimeStateAsync(id, status, downloadedBytes, totalBytes, progress, supportsResume, segments, errorMessage)
        Finally
            _stateWriteLock.Release()
        End Try

        RaiseEvent DownloadsChanged()
    End Function

    ''' <summary>
    ''' Keeps the counters, resume flag and segment count from the row's last persisted state and
    ''' records Failed together with the message.
    ''' </summary>
    Private Async Function PersistFailureAsync(id As Long, message As String) As Task
        Dim downloadedBytes = Await GetDownloadedBytesAsync(id)
        Dim totalBytes = Await GetTotalBytesAsync(id)
        Dim progress = Await GetProgressAsync(id)
        Dim item = Await _repository.GetByIdAsync(id)
        Await PersistRuntimeStateAsync(id, DownloadStatus.Failed, downloadedBytes, totalBytes, progress, item IsNot Nothing AndAlso item.SupportsResume, If(item Is Nothing, 1, item.Segments), message)
    End Function

    ''' <summary>
    ''' Does nothing while any download is active or the repository reports pending work. The
    ''' setting is reset to None before the process starts, so the action fires only once.
    ''' </summary>
    Private Async Function ExecutePostActionIfNeededAsync() As Task
        Dim action = Await GetPostActionAsync()
        If action = SchedulerPostAction.None Then
            Return
        End If

        Dim activeCount As Integer
        SyncLock _activeLock
            activeCount = _activeDownloads.Count
        End SyncLock

        ' The repository is only queried when nothing is active in memory.
        Dim pendingWork = If(activeCount > 0, True, Await _repository.HasPendingWorkAsync())
        If pendingWork Then
            Return
        End If

        Await _repository.SaveSettingAsync("post_action", CInt(SchedulerPostAction.None).ToString())
        Select Case action
            Case SchedulerPostAction.DisconnectInternet
                ' Runs rasdial /disconnect and ipconfig /release through a hidden PowerShell
                ' instance.
                StartHiddenProcess("powershell", "-NoProfile -WindowStyle Hidden -Command ""rasdial /disconnect; ipconfig /release""")
            Case SchedulerPostAction.ShutdownComputer
                ' Schedules a Windows shutdown in 30 seconds with a message.
                StartHiddenProcess("shutdown", "/s /t 30 /c ""IDMClone completed all downloads.""")
        End Select
    End Function

    ''' <summary>
    ''' Each of these helpers reloads the whole row. A missing row yields 0, or Nothing for the
    ''' total.
    ''' </summary>
    Private Async Function GetDownloadedBytesAsync(id As Long) As Task(Of Long)
        Dim item = Await _repository.GetByIdAsync(id)
        Return If(item Is Nothing, 0L, item.DownloadedBytes)
    End Function

    Private Async Function GetTotalBytesAsync(id As Long) As Task(Of Long?)
        Dim item = Await _repository.GetByIdAsync(id)
        Return If(item Is Nothing, Nothing, item.TotalBytes)
    End Function

    Private Async Function GetProgressAsync(id As Long) As Task(Of Double)
        Dim item = Await _repository.GetByIdAsync(id)
        Return If(item Is Nothing, 0, item.Progress)
    End Function

    ''' <summary>
    ''' Thresholds: 256 MiB or more gives 8 segments, 64 MiB or more gives 4, anything else gives 2.
    ''' It is only reached for files of at least 4 MiB, so 100 MiB gives 4 segments.
    ''' </summary>
    Private Shared Function DetermineSegmentCount(totalBytes As Long) As Integer
        If totalBytes >= 256L * 1024L * 1024L Then
            Return 8
        End If

        If totalBytes >= 64L * 1024L * 1024L Then
            Return 4
        End If

        Return 2
    End Function

    ''' <summary>
    ''' Example: 3,000,000 of 4,000,000 bytes gives 75. An unknown or non-positive total gives 0,
    ''' and the result is capped at 100 if more bytes arrive than were announced.
    ''' </summary>
    Private Shared Function CalculateProgress(downloaded As Long, totalBytes As Long?) As Double
        If Not totalBytes.HasValue OrElse totalBytes.Value <= 0 Then
            Return 0
        End If

        Return Math.Min(100, downloaded / totalBytes.Value * 100)
    End Function

    ''' <summary>
    ''' CreateNoWindow only takes effect when UseShellExecute is False.
    ''' </summary>
    Private Shared Sub StartHiddenProcess(fileName As String, arguments As String)
        Process.Start(New ProcessStartInfo(fileName, arguments) With {
            .CreateNoWindow = True,
            .UseShellExecute = False,
            .WindowStyle = ProcessWindowStyle.Hidden
        })
    End Sub

    ''' <summary>
    ''' Order of precedence: the name already stored, then the Content-Disposition filename* value,
    ''' then filename with surrounding quotes trimmed and sanitized, then the last segment of the
    ''' URL path.
    ''' </summary>
    Private Shared Function GetSuggestedFileName(contentDisposition As ContentDispositionHeaderValue, url As String, currentFileName As String) As String
        If Not String.IsNullOrWhiteSpace(currentFileName) Then
            Return currentFileName
        End If

        If contentDisposition IsNot Nothing Then
            Dim remoteName = contentDisposition.FileNameStar
            If String.IsNullOrWhiteSpace(remoteName) Then
                remoteName = contentDisposition.FileName
            End If

            If Not String.IsNullOrWhiteSpace(remoteName) Then
                Return SanitizeFileName(remoteName.Trim(""""c))
            End If
        End If

        Return EnsureFileNameFromUrl(url)
    End Function

    Private Shared Function EnsureFileName(item As DownloadItem) As String
        If Not String.IsNullOrWhiteSpace(item.FileName) Then
            Return SanitizeFileName(item.FileName)
        End If

        Return EnsureFileNameFromUrl(item.Url)
    End Function

    ''' <summary>
    ''' Example: a URL ending in /files/a%20b.zip has the LocalPath "/files/a b.zip", which yields
    ''' "a b.zip". A URL whose path has no file segment gets a timestamped .bin name, and so does a
    ''' string that cannot be parsed as a Uri.
    ''' </summary>
    Private Shared Function EnsureFileNameFromUrl(url As String) As String
        Try
            Dim parsedUri As New Uri(url)
            Dim fileName = IO.Path.GetFileName(parsedUri.LocalPath)
            If String.IsNullOrWhiteSpace(fileName) Then
                fileName = $"download_{DateTime.UtcNow:yyyyMMdd_HHmmss}.bin"
            End If

            Return SanitizeFileName(fileName)
        Catch
            Return $"download_{DateTime.UtcNow:yyyyMMdd_HHmmss}.bin"
        End Try
    End Function

    ''' <summary>
    ''' Every character that is invalid in a file name becomes an underscore, so "a:b?.txt" becomes
    ''' "a_b_.txt". A result that is empty or whitespace becomes download.bin.
    ''' </summary>
    Private Shared Function SanitizeFileName(value As String) As String
        Dim invalidChars = IO.Path.GetInvalidFileNameChars()
        Dim sanitized = New String(value.Select(Function(ch) If(invalidChars.Contains(ch), "_"c, ch)).ToArray())
        Return If(String.IsNullOrWhiteSpace(sanitized), "download.bin", sanitized)
    End Function

    ''' <summary>
    ''' An existing file at the destination is deleted and then replaced by the move. The
    ''' destination's folder is created first.
    ''' </summary>
    Private Shared Sub CompleteFile(sourcePath As String, destinationPath As String)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(destinationPath))
        If IO.File.Exists(destinationPath) Then
            IO.File.Delete(destinationPath)
        End If

        IO.File.Move(sourcePath, destinationPath)
    End Sub

    Private Sub DeleteArtifacts(item As DownloadItem)
        Dim tempFolder = GetTempFolder(item)
        If IO.Directory.Exists(tempFolder) Then
            IO.Directory.Delete(tempFolder, True)
        End If
    End Sub

    ''' <summary>
    ''' One subfolder per download id under the current temp root, used for part files by both
    ''' download paths and removed by DeleteArtifacts.
    ''' </summary>
    Private Function GetTempFolder(item As DownloadItem) As String
        Return IO.Path.Combine(_tempRootFolder, item.Id.ToString())
    End Function

End Class
