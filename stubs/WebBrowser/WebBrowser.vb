' Stand-in for the WebBrowser control, whose Mono version has no engine here (its page never
' completes, so nothing waiting for it goes on). A renderer is not rebuilt: this plain control
' takes the page from DocumentText or a local file, shows its text without the markup, reports
' the page complete and raises DocumentCompleted. Document stays Nothing, as with no engine.
' Visual Basic binds this class, declared in the project's own source, before the framework's.
Imports System.Text.RegularExpressions

Namespace Global.System.Windows.Forms
    Public Class WebBrowser
        Inherits Control

        Private html As String = ""
        Public Property ScriptErrorsSuppressed As Boolean
        Public ReadOnly Property ReadyState As WebBrowserReadyState = WebBrowserReadyState.Uninitialized
        Public Event DocumentCompleted As WebBrowserDocumentCompletedEventHandler

        Public Sub New()
            BackColor = Drawing.Color.White
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        End Sub

        Public ReadOnly Property Document As HtmlDocument
            Get
                Return Nothing
            End Get
        End Property

        Public Property DocumentText As String
            Get
                Return html
            End Get
            Set(value As String)
                Load(value, New Uri("about:blank"))
            End Set
        End Property

        ''' <summary>A local file is read; a remote address cannot be reached and gives an empty page.</summary>
        Public Sub Navigate(urlString As String)
            Dim url As New Uri(urlString, UriKind.RelativeOrAbsolute)
            Dim isLocal As Boolean = Not url.IsAbsoluteUri OrElse url.IsFile
            Load(If(isLocal AndAlso IO.File.Exists(urlString), IO.File.ReadAllText(urlString), ""), If(url.IsAbsoluteUri, url, New Uri(IO.Path.GetFullPath(urlString))))
        End Sub

        Private Sub Load(page As String, url As Uri)
            html = If(page, "")
            _ReadyState = WebBrowserReadyState.Complete
            Invalidate()
            RaiseEvent DocumentCompleted(Me, New WebBrowserDocumentCompletedEventArgs(url))
        End Sub

        ''' <summary>The page's text: scripts and styles dropped, blocks on lines of their own, entities decoded.</summary>
        Public ReadOnly Property PlainText As String
            Get
                Dim text As String = Regex.Replace(html, "<(script|style|title)[^>]*>.*?</\1>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                text = Regex.Replace(text, "<(br|/p|/h\d|/tr|/div)[^>]*>", vbLf, RegexOptions.IgnoreCase)
                text = Regex.Replace(text, "<[^>]+>", "")
                Return Regex.Replace(Net.WebUtility.HtmlDecode(text), "[ \t]*\n\s*", vbLf).Trim()
            End Get
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            TextRenderer.DrawText(e.Graphics, PlainText, Font, ClientRectangle, ForeColor, TextFormatFlags.WordBreak)
        End Sub
    End Class
End Namespace
