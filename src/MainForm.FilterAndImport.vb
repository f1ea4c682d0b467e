Partial Public Class MainForm
    ' ── Filter / paging events ────────────────────────────────────────────────

    Private Async Sub FilterChanged(sender As Object, e As EventArgs)
        ' A new filter can shrink the result set, so paging restarts at the first page.
        _pageIndex = 1
        _pendingRefresh = True
        UpdateSidebarSelection(_filterCombo.SelectedItem?.ToString())
        Await ReloadAllAsync()
    End Sub

    Private Async Sub PageSizeChanged(sender As Object, e As EventArgs)
        ' If the selected text is missing or not a whole number, TryParse sets _pageSize to 0.
        Integer.TryParse(_pageSizeCombo.SelectedItem?.ToString(), _pageSize)
        _pageIndex = 1
        _pendingRefresh = True
        Await ReloadAllAsync()
    End Sub

    Private Async Sub ConcurrencyChanged(sender As Object, e As EventArgs)
        ' Events raised before _manager exists, such as while the controls are first set up, are
        ' ignored.
        If _manager Is Nothing Then Exit Sub
        Await _manager.SetMaxConcurrentAsync(Convert.ToInt32(_concurrencyNumeric.Value))
    End Sub

    Private Async Sub AfterCompleteChanged(sender As Object, e As EventArgs)
        If _manager Is Nothing Then Exit Sub
        ' The combo's item order must match the SchedulerPostAction values, because the selected
        ' index is cast directly to the enum.
        Await _manager.SetPostActionAsync(CType(_afterCompleteCombo.SelectedIndex, SchedulerPostAction))
    End Sub

    Private Async Sub PreviousPageClick(sender As Object, e As EventArgs)
        ' Keeps the page index at 1 or above.
        If _pageIndex <= 1 Then Exit Sub
        _pageIndex -= 1
        Await ReloadAllAsync()
    End Sub

    Private Async Sub NextPageClick(sender As Object, e As EventArgs)
        ' No upper limit is checked here.
        _pageIndex += 1
        Await ReloadAllAsync()
    End Sub

    ' ── Import URLs ───────────────────────────────────────────────────────────

    Private Async Function ImportUrlsAsync(urls As IEnumerable(Of String), optionalNames As IEnumerable(Of String)) As Task
        Dim items As New List(Of DownloadItem)()
        Dim names As List(Of String) = If(optionalNames IsNot Nothing, optionalNames.ToList(), Nothing)
        ' With no names given, every item gets an empty file name.
        If names Is Nothing Then names = New List(Of String)()

        Dim i As Integer = 0
        For Each urlLine As String In urls
            urlLine = urlLine.Trim()
            If String.IsNullOrWhiteSpace(urlLine) Then Continue For
            Dim fileName As String = If(i < names.Count, names(i), String.Empty)
            Dim parsedUri As Uri = Nothing
            If Uri.TryCreate(urlLine, UriKind.Absolute, parsedUri) Then items.Add(CreateDownloadItem(urlLine, fileName))
            i += 1
        Next

        ' Nothing is written to the repository when no line was a valid absolute URL.
        If items.Count = 0 Then
            MessageBox.Show(Me, "No valid URLs found.", "Import", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Function
        End If

        ' The items are inserted before the reload so the new rows show up in the list.
        Await _repository.BulkInsertAsync(items)
        _pendingRefresh = True
        Await ReloadAllAsync()
        _statusLabel.Text = $"Imported {items.Count:N0} URL(s). Click Start to begin downloading."
    End Function
End Class

''' <summary>
''' Holds one count per download state plus a total. It has no logic of its own.
''' </summary>
Public Class DashboardStats
    Public Property TotalCount As Integer
    Public Property QueuedCount As Integer
    Public Property DownloadingCount As Integer
    Public Property PausedCount As Integer
    Public Property CompletedCount As Integer
    Public Property FailedCount As Integer
    Public Property ScheduledCount As Integer
End Class
