Partial Public Class MainForm
    ''' <summary>
    ''' Handles the main window's download actions. Each selection handler gets ids from
    ''' GetSelectedIds, shows an information box and stops if there are none, passes the ids to
    ''' _manager, then calls ReloadAllAsync to refresh the list. Stop-all, manual refresh and search
    ''' set _pendingRefresh before they reload. WaitForBatchCompletionAsync polls the repository
    ''' once a second until every item in a batch is completed, failed or paused, or none of them
    ''' remain.
    ''' </summary>
    Private Async Sub StopAllClick(sender As Object, e As EventArgs)
        Dim ctrl = TryCast(sender, Control)
        ' Disabling the sender stops a second click from starting another stop while this one is
        ' awaiting; the Finally block turns it back on even if a step throws.
        If ctrl IsNot Nothing Then ctrl.Enabled = False
        Try
            ' The start-all token is cancelled first; the ?. skips this when no token exists. Every
            ' stored row is paused before the manager stops, so the dispatch pass that each stopped
            ' download runs finds nothing left to start, and the dispatch timer is started again
            ' for links scheduled later.
            _startAllCts?.Cancel()
            If _repository IsNot Nothing Then Await _repository.PauseAllAsync()
            If _manager IsNot Nothing Then
                Await _manager.StopAsync()
                _manager.Start()
            End If
            _pendingRefresh = True
            Await ReloadAllAsync()
            _statusLabel.Text = "Stopped all downloads."
        Finally
            If ctrl IsNot Nothing Then ctrl.Enabled = True
        End Try
    End Sub

    Private Async Function WaitForBatchCompletionAsync(batchIds As List(Of Long), cancellationToken As Threading.CancellationToken) As Task
        ' Duplicate ids are dropped so each is queried once; an empty batch returns at once
        ' without a repository call.
        Dim ids = batchIds.Distinct().ToList()
        If ids.Count = 0 Then Exit Function

        While True
            cancellationToken.ThrowIfCancellationRequested()
            Dim items = Await _repository.GetByIdsAsync(ids)
            ' If none of the ids exist any more, the wait ends instead of polling forever.
            If items.Count = 0 Then Exit While
            If items.All(Function(item) item.Status = DownloadStatus.Completed OrElse item.Status = DownloadStatus.Failed OrElse item.Status = DownloadStatus.Paused) Then
                Exit While
            End If
            ' Polls once a second; cancelling the token ends the delay with an exception rather
            ' than waiting out the full second.
            Await Task.Delay(1000, cancellationToken)
        End While
    End Function

    Private Async Sub PauseSelectedClick(sender As Object, e As EventArgs)
        Dim ids = GetSelectedIds()
        If ids.Count = 0 Then
            MessageBox.Show(Me, "Select one or more links to pause.", "Pause", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Await _manager.PauseDownloadsAsync(ids)
        Await ReloadAllAsync()
    End Sub

    Private Async Sub ResumeSelectedClick(sender As Object, e As EventArgs)
        Dim ids = GetSelectedIds()
        If ids.Count = 0 Then
            MessageBox.Show(Me, "Select one or more links to resume.", "Resume", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Await _manager.ResumeDownloadsAsync(ids)
        Await ReloadAllAsync()
    End Sub

    Private Async Sub RetrySelectedClick(sender As Object, e As EventArgs)
        Dim ids = GetSelectedIds()
        If ids.Count = 0 Then
            MessageBox.Show(Me, "Select one or more links to retry.", "Retry", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Await _manager.RetryDownloadsAsync(ids)
        Await ReloadAllAsync()
    End Sub

    Private Async Sub ManualRefreshClick(sender As Object, e As EventArgs)
        _pendingRefresh = True
        Await ReloadAllAsync()
    End Sub

    Private Async Sub ScheduleSelectedClick(sender As Object, e As EventArgs)
        Dim ids = GetSelectedIds()
        If ids.Count = 0 Then
            MessageBox.Show(Me, "Select one or more links to schedule.", "Schedule", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The time must be strictly later than DateTime.Now at the moment of the click; a value
        ' equal to now is rejected.
        If _schedulePicker.Value <= DateTime.Now Then
            MessageBox.Show(Me, "Schedule time must be in the future.", "Schedule", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Await _manager.ScheduleDownloadsAsync(ids, _schedulePicker.Value)
        Await ReloadAllAsync()
    End Sub

    Private Async Sub SearchTextChanged(sender As Object, e As EventArgs)
        ' The filtered results may have fewer pages, so paging restarts at page 1 before the
        ' reload.
        _pageIndex = 1
        _pendingRefresh = True
        Await ReloadAllAsync()
    End Sub

End Class
