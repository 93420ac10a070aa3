Imports System.Web.Script.Serialization

''' <summary>
''' Each job of the site, through the running site as a browser or an API client reaches it.
''' </summary>
Public Class SiteTests

    Public Sub New()
        ' Inserts the API key and administrator rows before each test; duplicates are ignored.
        AddApiKey()
    End Sub

    <Fact>
    Public Sub HealthCheckAnswers()
        ' Tuple equality compares both the status and the exact body.
        Assert.Equal(Tuple.Create(200, "ASPX services functional"), Fetch("healthcheck/"))
    End Sub

    <Fact>
    Public Sub CallbackPageLoadsTheSignInScript()
        Dim result = Fetch("callback.aspx")
        Assert.Equal(200, result.Item1)
        Assert.Contains("<title>Callback.aspx</title>", result.Item2)
        Assert.Contains("wl.js", result.Item2)
    End Sub

    <Fact>
    Public Sub RegexRangeApiAnswersTheRange()
        Dim result = Fetch("regexrangeapi/?apikey=" & ApiKey & "&first=1250&last=1399")
        Assert.Equal(200, result.Item1)
        ' The backslashes are doubled by JSON escaping. 1250-1399 becomes 1 followed by either
        ' 2[5-9]\d (1250-1299) or 3\d{2} (1300-1399).
        Assert.Contains("""regex"": ""^1(2[5-9]\\d|3\\d{2})$""", result.Item2)
    End Sub

    <Fact>
    Public Sub RegexRangeApiRefusesAFirstNotBelowTheLast()
        Dim result = Fetch("regexrangeapi/?apikey=" & ApiKey & "&first=1399&last=1250")
        ' Reversed bounds are answered with status 400 and a message rather than a pattern.
        Assert.Equal(400, result.Item1)
        Assert.Contains("First digit must be less than last digit", result.Item2)
    End Sub

    <Fact>
    Public Sub NumberLookupApiFindsNorthAmericanAndBritishNumbers()
        ' The number arrives URL-encoded as "+1 800 555 0100". The lookup must accept the plus
        ' sign and spaces, and also a bare digit string as in the British cases.
        Dim us = Fetch("rnlapi/?apikey=" & ApiKey & "&phonenumber=%2B1%20800%20555%200100")
        Assert.Contains("""countryabbrev"": ""US""", us.Item2)
        Assert.Contains("""type"": ""tollfree""", us.Item2)
        Dim gb = Fetch("rnlapi/?apikey=" & ApiKey & "&phonenumber=442079460000")
        Assert.Contains("""city"": ""London""", gb.Item2)
        Assert.Contains("""areacode"": ""20""", gb.Item2)
        Assert.Contains("""type"": ""geographic""", gb.Item2)
        Dim mobile = Fetch("rnlapi/?apikey=" & ApiKey & "&phonenumber=447700900123")
        Assert.Contains("""type"": ""mobile""", mobile.Item2)
    End Sub

    <Fact>
    Public Sub ApisAnswerMoreRequestsThanTheConnectionPoolHolds()
        ' The pool holds 100 connections, so each request must give its own back.
        For i As Integer = 1 To 101
            Assert.Equal(200, Fetch("regexrangeapi/?apikey=" & ApiKey & "&first=1250&last=1399").Item1)
            Assert.Equal(200, Fetch("rnlapi/?apikey=" & ApiKey & "&phonenumber=442079460000").Item1)
        Next
    End Sub

    <Fact>
    Public Sub NumberLookupApiRefusesAMissingKey()
        Dim result = Fetch("rnlapi/?phonenumber=442079460000")
        ' A missing key is refused with 403, the same status as an unknown key below, but with a
        ' different message.
        Assert.Equal(403, result.Item1)
        Assert.Contains("Missing API key", result.Item2)
    End Sub

    <Fact>
    Public Sub DialPlanApiAnswersJsonForABritishRegion()
        Dim result = Fetch("api/?apikey=" & ApiKey & "&CountryID=GB&RegionID=1")
        Assert.Equal(200, result.Item1)
        Dim json = New JavaScriptSerializer().DeserializeObject(result.Item2)
        Assert.Equal("London", json("meta")("city"))
        Assert.Equal("20", json("meta")("areacode"))
        ' Local numbers are normalized by adding the country code and the London area code. The
        ' outbound national translation puts back the leading 0.
        Assert.Equal("+4420$1", json("data")("normrules")("local")(0)("translation"))
        Assert.Equal("^\+?(1\d\d|999|112)$", json("data")("routes")("service")("pattern"))
        Assert.Equal("0$1", json("data")("outboundtranslation")("national")("translation"))
        ' An Italian area code keeps its leading zero.
        Dim rome = New JavaScriptSerializer().DeserializeObject(Fetch("api/?apikey=" & ApiKey & "&CountryID=IT&RegionID=24").Item2)
        ' The area code keeps its leading zero, and national numbers get only +39 in front of the
        ' digits the pattern captures.
        Assert.Equal("06", rome("meta")("areacode"))
        Assert.Equal("+39$1", rome("data")("normrules")("national")("translation"))
    End Sub

    <Fact>
    Public Sub DialPlanApiListsEveryCustomRuleOfACountryWithoutServiceNumbers()
        ' REPLACE INTO upserts a test country with two custom normalization rules and two trunk
        ' rules. Within each column the rules are separated by line feeds, one rule per line. The
        ' country has no service-number pattern. The area-code row ties region 900 to it.
        Sql("REPLACE INTO DialRules (CountryID, CountryName, CountryCode, NationalCode, NationalRuleBase, InternationalCode, CustomNormRules, CustomNormTranslations, CustomTrunkPatterns, CustomTrunkTranslations) " &
            "VALUES ('XT', 'Testland', '999', '0', '[1-9]\\d{6}', '00', @p0, @p1, @p2, @p3)", "^(5\d{3})$" & vbLf & "^(6\d{3})$", "+9995$1" & vbLf & "+9996$1",
            "^\+9995(\d{3})$" & vbLf & "^\+9996(\d{3})$", "5$1" & vbLf & "6$1")
        Sql("REPLACE INTO AreaCodes (ID, CountryID, AreaCode, Region) VALUES (900, 'XT', 5, 'Testville')")
        Dim body As String = Fetch("api/?apikey=" & ApiKey & "&CountryID=XT&RegionID=900").Item2
        ' Lists built by joining items must leave no comma before a closing brace or bracket, or
        ' the body is not valid JSON.
        Assert.DoesNotMatch(",\s*[}\]]", body)
        Dim json = New JavaScriptSerializer().DeserializeObject(body)
        ' Each line of the custom columns must come back as its own rule, in the stored order.
        Assert.Equal({"^(5\d{3})$", "^(6\d{3})$"}, CType(json("data")("normrules")("custom"), Object()).Select(Function(r) CStr(r("pattern"))).ToArray())
        Assert.Equal({"5$1", "6$1"}, CType(json("data")("outboundtranslation")("custom"), Object()).Select(Function(r) CStr(r("translation"))).ToArray())
        ' A country without service numbers must omit the service route entirely instead of giving
        ' it an empty pattern.
        Assert.False(json("data")("routes").ContainsKey("service"))
    End Sub

    <Fact>
    Public Sub DialPlanApiReadsAnAreaCodesOwnLocalRules()
        Dim json = New JavaScriptSerializer().DeserializeObject(Fetch("api/?apikey=" & ApiKey & "&CountryID=DE&RegionID=5").Item2)
        ' The local pattern for German region 5 comes from that area code's own rules, not from
        ' the country's.
        Assert.Equal("^([1-9]\d{4,7})$", json("data")("normrules")("local")(0)("pattern"))
    End Sub

    <Fact>
    Public Sub RulesetRequestsThatCantBeBuiltAreRefused()
        Dim badKey = Fetch("api/?apikey=nosuchkey&CountryID=GB&RegionID=1")
        Assert.Equal(403, badKey.Item1)
        Assert.Contains("Invalid API key", badKey.Item2)
        Dim country = Fetch("api/?apikey=" & ApiKey & "&CountryID=ZZ&RegionID=1")
        Assert.Equal(400, country.Item1)
        Assert.Contains("Unknown country: ZZ", country.Item2)
        ' The form page reports an unknown region in its HTML, not through the status code.
        Dim region = Fetch("process.aspx", "UserID=" & WebUser & "&CountryID=GB&RegionID=5&GWType=MSTeams")
        Assert.Contains("<P>Unknown region: 5</P>", region.Item2)
    End Sub

    ''' <summary>
    ''' Posts the entry form for a British region and reads the script its download link names.
    ''' </summary>
    Private Function BuildScript(ByVal strGWType As String, ByVal strExtra As String, Optional ByVal strName As String = "Manchester") As String
        ' Region 4 builds the script named after Manchester, unless the caller passes another
        ' expected name.
        Dim page = Fetch("process.aspx", "UserID=" & WebUser & "&CountryID=GB&RegionID=4&GWType=" & strGWType & strExtra)
        Assert.Contains("Ruleset build completed!", page.Item2)
        ' The link is relative ("../") and HTML-encoded, so an apostrophe in the name must be
        ' decoded before the path is fetched.
        Dim link As String = WebUtility.HtmlDecode(Regex.Match(page.Item2, "HREF='\.\./(rulesets/[^']+\.ps1)'").Groups(1).Value)
        Assert.EndsWith("/GB-" & strName & "-" & strGWType & ".ps1", link)
        Dim script = Fetch(link)
        Assert.Equal(200, script.Item1)
        ' download.aspx must serve the same bytes as the direct path.
        Assert.Equal(script.Item2, Fetch("download.aspx?file=./" & link).Item2)
        Assert.Contains("# SIG # Begin signature block", script.Item2)
        Return script.Item2
    End Function

    <Fact>
    Public Sub WebBuildWritesASignedTeamsScript()
        Dim script = BuildScript("MSTeams", "")
        ' Local numbers are normalized with Manchester's area code 161 after +44.
        Assert.Contains("$NR += New-CsVoiceNormalizationRule -Parent Global -Name 'GB-Manchester-Local' -Pattern '^([2-9]\d{5,7})$' -Translation '+44161$1' -InMemory", script)
        Assert.Contains("New-CsOnlineVoiceRoute -Identity 'GB-Manchester-Mobile' -NumberPattern '^\+44(7[1-57-9]\d{8})$'", script)
        Assert.Contains("New-CsTeamsTranslationRule -Identity 'GB-Manchester-National' -Pattern '^\+44([1-9]\d{8,9})(;ext=\d+)?$' -Translation '0$1'", script)
        Assert.Contains("New-CsOnlineVoiceRoutingPolicy -Identity $DialPlan", script)
    End Sub

    <Fact>
    Public Sub WebBuildLinksTheScriptOfACustomNameWithAnApostrophe()
        ' The custom name loses its space in the file name but keeps its apostrophe, which the
        ' link decoding above has to handle.
        BuildScript("MSTeams", "&CustomRule=St%20John%27s", "StJohn's")
    End Sub

    <Fact>
    Public Sub WebBuildWritesASignedSkypeScriptWithBlockedPremiumAndCallerID()
        Dim script = BuildScript("Skype4B", "&ExtAccessNum=9&BlockPrem=on&BlockCallIDCode=141")
        Assert.Contains("New-CsVoiceRoute -Identity 'GB-Manchester-Premium' -NumberPattern '^\+449[018]\d{8}$'", script)
        ' External access digit 9 is put before the national trunk prefix 0.
        Assert.Contains("-Translation '90$1'", script)
        Assert.Contains("(;ext=\d+|;callerid=block)?$", script)
        ' The voice policy line must list the national usage but not the premium one, so blocked
        ' premium numbers have no usage to reach.
        Dim policy As String = Regex.Match(script, "New-CsVoicePolicy .*").Value
        Assert.Contains("'GB-Manchester-National'", policy)
        Assert.DoesNotContain("Premium", policy)
    End Sub

End Class
