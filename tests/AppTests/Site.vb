' The tests share one site and database, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The running site (./start.sh) and its database, as the tests reach them.
''' </summary>
Public Module Site
    Public Const BaseUrl As String = "http://127.0.0.1:8080/"
    Public Const ApiKey As String = "testsapikey0001"
    Public Const WebUser As String = "0123456789abcdef"
    Public Const Admin As String = "adminuser0000001"
    Public Const MailSpool As String = "/var/spool/almeria-mail"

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
    ''' Runs one statement on the site's database; @p0, @p1... take the values.
    ''' </summary>
    Public Function Sql(ByVal strSQL As String, ParamArray values() As Object) As Object
        Using conn = OpenDB()
            Dim cmd As New MySqlCommand(strSQL, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' The README's way of adding an API key and an administrator: Users rows of class 'API' and 'Admin'.
    ''' </summary>
    Public Sub AddApiKey()
        Sql("INSERT IGNORE INTO Users (UserID, Class) VALUES (@p0, 'API'), (@p1, 'Admin')", ApiKey, Admin)
    End Sub

    ''' <summary>
    ''' Reads the file that a build page's download link names, as the browser follows it.
    ''' </summary>
    Public Function FollowDownload(ByVal strPage As String) As String
        Dim link As String = Regex.Match(strPage, "HREF='(?:\./)?([^']*rulesets/[^']+)'").Groups(1).Value
        Assert.NotEqual("", link)
        Dim file = Fetch(link)
        Assert.Equal(200, file.Item1)
        Return file.Item2
    End Function
End Module
