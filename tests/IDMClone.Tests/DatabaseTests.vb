''' <summary>
''' Checks the database service on a fresh idmclone.db in the test folder: stored settings, which
''' rows may start, what a restart does to unfinished rows, and filtered, searched and paged reads.
''' Each test calls InitializeAsync before anything else, then writes rows through AddAsync or
''' BulkInsertAsync and reads them back.
''' </summary>
Public Class DatabaseTests
    Inherits TempFolderTest

    <Fact>
    Public Async Function StartCreatesTheDatabaseAndKeepsSettings() As Task
        Await _database.InitializeAsync()
        Assert.True(File.Exists(Path.Combine(_folder, "idmclone.db")))
        ' InitializeAsync seeds max_concurrent with 3 and download_folder with an empty value, and
        ' saving a key twice keeps only the second value.
        Assert.Equal("3", Await _database.GetSettingAsync("max_concurrent"))
        Assert.Equal(String.Empty, Await _database.GetSettingAsync("download_folder"))
        Await _database.SaveSettingAsync("download_folder", "/a")
        Await _database.SaveSettingAsync("download_folder", "/b")
        Assert.Equal("/b", Await _database.GetSettingAsync("download_folder"))

        ' A later start keeps what the user chose.
        Await _database.SaveSettingAsync("max_concurrent", "7")
        Await _database.SaveSettingAsync("post_action", "2")
        ' A second InitializeAsync must not reseed keys that the user has already changed.
        Await _database.InitializeAsync()
        Assert.Equal("7", Await _database.GetSettingAsync("max_concurrent"))
        Assert.Equal("2", Await _database.GetSettingAsync("post_action"))
    End Function

    ''' <summary>
    ''' Rows differ only in name, status and scheduled time, so each test varies just the field it
    ''' checks.
    ''' </summary>
    Private Async Function AddAsync(status As DownloadStatus, Optional name As String = "file.bin", Optional scheduledAt As DateTime? = Nothing) As Task(Of Long)
        Return Await _database.AddDownloadAsync(New DownloadItem With {
            .Url = "http://localhost/" & name, .FileName = name, .OutputFolder = _folder, .Status = status, .ScheduledAt = scheduledAt})
    End Function

    <Fact>
    Public Async Function RunnableRowsAreQueuedOrScheduledInThePast() As Task
        Await _database.InitializeAsync()
        Await AddAsync(DownloadStatus.Paused)
        Dim queued = Await AddAsync(DownloadStatus.Queued)
        Await AddAsync(DownloadStatus.Scheduled, scheduledAt:=DateTime.UtcNow.AddHours(1))
        Dim due = Await AddAsync(DownloadStatus.Scheduled, scheduledAt:=DateTime.UtcNow.AddSeconds(-1))
        Await AddAsync(DownloadStatus.Scheduled)
        Await AddAsync(DownloadStatus.Failed)
        Await AddAsync(DownloadStatus.Completed)
        ' Only the Queued row and the Scheduled row that is already due qualify, in insertion
        ' order. The future row and the row with no time do not, and a limit of 1 keeps just the
        ' first.
        Assert.Equal({queued, due}, (Await _database.GetRunnableDownloadsAsync(10)).Select(Function(item) item.Id))
        Assert.Equal({queued}, (Await _database.GetRunnableDownloadsAsync(1)).Select(Function(item) item.Id))
    End Function

    <Fact>
    Public Async Function StartPausesWhatWasRunning() As Task
        Await _database.InitializeAsync()
        Dim running = Await AddAsync(DownloadStatus.Downloading)
        Dim due = Await AddAsync(DownloadStatus.Scheduled, scheduledAt:=DateTime.UtcNow.AddHours(1))
        Dim done = Await AddAsync(DownloadStatus.Completed)
        ' The restart must turn both the Downloading row and the future Scheduled row into Paused,
        ' leave the Completed row alone, and keep the scheduled time of the former Scheduled row.
        Await _database.InitializeAsync()
        Dim items = (Await _database.GetByIdsAsync({running, due, done})).OrderBy(Function(item) item.Id).ToList()
        Assert.Equal({"Paused", "Paused", "Completed"}, items.Select(Function(item) item.StatusText))
        Assert.NotNull(items(1).ScheduledAt)
    End Function

    <Fact>
    Public Async Function FilterSearchAndPagesSelectTheRightRows() As Task
        Await _database.InitializeAsync()
        Dim items As New List(Of DownloadItem)()
        For i = 1 To 120
            items.Add(New DownloadItem With {.Url = $"http://localhost/f{i}.bin", .FileName = $"f{i}.bin", .OutputFolder = _folder,
                .Status = If(i Mod 3 = 0, DownloadStatus.Paused, DownloadStatus.Completed)})
        Next
        Assert.Equal(120, Await _database.BulkInsertAsync(items))

        Dim paused = Await _database.GetPagedAsync("Paused", 1, 100)
        Assert.Equal(40, paused.TotalCount)
        Assert.All(paused.Items, Sub(item) Assert.Equal(DownloadStatus.Paused, item.Status))

        ' The padded, upper-case text still matches f11 and f110 to f119, eleven names, listed
        ' newest first.
        Dim search = Await _database.GetPagedAsync("All", 1, 100, " F11 ")
        Assert.Equal({"f119.bin", "f118.bin", "f117.bin", "f116.bin", "f115.bin", "f114.bin", "f113.bin", "f112.bin", "f111.bin", "f110.bin", "f11.bin"},
            search.Items.Select(Function(item) item.FileName))

        ' Newest first at 50 a page, the 120 rows split 50, 50 and 20, so page 3 runs from f20
        ' down to f1; page 4 is empty but still reports the total.
        Dim last = Await _database.GetPagedAsync("All", 3, 50)
        Assert.Equal(3, last.TotalPages)
        Assert.Equal(20, last.Items.Count)
        Assert.Equal("f20.bin", last.Items.First().FileName)
        Dim past = Await _database.GetPagedAsync("All", 4, 50)
        Assert.Empty(past.Items)
        Assert.Equal(120, past.TotalCount)
    End Function
End Class
