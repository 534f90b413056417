' Stand-in for the Edge WebView2 runtime (Microsoft.Web.WebView2 package: WinForms control and Core environment).
' The real control needs the Edge runtime and its Windows loader DLL; this one only shows the plain text of the
' local page that Source names, with the members Settings uses.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading.Tasks
Imports System.Windows.Forms

Namespace Microsoft.Web.WebView2.Core

    Public Class CoreWebView2Environment
        Public Shared Function CreateAsync(browserExecutableFolder As String, userDataFolder As String) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment())
        End Function
    End Class

End Namespace

Namespace Microsoft.Web.WebView2.WinForms

    Public Class WebView2
        Inherits Control
        Implements ISupportInitialize

        Private ReadOnly tbxPage As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}
        Private _source As Uri

        Sub New()
            Controls.Add(tbxPage)
        End Sub

        Property AllowExternalDrop As Boolean
        Property CreationProperties As Object
        Property ZoomFactor As Double = 1

        Property DefaultBackgroundColor As Color
            Get
                Return tbxPage.BackColor
            End Get
            Set(value As Color)
                tbxPage.BackColor = value
            End Set
        End Property

        Property Source As Uri
            Get
                Return _source
            End Get
            Set(value As Uri)
                _source = value
                ' "file:///" & a Unix path gives four slashes, which Mono reads as a UNC host: the host is then the first folder.
                Dim strFile = Uri.UnescapeDataString(If(value.Host = "", "", "/" & value.Host) & value.AbsolutePath)
                ' Like a browser, a page that cannot be read shows an error page instead of throwing.
                If Not File.Exists(strFile) Then
                    tbxPage.Text = $"無法開啟 {value}"
                    Return
                End If
                Dim strHtml = File.ReadAllText(strFile)
                strHtml = Regex.Replace(strHtml, "<(head|script|style)[\s\S]*?</\1>", "", RegexOptions.IgnoreCase)
                strHtml = Regex.Replace(strHtml, "<br\s*/?>|</(p|div|li|h\d|tr)>", vbLf, RegexOptions.IgnoreCase)
                strHtml = WebUtility.HtmlDecode(Regex.Replace(strHtml, "<[^>]*>", ""))
                Dim lines = strHtml.Split({vbCr, vbLf}, StringSplitOptions.None).Select(Function(l) l.Trim()).Where(Function(l) l <> "")
                tbxPage.Text = String.Join(vbCrLf, lines)
            End Set
        End Property

        Function EnsureCoreWebView2Async(environment As Core.CoreWebView2Environment) As Task
            Return Task.CompletedTask
        End Function

        Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
