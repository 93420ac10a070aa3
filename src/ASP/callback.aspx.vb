' Renders a fixed, minimal HTML page whose only active content is a script loaded from
' js.live.net. According to the page's own markup comment, that script relays an OAuth authorize
' response back to the calling page. No server-side logic runs beyond writing this markup.
Option Strict On
Option Explicit On
Imports System.Web.UI

Namespace ASP
Public Class callback_aspx
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Public Sub New()
        Server.ScriptTimeout = 30000000
    End Sub

    ''' <summary>
    ''' Returning False stops Page_Load-style handlers from being wired by name, so Render is the
    ''' only code that shapes the response.
    ''' </summary>
    Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        writer.Write("<!DOCTYPE html>" & vbCrLf &
            "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf &
            "<head>" & vbCrLf &
            "<title>Callback.aspx</title>" & vbCrLf &
            "</head>" & vbCrLf &
            "<body>" & vbCrLf &
            "<!-- " & vbCrLf &
            "    The script will handle passing oauth/authorize response back to the calling page." & vbCrLf &
            "-->" & vbCrLf &
            "<script src=""https://js.live.net/v5.0/en/wl.js"" type=""text/javascript"">" & vbCrLf &
            "</script>" & vbCrLf &
            "</body>" & vbCrLf &
            "</html>")
    End Sub

End Class
End Namespace
