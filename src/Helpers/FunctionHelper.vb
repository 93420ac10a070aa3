Namespace SkypeOptimizer.Helpers
''' <summary>
''' Shared helpers of the ruleset builds: remote XML, per-area-code local rule bases and script
''' signing.
''' </summary>
Public Class FunctionHelper

    ''' <summary>
    ''' Loads the XML document at strURL, or returns Nothing when it can't be had.
    ''' </summary>
    Public Shared Function GetXMLDataFromURL(ByVal strURL As String) As XmlDocument
        Dim xmlData As New XmlDocument()
        Try
            xmlData.Load(strURL)
        Catch
            Return Nothing
        End Try
        Return xmlData
    End Function

    ''' <summary>
    ''' Reads the local rule base of one area code from the country's own table, the one its
    ''' "DialRules_" LocalRuleBase marker names (DialRules_ and the country ID, e.g. DialRules_DE).
    ''' Returns "" when the area code has no row.
    ''' </summary>
    Public Shared Function GetLocalRuleBase(ByVal strCountryID As String, ByVal strCountryCode As String, ByVal strAreaCode As String, ByVal DBConn As MySqlConnection) As String
        ' A table name can't be a parameter, so only a plain country ID may form it.
        If Not strCountryID Like "[A-Z][A-Z]" Then Throw New ArgumentException("Invalid country ID: " & strCountryID)
        Dim Command As New MySqlCommand("SELECT LocalRuleBase FROM DialRules_" & strCountryID & " WHERE AreaCode = @AreaCode", DBConn)
        Command.Parameters.AddWithValue("@AreaCode", strAreaCode)
        Return CStr(Command.ExecuteScalar())
    End Function

    ''' <summary>
    ''' Authenticode-signs strFolder/strFileName in place with osslsigncode and the certificate
    ''' that the SigningCertificate setting names (a PKCS#12 file, its password in
    ''' SigningPassword).
    ''' </summary>
    Public Shared Sub SignScript(ByVal strFolder As String, ByVal strFileName As String)
        Dim strFile As String = Path.Combine(strFolder, strFileName)
        Dim psi As New ProcessStartInfo("osslsigncode")
        psi.Arguments = "sign -pkcs12 """ & ConfigurationManager.AppSettings("SigningCertificate") & """ -pass """ & ConfigurationManager.AppSettings("SigningPassword") & """ -in """ & strFile & """ -out """ & strFile & ".signed"""
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Using proc As Process = Process.Start(psi)
            Dim strOutput As String = proc.StandardOutput.ReadToEnd() & proc.StandardError.ReadToEnd()
            proc.WaitForExit()
            If proc.ExitCode <> 0 Then Throw New InvalidOperationException("Signing " & strFileName & " failed: " & strOutput)
        End Using
        File.Delete(strFile)
        File.Move(strFile & ".signed", strFile)
    End Sub

End Class
End Namespace
