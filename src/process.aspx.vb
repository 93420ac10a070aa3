Imports System.Data.SqlClient
Imports System.EventArgs
Imports System.Object
Imports System.Text
Imports SkypeOptimizer.Helpers
Imports MySqlConnector

Partial Public Class AlmeRia
    Inherits System.Web.UI.Page
    ' Declaring the globally available variables
    'Begin JSONRegexRange
    Protected Sub JSONRegexRangeAPI()
        'Declaring the variables
        Dim FirstDigitsEntered As String = ""
        Dim LastDigitsEntered As String = ""
        Dim RegexRange As String = ""
        ' The message stays "Unspecified error" only if none of the input checks below picks a
        ' more specific one.
        Dim ErrorDescription As String = "Unspecified error"
        'Grab the IP Address
        Dim VisitorsIPAddress As String = Request.ServerVariables("HTTP_X_FORWARDED_FOR")
        'Grab the user agent
        Dim VisitorsUserAgent As String = Left(Request.UserAgent, 150)
        'Validate sign-in
        Dim APIKey As String = Request.QueryString("apikey")
        ' One connection serves both the key lookup and the log insert, and it is disposed when
        ' the Using block ends.
        Using DBConnect As MySqlConnection = DBHelper.GetDBConnectionVB()
        'First, check API mode requests
        Dim CheckAPI As String
        If Request.UrlReferrer Is Nothing Then
            CheckAPI = ""
        Else
            CheckAPI = Request.UrlReferrer.ToString
        End If
        ' A request with no referrer, a Swagger referrer or the API's own page counts as an API
        ' call and must carry a key. Or does not short-circuit, but CheckAPI is never Nothing
        ' here.
        If CheckAPI = "" Or CheckAPI.Contains("swagger") Or CheckAPI.Contains("https://www.almeria.com/regexrangeapi?") Then
            If APIKey = "" Or APIKey Is Nothing Then
                Response.StatusCode = 403
                Response.ContentType = "application/json"
                Response.Write("{""error"": {""status"": ""403"",""title"": ""Forbidden"",""detail"": ""Missing API key. Ensure you enter a valid APIKey in the format apikey=someapikey""}}")
                Response.End()
            Else
                'Check that the API key entered is valid
                strSQL = "SELECT UserID FROM Users WHERE UserID = @APIKey And Class = 'API'"
                Command = New MySqlCommand(strSQL, DBConnect)
                Command.Parameters.AddWithValue("@APIKey", APIKey)
                ' ExecuteScalar returns Nothing when no API-class user has this ID, and CStr keeps
                ' it Nothing. That equals "" in the test below, so an unknown key gets a 403.
                APIKey = CStr(Command.ExecuteScalar)
                If APIKey = "" Then
                    Response.StatusCode = 403
                    Response.ContentType = "application/json"
                    Response.Write("{""error"": {""status"": ""403"",""title"": ""Forbidden"",""detail"": ""Invalid API key. Ensure you enter a valid APIKey in the format apikey=someapikey""}}")
                    Response.End()
                End If
            End If
        ElseIf CheckAPI = "https://www.almeria.com/" Then
            ' Calls from the home page skip the key check and are logged under the UserID
            ' "WEBSITE".
            APIKey = "WEBSITE"
        Else
            ' Any other referrer is rejected, and the referrer is echoed back in the error detail.
            Response.StatusCode = 400
            Response.ContentType = "application/json"
            Response.Write("{""error"": {""status"": ""400"", ""title"": ""Bad Request"", ""detail"": ""Unknown URL Referrer: " & Request.UrlReferrer.ToString & " ""}}")
            Response.End()
        End If
        'Normalize the numbers supplied by the user
        FirstDigitsEntered = Left(System.Text.RegularExpressions.Regex.Replace(If(Request.QueryString("first"), ""), "\D", ""), 16)
        LastDigitsEntered = Left(System.Text.RegularExpressions.Regex.Replace(If(Request.QueryString("last"), ""), "\D", ""), 16)
        Dim Processing As Boolean = True
        ' These are string comparisons, which match numeric order only when the lengths are equal.
        ' With first "9" and last "10", "9" >= "10" is true as strings.
        If FirstDigitsEntered = "" Or LastDigitsEntered = "" Or FirstDigitsEntered >= LastDigitsEntered Or FirstDigitsEntered.Length <> LastDigitsEntered.Length Then
            Processing = False
        End If
        ' The checks run in the same order as above, so the first failing one sets the message.
        ' For "9" and "10" the message is the ordering one, not the length one.
        If FirstDigitsEntered = "" Then
            ErrorDescription = "First digit cannot be empty"
        ElseIf LastDigitsEntered = "" Then
            ErrorDescription = "Last digit cannot be empty"
        ElseIf FirstDigitsEntered >= LastDigitsEntered Then
            ErrorDescription = "First digit must be less than last digit"
        ElseIf FirstDigitsEntered.Length <> LastDigitsEntered.Length Then
            ErrorDescription = "Length of first and last digit must be equal"
        End If
        'If the range checks are good, process and write this out
        If Processing Then
            Response.StatusCode = 200
            Response.ContentType = "application/json"
            RegexRange = "^" & RegexBuilder.RegexRange(FirstDigitsEntered, LastDigitsEntered) & "$"
            Dim JSONString As String = "{""meta"": {""start"": """ & FirstDigitsEntered & """, ""end"": """ & LastDigitsEntered & """, ""apiversion"": ""1.00""}, ""data"": {""regex"": """ & RegexRange & """}}"
            ' Doubling backslashes turns regex escapes such as \d into valid JSON string escapes.
            JSONString = JSONString.Replace("\", "\\")
            Response.Write(JSONString)
        Else
            Response.StatusCode = 400
            Response.ContentType = "application/json"
            ' A failed validation still reaches the log insert below, and its Results value is
            ' empty because RegexRange was never built.
            Response.Write("{""error"": {""status"": ""400"",""title"": ""Bad Request"",""detail"": """ & ErrorDescription & """}}")
        End If
        'Write the query to MySQL for logging purposes
        Dim FirstIn As String = Left(Request.QueryString("first"), 20)
        Dim LastIn As String = Left(Request.QueryString("last"), 20)
        Dim RangeString As String = Left(RegexRange, 200)
        strSQL = "INSERT INTO RegexRange (UserID, IPAddress, UserAgent, FirstEntered, LastEntered, FirstNormalized, LastNormalized, Results) VALUES (@UserID, @IPAddress, @UserAgent, @FirstEntered, @LastEntered, @FirstNormalized, @LastNormalized, @Results)"
        Command = New MySqlCommand(strSQL, DBConnect)
        Command.Parameters.AddWithValue("@UserID", APIKey)
        Command.Parameters.AddWithValue("@IPAddress", VisitorsIPAddress)
        Command.Parameters.AddWithValue("@UserAgent", VisitorsUserAgent)
        Command.Parameters.AddWithValue("@FirstEntered", FirstIn)
        Command.Parameters.AddWithValue("@LastEntered", LastIn)
        Command.Parameters.AddWithValue("@FirstNormalized", FirstDigitsEntered)
        Command.Parameters.AddWithValue("@LastNormalized", LastDigitsEntered)
        Command.Parameters.AddWithValue("@Results", RangeString)
        ' RS receives the number of rows inserted.
        RS = Command.ExecuteNonQuery
        End Using
    End Sub
End Class
