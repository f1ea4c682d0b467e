Imports System.IO

Partial Public Class MainForm
    ''' <summary>
    ''' Highlights the panel of the chosen filter and clears the rest, so exactly one panel is
    ''' shaded when the name matches a key and none when it does not.
    ''' </summary>
    Private Sub UpdateSidebarSelection(selectedFilter As String)
        ' A blank filter name or an empty map leaves every panel's color as it is rather than
        ' clearing them all.
        If String.IsNullOrWhiteSpace(selectedFilter) OrElse _sidebarFilterItems.Count = 0 Then
            Return
        End If

        For Each item In _sidebarFilterItems
            ' For example, selecting "downloading" shades the panel keyed "Downloading", because
            ' the comparison is OrdinalIgnoreCase; every other panel goes transparent.
            item.Value.BackColor = If(item.Key.Equals(selectedFilter, StringComparison.OrdinalIgnoreCase), Color.FromArgb(217, 242, 246), Color.Transparent)
        Next
    End Sub

    ''' <summary>
    ''' Walks the whole control tree under root so that clicks on nested labels or icons reach the
    ''' same handler as clicks on the panel itself.
    ''' </summary>
    Private Shared Sub AttachClickRecursive(root As Control, handler As EventHandler)
        If root Is Nothing Then
            Return
        End If

        root.Cursor = Cursors.Hand
        ' AddHandler does not check for an existing subscription, so calling this twice on the
        ' same tree makes the handler run twice per click.
        AddHandler root.Click, handler

        For Each child As Control In root.Controls
            AttachClickRecursive(child, handler)
        Next
    End Sub

    ''' <summary>
    ''' Builds a queue entry that starts Paused and records the download folder current at creation
    ''' time; changing the folder later does not affect items already created.
    ''' </summary>
    Private Function CreateDownloadItem(url As String, fileName As String) As DownloadItem
        Return New DownloadItem() With {
                .Url = url,
                .FileName = fileName,
                .OutputFolder = _downloadFolder,
                .Status = DownloadStatus.Paused,
                .CreatedAt = DateTime.UtcNow,
                .UpdatedAt = DateTime.UtcNow
            }
    End Function

    ''' <summary>
    ''' Builds, but does not show, a modal dialog that edits both folders; the caller is expected to
    ''' show it and read DialogResult.
    ''' </summary>
    Private Function BuildSettingsDialog() As Form
        Dim settingsForm As New Form() With {
                .Text = "Settings",
                .FormBorderStyle = FormBorderStyle.FixedDialog,
                .StartPosition = FormStartPosition.CenterParent,
                .MinimizeBox = False,
                .MaximizeBox = False,
                .ShowInTaskbar = False,
                .ClientSize = New Size(760, 210)
            }
        settingsForm.Font = New Font("Segoe UI", 9.5F, FontStyle.Regular)
        settingsForm.BackColor = Color.FromArgb(248, 250, 252)

        Dim layout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 3,
                .RowCount = 3,
                .Padding = New Padding(16)
            }
        ' Fixed label and button columns with the text boxes taking the remainder: at 760 wide
        ' minus 32 padding, the middle column gets about 728 - 132 - 110 = 486 pixels.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 132))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))

        Dim downloadLabel As New Label() With {
                .Text = "Download Folder",
                .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleLeft
            }

        Dim tempLabel As New Label() With {
                .Text = "Temp Folder",
                .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleLeft
            }

        Dim downloadFolderTextBox As New TextBox() With {
                .Name = "downloadFolderTextBox",
                .Dock = DockStyle.Fill,
                .Text = _downloadFolder,
                .Margin = New Padding(0, 8, 10, 8)
            }

        Dim tempFolderTextBox As New TextBox() With {
                .Name = "tempFolderTextBox",
                .Dock = DockStyle.Fill,
                .Text = _tempFolder,
                .Margin = New Padding(0, 8, 10, 8)
            }

        Dim browseDownloadButton As New Button() With {.Text = "Browse...", .Width = 96, .Height = 34, .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        ' Each Browse button writes into its own text box; nothing is committed until Save is
        ' clicked.
        AddHandler browseDownloadButton.Click, Sub() BrowseFolderIntoTextBox(downloadFolderTextBox)

        Dim browseTempButton As New Button() With {.Text = "Browse...", .Width = 96, .Height = 34, .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        AddHandler browseTempButton.Click, Sub() BrowseFolderIntoTextBox(tempFolderTextBox)

        Dim saveButton As New Button() With {.Text = "Save", .Width = 100, .Height = 34}
        Dim cancelButton As New Button() With {.Text = "Cancel", .Width = 100, .Height = 34}

        AddHandler saveButton.Click,
            Sub()
                ' Trimmed values are checked first; a blank entry falls back to the default and the
                ' text box is updated to show it.
                Dim downloadFolder = downloadFolderTextBox.Text.Trim()
                Dim tempFolder = tempFolderTextBox.Text.Trim()

                If String.IsNullOrWhiteSpace(downloadFolder) Then
                    downloadFolder = _defaultDownloadFolder
                    downloadFolderTextBox.Text = downloadFolder
                End If

                If String.IsNullOrWhiteSpace(tempFolder) Then
                    tempFolder = _defaultTempFolder
                    tempFolderTextBox.Text = tempFolder
                End If

                ' CreateDirectory makes any missing parent folders and leaves existing ones alone;
                ' it runs before the fields change, so a path it rejects is reported, nothing is
                ' saved and the dialog stays open.
                Try
                    Directory.CreateDirectory(downloadFolder)
                    Directory.CreateDirectory(tempFolder)
                Catch ex As Exception
                    MessageBox.Show(settingsForm, ex.Message, "Setting", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End Try
                _downloadFolder = downloadFolder
                _tempFolder = tempFolder

                SaveDownloadSettingsAsync()

                ' An OK result is what tells the caller that the folders were changed; Cancel only
                ' closes the dialog, leaving the fields as they were.
                settingsForm.DialogResult = DialogResult.OK
                settingsForm.Close()
            End Sub
        AddHandler cancelButton.Click, Sub() settingsForm.Close()

        Dim buttonsPanel As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.RightToLeft,
                .WrapContents = False,
                .Padding = New Padding(0, 8, 0, 0),
                .Margin = New Padding(0)
            }
        ' With RightToLeft flow, the first control added sits rightmost, so Cancel ends up on the
        ' right and Save to its left.
        buttonsPanel.Controls.Add(cancelButton)
        buttonsPanel.Controls.Add(saveButton)

        layout.Controls.Add(downloadLabel, 0, 0)
        layout.Controls.Add(downloadFolderTextBox, 1, 0)
        layout.Controls.Add(browseDownloadButton, 2, 0)
        layout.Controls.Add(tempLabel, 0, 1)
        layout.Controls.Add(tempFolderTextBox, 1, 1)
        layout.Controls.Add(browseTempButton, 2, 1)
        layout.Controls.Add(buttonsPanel, 1, 2)
        ' The button row starts in the middle column and spans two columns, so it lines up under
        ' the text boxes rather than the labels.
        layout.SetColumnSpan(buttonsPanel, 2)

        settingsForm.Controls.Add(layout)
        ' Enter triggers Save and Esc triggers Cancel.
        settingsForm.AcceptButton = saveButton
        settingsForm.CancelButton = cancelButton

        Return settingsForm
    End Function

    ''' <summary>
    ''' Lets the user pick a folder, starting at the one typed in the box, and writes the choice
    ''' into the box only when the picker is confirmed with OK.
    ''' </summary>
    Private Sub BrowseFolderIntoTextBox(textBox As TextBox)
        Using dialog As New FolderBrowserDialog()
            dialog.Description = "Select a folder"
            dialog.SelectedPath = textBox.Text
            If dialog.ShowDialog(textBox.FindForm()) = DialogResult.OK Then
                textBox.Text = dialog.SelectedPath
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Stores both folders under the keys that LoadFolderSettingsAsync reads.
    ''' </summary>
    Private Async Function SaveDownloadSettingsAsync() As Task
        Await _repository.SaveSettingAsync("download_folder", _downloadFolder)
        Await _repository.SaveSettingAsync("temp_folder", _tempFolder)
    End Function

    Private Sub UpdateStartButtonAppearance(hasActiveDownload As Boolean)
        If _startButton Is Nothing Then
            Return
        End If

        ' One of two fixed colors marks whether a download is active, and the icon is then redrawn
        ' in that same color so icon and text match.
        _startButton.ForeColor = If(hasActiveDownload, Color.FromArgb(29, 78, 216), Color.FromArgb(37, 99, 235))
        _startButton.Image = LoadSvgIcon("play-fill", 20, _startButton.ForeColor)
    End Sub

    Protected Overrides Async Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)

        ' The flag is set before the first await, so a second OnShown arriving while
        ' initialization is still pending returns at once instead of starting it again.
        If _initialized Then
            Return
        End If
        _initialized = True

        Await InitializeAsync()

        ' The ads window opens after initialization finishes, whether it succeeded or was reported
        ' as an error.
        ShowAdsWindow()
    End Sub

    Private Async Function LoadFolderSettingsAsync() As Task
        Dim downloadFolder As String = Await _repository.GetSettingAsync("download_folder")
        Dim tempFolder As String = Await _repository.GetSettingAsync("temp_folder")

        ' A missing or whitespace-only stored value counts as unset and gets the default; a stored
        ' " X " is used as "X".
        _downloadFolder = If(String.IsNullOrWhiteSpace(downloadFolder), _defaultDownloadFolder, downloadFolder.Trim())
        _tempFolder = If(String.IsNullOrWhiteSpace(tempFolder), _defaultTempFolder, tempFolder.Trim())

        ' Defaults are written back only when nothing usable was stored, so later runs read them
        ' from the store; a value that was merely trimmed is not rewritten.
        If String.IsNullOrWhiteSpace(downloadFolder) Then
            Await _repository.SaveSettingAsync("download_folder", _downloadFolder)
        End If

        If String.IsNullOrWhiteSpace(tempFolder) Then
            Await _repository.SaveSettingAsync("temp_folder", _tempFolder)
        End If
    End Function

    Private Async Function InitializeAsync() As Task
        Try
            ' The database file lives in the application's startup folder.
            Dim dbPath As String = Path.Combine(Application.StartupPath, "idmclone.db")
            _repository = New DatabaseService(dbPath)
            Await _repository.InitializeAsync()

            Await LoadFolderSettingsAsync()
            ' Both folders must exist before the manager starts, since queued items point into
            ' them.
            Directory.CreateDirectory(_downloadFolder)
            Directory.CreateDirectory(_tempFolder)

            _manager = New DownloadManager(_repository)
            ' Change notifications go to MarkPendingRefresh; the refresh timer started below is
            ' what actually reloads the list.
            AddHandler _manager.DownloadsChanged, AddressOf MarkPendingRefresh

            Await _manager.InitializeAsync()
            ' The dispatch timer starts scheduled links when their time comes and runs the
            ' after-completion check.
            _manager.Start()
            ' NumericUpDown throws if the value lies outside its Minimum and Maximum, which would
            ' land in the catch below.
            _concurrencyNumeric.Value = _manager.GetMaxConcurrent()

            ' The enum value is used directly as the index, so the combo's items must be in the
            ' same order as the enum's values.
            _afterCompleteCombo.SelectedIndex = CInt(Await _manager.GetPostActionAsync())

            _refreshTimer.Start()
            Await ReloadAllAsync()
            ' The status text is cleared only on success; on failure it keeps its earlier text and
            ' the message box reports the error.
            _statusLabel.Text = String.Empty
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Initialization Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    Private Async Sub RefreshTimerTick(sender As Object, e As EventArgs)
        ' Ticks do nothing unless a refresh has been requested, and are skipped while one is
        ' running, so reloads never overlap.
        If Not _pendingRefresh OrElse _isRefreshing Then
            Return
        End If
        Await ReloadAllAsync()
    End Sub

End Class
