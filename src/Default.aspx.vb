Imports Microsoft.VisualBasic
Imports System.Text.RegularExpressions

Partial Public Class AlmeRia
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Handles one lookup request end to end: it checks the caller by referrer and API key, then
    ''' classifies the digits of the phonenumber query value. NANPA numbers (leading 1) and other
    ''' numbers are handled by separate branches. It writes a JSON result or error, then logs the
    ''' attempt to RNLookup. Both branches set the page-level strCountryID, strCity, strStateProv
    ''' and strRegionID members, and the log row reads them.
    ''' </summary>
    Protected Sub JSONRNLAPI()
        Dim strIP As String = ""
        ' Taken from the X-Forwarded-For header rather than the socket address, so it is Nothing
        ' when no proxy adds the header.
        strIP = Request.ServerVariables("HTTP_X_FORWARDED_FOR")
        Dim strUserAgent As String = ""
        ' Capped at 150 characters to bound what is stored in the log row.
        strUserAgent = Left(Request.UserAgent, 150)
        Dim strReferrer As String = ""
        Dim strAPIKey As String = ""
        strAPIKey = Request.QueryString("apikey")
        ' One connection serves every query and the final insert, and it is disposed at End Using.
        Using DBConn As MySqlConnector.MySqlConnection = SkypeOptimizer.Helpers.DBHelper.GetDBConnectionVB()
        If Request.UrlReferrer Is Nothing Then
            strReferrer = ""
        Else
            strReferrer = Request.UrlReferrer.ToString()
        End If

        ' Calls with no referrer, a documentation-page referrer or the site's API page referrer
        ' must authenticate by key. The site's home page is let through without a key, and any
        ' other referrer is rejected with a 400.
        If (strReferrer = "") Or strReferrer.Contains("swagger") Or strReferrer.Contains("https://www.numberlookup.example/rnlapi?") Then
            ' In VB a Nothing string compares equal to "", so an absent apikey parameter also
            ' takes this 403 path.
            If (strAPIKey = "") Or (strAPIKey Is Nothing) Then
                Response.StatusCode = 403
                Response.ContentType = "application/json"
                Response.Write("{""error"": { ""status"": ""403"",""title"":  ""Forbidden"",""detail"": ""Missing API key. Ensure you enter a valid APIKey in the format apikey=someapikey"" }}")
                ' Response.End aborts the request here, so no lookup and no log insert happen for
                ' a rejected caller.
                Response.End()
            Else
                ' Keys are matched in lower case, so a key is found only if it is stored in lower
                ' case in Users.
                strAPIKey = strAPIKey.ToLower()
                strSQL = "SELECT UserID FROM Users WHERE UserID = @APIKey And Class = 'API'"
                Command = New MySqlConnector.MySqlCommand(strSQL, DBConn)
                Command.Parameters.AddWithValue("@APIKey", strAPIKey)
                ' ExecuteScalar returns Nothing when no API-class user matches, and that compares
                ' equal to "" below. On success the variable holds the stored UserID, which is
                ' what gets logged.
                strAPIKey = Command.ExecuteScalar()
                If strAPIKey = "" Then
                    Response.StatusCode = 403
                    Response.ContentType = "application/json"
                    Response.Write("{""error"": { ""status"": ""403"",""title"":  ""Forbidden"",""detail"": ""Invalid API key. Ensure you enter a valid APIKey in the format apikey=someapikey"" }}")
                    Response.End()
                End If
            End If

        ElseIf Request.UrlReferrer.ToString() = "https://www.numberlookup.example/" Then
            ' Requests from the site's own page are logged under this fixed user instead of a key.
            strAPIKey = "WEBSITE"
        Else
            Response.StatusCode = 400
            Response.ContentType = "application/json"
            ' The rejected referrer is echoed back in the detail text.
            Response.Write("{""error"": { ""status"": ""400"", ""title"":  ""Bad Request"", ""detail"": ""Unknown URL Referrer: " & Request.UrlReferrer.ToString() & """ }}")

            Response.End()
        End If

        strCity = ""
        strStateProv = ""
        strRegionID = ""
        strCountryID = ""
        strCountryCode = ""
        Dim strType As String = ""
        Dim strProviderName As String = ""
        Dim blValidPhone As Boolean = False
        Const regexpattern = "\D"
        ' Strips every non-digit, so "+1 (212) 555-0100" becomes "12125550100". A missing
        ' parameter becomes "".
        Dim strNumberEntered As String = System.Text.RegularExpressions.Regex.Replace(If(Request.QueryString("phonenumber"), ""), regexpattern, "")
        ' At most 18 digits are kept for lookup and logging.
        strNumberEntered = Left(strNumberEntered, 18)
        Dim strPhoneNumber As String
        ' A leading 1 selects the NANPA branch. In the example, strPhoneNumber is "2125550100" and
        ' the region prefix is "212555".
        If Left(strNumberEntered, 1) = "1" Then
            strPhoneNumber = Mid(strNumberEntered, 2)
            strRegionID = Left(strPhoneNumber, 6)
            strCountryCode = "1"
            blValidPhone = True
            ' Only the US toll-free and premium patterns are loaded, and each is anchored at the
            ' start with "^".
            strSQL = "SELECT TollFreeRuleBase, PremiumRuleBase FROM DialRules WHERE CountryID = 'US'"
            Command = New MySqlConnector.MySqlCommand(strSQL, DBConn)
            RS = Command.ExecuteReader
            If RS.HasRows Then
                Do While RS.Read()
                    Me.strTollFreeRuleBase = "^" & RS.Item("TollFreeRuleBase")
                    Me.strPremiumRuleBase = "^" & RS.Item("PremiumRuleBase")
                Loop
            End If
            RS.Close()
            ' An empty rule column leaves just "^", which would match any number. "^\D$" cannot
            ' match a string of digits, so it disables that rule.
            If strTollFreeRuleBase = "^" Then strTollFreeRuleBase = "^\D$"
            If strPremiumRuleBase = "^" Then strPremiumRuleBase = "^\D$"

            ' Toll-free is tested first, then premium, and only when neither matches is the
            ' six-digit prefix looked up.
            Dim match As Match = Regex.Match(strPhoneNumber, strTollFreeRuleBase)
            If match.Success Then
                strCountryName = "United States"
                strCountryID = "US"
                strType = "tollfree"
            Else
                match = Regex.Match(strPhoneNumber, strPremiumRuleBase)
                If match.Success Then
                    strCountryName = "United States"
                    strCountryID = "US"
                    strType = "premium"
                Else
                    ' The prefix is matched against NANPA_Prefix joined to its carrier. If several
                    ' rows come back, the last one read supplies city, state and provider.
                    strSQL = "SELECT City, StateProv, LECName FROM NANPA_Prefix as P JOIN NANPA_LEC as L on P.OCN = L.OCN WHERE Prefix = @RegionID"
                    Command = New MySqlConnector.MySqlCommand(strSQL, DBConn)
                    Command.Parameters.AddWithValue("@RegionID", strRegionID)
                    RS = Command.ExecuteReader
                    If RS.HasRows Then
                        Do While RS.Read()
                            Me.strCity = RS.Item("City")
                            Me.strStateProv = RS.Item("StateProv")
                            strProviderName = RS.Item("LECName")
                        Loop
                        RS.Close()
                        strType = "geographic"
                        ' InStr looks for the code inside the province list. An empty StateProv
                        ' makes InStr return 1, so it counts as found.
                        If InStr(cCanadaProv, strStateProv) > 0 Then
                            strCountryID = "CA"
                        ElseIf InStr(cUSStates, strStateProv) > 0 Then
                            strCountryID = "US"
                        Else
                            ' Codes outside the US and Canada lists are rewritten so that
                            ' strCountryID matches the CountryID values looked up in DialRules
                            ' next.
                            If strStateProv = "SA" Then
                                strStateProv = "LC"
                            End If
                            If strStateProv = "TR" Then
                                strStateProv = "TT"
                            End If
                            If strStateProv = "BD" Then
                                strStateProv = "BB"
                            End If
                            If strStateProv = "BA" Then
                                strStateProv = "BS"
                            End If
                            If strStateProv = "GN" Then
                                strStateProv = "GD"
                            End If
                            If strStateProv = "SM" Then
                                strStateProv = "SX"
                            End If
                            strCountryID = strStateProv
                        End If
                        strSQL = "SELECT CountryName FROM DialRules WHERE CountryID = @CountryID;"
                        Command = New MySqlConnector.MySqlCommand(strSQL, DBConn)
                        Command.Parameters.AddWithValue("@CountryID", strCountryID)
                        strCountryName = Command.ExecuteScalar()
                    Else
                        ' An unknown NANPA prefix still yields a valid response, with placeholder
                        ' values and type Unknown.
                        strCountryName = "NANPA"
                        strCity = "Invalid or unknown"
                        strRegionID = "Invalid or unknown"
                        strType = "Unknown"
                    End If
                    RS.Close()
                End If
            End If
        Else
            ' Every DialRules row whose CountryCode is a leading prefix of the digits matches.
            ' With no ORDER BY, the loop keeps whichever row is read last.
            strSQL = "SELECT CountryID, CountryName, CountryCode, LocalDialing, NationalRuleBase, MobileRuleBase, MobileCustomRoute, MobilePrefixTrans, TollFreeRuleBase, PremiumRuleBase FROM DialRules WHERE @PhoneNumber LIKE CONCAT(CountryCode, '%')"
            Command = New MySqlConnector.MySqlCommand(strSQL, DBConn)
            Command.Parameters.AddWithValue("@PhoneNumber", strNumberEntered)
            RS = Command.ExecuteReader
            If RS.HasRows Then
                Do While RS.Read()
                    Me.strCountryID = RS.Item("CountryID")
                    Me.strCountryName = RS.Item("CountryName")
                    Me.strCountryCode = RS.Item("CountryCode")
                    Me.strNationalRuleBase = RS.Item("NationalRuleBase")
                    Me.strMobilePrefixTrans = RS.Item("MobilePrefixTrans")
                    If strMobilePrefixTrans <> "" Then
                        Me.strMobileRuleBase = "^" & strMobilePrefixTrans & RS.Item("MobileCustomRoute")
                        ' The "?" quantifies only the character before it, so just the last
                        ' character of the prefix becomes optional. When the prefix is a single
                        ' character, that makes the whole prefix optional.
                        strNationalRuleBase = "^" & strMobilePrefixTrans & "?" & strNationalRuleBase
                    Else
                        Me.strMobileRuleBase = "^" & RS.Item("MobileRuleBase")
                        strNationalRuleBase = "^" & strNationalRuleBase
                    End If
                    Me.strTollFreeRuleBase = "^" & RS.Item("TollFreeRuleBase")
                    Me.strPremiumRuleBase = "^" & RS.Item("PremiumRuleBase")
                Loop
                RS.Close()
                blValidPhone = True
                ' Empty rule columns are disabled in the same way as in the NANPA branch.
                If strMobileRuleBase = "^" Then strMobileRuleBase = "^\D$"
                If strTollFreeRuleBase = "^" Then strTollFreeRuleBase = "^\D$"
                If strPremiumRuleBase = "^" Then strPremiumRuleBase = "^\D$"
                ' Removes the country code: "442071234567" with code "44" becomes "2071234567".
                strPhoneNumber = System.Text.RegularExpressions.Regex.Replace(strNumberEntered, "^" & strCountryCode, "")
                Dim match As Match = Regex.Match(strPhoneNumber, strNationalRuleBase)
                If match.Success Then
                    strType = "geographic"
                    ' A leading trunk 0 is dropped before the area-code search.
                    strPhoneNumber = System.Text.RegularExpressions.Regex.Replace(strPhoneNumber, "^0", "")
                    Dim strLocalNumber As String = System.Text.RegularExpressions.Regex.Replace(strPhoneNumber, "^" & strMobilePrefixTrans, "")
                    ' Selects area codes that are a leading prefix of the local number, plus any
                    ' AreaCode = 0 rows, which add a region without an area code.
                    strSQL = "SELECT Region, AreaCode FROM AreaCodes WHERE CountryID = @CountryID AND (@LikeValue LIKE CONCAT(AreaCode, '%') OR AreaCode = 0)"
                    Command = New MySqlConnector.MySqlCommand(strSQL, DBConn)
                    Command.Parameters.AddWithValue("@CountryID", strCountryID)
                    Command.Parameters.AddWithValue("@LikeValue", strLocalNumber)
                    RS = Command.ExecuteReader
                    If RS.HasRows Then
                        Do While RS.Read()
                            ' strCity starts empty, so each region is appended behind ", ", and
                            ' Mid(strCity, 3) later removes the leading separator.
                            strCity = strCity & ", " & RS.Item("Region")
                            If RS.Item("AreaCode") <> 0 Then strRegionID = RS.Item("AreaCode")
                            ' Italian area codes are reported with a leading 0 restored.
                            If strCountryID = "IT" And RS.Item("AreaCode") <> 0 Then strRegionID = "0" & strRegionID
                        Loop
                        strCity = Mid(strCity, 3)
                        RS.Close()
                    Else
                        strCity = "Invalid or unknown"
                        strRegionID = "Invalid or unknown"
                    End If
                End If
                ' The mobile, toll-free and premium tests run even after a geographic match and
                ' replace its type. The priority is mobile, then toll-free, then premium, then
                ' geographic.
                match = Regex.Match(strPhoneNumber, strMobileRuleBase)
                If match.Success Then
                    strType = "mobile"
                Else
                    match = Regex.Match(strPhoneNumber, strTollFreeRuleBase)
                    If match.Success Then
                        strType = "tollfree"
                    Else
                        match = Regex.Match(strPhoneNumber, strPremiumRuleBase)
                        If match.Success Then
                            strType = "premium"
                        Else
                            ' Only a number that matched no pattern at all is marked Unknown, and
                            ' its city and area code are overwritten.
                            If strType <> "geographic" Then
                                strCity = "Invalid or unknown"
                                strRegionID = "Invalid or unknown"
                                strType = "Unknown"
                            End If
                        End If
                    End If
                End If
            Else
                ' No country code matched, which leads to the 400 response below; the attempt is
                ' still logged.
                blValidPhone = False
            End If
            RS.Close()
        End If
        If blValidPhone Then
            Response.StatusCode = 200
            Response.ContentType = "application/json"
            ' stateprov and provider are set only in the NANPA branch, so they stay empty for
            ' other countries.
            Response.Write("{""meta"": {""phonenum"": ""+" & strNumberEntered & """, ""apiversion"": ""1.00""}, ""data"": {""countryname"": """ & strCountryName & """, ""countryabbrev"": """ & strCountryID & """, ""countrycode"": """ & strCountryCode & """, ""city"": """ & strCity & """, ""stateprov"": """ & strStateProv & """, ""areacode"": """ & strRegionID & """, ""type"": """ & strType & """, ""provider"": """ & strProviderName & """}}")
        Else
            Response.StatusCode = 400
            Response.ContentType = "application/json"
            Response.Write("{""error"": { ""status"": ""400"",""title"":  ""Bad Request"",""detail"": ""Invalid or missing phone number. Make sure you are using a valid phone number querystring in the format https://www.numberlookup.example/JSONRNLAPI/?phonenumber=99999999999999"" }}")
        End If
        ' Stored as 1 or 0 in the IsValid column.
        Dim blValid As Object
        If blValidPhone Then
            blValid = 1
        Else
            blValid = 0
        End If
        ' The raw query value, cut to 20 characters, is logged next to the normalised digits for
        ' comparison.
        Dim strNumberEnteredUn As String = Left(Request.QueryString("phonenumber"), 20)
        ' A compact country/city/state/type summary, capped at 100 characters.
        Dim strCondensedResults As String = Left(Me.strCountryID & "/" & Me.strCity & "/" & Me.strStateProv & "/" & strType, 100)
        strSQL = "INSERT INTO RNLookup (UserID, IPAddress, UserAgent, NumEntered, NumNormalized, IsValid, Results) VALUES (@UserID, @IPAddress, @UserAgent, @NumEntered, @NumNormalized, @IsValid, @Results)"
        Command = New MySqlConnector.MySqlCommand(strSQL, DBConn)
        ' Holds the UserID returned by the key query, or "WEBSITE" for requests from the site's
        ' page.
        Command.Parameters.AddWithValue("@UserID", strAPIKey)
        Command.Parameters.AddWithValue("@IPAddress", strIP)
        Command.Parameters.AddWithValue("@UserAgent", strUserAgent)
        Command.Parameters.AddWithValue("@NumEntered", strNumberEnteredUn)
        Command.Parameters.AddWithValue("@NumNormalized", strNumberEntered)
        Command.Parameters.AddWithValue("@IsValid", blValid)
        Command.Parameters.AddWithValue("@Results", strCondensedResults)
        RS = Command.ExecuteNonQuery
        End Using
    End Sub
End Class
