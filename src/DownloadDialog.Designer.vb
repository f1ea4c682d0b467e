Partial Public Class DownloadDialog
    Inherits Form

    Private ReadOnly _urlTextBox As New TextBox()
    Private ReadOnly _fileNameTextBox As New TextBox()
    Private ReadOnly _folderTextBox As New TextBox()
    Private ReadOnly _browseButton As New Button()
    Private ReadOnly _okButton As New Button()
    Private ReadOnly _cancelButton As New Button()
End Class
