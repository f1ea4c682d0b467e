' Drives MainForm and DownloadDialog without a user, reaching their private fields and methods by
' reflection and pointing the form's repository at the test database. NewForm builds each form,
' clears the synchronization context so awaited steps finish without a message loop, and swaps in
' the database; RunAsync then awaits the form's private Task methods by name. Tests that press
' buttons show the window and let a WinForms timer close each message box, collecting the captions
' to show which check refused the input.
Imports System.Reflection

''' <summary>
''' Calls MainForm's own private steps, the way its handlers do, on a database in a temp folder.
''' The form is created but not shown; the tests run under Xvfb.
''' </summary>
Public Class MainFormTests
    Inherits TempFolderTest

    Public Sub New()
        _database.InitializeAsync().Wait()
    End Sub

    Private Function NewForm() As MainForm
        Dim form As New MainForm()
        ' Without a message loop, awaits inside the form go on on the thread pool.
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        SetField(form, "_repository", _database)
        Return form
    End Function

    Private Shared Function Field(form As MainForm, name As String) As Object
        Return GetType(MainForm).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form)
    End Function

    Private Shared Sub SetField(form As MainForm, name As String, value As Object)
        GetType(MainForm).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(form, value)
    End Sub

    ''' <summary>
    ''' Invokes a parameterless private method and returns its Task for the caller to await. An
    ''' exception thrown in the method's synchronous part comes out wrapped in a
    ''' TargetInvocationException.
    ''' </summary>
    Private Shared Function RunAsync(form As MainForm, name As String) As Task
        Return DirectCast(GetType(MainForm).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, Nothing), Task)
    End Function

    <Fact>
    Public Async Function FolderSettingsGetDefaultsAndKeepWhatSettingsSaves() As Task
        Using form = NewForm()
            ' download_folder starts out empty after InitializeAsync, so the first load must write
            ' the form's default folders into both settings.
            Await RunAsync(form, "LoadFolderSettingsAsync")
            Assert.Equal(Field(form, "_defaultDownloadFolder"), Await _database.GetSettingAsync("download_folder"))
            Assert.Equal(Field(form, "_defaultTempFolder"), Await _database.GetSettingAsync("temp_folder"))
            SetField(form, "_downloadFolder", Path.Combine(_folder, "files"))
            SetField(form, "_tempFolder", Path.Combine(_folder, "parts"))
            Await RunAsync(form, "SaveDownloadSettingsAsync")
        End Using
        ' A second form must read the saved values back from the database, not from the first
        ' form.
        Using form = NewForm()
            Await RunAsync(form, "LoadFolderSettingsAsync")
            Assert.Equal(Path.Combine(_folder, "files"), Field(form, "_downloadFolder"))
            Assert.Equal(Path.Combine(_folder, "parts"), Field(form, "_tempFolder"))
        End Using
    End Function

    ''' <summary>Runs click while a timer closes each message box it opens, and returns their captions.</summary>
    Private Shared Function ClickClosingMessageBoxes(click As Action) As List(Of String)
        Dim captions As New List(Of String)()
        ' A WinForms timer ticks only while messages are pumped. The modal message box pumps them,
        ' so each tick can close the box that is blocking click.
        Using timer As New Windows.Forms.Timer With {.Interval = 200}
            AddHandler timer.Tick,
                Sub()
                    ' Boxes are found by type name and copied into a list before closing, because
                    ' closing one changes OpenForms.
                    For Each box In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Where(Function(form) form.GetType().Name = "MessageBoxForm").ToList()
                        captions.Add(box.Text)
                        box.Close()
                    Next
                End Sub
            timer.Start()
            click()
        End Using
        Return captions
    End Function

    ''' <summary>A folder path below a file, which no folder can be created at.</summary>
    Private Function UnmakeableFolder() As String
        ' A file named file stands where a folder would be needed, so file/sub can never be
        ' created.
        File.WriteAllText(Path.Combine(_folder, "file"), "")
        Return Path.Combine(_folder, "file", "sub")
    End Function

    <Fact>
    Public Sub SettingsRefuseAFolderThatCannotBeMade()
        Using form = NewForm()
            SetField(form, "_downloadFolder", Path.Combine(_folder, "files"))
            Dim dialog = DirectCast(GetType(MainForm).GetMethod("BuildSettingsDialog", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, Nothing), Windows.Forms.Form)
            dialog.Controls.Find("downloadFolderTextBox", True).Single().Text = UnmakeableFolder()
            Dim save = DirectCast(dialog.AcceptButton, Windows.Forms.Button)
            dialog.Show()
            ' Saving must show one box captioned Setting, leave DialogResult at None so the dialog
            ' stays open, and keep the earlier folder.
            Assert.Equal({"Setting"}, ClickClosingMessageBoxes(AddressOf save.PerformClick))
            Assert.Equal(Windows.Forms.DialogResult.None, dialog.DialogResult)
            Assert.Equal(Path.Combine(_folder, "files"), Field(form, "_downloadFolder"))
        End Using
    End Sub

    <Fact>
    Public Sub AddDialogRefusesWhatItCannotSave()
        Using dialog As New DownloadDialog(Nothing, UnmakeableFolder())
            Dim text = Function(name As String) DirectCast(GetType(DownloadDialog).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dialog), Windows.Forms.TextBox)
            Dim save = DirectCast(dialog.AcceptButton, Windows.Forms.Button)
            dialog.Show()
            ' Three refusals come in turn: an empty address, a relative one, then a valid address
            ' whose folder cannot be made. Each shows one Validation box, and no result is filled
            ' in.
            Assert.Equal({"Validation"}, ClickClosingMessageBoxes(AddressOf save.PerformClick))
            text("_urlTextBox").Text = "files/a.zip"
            Assert.Equal({"Validation"}, ClickClosingMessageBoxes(AddressOf save.PerformClick))
            text("_urlTextBox").Text = " http://localhost/a.zip "
            Assert.Equal({"Validation"}, ClickClosingMessageBoxes(AddressOf save.PerformClick))
            Assert.Equal(Windows.Forms.DialogResult.None, dialog.DialogResult)
            Assert.Equal(String.Empty, dialog.ResultItem.Url)

            text("_folderTextBox").Text = Path.Combine(_folder, "files")
            ' With a folder that can be made, the padded address is trimmed, the dialog closes
            ' with OK, and the folder is created.
            save.PerformClick()
            Assert.Equal(Windows.Forms.DialogResult.OK, dialog.DialogResult)
            Assert.Equal("http://localhost/a.zip", dialog.ResultItem.Url)
            Assert.True(Directory.Exists(Path.Combine(_folder, "files")))
        End Using
    End Sub

    <Fact>
    Public Async Function CardsAndSidebarShowTheCounts() As Task
        Dim statuses = {DownloadStatus.Queued, DownloadStatus.Paused, DownloadStatus.Scheduled, DownloadStatus.Downloading,
            DownloadStatus.Completed, DownloadStatus.Completed, DownloadStatus.Failed}
        For Each status In statuses
            Await _database.AddDownloadAsync(New DownloadItem With {.Url = "http://localhost/a", .FileName = "a", .OutputFolder = _folder, .Status = status})
        Next
        Using form = NewForm()
            Await RunAsync(form, "ReloadAllAsync")
            Dim texts = {"_totalCard", "_queuedCard", "_downloadingCard", "_completedCard", "_failedCard",
                "_sidebarAllCount", "_sidebarQueuedCount", "_sidebarDownloadingCount", "_sidebarCompletedCount", "_sidebarFailedCount"}.
                Select(Function(name) DirectCast(Field(form, name), Windows.Forms.Label).Text)
            ' There are seven rows in all. The queued card and its sidebar count show 3, covering
            ' Queued, Paused and Scheduled, followed by one Downloading, two Completed and one
            ' Failed.
            Assert.Equal({"7", "3", "1", "2", "1", "7", "3", "1", "2", "1"}, texts)
            Assert.Equal("Page 1 / 1  |  7 links", DirectCast(Field(form, "_pageLabel"), Windows.Forms.Label).Text)
        End Using
    End Function

    <Fact>
    Public Async Function FilterThatLeavesFewerRowsThanTheSelectedRowStillUpdatesLabelAndCards() As Task
        For Each status In Enumerable.Repeat(DownloadStatus.Completed, 10).Concat({DownloadStatus.Failed, DownloadStatus.Paused})
            Await _database.AddDownloadAsync(New DownloadItem With {.Url = "http://localhost/a", .FileName = "a", .OutputFolder = _folder, .Status = status})
        Next
        Using form = NewForm()
            ' As on a shown window, the grid binds to the list through the form's binding context.
            DirectCast(Field(form, "_grid"), Windows.Forms.DataGridView).BindingContext = form.BindingContext
            Await RunAsync(form, "ReloadAllAsync")
            ' Selects row 8 of 12. The Failed filter then leaves only 2 rows, so the selection
            ' points past the end of the new list.
            DirectCast(Field(form, "_bindingSource"), Windows.Forms.BindingSource).Position = 8
            Await _database.AddDownloadAsync(New DownloadItem With {.Url = "http://localhost/b", .FileName = "b", .OutputFolder = _folder, .Status = DownloadStatus.Failed})
            ' The guard makes the combo's own handler return at once, so the reload below is the one awaited.
            SetField(form, "_isRefreshing", True)
            DirectCast(Field(form, "_filterCombo"), Windows.Forms.ComboBox).SelectedItem = "Failed"
            SetField(form, "_isRefreshing", False)
            Await RunAsync(form, "ReloadAllAsync")
            Assert.Equal("Page 1 / 1  |  2 links", DirectCast(Field(form, "_pageLabel"), Windows.Forms.Label).Text)
            Assert.Equal("2", DirectCast(Field(form, "_failedCard"), Windows.Forms.Label).Text)
        End Using
    End Function
End Class
