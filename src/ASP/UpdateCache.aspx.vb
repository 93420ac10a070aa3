Imports MySqlConnector
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.UI

Namespace ASP
Partial Class updatecache_aspx
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Builds the whole page by hand: it writes the HTML head, checks that the posting user is an
    ''' administrator, runs the cache-building stored procedure, then closes the body.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        ' Buffering holds output so the header, any rejection message and the closing tags are
        ' sent together.
        Response.Buffer = True
        writer.Write(vbCrLf &
            "<html>" & vbCrLf &
            "<head>" & vbCrLf &
            "<title>Dialing Rule Optimizer Code</title>" & vbCrLf &
            "<meta http-equiv=""Content-type"" content=""text/html;charset=utf-8"">" & vbCrLf &
            "<meta name=""robots"" content=""noindex"">" & vbCrLf &
            "<style type=""text/css"">" & vbCrLf &
            "  body {" & vbCrLf &
            "    font-family: Arial, Helvetica, Geneva, SunSans-Regular, sans-serif;" & vbCrLf &
            "    color: black;" & vbCrLf &
            "    font-size: 10pt;}" & vbCrLf &
            "    a {color: #0560A6; text-decoration: none;}" & vbCrLf &
            "    a:hover {text-decoration: underline;}" & vbCrLf &
            "    p {margin: 0.4em 0.1em;} " & vbCrLf &
            "    ol {margin: 0.1em 0em 0em 2em;}" & vbCrLf &
            "    td {font-size: 11pt; font-weight: bold; vertical-align: middle}" & vbCrLf &
            "    #tdC {font-size: 10pt; font-weight: bold; vertical-align: middle;}" & vbCrLf &
            "    #TableContact {border-style: solid;}" & vbCrLf &
            "    h3 {margin-bottom: 0.1em;}" & vbCrLf &
            "</style>" & vbCrLf &
            "</head>" & vbCrLf &
            "<body>" & vbCrLf)

        ' The configured connection string is a template whose {0} to {3} slots are filled from
        ' the environment variables read below.
        Dim connectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("AlmeRiaDB").ConnectionString
        Dim dbServer As String = Environment.GetEnvironmentVariable("DB_SERVER")
        Dim db As String = Environment.GetEnvironmentVariable("DB_DATABASE")
        Dim dbUser As String = Environment.GetEnvironmentVariable("DB_USERNAME")
        Dim pass As String = Environment.GetEnvironmentVariable("DB_PASSWORD")

        ' Slot order is server, database, user name, password, so the template must use {0} for
        ' the server and {3} for the password.
        Dim fullString As String = String.Format(connectionString, dbServer, db, dbUser, pass)
        Dim Connection As Object = New MySqlConnection(fullString)
        Connection.Open()
        ' UserID2 comes from the posted form; a missing field gives Nothing, which is sent as an
        ' empty string below.
        Dim UserID As Object = Request.Form("UserID2")
        'Check user is administartor
        Dim SQL As String = "SELECT Class FROM Users WHERE UserID = @UserID"
        Dim Command As Object = New MySqlCommand(SQL, Connection)
        Command.Parameters.AddWithValue("@UserID", If(UserID, ""))
        ' Gives Nothing when no user row matches, and the late-bound comparison treats that as an
        ' empty string, so an unknown user counts as not Admin.
        Dim UserClass As Object = Command.ExecuteScalar
        If UserClass <> "Admin" Then
            Response.Write("Must be an administrator to run this function")
            Connection.Close()
            ' Response.End stops the request here, so for non-administrators the procedure never
            ' runs and the closing tags below are never written.
            Response.End()
        End If
        SQL = "CALL CacheBuilder"
        Command = New MySqlCommand(SQL, Connection)
        Command.ExecuteNonQuery()
        Connection.Close()

        ' Closes the body and html elements opened in the header written above.
        writer.Write(vbCrLf & vbCrLf & "</body>" & vbCrLf & "</html>")
    End Sub
End Class
End Namespace
