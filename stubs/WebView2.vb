' Stand-in for the WebView2 control (package Microsoft.Web.WebView2) and its browser runtime,
' which do not exist for Mono or Linux. It holds only the members that AdsForm and MainForm use,
' loads nothing from the network, and paints the address it was given in place of the page.
Namespace Global.Microsoft.Web.WebView2.Core
    Public Class CoreWebView2Settings
        Public Property AreDefaultContextMenusEnabled As Boolean = True
        Public Property AreDevToolsEnabled As Boolean = True
        Public Property IsStatusBarEnabled As Boolean = True
    End Class

    Public Class CoreWebView2
        Public ReadOnly Property Settings As New CoreWebView2Settings()
    End Class
End Namespace

Namespace Global.Microsoft.Web.WebView2.WinForms
    Public Class WebView2
        Inherits Control

        Private _source As Uri

        ''' <summary>Nothing until EnsureCoreWebView2Async has run, as with the real control.</summary>
        Public ReadOnly Property CoreWebView2 As Core.CoreWebView2

        Public Property Source As Uri
            Get
                Return _source
            End Get
            Set(value As Uri)
                _source = value
                Invalidate()
            End Set
        End Property

        Public Function EnsureCoreWebView2Async() As Task
            If _CoreWebView2 Is Nothing Then _CoreWebView2 = New Core.CoreWebView2()
            Return Task.FromResult(0)
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If _source IsNot Nothing Then
                TextRenderer.DrawText(e.Graphics, _source.ToString(), Font, ClientRectangle, ForeColor,
                    TextFormatFlags.NoPrefix Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
            End If
        End Sub
    End Class
End Namespace
