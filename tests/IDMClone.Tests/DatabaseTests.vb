Public Class DatabaseTests
    Implements IDisposable

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "idmclone-tests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _database As DatabaseService

    Public Sub New()
        Directory.CreateDirectory(_folder)
        _database = New DatabaseService(Path.Combine(_folder, "idmclone.db"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub

    <Fact>
    Public Async Function StartCreatesTheDatabaseAndKeepsSettings() As Task
        Await _database.InitializeAsync()
        Assert.True(File.Exists(Path.Combine(_folder, "idmclone.db")))
        Assert.Equal("3", Await _database.GetSettingAsync("max_concurrent"))
        Assert.Equal(String.Empty, Await _database.GetSettingAsync("download_folder"))
        Await _database.SaveSettingAsync("download_folder", "/a")
        Await _database.SaveSettingAsync("download_folder", "/b")
        Assert.Equal("/b", Await _database.GetSettingAsync("download_folder"))
    End Function
End Class
