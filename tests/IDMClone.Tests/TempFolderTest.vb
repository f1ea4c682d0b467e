''' <summary>
''' Base of the test classes: a fresh temp folder with a DatabaseService on a file in it, removed
''' after each test.
''' </summary>
Public MustInherit Class TempFolderTest
    Implements IDisposable

    Protected ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "idmclone-tests-" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly _database As DatabaseService

    Protected Sub New()
        Directory.CreateDirectory(_folder)
        _database = New DatabaseService(Path.Combine(_folder, "idmclone.db"))
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(_folder, True)
        Catch
        End Try
    End Sub
End Class
