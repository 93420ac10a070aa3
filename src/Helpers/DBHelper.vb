Namespace SkypeOptimizer.Helpers
''' <summary>
''' Opens the site's MariaDB connection.
''' </summary>
Public Class DBHelper

    ''' <summary>
    ''' Fills the "AlmeRiaDB" connection string template with DB_SERVER, DB_DATABASE, DB_USERNAME
    ''' and DB_PASSWORD from the environment and returns the connection already open.
    ''' </summary>
    Public Shared Function GetDBConnectionVB() As MySqlConnection
        Dim strTemplate As String = ConfigurationManager.ConnectionStrings("AlmeRiaDB").ConnectionString
        Dim DBConn As New MySqlConnection(String.Format(strTemplate, Environment.GetEnvironmentVariable("DB_SERVER"), Environment.GetEnvironmentVariable("DB_DATABASE"), Environment.GetEnvironmentVariable("DB_USERNAME"), Environment.GetEnvironmentVariable("DB_PASSWORD")))
        DBConn.Open()
        Return DBConn
    End Function

End Class
End Namespace
