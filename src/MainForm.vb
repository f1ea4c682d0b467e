Imports System.IO

Partial Public Class MainForm
    Inherits Form

    ' ── Core UI ─────────────────────────────────────────────
    Private ReadOnly _grid As New DataGridView()
    Private ReadOnly _bindingSource As New BindingSource()
    Private ReadOnly _refreshTimer As New Timer()
    Private ReadOnly _searchTextBox As New TextBox()
    Private ReadOnly _filterCombo As New ComboBox()
    Private ReadOnly _pageSizeCombo As New ComboBox()
    Private ReadOnly _concurrencyNumeric As New NumericUpDown()
    Private ReadOnly _afterCompleteCombo As New ComboBox()
    Private ReadOnly _schedulePicker As New DateTimePicker()

    ' ── Cards, status bar and sidebar ───────────────────────
    'Stats panel cards
    Private ReadOnly _pageLabel As New Label()
    Private ReadOnly _totalCard As Label = BuildValueLabel()
    Private ReadOnly _queuedCard As Label = BuildValueLabel()
    Private ReadOnly _downloadingCard As Label = BuildValueLabel()
    Private ReadOnly _completedCard As Label = BuildValueLabel()
    Private ReadOnly _failedCard As Label = BuildValueLabel()

    ' Status bar labels
    Private ReadOnly _statusLabel As New Label()

    ' Sidebar quick-filter buttons (dynamic counts)
    Private ReadOnly _sidebarAllCount As Label = BuildSidebarCountLabel()
    Private ReadOnly _sidebarDownloadingCount As Label = BuildSidebarCountLabel()
    Private ReadOnly _sidebarCompletedCount As Label = BuildSidebarCountLabel()
    Private ReadOnly _sidebarQueuedCount As Label = BuildSidebarCountLabel()
    Private ReadOnly _sidebarFailedCount As Label = BuildSidebarCountLabel()
    ''' <summary>
    ''' Keys are compared case-insensitively, so a lookup with "all" or "ALL" finds the same panel.
    ''' The keys are the same strings that the click handlers pass to ApplySidebarFilter.
    ''' </summary>
    Private ReadOnly _sidebarFilterItems As New Dictionary(Of String, Panel)(StringComparer.OrdinalIgnoreCase)

    ' Start / Start All buttons
    Private _startButton As Button
    ''' <summary>
    ''' These buttons are assigned in BuildBottomPanel, so they are Nothing until BuildLayout runs
    ''' in the constructor.
    ''' </summary>
    Private _startAllButton As Button
    Private _previousButton As Button
    Private _nextButton As Button

    ' ── State ───────────────────────────────────────────────
    Private _repository As DatabaseService
    ''' <summary>
    ''' OnFormClosing checks this for Nothing, so closing the form before a manager is assigned
    ''' skips the stop step.
    ''' </summary>
    Private _manager As DownloadManager
    Private _startAllCts As System.Threading.CancellationTokenSource
    Private _isStartAllRunning As Boolean
    ''' <summary>
    ''' Page numbers start at 1, which matches the initial "Page 1 / 1" text of _pageLabel.
    ''' </summary>
    Private _pageIndex As Integer = 1
    ''' <summary>
    ''' The starting size of 100 agrees with _pageSizeCombo, whose SelectedIndex of 1 selects the
    ''' "100" entry.
    ''' </summary>
    Private _pageSize As Integer = 100
    Private _isRefreshing As Boolean
    Private _pendingRefresh As Boolean = True
    Private _initialized As Boolean
    Private _adsShown As Boolean
    Private ReadOnly _defaultDownloadFolder As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads", "BIDM")
    Private ReadOnly _defaultTempFolder As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "BIDM", "Temp")
    ''' <summary>
    ''' This starts with the same path as _defaultDownloadFolder but is not ReadOnly, so it can be
    ''' replaced while the default stays fixed. For example, a profile folder P gives
    ''' P\Downloads\BIDM.
    ''' </summary>
    Private _downloadFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads", "BIDM")
    ''' <summary>
    ''' Like _downloadFolder, this is writable and starts equal to _defaultTempFolder, under the
    ''' local application data folder.
    ''' </summary>
    Private _tempFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "BIDM", "Temp")

    ''' <summary>
    ''' Sets the window properties, builds the whole control tree and prepares the refresh timer.
    ''' The timer is not started here.
    ''' </summary>
    Public Sub New()
        Text = "Basic Internet Download Manager"
        Width = 1560
        Height = 920
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(1320, 760)
        ' The font is set before BuildLayout, so child controls that use the ambient font get
        ' Segoe UI 10 unless they set their own.
        Font = New Font("Segoe UI", 10)
        BackColor = Color.FromArgb(243, 246, 250)

        ' Takes the icon embedded in the running executable. If none comes back, the form keeps
        ' its default icon.
        Dim appIcon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        If appIcon IsNot Nothing Then
            Icon = appIcon
        End If

        BuildLayout()
        ' The timer ticks every 1200 ms once it is started. Each tick goes to RefreshTimerTick.
        _refreshTimer.Interval = 1200
        AddHandler _refreshTimer.Tick, AddressOf RefreshTimerTick
    End Sub

    ''' <summary>
    ''' Blocks the UI thread on StopAsync so the manager's downloads are stopped before the base
    ''' closing logic runs.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If _manager IsNot Nothing Then
            _manager.StopAsync().GetAwaiter().GetResult()
        End If

        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>
    ''' The _adsShown flag limits this window to one showing per MainForm. The flag is set before
    ''' Show, so a second call returns at once.
    ''' </summary>
    Private Sub ShowAdsWindow()
        If _adsShown Then Return
        _adsShown = True
        Dim ads As New AdsForm(Me.Icon)
        AddHandler ads.FormClosed, AddressOf OnAdsFormClosed
        ' Show(Me) makes this form the owner, so the window stays above the main form and closes
        ' with it.
        ads.Show(Me)
        ads.BringToFront()
    End Sub

    ''' <summary>
    ''' Once the ads window is closed, the main window takes the focus back.
    ''' </summary>
    Private Sub OnAdsFormClosed(sender As Object, e As FormClosedEventArgs)
        RemoveHandler DirectCast(sender, Form).FormClosed, AddressOf OnAdsFormClosed
        Activate()
    End Sub

#Region "Layout Builders"

    ''' <summary>
    ''' The root has two columns: a fixed 228 px sidebar, and a workspace that takes all remaining
    ''' width.
    ''' </summary>
    Private Sub BuildLayout()
        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = Color.FromArgb(236, 246, 248),
            .Padding = New Padding(0)
        }
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 228))
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        root.Controls.Add(BuildSidebarPanel(), 0, 0)
        root.Controls.Add(BuildWorkspacePanel(), 1, 0)
        Controls.Add(root)
    End Sub

    ''' <summary>
    ''' The sidebar stacks four rows: 220 px for the filter list, 74 px for search, 400 px for
    ''' actions, and the rest for the footer.
    ''' </summary>
    Private Function BuildSidebarPanel() As Control
        Dim sidebar As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(249, 252, 252),
            .Padding = New Padding(14, 18, 14, 16)
        }
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4
        }
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 220))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 74))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 400))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Dim filterList As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(0)
        }
        ' Scrolling is off, so the five filter items must fit inside the 220 px row.
        filterList.AutoScroll = False
        ' Clearing first means the dictionary holds only the panels built in this call.
        _sidebarFilterItems.Clear()

        ' Each item gets its count label, accent colour and icon name. The boolean is True only
        ' for "All". Clicks on the item and its child controls are wired to the same filter.
        Dim allItem = BuildSidebarItem("All", _sidebarAllCount, Color.FromArgb(32, 178, 170), True, "folder")
        AttachClickRecursive(allItem, Sub(sender As Object, e As EventArgs) ApplySidebarFilter("All"))
        ' The indexer overwrites an existing key where Add would throw, so a repeated build cannot
        ' fail here.
        _sidebarFilterItems("All") = allItem
        filterList.Controls.Add(allItem)

        Dim downloadingItem = BuildSidebarItem("Downloading", _sidebarDownloadingCount, Color.FromArgb(16, 185, 129), False, "download")
        AttachClickRecursive(downloadingItem, Sub(sender As Object, e As EventArgs) ApplySidebarFilter("Downloading"))
        _sidebarFilterItems("Downloading") = downloadingItem
        filterList.Controls.Add(downloadingItem)

        Dim completedItem = BuildSidebarItem("Completed", _sidebarCompletedCount, Color.FromArgb(139, 92, 246), False, "check-circle")
        AttachClickRecursive(completedItem, Sub(sender As Object, e As EventArgs) ApplySidebarFilter("Completed"))
        _sidebarFilterItems("Completed") = completedItem
        filterList.Controls.Add(completedItem)

        Dim queuedItem = BuildSidebarItem("Queued", _sidebarQueuedCount, Color.FromArgb(245, 158, 11), False, "clock")
        AttachClickRecursive(queuedItem, Sub(sender As Object, e As EventArgs) ApplySidebarFilter("Queued"))
        _sidebarFilterItems("Queued") = queuedItem
        filterList.Controls.Add(queuedItem)

        Dim failedItem = BuildSidebarItem("Failed", _sidebarFailedCount, Color.FromArgb(239, 68, 68), False, "x-circle")
        AttachClickRecursive(failedItem, Sub(sender As Object, e As EventArgs) ApplySidebarFilter("Failed"))
        _sidebarFilterItems("Failed") = failedItem
        filterList.Controls.Add(failedItem)

        Dim searchSection As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(0)
        }
        searchSection.AutoScroll = False

        _searchTextBox.Width = 190
        _searchTextBox.Height = 34
        _searchTextBox.BorderStyle = BorderStyle.FixedSingle
#If NETCOREAPP
        _searchTextBox.PlaceholderText = "Search..."
#End If
        _searchTextBox.Font = New Font("Segoe UI", 9.5)
        _searchTextBox.Margin = New Padding(0)

        searchSection.Controls.Add(BuildSectionLabel("SEARCH"))
        searchSection.Controls.Add(_searchTextBox)

        ' The handler is attached after the box is configured, and it runs on every text change,
        ' including each keystroke.
        AddHandler _searchTextBox.TextChanged, AddressOf SearchTextChanged

        Dim actionsSection As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(0)
        }
        ' Unlike the filter and search stacks, this one scrolls, because seven buttons can
        ' overflow the 400 px row.
        actionsSection.AutoScroll = True

        actionsSection.Controls.Add(BuildSectionLabel("ACTIONS"))
        actionsSection.Controls.Add(BuildSidebarActionButton("Add", AddressOf AddDownloadClick, "plus-lg"))
        actionsSection.Controls.Add(BuildSidebarActionButton("Edit", AddressOf EditDownloadClick, "pencil"))
        actionsSection.Controls.Add(BuildSidebarActionButton("Delete", AddressOf DeleteSelectedClick, "trash"))
        actionsSection.Controls.Add(BuildSidebarActionButton("Paste URL", AddressOf PasteUrlClick, "clipboard"))
        actionsSection.Controls.Add(BuildSidebarActionButton("Import TXT", AddressOf ImportTextClick, "file-earmark-text"))
        actionsSection.Controls.Add(BuildSidebarActionButton("Import CSV", AddressOf ImportCsvClick, "file-earmark-spreadsheet"))
        actionsSection.Controls.Add(BuildSidebarActionButton("Setting", AddressOf SettingClick, "gear"))

        ' Promo footer
        Dim promoFooter As New Panel() With {
            .Dock = DockStyle.Bottom,
            .Height = 80,
            .BackColor = Color.FromArgb(224, 247, 245),
            .Padding = New Padding(14, 12, 14, 12),
            .Margin = New Padding(0, 12, 0, 0)
        }
        Dim promoTitle As New Label() With {
            .Text = "Have a great day!",
            .Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold),
            .ForeColor = Color.FromArgb(15, 118, 110),
            .AutoSize = True,
            .Location = New Point(14, 14)
        }
        ' A maximum height of 0 means no height limit, so AutoSize wraps the text onto more lines
        ' within 170 px instead of widening the label.
        Dim promoLink As New LinkLabel() With {
            .Text = "See more free software at https://peldatra.com",
            .Font = New Font("Segoe UI", 8.2F, FontStyle.Regular),
            .LinkColor = Color.FromArgb(55, 65, 81),
            .ActiveLinkColor = Color.FromArgb(29, 78, 216),
            .VisitedLinkColor = Color.FromArgb(55, 65, 81),
            .LinkBehavior = LinkBehavior.HoverUnderline,
            .MaximumSize = New Size(170, 0),
            .AutoSize = True,
            .Location = New Point(14, 34)
        }
        ' UseShellExecute must be True in .NET 8 to open an address in the default browser.
        ' Otherwise the address is treated as a program path and the start fails.
        AddHandler promoLink.LinkClicked, Sub()
                                              Process.Start(New ProcessStartInfo("https://peldatra.com/") With {.UseShellExecute = True})
                                          End Sub
        promoFooter.Controls.Add(promoTitle)
        promoFooter.Controls.Add(promoLink)

        ' Each section goes into the row sized for it above, and the footer fills whatever height
        ' remains.
        layout.Controls.Add(filterList, 0, 0)
        layout.Controls.Add(searchSection, 0, 1)
        layout.Controls.Add(actionsSection, 0, 2)
        layout.Controls.Add(promoFooter, 0, 3)
        sidebar.Controls.Add(layout)
        Return sidebar
    End Function

    ''' <summary>
    ''' The workspace has three rows: 110 px for stats, the grid filling the middle, and 158 px for
    ''' the controls at the bottom.
    ''' </summary>
    Private Function BuildWorkspacePanel() As Control
        Dim workspace As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .BackColor = Color.FromArgb(240, 244, 248),
            .Padding = New Padding(16, 0, 16, 0)
        }
        workspace.RowStyles.Add(New RowStyle(SizeType.Absolute, 110))
        workspace.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        workspace.RowStyles.Add(New RowStyle(SizeType.Absolute, 158))
        workspace.Controls.Add(BuildStatsPanel(), 0, 0)
        workspace.Controls.Add(BuildGridPanel(), 0, 1)
        workspace.Controls.Add(BuildBottomPanel(), 0, 2)
        Return workspace
    End Function

    ''' <summary>
    ''' Five columns at 20% each give equal-width cards. All cards go into row 0.
    ''' </summary>
    Private Function BuildStatsPanel() As Control
        Dim statsLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 5,
            .BackColor = Color.Transparent
        }
        For i = 0 To 4
            statsLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20))
        Next

        ' Each card shows one of the value labels created when the fields were initialised, so the
        ' counts can be updated through those fields later. Only "All" passes True.
        statsLayout.Controls.Add(BuildStatCard("All", _totalCard, Color.FromArgb(59, 130, 246), "folder-fill", True), 0, 0)
        statsLayout.Controls.Add(BuildStatCard("Queued", _queuedCard, Color.FromArgb(245, 158, 11), "clock-fill", False), 1, 0)
        statsLayout.Controls.Add(BuildStatCard("Downloading", _downloadingCard, Color.FromArgb(16, 185, 129), "arrow-down-circle-fill", False), 2, 0)
        statsLayout.Controls.Add(BuildStatCard("Completed", _completedCard, Color.FromArgb(139, 92, 246), "check-circle-fill", False), 3, 0)
        statsLayout.Controls.Add(BuildStatCard("Failed", _failedCard, Color.FromArgb(239, 68, 68), "x-circle-fill", False), 4, 0)

        Return statsLayout
    End Function

    Private Function BuildGridPanel() As Control
        Dim gridCard As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Padding = New Padding(0),
            .Margin = New Padding(0, 0, 0, 16)
        }
        ' ConfigureGrid sets up the single _grid field before it is placed. Calling this builder
        ' again would move that same grid instance.
        ConfigureGrid()
        gridCard.Controls.Add(_grid)
        Return gridCard
    End Function

    Private Function BuildBottomPanel() As Control
        Dim bottomCard As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Padding = New Padding(18, 6, 18, 6)
        }

        Dim bottom As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .BackColor = Color.White
        }
        ' A fixed 53 px row holds the action buttons, and the paging row takes the rest of the
        ' card.
        bottom.RowStyles.Add(New RowStyle(SizeType.Absolute, 53))
        bottom.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Items are cleared before AddRange so a rebuild does not duplicate them. SelectedIndex is
        ' set before AddHandler, so the initial selection does not run FilterChanged during
        ' construction.
        _filterCombo.Items.Clear()
        _filterCombo.Items.AddRange(New Object() {"All", "Queued", "Downloading", "Paused", "Completed", "Failed", "Scheduled"})
        _filterCombo.SelectedIndex = 0
        AddHandler _filterCombo.SelectedIndexChanged, AddressOf FilterChanged

        _pageSizeCombo.Items.Clear()
        _pageSizeCombo.Items.AddRange(New Object() {"50", "100", "250", "500"})
        ' Same order as the filter combo: selecting index 1 ("100") before attaching the handler
        ' avoids a page-size change during construction.
        _pageSizeCombo.SelectedIndex = 1
        AddHandler _pageSizeCombo.SelectedIndexChanged, AddressOf PageSizeChanged

        ' Minimum and Maximum are set before Value because NumericUpDown rejects a value outside
        ' its range. The default is 3 parallel downloads.
        _concurrencyNumeric.Minimum = 1
        _concurrencyNumeric.Maximum = 10
        _concurrencyNumeric.Value = 3
        AddHandler _concurrencyNumeric.ValueChanged, AddressOf ConcurrencyChanged

        _afterCompleteCombo.Items.Clear()
        _afterCompleteCombo.Items.AddRange(New Object() {"None", "Disconnect Internet", "Shutdown Computer"})
        ' Index 0 selects "None", so no after-completion action is active at start. The handler is
        ' attached only after that.
        _afterCompleteCombo.SelectedIndex = 0
        AddHandler _afterCompleteCombo.SelectedIndexChanged, AddressOf AfterCompleteChanged

        ' --- Top row: the action buttons, Start to Refresh ---
        Dim actionRow As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .FlowDirection = FlowDirection.LeftToRight,
            .AutoSize = False,
            .Margin = New Padding(0, 0, 0, 5),
            .Padding = New Padding(0)
        }

        ' The ForeColor is set first and then passed to LoadSvgIcon, so the redrawn 20 px icon is
        ' tinted to match the text. This replaces the image the builder made from the same icon
        ' name.
        _startButton = BuildTopBarActionButton("Start", AddressOf StartSelectedClick, "play-fill", 100)
        _startButton.ForeColor = Color.FromArgb(37, 99, 235)
        _startButton.Image = LoadSvgIcon("play-fill", 20, _startButton.ForeColor)
        actionRow.Controls.Add(_startButton)

        _startAllButton = BuildTopBarActionButton("Start All", AddressOf StartAllClick, "play-btn-fill", 118)
        _startAllButton.ForeColor = Color.FromArgb(37, 99, 235)
        _startAllButton.Image = LoadSvgIcon("play-btn-fill", 20, _startAllButton.ForeColor)
        actionRow.Controls.Add(_startAllButton)

        Dim pauseButton = BuildTopBarActionButton("Pause", AddressOf PauseSelectedClick, "pause-fill", 100)
        pauseButton.ForeColor = Color.FromArgb(37, 99, 235)
        pauseButton.Image = LoadSvgIcon("pause-fill", 20, pauseButton.ForeColor)
        actionRow.Controls.Add(pauseButton)

        Dim resumeButton = BuildTopBarActionButton("Resume", AddressOf ResumeSelectedClick, "arrow-repeat", 110)
        resumeButton.ForeColor = Color.FromArgb(37, 99, 235)
        resumeButton.Image = LoadSvgIcon("arrow-repeat", 20, resumeButton.ForeColor)
        actionRow.Controls.Add(resumeButton)

        ' Stop All uses red for both text and icon, which sets it apart from the blue actions.
        Dim stopAllButton = BuildTopBarActionButton("Stop All", AddressOf StopAllClick, "stop-fill", 110)
        stopAllButton.ForeColor = Color.FromArgb(239, 68, 68)
        stopAllButton.Image = LoadSvgIcon("stop-fill", 20, stopAllButton.ForeColor)
        actionRow.Controls.Add(stopAllButton)

        ' Retry, Schedule, Open Folder and Refresh follow in the same blue style.
        Dim retryButton = BuildTopBarActionButton("Retry", AddressOf RetrySelectedClick, "arrow-counterclockwise", 100)
        retryButton.Image = LoadSvgIcon("arrow-counterclockwise", 20, retryButton.ForeColor)
        actionRow.Controls.Add(retryButton)

        Dim scheduleButton = BuildTopBarActionButton("Schedule", AddressOf ScheduleSelectedClick, "calendar-event", 128)
        scheduleButton.Image = LoadSvgIcon("calendar-event", 20, scheduleButton.ForeColor)
        actionRow.Controls.Add(scheduleButton)

        Dim openFolderButton = BuildTopBarActionButton("Open Folder", AddressOf OpenFolderClick, "folder2-open", 146)
        openFolderButton.Image = LoadSvgIcon("folder2-open", 20, openFolderButton.ForeColor)
        actionRow.Controls.Add(openFolderButton)

        Dim refreshButton = BuildTopBarActionButton("Refresh", AddressOf ManualRefreshClick, "arrow-clockwise", 116)
        refreshButton.Image = LoadSvgIcon("arrow-clockwise", 20, refreshButton.ForeColor)
        actionRow.Controls.Add(refreshButton)

        ' The paging buttons have no icon. With AutoSize off and matching Size and MinimumSize,
        ' they stay fixed 34 x 34 squares.
        _previousButton = BuildActionButton("<", AddressOf PreviousPageClick, Nothing)
        _nextButton = BuildActionButton(">", AddressOf NextPageClick, Nothing)
        _previousButton.AutoSize = False
        _nextButton.AutoSize = False
        _previousButton.Size = New Size(34, 34)
        _nextButton.Size = New Size(34, 34)
        _previousButton.MinimumSize = New Size(34, 34)
        _nextButton.MinimumSize = New Size(34, 34)
        _previousButton.Margin = New Padding(0, 0, 8, 0)
        _nextButton.Margin = New Padding(0, 0, 0, 0)
        ' Both arrows get the same neutral white style, so they match each other rather than the
        ' blue action buttons.
        ApplyAccentButtonStyle(_previousButton, Color.White, Color.FromArgb(209, 213, 219), Color.FromArgb(31, 41, 55), Nothing)
        ApplyAccentButtonStyle(_nextButton, Color.White, Color.FromArgb(209, 213, 219), Color.FromArgb(31, 41, 55), Nothing)

        ' --- Left side: page indicator ---
        _pageLabel.AutoSize = True

        _pageLabel.Text = "Page 1 / 1"
        ' The 7 px top margin moves the text down to sit level with the 34 px buttons beside it.
        _pageLabel.Margin = New Padding(10, 7, 10, 0)
        _pageLabel.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        _pageLabel.ForeColor = Color.FromArgb(55, 65, 81)
        ' Docked left with GrowAndShrink, the row's width hugs the buttons and label, and it
        ' resizes when the page text gets longer or shorter.
        Dim pagingRow As New FlowLayoutPanel() With {
            .Dock = DockStyle.Left,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = False,
            .FlowDirection = FlowDirection.LeftToRight,
            .Margin = New Padding(0)
        }
        pagingRow.Controls.Add(_previousButton)
        pagingRow.Controls.Add(_pageLabel)
        pagingRow.Controls.Add(_nextButton)

        Dim lowerRow As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .Margin = New Padding(0)
        }
        lowerRow.Controls.Add(pagingRow)

        ' --- Beside the paging controls: the inputs with their captions, then the status line ---
        Dim fieldsRow As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 6,
            .RowCount = 1,
            .Padding = New Padding(14, 0, 0, 0),
            .Margin = New Padding(0)
        }
        For Each columnWidth In {130, 80, 90, 170, 160}
            fieldsRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, columnWidth))
        Next
        fieldsRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        fieldsRow.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))
        fieldsRow.Controls.Add(BuildField("Filter", _filterCombo), 0, 0)
        fieldsRow.Controls.Add(BuildField("Page size", _pageSizeCombo), 1, 0)
        fieldsRow.Controls.Add(BuildField("Concurrency", _concurrencyNumeric), 2, 0)
        fieldsRow.Controls.Add(BuildField("After completion", _afterCompleteCombo), 3, 0)
        fieldsRow.Controls.Add(BuildField("Schedule time", _schedulePicker), 4, 0)
        ' The top margin sets the text level with the inputs, below their captions.
        _statusLabel.AutoSize = True
        _statusLabel.Margin = New Padding(0, 24, 0, 0)
        _statusLabel.ForeColor = Color.FromArgb(55, 65, 81)
        _statusLabel.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        fieldsRow.Controls.Add(_statusLabel, 5, 0)
        lowerRow.Controls.Add(fieldsRow)
        ' The filling row goes to the front of the docking order, so it takes what the paging
        ' controls docked on the left leave.
        fieldsRow.BringToFront()

        ' The action buttons go in the top row and the paging controls in the row below.
        bottom.Controls.Add(actionRow, 0, 0)
        bottom.Controls.Add(lowerRow, 0, 1)

        bottomCard.Controls.Add(bottom)
        Return bottomCard
    End Function

#End Region
End Class
