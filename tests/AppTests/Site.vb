''' <summary>
''' The running site (./start.sh) and its database, as the tests reach them.
''' </summary>
Public Module Site
    Public Const BaseUrl As String = "http://127.0.0.1:8080/"
    Public Const ApiKey As String = "testsapikey0001"
    Public Const WebUser As String = "0123456789abcdef"

    ''' <summary>
    ''' Sends a GET, or a form POST when strForm is given, and returns the status and the body.
    ''' </summary>
    Public Function Fetch(ByVal strPath As String, Optional ByVal strForm As String = Nothing) As Tuple(Of Integer, String)
        Using client As New WebClient()
            Try
                If strForm Is Nothing Then Return Tuple.Create(200, client.DownloadString(BaseUrl & strPath))
                client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                Return Tuple.Create(200, client.UploadString(BaseUrl & strPath, strForm))
            Catch ex As WebException When ex.Response IsNot Nothing
                Using reader As New IO.StreamReader(ex.Response.GetResponseStream())
                    Return Tuple.Create(CInt(CType(ex.Response, HttpWebResponse).StatusCode), reader.ReadToEnd())
                End Using
            End Try
        End Using
    End Function

    Public Function OpenDB() As MySqlConnection
        Dim conn As New MySqlConnection(String.Format("Server={0};Database={1};User ID={2};Password={3};",
            If(Environment.GetEnvironmentVariable("DB_SERVER"), "127.0.0.1"), If(Environment.GetEnvironmentVariable("DB_DATABASE"), "almeria"),
            If(Environment.GetEnvironmentVariable("DB_USERNAME"), "almeria"), If(Environment.GetEnvironmentVariable("DB_PASSWORD"), "almeria-local")))
        conn.Open()
        Return conn
    End Function

    ''' <summary>
    ''' The README's way of adding an API key: a Users row of class 'API'.
    ''' </summary>
    Public Sub AddApiKey()
        Using conn = OpenDB()
            Dim cmd As New MySqlCommand("INSERT IGNORE INTO Users (UserID, Class) VALUES (@UserID, 'API')", conn)
            cmd.Parameters.AddWithValue("@UserID", ApiKey)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
