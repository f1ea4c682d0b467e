Partial Public Class DownloadDialog

    ''' <summary>
    ''' Holds the entry the dialog edits and returns. When editing, it is the caller's own object,
    ''' and it changes only when Save passes validation, so Cancel leaves it as it was.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property ResultItem As DownloadItem

    Public Sub New(existingItem As DownloadItem, defaultFolder As String)
        Text = If(existingItem Is Nothing, "Add Download", "Edit Download")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        Width = 760
        Height = 270
        Font = New Font("Segoe UI", 10)
        BackColor = Color.FromArgb(248, 250, 252)

        ' If() with two arguments keeps existingItem when it is not Nothing. Otherwise a new entry
        ' starts Paused, in defaultFolder, with both UTC timestamps set.
        ResultItem = If(existingItem, New DownloadItem() With {
            .Status = DownloadStatus.Paused,
            .OutputFolder = defaultFolder,
            .CreatedAt = DateTime.UtcNow,
            .UpdatedAt = DateTime.UtcNow
        })

        BuildLayout()

        _urlTextBox.Text = ResultItem.Url
        _fileNameTextBox.Text = ResultItem.FileName
        ' An existing entry with a blank folder falls back to defaultFolder, so the Browse dialog
        ' and validation start from a usable path.
        _folderTextBox.Text = If(String.IsNullOrWhiteSpace(ResultItem.OutputFolder), defaultFolder, ResultItem.OutputFolder)
    End Sub

    ''' <summary>
    ''' The grid has three columns (a 110 px label column, a stretching input column and a 110 px
    ''' Browse column) and four rows, the last one taller for the button bar.
    ''' </summary>
    Private Sub BuildLayout()
        Dim table As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 4,
            .Padding = New Padding(20, 18, 20, 18)
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))
        table.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))

        Dim urlLabel = BuildLabel("URL")
        Dim fileNameLabel = BuildLabel("File Name")
        Dim folderLabel = BuildLabel("Save Folder")

        ConfigureInput(_urlTextBox)
        ConfigureInput(_fileNameTextBox)
        ConfigureInput(_folderTextBox)

        _browseButton.Text = "Browse..."
        _browseButton.Width = 100
        _browseButton.Height = 34
        _browseButton.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        AddHandler _browseButton.Click, AddressOf BrowseFolder

        _okButton.Text = "Save"
        _okButton.Width = 100
        _okButton.Height = 34
        AddHandler _okButton.Click, AddressOf SaveItem

        _cancelButton.Text = "Cancel"
        _cancelButton.Width = 100
        _cancelButton.Height = 34
        ' Setting DialogResult on a modal form closes it and returns Cancel to the caller, without
        ' touching ResultItem.
        AddHandler _cancelButton.Click, Sub() DialogResult = DialogResult.Cancel

        Dim buttonPanel As New FlowLayoutPanel() With {
            .FlowDirection = FlowDirection.RightToLeft,
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .Padding = New Padding(0, 12, 0, 0),
            .Margin = New Padding(0)
        }
        ' With RightToLeft flow, the first control added sits at the far right, so Cancel is
        ' rightmost and Save sits to its left.
        buttonPanel.Controls.Add(_cancelButton)
        buttonPanel.Controls.Add(_okButton)

        table.Controls.Add(urlLabel, 0, 0)
        table.Controls.Add(_urlTextBox, 1, 0)
        ' URL and file name span both remaining columns, because only the folder row needs the
        ' Browse button.
        table.SetColumnSpan(_urlTextBox, 2)

        table.Controls.Add(fileNameLabel, 0, 1)
        table.Controls.Add(_fileNameTextBox, 1, 1)
        table.SetColumnSpan(_fileNameTextBox, 2)

        table.Controls.Add(folderLabel, 0, 2)
        table.Controls.Add(_folderTextBox, 1, 2)
        table.Controls.Add(_browseButton, 2, 2)

        table.Controls.Add(buttonPanel, 1, 3)
        table.SetColumnSpan(buttonPanel, 2)

        Controls.Add(table)

        ' Enter runs SaveItem and Esc acts as Cancel, so the keyboard follows the same validation
        ' path as the buttons.
        AcceptButton = _okButton
        CancelButton = _cancelButton
    End Sub

    Private Shared Function BuildLabel(text As String) As Label
        Return New Label() With {
            .Text = text,
            .TextAlign = System.Drawing.ContentAlignment.MiddleLeft,
            .Dock = DockStyle.Fill
        }
    End Function

    Private Shared Sub ConfigureInput(textBox As TextBox)
        textBox.Dock = DockStyle.Fill
        textBox.Margin = New Padding(0, 8, 10, 8)
    End Sub

    Private Sub BrowseFolder(sender As Object, e As EventArgs)
        Using dialog As New FolderBrowserDialog()
            dialog.Description = "Select where downloaded files should be saved"
#If NETCOREAPP
            dialog.UseDescriptionForTitle = True
#End If
            ' The picker opens at whatever folder is typed, and the text box changes only when the
            ' user confirms with OK.
            dialog.SelectedPath = _folderTextBox.Text
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                _folderTextBox.Text = dialog.SelectedPath
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Checks run in order: URL present, URL absolute, folder present. Each failure shows a message
    ''' and returns without setting DialogResult, so the dialog stays open for correction.
    ''' </summary>
    Private Sub SaveItem(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(_urlTextBox.Text) Then
            MessageBox.Show(Me, "Please enter a URL.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim normalizedUrl As String = _urlTextBox.Text.Trim()
        Dim parsedUrl As Uri = Nothing
        ' UriKind.Absolute rejects relative input such as "files/a.zip" but accepts any scheme.
        If Not Uri.TryCreate(normalizedUrl, UriKind.Absolute, parsedUrl) Then
            MessageBox.Show(Me, "Please enter a valid absolute URL.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim normalizedFolder As String = _folderTextBox.Text.Trim()
        If String.IsNullOrWhiteSpace(normalizedFolder) Then
            MessageBox.Show(Me, "Please choose a save folder.", "Validation", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The folder is created before ResultItem is touched, so a folder that cannot be created
        ' leaves the entry unchanged and the dialog open for correction. An existing folder is
        ' left as is, and missing parent folders are created too.
        Try
            IO.Directory.CreateDirectory(normalizedFolder)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Validation", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End Try

        ResultItem.Url = normalizedUrl
        ' An empty file name is kept as an empty string.
        ResultItem.FileName = _fileNameTextBox.Text.Trim()
        ResultItem.OutputFolder = normalizedFolder
        ResultItem.UpdatedAt = DateTime.UtcNow
        ' Comparing with Nothing tests for DateTime's default value, so an existing entry without
        ' a creation time gets one. New entries already have one from the constructor.
        If ResultItem.CreatedAt = Nothing Then
            ResultItem.CreatedAt = DateTime.UtcNow
        End If
        DialogResult = DialogResult.OK
    End Sub
End Class
