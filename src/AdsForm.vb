Imports Microsoft.Web.WebView2.WinForms

Partial Public Class AdsForm
    Private Const AdsUrl As String = "https://peldatra.com/api/ads/render?software_id=1&category_id=1"
    ''' <summary>
    ''' Set before the first await, so any later OnShown call returns at once and the browser is set
    ''' up and navigated only once.
    ''' </summary>
    Private _loaded As Boolean

    Public Sub New(ownerIcon As Icon)
        InitializeComponent()

        If ownerIcon IsNot Nothing Then
            Me.Icon = ownerIcon
        End If
    End Sub

    Protected Overrides Async Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)

        If _loaded Then
            Return
        End If

        _loaded = True

        Try
            ' Until this completes, the hidden web view leaves the loading label showing; a
            ' failure here or in the steps below goes to the Catch.
            Await _webView.EnsureCoreWebView2Async()
            _webView.CoreWebView2.Settings.AreDefaultContextMenusEnabled = False
            _webView.CoreWebView2.Settings.AreDevToolsEnabled = False
            _webView.CoreWebView2.Settings.IsStatusBarEnabled = False
            _webView.Source = New Uri(AdsUrl)
            _webView.Visible = True
            _fallbackLabel.Visible = False
        Catch ex As Exception
            ' The web view stays hidden, so this message replaces the loading text in the label
            ' that fills the form.
            _fallbackLabel.Text = "Unable to load advertisement content."
        End Try
    End Sub

End Class
