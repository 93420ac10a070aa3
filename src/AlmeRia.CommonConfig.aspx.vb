Partial Public Class AlmeRia
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Reads one ruleset request (field names as in the Rulesets table), loads the country's
    ''' DialRules, stores the request as a Rulesets row and builds the ruleset: North American
    ''' countries through MakeNATables, all others through MakeInternationalTables (strMode "Web")
    ''' or MakeInternationalTablesAPI (strMode "API", which answers JSON).
    ''' </summary>
    Protected Sub CommonConfig(ByVal strMode As String)
        ' The builders read this start time when they report the build's running time in seconds.
        dStartTime = DateTime.Now
        ' The two-argument If turns a missing field into "", so later comparisons and the INSERT
        ' never see Nothing.
        strCountryID = If(Request("CountryID"), "")
        strRegionID = If(Request("RegionID"), "")
        strNPA = If(Request("NPA"), "")
        strNXX = If(Request("NXX"), "")
        strGWType = If(Request("GWType"), "")
        strCustomRule = If(Request("CustomRule"), "")
        strExtAccessNum = If(Request("ExtAccessNum"), "")
        ' YesNo reduces each flag to "Yes" or "No". Later code only tests for "Yes".
        strSIPTrunk = YesNo(Request("SIPTrunk"))
        str7Digit = YesNo(Request("SevenDigitRules"))
        strBlockPrem = YesNo(Request("BlockPrem"))
        strSimpleRules = YesNo(Request("SimpleRules"))
        strCallerID = If(Request("CallerID"), "")
        strNANPADialing = If(Request("NANPADialing"), "")
        strEmail = If(Request("Email"), "")
        strBlockCallIDCode = If(Request("BlockCallIDCode"), "")
        strBlockCallIDRepl = If(Request("BlockCallIDRepl"), "")
        ' This is only the requested value. It is narrowed further down to the gateway types that
        ' can carry 7-digit rules.
        b7Digit = (str7Digit = "Yes")
        ' DBO is class-level, and every command below and in the builders uses it. It is closed at
        ' the end of this sub, or by ConfigError when the request is rejected.
        DBO = DBHelper.GetDBConnectionVB()

        If strMode = "API" Then
            ' The key is read from the query string only. A missing key gives Nothing, which VB
            ' treats as equal to "", so the test below also rejects that case.
            strUserID = Request.QueryString("apikey")
            If strUserID = "" Then
                ConfigError(strMode, 403, "Forbidden", "Missing API key. Ensure you enter a valid APIKey in the format apikey=someapikey")
                Exit Sub
            End If
            Command = New MySqlCommand("SELECT UserID FROM Users WHERE UserID = @APIKey And Class = 'API'", DBO)
            Command.Parameters.AddWithValue("@APIKey", strUserID)
            ' If no API user matches, ExecuteScalar returns Nothing, and this converts to a value
            ' equal to "", so the key is rejected.
            If CStr(Command.ExecuteScalar) = "" Then
                ConfigError(strMode, 403, "Forbidden", "Invalid API key. Ensure you enter a valid APIKey in the format apikey=someapikey")
                Exit Sub
            End If
        Else
            ' In web mode the UserID is taken as sent and is not looked up.
            strUserID = Request("UserID")
        End If

        'Load the country's dialing rules
        Command = New MySqlCommand("SELECT * FROM DialRules WHERE CountryID = @CountryID", DBO)
        Command.Parameters.AddWithValue("@CountryID", strCountryID)
        ' Only the first row returned is read. The reader has to be closed before the connection
        ' runs any other command, which is why both exits close it.
        rsCountryInfo = Command.ExecuteReader
        If Not rsCountryInfo.Read Then
            rsCountryInfo.Close()
            ConfigError(strMode, 400, "Bad Request", "Unknown country: " & strCountryID)
            Exit Sub
        End If
        ' These class-level fields feed the builders. For example, MakeInternationalTables checks
        ' strLocalRuleBase for "DialRules_" to decide whether to call GetLocalRuleBase.
        strCountryName = rsCountryInfo("CountryName")
        strCountryCode = rsCountryInfo("CountryCode")
        strNationalCode = rsCountryInfo("NationalCode")
        bNatCodeinDisplay = rsCountryInfo("NatCodeinDisplay")
        bLocalDialing = rsCountryInfo("LocalDialing")
        strLocalRuleBase = rsCountryInfo("LocalRuleBase")
        strNationalRuleBase = rsCountryInfo("NationalRuleBase")
        strPreNatCarrierCode = rsCountryInfo("PreNatCarrierCode")
        strPostNatCarrierCode = rsCountryInfo("PostNatCarrierCode")
        strMobileRuleBase = rsCountryInfo("MobileRuleBase")
        strMobileCustomRoute = rsCountryInfo("MobileCustomRoute")
        strMobilePrefix = rsCountryInfo("MobilePrefix")
        strMobilePrefixTrans = rsCountryInfo("MobilePrefixTrans")
        strMobileNormTrans = rsCountryInfo("MobileNormTrans")
        strMobileTrans = rsCountryInfo("MobileTrans")
        strMobileTransPattern = rsCountryInfo("MobileTransPattern")
        strMobileTransRepl = rsCountryInfo("MobileTransRepl")
        strMobileTransLocalPreAC = rsCountryInfo("MobileTransLocalPreAC")
        strMobileTransLocalPostAC = rsCountryInfo("MobileTransLocalPostAC")
        strPreMobCarrierCode = rsCountryInfo("PreMobCarrierCode")
        strPostMobCarrierCode = rsCountryInfo("PostMobCarrierCode")
        strTollFreeRuleBase = rsCountryInfo("TollFreeRuleBase")
        strTollFreePrefix = rsCountryInfo("TollFreePrefix")
        strPremiumRuleBase = rsCountryInfo("PremiumRuleBase")
        strPremiumPrefix = rsCountryInfo("PremiumPrefix")
        strServiceNormRule = rsCountryInfo("ServiceNormRule")
        strInternationalCode = rsCountryInfo("InternationalCode")
        strPreIntCarrierCode = rsCountryInfo("PreIntCarrierCode")
        strPostIntCarrierCode = rsCountryInfo("PostIntCarrierCode")
        ' Custom rules are stored one a line, each pattern beside the translation on the same line
        ' of the other column.
        bCustomNormRules = rsCountryInfo("CustomNormRules") <> ""
        ' Splitting an empty column gives a one-element array holding "". That is why the flag
        ' above, not the array length, tells whether any custom rules exist.
        arrCustomNormRule = Split(rsCountryInfo("CustomNormRules"), vbLf)
        arrCustomNormTranslation = Split(rsCountryInfo("CustomNormTranslations"), vbLf)
        bCustomTrunkRules = rsCountryInfo("CustomTrunkPatterns") <> ""
        arrCustomTrunkPattern = Split(rsCountryInfo("CustomTrunkPatterns"), vbLf)
        arrCustomTrunkTranslation = Split(rsCountryInfo("CustomTrunkTranslations"), vbLf)
        ' The reader is closed here, before the AreaCodes or Rulesets commands run on the same
        ' connection.
        rsCountryInfo.Close()

        'Caller ID blocking: the code dialled before a number, and the suffix it leaves on routes
        If strBlockCallIDCode <> "" Then
            strBlockCallID = "Yes"
            ' A code that contains "*" or "#" gets one leading backslash for use in a regex. For
            ' example, "*67" becomes "\*67".
            If InStr(strBlockCallIDCode, "*") Or InStr(strBlockCallIDCode, "#") Then strBlockCallIDPattern = "\" & strBlockCallIDCode Else strBlockCallIDPattern = strBlockCallIDCode
            ' This suffix is appended to outbound translation patterns. It lets a number end with
            ' an optional ";ext=digits" or ";callerid=block", for example
            ' "+14255551234;callerid=block".
            strOutboundTransRuleSuffix = "(;ext=\d+|;callerid=block)?$"
        Else
            strBlockCallID = "No"
            strBlockCallIDPattern = ""
            ' The replacement is cleared when no blocking code is given, so the INSERT below
            ' stores "" for it.
            strBlockCallIDRepl = ""
            strOutboundTransRuleSuffix = "(;ext=\d+)?$"
        End If

        'Where the ruleset is built for: an exchange in North America, else a region of AreaCodes
        bNANPA = InStr(cNANPACountries, strCountryID) > 0
        strStateProv = ""
        strInputNXX = ""
        If bNANPA Then
            ' Like "[2-9]##" needs exactly three digits, the first from 2 to 9. "425" passes,
            ' while "125" and "42" fail.
            If Not (strNPA Like "[2-9]##" And strNXX Like "[2-9]##") Then
                ConfigError(strMode, 400, "Bad Request", "Unknown area code or exchange: " & strNPA & "-" & strNXX)
                Exit Sub
            End If
            strInputNPA = strNPA
            strInputNXX = strNXX
            strNPANXX = strNPA & "-" & strNXX
            strCity = ""
        Else
            ' Filtering on CountryID as well rejects a region ID that belongs to another country.
            Command = New MySqlCommand("SELECT AreaCode, Region FROM AreaCodes WHERE ID = @RegionID AND CountryID = @CountryID", DBO)
            Command.Parameters.AddWithValue("@RegionID", strRegionID)
            Command.Parameters.AddWithValue("@CountryID", strCountryID)
            RS = Command.ExecuteReader
            If Not RS.Read Then
                RS.Close()
                ConfigError(strMode, 400, "Bad Request", "Unknown region: " & strRegionID)
                Exit Sub
            End If
            ' This area code is what the international builders start from. Both of them look it
            ' up again by RegionID.
            strInputNPA = CStr(RS("AreaCode"))
            strCity = RS("Region")
            RS.Close()
        End If
        ' A North American API call always builds JSON, whatever GWType was sent. International
        ' API calls go to MakeInternationalTablesAPI instead.
        If strMode = "API" And bNANPA Then strGWType = "JSON"
        ' 7-digit rules are normalization rules, which only the scripts and JSON hold.
        b7Digit = b7Digit And (strGWType = "Skype4B" Or strGWType = "MSTeams" Or strGWType = "JSON")

        ' The row is inserted before any build starts, so that iRuleSetID exists. The builders
        ' later update it with the real city and region, or delete it when the country is "NN".
        strSQL = "INSERT INTO Rulesets (UserID, Date, CountryID, RegionID, NPA, NXX, City, StateProv, GWType, CustomRule, ExtAccessNum, SIPTrunk, SevenDigitRules, BlockPrem, CallerID, NANPADialing, SimpleRules, Email, BlockCallIDCode, BlockCallIDRepl) " &
                 "VALUES (@UserID, NOW(), @CountryID, @RegionID, @NPA, @NXX, @City, @StateProv, @GWType, @CustomRule, @ExtAccessNum, @SIPTrunk, @SevenDigitRules, @BlockPrem, @CallerID, @NANPADialing, @SimpleRules, @Email, @BlockCallIDCode, @BlockCallIDRepl)"
        Command = New MySqlCommand(strSQL, DBO)
        Command.Parameters.AddWithValue("@UserID", strUserID)
        Command.Parameters.AddWithValue("@CountryID", strCountryID)
        Command.Parameters.AddWithValue("@RegionID", strRegionID)
        Command.Parameters.AddWithValue("@NPA", strNPA)
        Command.Parameters.AddWithValue("@NXX", strNXX)
        Command.Parameters.AddWithValue("@City", strCity)
        Command.Parameters.AddWithValue("@StateProv", strStateProv)
        Command.Parameters.AddWithValue("@GWType", strGWType)
        Command.Parameters.AddWithValue("@CustomRule", strCustomRule)
        Command.Parameters.AddWithValue("@ExtAccessNum", strExtAccessNum)
        ' The Yes/No strings are stored as booleans. SevenDigitRules stores the narrowed b7Digit,
        ' not the raw request value.
        Command.Parameters.AddWithValue("@SIPTrunk", strSIPTrunk = "Yes")
        Command.Parameters.AddWithValue("@SevenDigitRules", b7Digit)
        Command.Parameters.AddWithValue("@BlockPrem", strBlockPrem = "Yes")
        Command.Parameters.AddWithValue("@CallerID", strCallerID)
        Command.Parameters.AddWithValue("@NANPADialing", strNANPADialing)
        Command.Parameters.AddWithValue("@SimpleRules", strSimpleRules = "Yes")
        Command.Parameters.AddWithValue("@Email", strEmail)
        Command.Parameters.AddWithValue("@BlockCallIDCode", strBlockCallIDCode)
        Command.Parameters.AddWithValue("@BlockCallIDRepl", strBlockCallIDRepl)
        Command.ExecuteNonQuery()
        ' The builders' UPDATE or DELETE statements use this ID as @RuleSetID.
        iRuleSetID = CInt(Command.LastInsertedId)

        ' MakeNATables writes its own response. It also resets strCountryID, strCity and
        ' strStateProv from the prefix data before updating the row.
        If bNANPA Then
            MakeNATables(strNPA, strNXX, strGWType, b7Digit, strBlockPrem, strExtAccessNum, strCallerID, strEmail)
        ElseIf strMode = "API" Then
            MakeInternationalTablesAPI(strInputNPA, strExtAccessNum, strCountryCode, strInternationalCode, strNationalRuleBase, strServiceNormRule)
        Else
            MakeInternationalTables(strInputNPA, strExtAccessNum, strCountryCode, strInternationalCode, strNationalRuleBase, strServiceNormRule)
        End If
        ' By this point each builder has finished writing Response, so the shared connection can
        ' be closed.
        DBO.Close()
    End Sub

    ''' <summary>
    ''' A checkbox or flag from the request as "Yes" or "No".
    ''' </summary>
    Private Shared Function YesNo(ByVal strValue As String) As String
        ' Matching ignores case, so "ON" and "True" both give "Yes". A missing or unknown value
        ' falls through to "No".
        Select Case LCase(strValue)
            Case "1", "on", "true", "yes"
                Return "Yes"
            Case Else
                Return "No"
        End Select
    End Function

    ''' <summary>
    ''' Ends a request that can't be built: JSON in API mode, a plain message on the web.
    ''' </summary>
    Private Sub ConfigError(ByVal strMode As String, ByVal iStatus As Integer, ByVal strTitle As String, ByVal strDetail As String)
        ' The shared connection is closed here because the request ends below, and CommonConfig
        ' never reaches its own Close.
        If Not DBO Is Nothing Then DBO.Close()
        If strMode = "API" Then
            Response.StatusCode = iStatus
            Response.ContentType = "application/json"
            ' The status number is written as a quoted string. The detail is JavaScript-encoded
            ' because it can echo request values such as the country or region ID.
            Response.Write("{""error"": {""status"": """ & iStatus & """,""title"": """ & strTitle & """,""detail"": """ & HttpUtility.JavaScriptStringEncode(strDetail) & """}}")
        Else
            ' The detail is HTML-encoded because it can contain values taken from the request.
            Response.Write("<P>" & Server.HtmlEncode(strDetail) & "</P>")
        End If
        ' Response.End stops page processing. The callers' Exit Sub still keeps the rest of
        ' CommonConfig from running.
        Response.End()
    End Sub

End Class
