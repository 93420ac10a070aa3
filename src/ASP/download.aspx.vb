Imports System.IO
Imports System.Web
Imports System.Web.UI

Namespace ASP
Partial Class download_aspx
    Inherits System.Web.UI.Page

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        Response.Buffer = True
        DownloadFile(Request.QueryString("file"))
    End Sub

    Private Sub DownloadFile(ByVal fname)
        ' Only files under the rulesets folder (beside the site, where the links point) are served.
        If Not System.IO.Path.GetFullPath(fname).StartsWith(System.IO.Path.GetFullPath("rulesets") & System.IO.Path.DirectorySeparatorChar) Then
            Response.StatusCode = 404
            Response.End()
        End If
        Dim name As String = System.IO.Path.GetFileName(fname)
        ' add the header that specifies the default filename for the 
        ' Download/SaveAs dialog 
        Response.Charset = "UTF-8"
        Response.AppendHeader("Content-Disposition", "Attachment; FileName=""" & Server.UrlPathEncode(name) & """")
        Response.ContentType = "text/plain"
        ' write the file content directly to the HTTP content output stream 
        Response.WriteFile(fname)
        Response.End()
    End Sub
End Class
End Namespace
