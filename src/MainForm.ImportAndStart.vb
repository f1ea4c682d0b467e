Imports System.IO
Imports System.Threading

Partial Public Class MainForm
    ''' <summary>
    ''' Reads the chosen CSV, finds the url column (and an optional name column) from the first row,
    ''' and turns each usable row into a download item. The items are saved in one bulk insert only
    ''' after the whole file parses, so nothing is written when no row qualifies.
    ''' </summary>
    Private Async Sub ImportCsvClick(sender As Object, e As EventArgs)
        Using ofd As New OpenFileDialog
            ofd.Filter = "CSV files (*.csv)|*.csv|All files (*.*)|*.*"
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Dim items As New List(Of DownloadItem)

            Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(ofd.FileName)
                parser.SetDelimiters(",")
                parser.HasFieldsEnclosedInQuotes = True

                Dim urlColumnIndex As Integer = -1
                Dim nameColumnIndex As Integer = -1

                ' An empty file exits without any message.
                If parser.EndOfData Then Exit Sub

                Dim headerFields = parser.ReadFields()
                ' FindIndex returns -1 when no header matches. Matching ignores case and
                ' surrounding spaces, so " URL " is accepted.
                urlColumnIndex = Array.FindIndex(headerFields, Function(header) header.Trim().Equals("url", StringComparison.OrdinalIgnoreCase))
                ' Any of "file name", "file_name" or "name" marks the name column. The first
                ' header that matches wins.
                nameColumnIndex = Array.FindIndex(headerFields, Function(header) header.Trim().Equals("file name", StringComparison.OrdinalIgnoreCase) OrElse header.Trim().Equals("file_name", StringComparison.OrdinalIgnoreCase) OrElse header.Trim().Equals("name", StringComparison.OrdinalIgnoreCase))

                If urlColumnIndex < 0 Then
                    MessageBox.Show(Me, "CSV must include a 'url' column.", "Import CSV", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If

                While Not parser.EndOfData
                    Dim row = parser.ReadFields
                    ' Blank or short rows are skipped rather than rejected. With the url in column
                    ' 2, a row of two fields never reaches the indexing below.
                    If row Is Nothing OrElse row.Length = 0 Then Continue While
                    If urlColumnIndex >= row.Length Then Continue While

                    Dim url As String = row(urlColumnIndex).Trim()
                    If String.IsNullOrWhiteSpace(url) Then Continue While

                    ' Stays empty when there is no name column or the row is too short for it, so
                    ' CreateDownloadItem always receives a non-null name.
                    Dim fileName As String = String.Empty
                    If nameColumnIndex >= 0 AndAlso nameColumnIndex < row.Length Then
                        fileName = row(nameColumnIndex).Trim()
                    End If

                    items.Add(CreateDownloadItem(url, fileName))
                End While
            End Using

            If items.Count = 0 Then
                MessageBox.Show(Me, "No valid rows found in CSV.", "Import CSV", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            Await _repository.BulkInsertAsync(items)
            _pendingRefresh = True
            Await ReloadAllAsync()
            _statusLabel.Text = $"Imported {items.Count:N0} rows from CSV. Click Start to begin downloading."
        End Using
    End Sub

    ''' <summary>
    ''' Reads the two folder paths from the settings dialog, creates the folders, then saves them as
    ''' settings and passes the temp folder to the manager.
    ''' </summary>
    Private Async Sub SettingClick(sender As Object, e As EventArgs)
        Using settingsDialog = BuildSettingsDialog()
            If settingsDialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            ' Controls.Find searches nested controls by name. First() throws if the dialog lacks a
            ' control with this name.
            Dim downloadFolderTextBox = DirectCast(settingsDialog.Controls.Find("downloadFolderTextBox", True).First(), TextBox)
            Dim tempFolderTextBox = DirectCast(settingsDialog.Controls.Find("tempFolderTextBox", True).First(), TextBox)

            Dim newDownloadFolder = downloadFolderTextBox.Text.Trim()
            Dim newTempFolder = tempFolderTextBox.Text.Trim()
            If String.IsNullOrWhiteSpace(newDownloadFolder) OrElse String.IsNullOrWhiteSpace(newTempFolder) Then
                MessageBox.Show(Me, "Please choose both download and temp folders.", "Setting", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' CreateDirectory creates any missing parent folders and does nothing for existing
            ' ones. The fields change only after both calls succeed.
            Directory.CreateDirectory(newDownloadFolder)
            Directory.CreateDirectory(newTempFolder)
            _downloadFolder = newDownloadFolder
            _tempFolder = newTempFolder

            Await SaveDownloadSettingsAsync()
            ' Only the temp folder is pushed to a running manager. The download folder is kept in
            ' the field and in the settings.
            If _manager IsNot Nothing Then Await _manager.SetTempFolderAsync(_tempFolder)
            _statusLabel.Text = "Download and temp folders updated."
        End Using
    End Sub

    Private Async Sub StartSelectedClick(sender As Object, e As EventArgs)
        Dim selectedIds = GetSelectedIds()
        If selectedIds.Count = 0 Then
            MessageBox.Show(Me, "Select one or more links to start.", "Start", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Await _manager.QueueDownloadsAsync(selectedIds)
        Await ReloadAllAsync()
    End Sub

    Private Async Sub StartAllClick(sender As Object, e As EventArgs)
        ' Blocks a second run while one is in progress. The clicked control is also disabled below
        ' for the duration.
        If _isStartAllRunning Then Exit Sub

        Dim pendingIds = Await _repository.GetNotCompletedDownloadIdsAsync()
        If pendingIds.Count = 0 Then
            MessageBox.Show(Me, "There are no pending links to start.", "Start All", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        If _startAllCts IsNot Nothing Then
            _startAllCts.Cancel()
            _startAllCts.Dispose()
        End If

        _startAllCts = New CancellationTokenSource()
        Dim token = _startAllCts.Token
        _isStartAllRunning = True

        Dim startedCount As Integer = 0
        Dim failedCount As Integer = 0
        Dim sourceControl = TryCast(sender, Control)
        If sourceControl IsNot Nothing Then sourceControl.Enabled = False
        ' The current concurrency is remembered so it can be restored after the run, whether it
        ' ends normally, fails or is cancelled.
        Dim originalMaxConcurrent = _manager.GetMaxConcurrent()
        Dim runError As Exception = Nothing

        ' Concurrency is forced to 5 to match the batch size, so a whole batch can run at once.
        If originalMaxConcurrent <> 5 Then Await _manager.SetMaxConcurrentAsync(5)

        Try
            ' With 12 pending ids, index takes 0, 5 and 10, giving batches of 5, 5 and 2. The
            ' status shows "Running batch 3 / 3" for the last, since 10 \ 5 + 1 = 3 and
            ' Math.Ceiling(12 / 5) = 3.
            For index = 0 To pendingIds.Count - 1 Step 5
                token.ThrowIfCancellationRequested()
                Dim batchIds As List(Of Long) = pendingIds.Skip(index).Take(5).ToList()
                Dim batchFailed As Boolean = False

                Try
                    Await _manager.QueueDownloadsAsync(batchIds)
                    startedCount += batchIds.Count
                Catch
                    ' Try individually for this batch.
                    batchFailed = True
                End Try

                ' When the batch call throws, each id is queued on its own. One failing link is
                ' then counted in failedCount without dropping the other links in its batch.
                If batchFailed Then
                    For Each singleId In batchIds
                        Try
                            Await _manager.QueueDownloadsAsync(New Long() {singleId})
                            startedCount += 1
                        Catch
                            failedCount += 1
                        End Try
                    Next
                End If

                _statusLabel.Text = $"Running batch {(index \ 5) + 1:N0} / {Math.Ceiling(pendingIds.Count / 5):N0}..."
                ' Each batch must finish before the next is queued. The token lets a cancellation
                ' end the wait.
                Await WaitForBatchCompletionAsync(batchIds, token)
            Next
        Catch ex As Exception
            runError = ex
        End Try

        If originalMaxConcurrent <> 5 Then Await _manager.SetMaxConcurrentAsync(originalMaxConcurrent)
        If sourceControl IsNot Nothing Then sourceControl.Enabled = True

        If TypeOf runError Is OperationCanceledException Then
            _statusLabel.Text = "Stopped Start All."
        ElseIf runError IsNot Nothing Then
            MessageBox.Show(Me, runError.Message, "Start All", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        Await ReloadAllAsync()

        If TypeOf runError Is OperationCanceledException Then
            ' A stopped run keeps the "Stopped Start All." status set above.
        ElseIf failedCount > 0 Then
            _statusLabel.Text = $"Started {startedCount:N0} link(s). Skipped {failedCount:N0} link(s) with errors."
        Else
            _statusLabel.Text = $"Started {startedCount:N0} pending link(s)."
        End If

        ' The guard is cleared only at the end, after the reload and the final status update.
        _isStartAllRunning = False
    End Sub

End Class
