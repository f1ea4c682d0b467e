''' <summary>
''' Downloads from a local server through a DatabaseService on a temp file and a DownloadManager
''' over it, set up and started as MainForm.InitializeAsync does.
''' </summary>
Public Class DownloadTests
    Inherits TempFolderTest

    ''' <summary>
    ''' These are the folders for finished files and for part files. The temp folder is only named
    ''' here, and each download is expected to get its own temp/&lt;id&gt; folder under it.
    ''' </summary>
    Private ReadOnly _downloads As String
    Private ReadOnly _temp As String
    Private ReadOnly _server As New TestServer()
    Private _manager As DownloadManager

    ''' <summary>
    ''' A constructor cannot await, so each setup step blocks with Wait. temp_folder is saved before
    ''' the manager is built and initialised, so it is already in the database when the manager can
    ''' read it, and Start comes last.
    ''' </summary>
    Public Sub New()
        _downloads = Path.Combine(_folder, "downloads")
        _temp = Path.Combine(_folder, "temp")
        Directory.CreateDirectory(_downloads)
        _database.InitializeAsync().Wait()
        _database.SaveSettingAsync("temp_folder", _temp).Wait()
        _manager = New DownloadManager(_database)
        _manager.InitializeAsync().Wait()
        _manager.Start()
    End Sub

    Public Overrides Sub Dispose()
        _manager.StopAsync().Wait()
        _server.Dispose()
        Threading.Thread.Sleep(300)
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Rows start as Paused, so nothing runs until a test queues, schedules or retries them. An
    ''' empty file name leaves the name to be worked out when the download runs.
    ''' </summary>
    Private Async Function AddAsync(path As String, Optional fileName As String = "") As Task(Of Long)
        Return Await _database.AddDownloadAsync(New DownloadItem With {
            .Url = _server.BaseUrl & path, .FileName = fileName, .OutputFolder = _downloads, .Status = DownloadStatus.Paused})
    End Function

    ''' <summary>
    ''' Polls the row every 100 ms until done accepts it. On timeout the exception carries the
    ''' status, progress and error, showing where the download stopped.
    ''' </summary>
    Private Async Function WaitForAsync(id As Long, done As Func(Of DownloadItem, Boolean), Optional seconds As Integer = 30) As Task(Of DownloadItem)
        Dim deadline = DateTime.UtcNow.AddSeconds(seconds)
        While True
            Dim item = Await _database.GetByIdAsync(id)
            If done(item) Then Return item
            If DateTime.UtcNow > deadline Then Throw New TimeoutException($"{item.StatusText} {item.Progress} {item.ErrorMessage}")
            Await Task.Delay(100)
        End While
    End Function

    Private Function WaitForStatusAsync(id As Long, status As DownloadStatus, Optional seconds As Integer = 30) As Task(Of DownloadItem)
        Return WaitForAsync(id, Function(item) item.Status = status, seconds)
    End Function

    ''' <summary>Starts a slow download in two segments and returns once its first bytes are stored.</summary>
    Private Async Function StartSlowAsync(path As String) As Task(Of Long)
        ' At 4 MiB the file is split into two segments, as the first test shows, and a 40 ms delay
        ' per chunk keeps the download running long enough to act on it midway.
        _server.Files(path) = TestServer.MakeBytes(4 * 1024 * 1024)
        _server.DelayPerChunkMs = 40
        Dim id = Await AddAsync(path)
        Await _manager.QueueDownloadsAsync({id})
        Await WaitForAsync(id, Function(item) item.DownloadedBytes > 0)
        Return id
    End Function

    <Fact>
    Public Async Function StartDownloadsOneStreamAndSegments() As Task
        _server.Files("small.bin") = TestServer.MakeBytes(300000)
        _server.Files("big.bin") = TestServer.MakeBytes(4 * 1024 * 1024 + 5)
        Dim small = Await AddAsync("small.bin")
        Dim big = Await AddAsync("big.bin")
        ' Per the assertions below, 300000 bytes take one stream and 4 MiB plus 5 bytes take two
        ' segments.
        Await _manager.QueueDownloadsAsync({small, big})

        Dim smallItem = Await WaitForStatusAsync(small, DownloadStatus.Completed)
        Dim bigItem = Await WaitForStatusAsync(big, DownloadStatus.Completed)
        Assert.Equal(1, smallItem.Segments)
        Assert.Equal(2, bigItem.Segments)
        Assert.Equal(100.0, bigItem.Progress)
        Assert.Equal(_server.Files("small.bin"), File.ReadAllBytes(Path.Combine(_downloads, "small.bin")))
        Assert.Equal(_server.Files("big.bin"), File.ReadAllBytes(Path.Combine(_downloads, "big.bin")))
        ' Splitting 4194309 bytes in two gives a first range of 0-2097153, which is 2097154 bytes:
        ' half the size rounded down.
        Assert.Contains("bytes=0-2097153", _server.Ranges)
    End Function

    <Fact>
    Public Async Function PauseKeepsPartFilesAndResumeAsksOnlyForTheRest() As Task
        Dim id = Await StartSlowAsync("slow.bin")
        Await _manager.PauseDownloadsAsync({id})
        Await WaitForStatusAsync(id, DownloadStatus.Paused)
        Await Task.Delay(1000)
        Dim parts = Directory.GetFiles(Path.Combine(_temp, id.ToString()), "segment_*.part")
        Assert.Equal(2, parts.Length)
        Dim kept = parts.Select(Function(part) New FileInfo(part).Length).ToArray()
        ' Each of the two 2097152-byte segments has stored some bytes but not all of them, and
        ' nothing has reached the download folder yet.
        Assert.True(kept.All(Function(length) length > 0 AndAlso length < 2097152))
        Assert.False(File.Exists(Path.Combine(_downloads, "slow.bin")))

        ' Empties the recorded ranges, so only the requests made by the resume are compared.
        While _server.Ranges.TryDequeue(Nothing)
        End While
        _server.DelayPerChunkMs = 0
        Await _manager.ResumeDownloadsAsync({id})
        Await WaitForStatusAsync(id, DownloadStatus.Completed)
        ' Each segment must ask only for what its part file lacks: the first from kept(0) to
        ' 2097151, the second from 2097152 plus kept(1) to 4194303. Sorting by length and then by
        ' text puts the first segment's range first, because its start is the smaller number and
        ' never has more digits.
        Assert.Equal({$"bytes={kept(0)}-2097151", $"bytes={2097152 + kept(1)}-4194303"}, _server.Ranges.OrderBy(Function(range) range.Length).ThenBy(Function(range) range).ToArray())
        Assert.Equal(_server.Files("slow.bin"), File.ReadAllBytes(Path.Combine(_downloads, "slow.bin")))
    End Function

    <Fact>
    Public Async Function FailureIsRecordedAndRetryCompletes() As Task
        Dim id = Await AddAsync("later.bin")
        Await _manager.QueueDownloadsAsync({id})
        ' No file is served yet, so the server answers 404. The row must record that code and,
        ' with no size known, show Unknown.
        Dim failed = Await WaitForStatusAsync(id, DownloadStatus.Failed)
        Assert.Contains("404", failed.ErrorMessage)
        Assert.Equal("Unknown", failed.TotalText)

        _server.Files("later.bin") = TestServer.MakeBytes(1000)
        Await _manager.RetryDownloadsAsync({id})
        Dim done = Await WaitForStatusAsync(id, DownloadStatus.Completed)
        ' Once the retry succeeds, the earlier error must be cleared.
        Assert.Equal(String.Empty, done.ErrorMessage)
        Assert.Equal(_server.Files("later.bin"), File.ReadAllBytes(Path.Combine(_downloads, "later.bin")))
    End Function

    ''' <summary>Queues two slow links under a limit of one and returns once the first has bytes stored.</summary>
    Private Async Function StartOneWithOneWaitingAsync() As Task(Of Long())
        ' Both rows fetch the same 2000000-byte file under different names, so only the limit of
        ' one can hold the second back. The 50 ms delay per chunk keeps the first one running.
        _server.Files("a.bin") = TestServer.MakeBytes(2000000)
        _server.DelayPerChunkMs = 50
        Await _manager.SetMaxConcurrentAsync(1)
        Dim running = Await AddAsync("a.bin", "a.bin")
        Dim waiting = Await AddAsync("a.bin", "b.bin")
        Await _manager.QueueDownloadsAsync({running, waiting})
        Await WaitForAsync(running, Function(item) item.DownloadedBytes > 0)
        Return {running, waiting}
    End Function

    <Fact>
    Public Async Function StopAllPausesRunningAndWaitingLinks() As Task
        Dim ids = Await StartOneWithOneWaitingAsync()
        Dim running = ids(0), waiting = ids(1)

        ' What StopAllClick does.
        Await _database.PauseAllAsync()
        Await _manager.StopAsync()
        _manager.Start()
        Await Task.Delay(3000)
        Dim items = Await _database.GetByIdsAsync({running, waiting})
        Assert.All(items, Sub(item) Assert.Equal(DownloadStatus.Paused, item.Status))
        Assert.Equal(0, items.Single(Function(item) item.Id = waiting).DownloadedBytes)

        _server.DelayPerChunkMs = 0
        ' Scheduling a paused link one second ahead is enough for it to run again after Start.
        Await _manager.ScheduleDownloadsAsync({waiting}, DateTime.Now.AddSeconds(1))
        Await WaitForStatusAsync(waiting, DownloadStatus.Completed)
    End Function

    <Fact>
    Public Async Function ClosingStopsRunningLinksAndStartsNoOther() As Task
        Dim ids = Await StartOneWithOneWaitingAsync()
        Dim running = ids(0), waiting = ids(1)

        ' What OnFormClosing does.
        Await _manager.StopAsync()
        Await Task.Delay(3000)
        Assert.Equal(DownloadStatus.Paused, (Await _database.GetByIdAsync(running)).Status)
        Assert.Equal(DownloadStatus.Queued, (Await _database.GetByIdAsync(waiting)).Status)

        _server.DelayPerChunkMs = 0
        _manager.Start()
        Await WaitForStatusAsync(waiting, DownloadStatus.Completed)
    End Function

    <Fact>
    Public Async Function ALinkGoneBeforeItsTaskReadsItFreesItsSlot() As Task
        _server.Files("next.bin") = TestServer.MakeBytes(1000)
        Await _manager.SetMaxConcurrentAsync(1)
        ' A link with id 999, which has no row in the database, is launched directly. With a limit
        ' of one, the next real download can only finish if that launch gave its slot back.
        GetType(DownloadManager).GetMethod("LaunchDownload", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
            Invoke(_manager, {New DownloadItem With {.Id = 999}})
        Dim id = Await AddAsync("next.bin")
        Await _manager.QueueDownloadsAsync({id})
        Await WaitForStatusAsync(id, DownloadStatus.Completed)
    End Function

    ''' <summary>Runs what is posted to it at once and keeps the first exception that comes out.</summary>
    Private Class EscapeRecorder
        Inherits Threading.SynchronizationContext
        ''' <summary>
        ''' Only the first exception is kept; later ones are dropped.
        ''' </summary>
        Public Escaped As Exception

        Public Overrides Sub Post(callback As Threading.SendOrPostCallback, state As Object)
            Try
                callback(state)
            Catch ex As Exception
                Escaped = If(Escaped, ex)
            End Try
        End Sub
    End Class

    <Fact>
    Public Async Function TimerPassThatFailsIsTriedAgain() As Task
        _server.Files("back.bin") = TestServer.MakeBytes(1000)
        Dim id = Await AddAsync("back.bin")
        ' The link falls due two seconds from now, inside the 3.5 s window during which the
        ' database cannot be opened.
        Await _manager.ScheduleDownloadsAsync({id}, DateTime.Now.AddSeconds(2))
        ' The database cannot be opened for a while, as on a drive that went away.
        Dim databasePath = Path.Combine(_folder, "idmclone.db")
        ' Pooled connections are cleared so the next open has to reach the file. A folder created
        ' at the database path then makes that open fail.
        Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
        File.Move(databasePath, databasePath & ".away")
        Directory.CreateDirectory(databasePath)
        ' A timer pass must keep the error inside its callback: the timer's thread has no context,
        ' and there an error that leaves the callback ends the program.
        Dim recorder As New EscapeRecorder()
        Dim previous = Threading.SynchronizationContext.Current
        ' An Async Sub reports an unhandled exception by posting it to the synchronization context
        ' it started under. The recorder therefore catches anything that escapes the callback
        ' invoked here, and the previous context is put back right after.
        Threading.SynchronizationContext.SetSynchronizationContext(recorder)
        GetType(DownloadManager).GetMethod("DispatchTimerCallback", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
            Invoke(_manager, {Nothing})
        Threading.SynchronizationContext.SetSynchronizationContext(previous)
        ' The 3.5 s wait passes the two-second due time while the database is still away. After it
        ' is restored the link must still complete, so a failed pass must not lose it.
        Await Task.Delay(3500)
        Directory.Delete(databasePath)
        File.Move(databasePath & ".away", databasePath)
        Assert.Null(recorder.Escaped)
        Await WaitForStatusAsync(id, DownloadStatus.Completed)
    End Function

    <Fact>
    Public Async Function DeleteRemovesRowAndTempParts() As Task
        Dim id = Await StartSlowAsync("gone.bin")
        Assert.True(Directory.Exists(Path.Combine(_temp, id.ToString())))

        ' Deleting a running link must remove both its row and its temp/<id> folder of part files.
        ' Both are checked a second later.
        Await _manager.DeleteDownloadsAsync({id})
        Await Task.Delay(1000)
        Assert.Null(Await _database.GetByIdAsync(id))
        Assert.False(Directory.Exists(Path.Combine(_temp, id.ToString())))
    End Function

    <Fact>
    Public Async Function ScheduledLinkStartsByItself() As Task
        _server.Files("timed.bin") = TestServer.MakeBytes(1000)
        Dim id = Await AddAsync("timed.bin")
        ' The link is scheduled three seconds ahead. After one second it must still be Scheduled,
        ' and it must then start by itself within 15 s.
        Await _manager.ScheduleDownloadsAsync({id}, DateTime.Now.AddSeconds(3))
        Await Task.Delay(1000)
        Assert.Equal(DownloadStatus.Scheduled, (Await _database.GetByIdAsync(id)).Status)
        Await WaitForStatusAsync(id, DownloadStatus.Completed, 15)
        Assert.True(File.Exists(Path.Combine(_downloads, "timed.bin")))
    End Function

    <Fact>
    Public Async Function ConcurrencyLimitHoldsBackTheRest() As Task
        _server.Files("c.bin") = TestServer.MakeBytes(300000)
        _server.DelayPerChunkMs = 40
        Await _manager.SetMaxConcurrentAsync(2)
        Dim ids As New List(Of Long)()
        For i = 1 To 4
            ids.Add(Await AddAsync("c.bin", $"c{i}.bin"))
        Next
        Await _manager.QueueDownloadsAsync(ids)
        For Each id In ids
            Await WaitForStatusAsync(id, DownloadStatus.Completed)
        Next
        ' There are four 300000-byte links at 40 ms per chunk under a limit of two. The server's
        ' peak of concurrent requests must be exactly two, and the limit must be stored as the
        ' max_concurrent setting.
        Assert.Equal(2, _server.MaxRunning)
        Assert.Equal("2", Await _database.GetSettingAsync("max_concurrent"))
    End Function

    <Fact>
    Public Async Function AfterCompletionActionRunsOnceThroughTheStandIn() As Task
        Dim log = Path.Combine(_folder, "stub.log")
        ' stubs/bin is put first on PATH and a log file is named in IDMCLONE_STUB_LOG. The
        ' assertion below expects the shutdown command line to be recorded in that log.
        Environment.SetEnvironmentVariable("IDMCLONE_STUB_LOG", log)
        Environment.SetEnvironmentVariable("PATH", StubBin() & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        _server.Files("last.bin") = TestServer.MakeBytes(1000)
        Dim id = Await AddAsync("last.bin")
        Await _manager.SetPostActionAsync(SchedulerPostAction.ShutdownComputer)
        Await _manager.QueueDownloadsAsync({id})
        Await WaitForStatusAsync(id, DownloadStatus.Completed)
        Await Task.Delay(4000)
        ' Exactly one line means the action ran once after the last download, and the post action
        ' must then be reset to None.
        Assert.Equal({"shutdown /s /t 30 /c IDMClone completed all downloads."}, File.ReadAllLines(log))
        Assert.Equal(SchedulerPostAction.None, Await _manager.GetPostActionAsync())
    End Function

    ''' <summary>
    ''' Walks up from the test binaries' folder until a parent folder holds stubs/bin.
    ''' </summary>
    Private Shared Function StubBin() As String
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(folder, "stubs", "bin"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return Path.Combine(folder, "stubs", "bin")
    End Function

    <Fact>
    Public Async Function FileNameComesFromStoredNameThenServerThenUrl() As Task
        ' The path contains an escaped space, and three rows fetch it, each getting its file name
        ' a different way.
        _server.Files("files/a%20b.zip") = TestServer.MakeBytes(1000)
        _server.ContentDisposition = "attachment; filename=""remote.bin"""
        Dim stored = Await AddAsync("files/a%20b.zip", "x/y.bin")
        Dim remote = Await AddAsync("files/a%20b.zip")
        Await _manager.QueueDownloadsAsync({stored, remote})
        ' A stored name wins, with its slash replaced by an underscore. With no stored name, the
        ' Content-Disposition filename is used.
        Assert.Equal("x_y.bin", (Await WaitForStatusAsync(stored, DownloadStatus.Completed)).FileName)
        Assert.Equal("remote.bin", (Await WaitForStatusAsync(remote, DownloadStatus.Completed)).FileName)

        _server.ContentDisposition = Nothing
        Dim fromUrl = Await AddAsync("files/a%20b.zip")
        Await _manager.QueueDownloadsAsync({fromUrl})
        ' With neither, the name comes from the URL's last segment, unescaped from a%20b.zip to a
        ' b.zip, so three distinct files result.
        Assert.Equal("a b.zip", (Await WaitForStatusAsync(fromUrl, DownloadStatus.Completed)).FileName)
        Assert.Equal(3, Directory.GetFiles(_downloads).Length)
        Assert.True(File.Exists(Path.Combine(_downloads, "remote.bin")))
    End Function

    <Fact>
    Public Async Function SegmentCountFollowsTheSize() As Task
        ' One byte under 4 MiB still takes one segment, while 64 MiB takes four.
        _server.Files("under.bin") = TestServer.MakeBytes(4 * 1024 * 1024 - 1)
        _server.Files("large.bin") = TestServer.MakeBytes(64 * 1024 * 1024)
        Dim under = Await AddAsync("under.bin")
        Dim large = Await AddAsync("large.bin")
        Await _manager.QueueDownloadsAsync({under, large})
        Assert.Equal(1, (Await WaitForStatusAsync(under, DownloadStatus.Completed)).Segments)
        Assert.Equal(4, (Await WaitForStatusAsync(large, DownloadStatus.Completed, 60)).Segments)
        Assert.Equal(_server.Files("large.bin"), File.ReadAllBytes(Path.Combine(_downloads, "large.bin")))
    End Function

    <Fact>
    Public Async Function FullAnswerToARangedRequestRestartsThePartFile() As Task
        _server.Files("whole.bin") = TestServer.MakeBytes(100000)
        ' The server ignores Range headers, so the request made for the rest of a 1000-byte part
        ' file gets the whole file back.
        _server.HonourRanges = False
        Dim id = Await AddAsync("whole.bin")
        Directory.CreateDirectory(Path.Combine(_temp, id.ToString()))
        File.WriteAllBytes(Path.Combine(_temp, id.ToString(), "single.part"), Enumerable.Repeat(CByte(255), 1000).ToArray())
        Await _manager.QueueDownloadsAsync({id})
        Await WaitForStatusAsync(id, DownloadStatus.Completed)
        ' The download must ask for bytes=1000-. On receiving the full body instead, it must
        ' discard the 1000 bytes of 255 already in single.part, because the result has to match
        ' the server's bytes exactly.
        Assert.Contains("bytes=1000-", _server.Ranges)
        Assert.Equal(_server.Files("whole.bin"), File.ReadAllBytes(Path.Combine(_downloads, "whole.bin")))
    End Function
End Class
