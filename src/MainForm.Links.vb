Imports System.IO

Partial Public Class MainForm
#Region "BusinessLogic"
    ''' <summary>
    ''' Returns at once without a repository or while another refresh runs; in that case a true
    ''' _pendingRefresh set by the caller stays set, because only a refresh that passes this guard
    ''' clears it.
    ''' </summary>
    Private Async Function ReloadAllAsync() As Task
        If _repository Is Nothing OrElse _isRefreshing Then
            Return
        End If

        Try
            _isRefreshing = True
            _pendingRefresh = False

            ' With no filter selected, the query falls back to "All".
            Dim filter As String = If(_filterCombo.SelectedItem?.ToString(), "All")
            Dim search As String = _searchTextBox.Text.Trim()
            ' The page query and the dashboard query start together and are awaited with
            ' Task.WhenAll, so reading .Result afterwards does not block.
            Dim listTask = _repository.GetPagedAsync(filter, _pageIndex, _pageSize, search)
            Dim dashboardTask = _repository.GetDashboardStatsAsync()

            Await Task.WhenAll(listTask, dashboardTask)

            Dim result = listTask.Result
            Dim stats = dashboardTask.Result

            ' The page index can outrun the page count once links are removed. For example, a user
            ' on page 3 of a list that now has 2 pages is moved to page 2, and the page is fetched
            ' again. The stats from the first round are kept.
            If result.PageIndex > result.TotalPages Then
                _pageIndex = result.TotalPages
                result = Await _repository.GetPagedAsync(filter, _pageIndex, _pageSize, search)
            End If

            ' Mono's grid moves to the old position before it follows a shorter list, and throws
            ' when that row is gone; a position still inside the list is kept.
            If _bindingSource.Position >= result.Items.Count Then _bindingSource.Position = 0
            _bindingSource.DataSource = result.Items
            _pageLabel.Text = $"Page {result.PageIndex} / {result.TotalPages}  |  {result.TotalCount:N0} links"
            _totalCard.Text = stats.TotalCount.ToString("N0")
            ' The queued card counts three statuses together, so 4 queued, 1 paused and 2
            ' scheduled show as 7. The sidebar total below uses the same sum.
            _queuedCard.Text = (stats.QueuedCount + stats.PausedCount + stats.ScheduledCount).ToString("N0")
            _downloadingCard.Text = stats.DownloadingCount.ToString("N0")
            _completedCard.Text = stats.CompletedCount.ToString("N0")
            _failedCard.Text = stats.FailedCount.ToString("N0")
            _sidebarAllCount.Text = stats.TotalCount.ToString("N0")
            _sidebarDownloadingCount.Text = stats.DownloadingCount.ToString("N0")
            _sidebarCompletedCount.Text = stats.CompletedCount.ToString("N0")
            _sidebarQueuedCount.Text = (stats.QueuedCount + stats.PausedCount + stats.ScheduledCount).ToString("N0")
            _sidebarFailedCount.Text = stats.FailedCount.ToString("N0")
            UpdateStartButtonAppearance(stats.DownloadingCount > 0)
            If _previousButton IsNot Nothing Then
                _previousButton.Enabled = result.PageIndex > 1
            End If
            If _nextButton IsNot Nothing Then
                _nextButton.Enabled = result.PageIndex < result.TotalPages
            End If
        Finally
            ' Reset in Finally so that a failed query cannot leave every later refresh blocked by
            ' the guard.
            _isRefreshing = False
        End Try
    End Function

    ''' <summary>
    ''' ResultItem is read only after the dialog returns OK. The status text is set after the reload
    ''' has finished.
    ''' </summary>
    Private Async Sub AddDownloadClick(sender As Object, e As EventArgs)
        Using dlg As New DownloadDialog(Nothing, _downloadFolder)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Await _repository.AddDownloadAsync(dlg.ResultItem)
                _pendingRefresh = True
                Await ReloadAllAsync()
                _statusLabel.Text = "Link added. Click Start to begin downloading."
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Editing needs exactly one selected link that is not in the Downloading state. Both checks
    ''' stop with an information box before the dialog opens.
    ''' </summary>
    Private Async Sub EditDownloadClick(sender As Object, e As EventArgs)
        Dim item = GetSingleSelectedItem()
        If item Is Nothing Then
            MessageBox.Show(Me, "Select exactly one link to edit.", "Edit Download", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If item.Status = DownloadStatus.Downloading Then
            MessageBox.Show(Me, "Pause the download before editing it.", "Edit Download", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The selected item is passed in to seed the dialog, and the item the dialog returns is
        ' the one written back.
        Using dlg As New DownloadDialog(item, _downloadFolder)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Await _repository.UpdateDownloadAsync(dlg.ResultItem)
                _pendingRefresh = True
                Await ReloadAllAsync()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Unlike add and edit, deletion goes through _manager instead of _repository and does not set
    ''' _pendingRefresh before reloading.
    ''' </summary>
    Private Async Sub DeleteSelectedClick(sender As Object, e As EventArgs)
        Dim selected = GetSelectedIds()
        If selected.Count = 0 Then
            MessageBox.Show(Me, "Select one or more links to delete.", "Delete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Any answer other than Yes, including closing the box, cancels the delete.
        If MessageBox.Show(Me, $"Delete {selected.Count:N0} selected link(s)?", "Confirm Delete", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If

        Await _manager.DeleteDownloadsAsync(selected)
        Await ReloadAllAsync()
    End Sub

    Private Async Sub PasteUrlClick(sender As Object, e As EventArgs)
        If Not Clipboard.ContainsText() Then
            MessageBox.Show(Me, "Clipboard does not contain text.", "Paste URL", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Text is split on CRLF or LF, with CRLF listed first so that each Windows line break
        ' counts as one separator. Lines are then trimmed, and blank ones are dropped. No other
        ' check is made on the remaining lines here.
        Dim urls = Clipboard.GetText().Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries) _
            .Select(Function(line) line.Trim()).Where(Function(line) Not String.IsNullOrWhiteSpace(line)).ToList()
        If urls.Count = 0 Then
            MessageBox.Show(Me, "Clipboard does not contain valid URLs.", "Paste URL", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Await ImportUrlsAsync(urls, Nothing)
    End Sub

    Private Async Sub ImportTextClick(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog()
            dlg.Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*"
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' Unlike the paste path, the file's lines are passed on as read, without trimming
                ' or dropping blank lines.
                Await ImportUrlsAsync(File.ReadAllLines(dlg.FileName), Nothing)
            End If
        End Using
    End Sub
#End Region

End Class
