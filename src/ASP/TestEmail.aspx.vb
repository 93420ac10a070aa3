' Serves a test page that sends one fixed HTML email over authenticated SMTP on port 587 with SSL,
' with TLS 1.2 forced, and reports the outcome inside the page. Render writes the head, style
' block and opening body tag, then calls EmailResults, then closes body and html. EmailResults
' writes either a success line or a shortened exception text straight to Response and flushes. The
' result text therefore lands between the body tags. Each render of the page sends one message.
Imports Microsoft.VisualBasic
Imports MySqlConnector
Imports System.Net.Mail
Imports System.Timers
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml

Namespace ASP
Public Class testemail_aspx
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Dim strUserID, strCountryID, strNPA, strNXX, strNPANXX, strGWType, strOCN, strLECName, strBlockPrem, strEmail As String
    Dim strRawFileCache, strNamePrefix, strFileCache, strCallerID As String
    Dim strLocalRange1, strLocalRange2, strLocalRange3, strNormRange1, strNormRange2, strNormRange3 As String
    Dim strLocalMultiRange2, strLocalMultiRange3, strNormMultiRange2, strNormMultiRange3 As String
    Dim strLocal2DigitRange, strNorm2DigitRange As String
    Dim strBlockIDNormRule, strBlockIDTransRule, strBlockCallIDPattern, strOutboundTransRuleSuffix As String
    Dim RawFile, DBO, RS, strSQL As Object
    Dim strLocalFileCache, strNormLocalFileCache, strLyncFileCache, strTempFileCache, strTempRawFileCache As String
    Dim Command As Object
    Dim objCityinXML, objStateinXML, objRecord, objRoot, objData, objNXXRoot, objNXXRecord, objAllNXXinXML, objNPAinXML, objNXXinXML As Object
    Dim strLocalNXX, strAllNXX, strLeft, strRight As String
    Dim dirLocalList, dirAllNXX, Elem As Object
    Dim iPrefix1, iPrefix2, iPrefix3 As Integer
    Dim iLocalCount, iNormLocalCount, iCSCombinedCount, iTotalCount, iTotalLocal, iPos, x As Integer
    Dim arrLocalCache(0, 0) As Object
    Dim arrNormCache(0, 0) As Object
    Dim bLocalDialing, bNANPA, bNewLocalNXXFile, bNewNPAFile As Boolean
    Dim xmlText As Object

    ''' <summary>
    ''' Raises the request time limit, counted in seconds, so a slow SMTP exchange is not cut off.
    ''' </summary>
    Public Sub New()
        Server.ScriptTimeout = 30000000
    End Sub

    'Updated 12/31/2019 for TLS 1.2 only
    Sub EmailResults()

        ' These are typed Object and assigned to the String properties Subject and Body. This
        ' compiles only because the file does not turn on Option Strict, so the conversion happens
        ' at run time.
        Dim strSubject, strBody, strResult As Object
        strSubject = "Updated Dialing Rules for WHATEVER"
        strBody = "<i><font size=2>This is an automatically generated email. If you do not wish to " &
                    "receive notifications about this specific dialing ruleset, please email somebody"

        Try
            'Europe.webex.com suddenly stopped handling TLS1.0 and only does TLS1.2 effective 10/19/2019
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            Dim smtpMail As New Net.Mail.SmtpClient()
            Dim sendMail As New Net.Mail.MailMessage()

            ' This must come before the Credentials line: setting UseDefaultCredentials resets
            ' Credentials, so reversing the two lines would send the message unauthenticated.
            smtpMail.UseDefaultCredentials = False
            smtpMail.Credentials = New System.Net.NetworkCredential("apikey", "YOUR_SENDGRID_API_KEY")
            ' SmtpClient has no implicit-SSL mode, so with EnableSsl on port 587 it connects in
            ' plain text and upgrades with STARTTLS.
            smtpMail.Port = 587 'Port 25 is getting canned by O365
            smtpMail.EnableSsl = True

            'SendGrid 11/22/2014
            smtpMail.Host = "tls12.smtp.sendgrid.net"

            sendMail = New System.Net.Mail.MailMessage()

            sendMail.From = New System.Net.Mail.MailAddress("EmailUpdates@almeria.com")
            sendMail.To.Add("recipient@mail.example")
            sendMail.Bcc.Add("copies@almeria.com")
            sendMail.Subject = strSubject
            sendMail.IsBodyHtml = True
            sendMail.Body = strBody
            ' Send blocks until the server accepts or rejects the message. Any SMTP or connection
            ' failure raises an exception and jumps to the Catch block.
            smtpMail.Send(sendMail)
            sendMail.Dispose()
            smtpMail.Dispose()
            Response.Write("Email sent." & "<BR>")
            ' Flush pushes the buffered text to the browser right away instead of holding it until
            ' the page ends.
            Response.Flush()

        Catch ex As Exception
            ' Left returns at most 150 characters, or the whole string if it is shorter. The
            ' browser sees only the exception type and the start of its message.
            Response.Write(Left(ex.ToString, 150))
            Response.Flush()
        End Try

    End Sub 'Emailing - End Sub

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        Response.Buffer = True
        writer.Write(vbCrLf &
            "<html>" & vbCrLf &
            "<head>" & vbCrLf &
            "<title>AlmeRia.com Test TLS1.2 Email</title>" & vbCrLf &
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
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        ' The email is sent during Render, so its output appears after the opening body tag
        ' written above.
        EmailResults()
        writer.Write(vbCrLf & "</body>" & vbCrLf & "</html>")
    End Sub

End Class
End Namespace
