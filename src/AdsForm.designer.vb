Imports Microsoft.Web.WebView2.WinForms

Partial Public Class AdsForm
    Inherits System.Windows.Forms.Form

    Private _webView As WebView2
    Private _fallbackLabel As Label

    Private Sub InitializeComponent()
        Me._webView = New WebView2()
        Me._fallbackLabel = New Label()

        ' AdsForm properties
        Me.Text = "PeldaTra Software"
        Me.Size = New Size(400, 300)
        Me.MinimumSize = New Size(400, 300)
        Me.MaximumSize = New Size(400, 300)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.BackColor = Color.White

        ' WebView2
        Me._webView.Dock = DockStyle.Fill
        Me._webView.Visible = False
        Me.Controls.Add(Me._webView)

        ' Fallback label
        Me._fallbackLabel.Dock = DockStyle.Fill
        Me._fallbackLabel.TextAlign = ContentAlignment.MiddleCenter
        Me._fallbackLabel.Text = "Loading advertisement..."
        Me._fallbackLabel.ForeColor = Color.FromArgb(75, 85, 99)
        Me._fallbackLabel.Font = New Font("Segoe UI", 10.0F, FontStyle.Regular)
        Me.Controls.Add(Me._fallbackLabel)
    End Sub

End Class
