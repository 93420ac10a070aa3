Imports System.Web.Script.Serialization

''' <summary>
''' North American rulesets, built from the local-calling-guide stand-in's exchange data
''' (stubs/exchanges.txt): Bellevue 425-555 calls Bellevue, Seattle (206), Redmond and Issaquah
''' locally, but not Everett (425-2xx) or Vashon (206-4xx).
''' </summary>
Public Class NorthAmericaTests

    Public Sub New()
        ' Inserts the API key and administrator rows before each test; repeats are ignored.
        AddApiKey()
    End Sub

    ''' <summary>
    ''' strExtra is appended as is, so it must be empty or start with "&amp;". The build uses access
    ''' digit 9. The page must name the Bellevue exchange and report completion before its download
    ''' link is followed.
    ''' </summary>
    Private Function BuildBellevue(ByVal strGWType As String, ByVal strExtra As String) As String
        Dim page = Fetch("process.aspx", "UserID=" & WebUser & "&CountryID=US&NPA=425&NXX=555&ExtAccessNum=9&GWType=" & strGWType & strExtra)
        Assert.Contains("Processing area codes for +1 (425) 555-xxxx in Bellevue, WA.", page.Item2)
        Assert.Contains("Ruleset build completed!", page.Item2)
        Return FollowDownload(page.Item2)
    End Function

    ''' <summary>
    ''' Each of the first four E.164 numbers must match the pattern and none of the last three.
    ''' 425-553 checks that the Bellevue ten stays limited to its own digits, since the AudioCodes
    ''' line below lists only 0, 1, 2, 5 and 6 after 55.
    ''' </summary>
    Private Shared Sub AssertLocal(ByVal strPattern As String)
        For Each number In {"+14255550123", "+12063600123", "+14256990123", "+14257100123"}
            Assert.Matches(strPattern, number)
        Next
        For Each number In {"+14252000123", "+12064000123", "+14255530123"}
            Assert.DoesNotMatch(strPattern, number)
        Next
    End Sub

    <Fact>
    Public Sub TeamsScriptRoutesTheLocalCallingArea()
        Dim script = BuildBellevue("MSTeams", "")
        Assert.Contains("# SIG # Begin signature block", script)
        ' The capture takes the NumberPattern from the first local route of the Teams script. `.*`
        ' stops at a line break, so the Identity and the pattern must sit on one line.
        AssertLocal(Regex.Match(script, "-Identity 'US-WA-Bellevue-Local-1' .*-NumberPattern '([^']+)'").Groups(1).Value)
        Assert.Contains("New-CsOnlineVoiceRoutingPolicy -Identity $DialPlan -OnlinePstnUsages 'US-WA-Bellevue-Local',", script)
    End Sub

    <Fact>
    Public Sub SkypeScriptWithSevenDigitRulesNormalizesEachNPA()
        Dim script = BuildBellevue("Skype4B", "&SevenDigitRules=1")
        Assert.Contains("# SIG # Begin signature block", script)
        ' The capture is the 7-digit pattern of the 425 normalization rule, whose translation
        ' prefixes +1425. It must accept 555-0123 and refuse 200-0123.
        Dim norm As String = Regex.Match(script, "-Name 'US-WA-Bellevue-425-Local' .*-Pattern '([^']+)' -Translation '\+1425\$1'").Groups(1).Value
        Assert.Matches(norm, "5550123")
        Assert.DoesNotMatch(norm, "2000123")
        Assert.Contains("New-CsOutboundTranslationRule -Parent $Trunk -Name 'US-WA-Bellevue-206-Local'", script)
        ' The voice route still matches full E.164 numbers, so the same four-and-three check
        ' applies.
        AssertLocal(Regex.Match(script, "New-CsVoiceRoute -Identity 'US-WA-Bellevue-Local-1' .*-NumberPattern '([^']+)'").Groups(1).Value)
        ' The 7-digit translations replace the 10-digit local one.
        Assert.DoesNotContain("-Name 'US-WA-Bellevue-Local-1'", script)
    End Sub

    <Fact>
    Public Sub AudioCodesFileMapsEachLocalRange()
        Dim file = BuildBellevue("AudioCodes", "")
        Assert.StartsWith("[ NumberMapIp2Tel ]", file)
        ' The 55x exchanges fold into one AudioCodes map entry with the digit list and the access
        ' code "9".
        Assert.Contains("""+142555[0,1,2,5,6]xxxx#"", ""*"", ""*"", ""*"", ""*"", 255, 255, 2, 0, 255, ""9"",", file)
        Assert.Contains("[ \NumberMapIp2Tel ]", file)
    End Sub

    <Fact>
    Public Sub CiscoFileHasATranslationRuleALine()
        Dim file = BuildBellevue("Cisco", "&SevenDigitRules=1")
        Assert.Contains("/^\+1\(42555[01256]....\)$/ /9\1/", file)
        ' Every line of the trimmed file must be a rule that strips +1 and prefixes 9. The split
        ' is on CRLF, so a file with bare LF line ends would fail as one long line.
        Assert.All(file.Trim().Split({vbCrLf}, StringSplitOptions.None), Sub(line) Assert.Matches("^rule \d+ /\^\\\+1\\\(.+\\\)\$/ /9\\1/$", line))
    End Sub

    <Fact>
    Public Sub RawRegExFileMatchesTheLocalCallingArea()
        ' The RawRegEx download is the pattern itself, apart from surrounding whitespace.
        AssertLocal(BuildBellevue("RawRegEx", "").Trim())
    End Sub

    <Fact>
    Public Sub DialPlanApiFollowsEachNANPADialingChoice()
        Dim serializer As New JavaScriptSerializer()
        ' Each tuple holds a dialing choice, a number the national route must match and one it
        ' must refuse. National accepts +1212 but not +1604, USCan accepts +1604 but not +1876,
        ' All accepts +1876 but not +1900, and Block refuses +1876.
        For Each choice In {Tuple.Create("National", "+12125550100", "+16045550100"), Tuple.Create("USCan", "+16045550100", "+18765550100"),
                            Tuple.Create("All", "+18765550100", "+19005550100"), Tuple.Create("Block", "+14155550100", "+18765550100")}
            Dim json = serializer.DeserializeObject(Fetch("api/?apikey=" & ApiKey & "&CountryID=US&NPA=425&NXX=555&NANPADialing=" & choice.Item1).Item2)
            Dim routes = json("data")("routes")
            Assert.Matches(CStr(routes("national")("pattern")), choice.Item2)
            Assert.DoesNotMatch(CStr(routes("national")("pattern")), choice.Item3)
            ' The local route must stay the same whichever national choice is made.
            AssertLocal(CStr(routes("local")(0)("pattern")))
        Next
        ' Blocked numbers reach no international route either; the US and Canada choice routes them there.
        Dim block = serializer.DeserializeObject(Fetch("api/?apikey=" & ApiKey & "&CountryID=US&NPA=425&NXX=555&NANPADialing=Block").Item2)
        ' With Block, +1876 must also miss the international route, so blocked numbers have no
        ' route left.
        Assert.DoesNotMatch(CStr(block("data")("routes")("international")("pattern")), "+18765550100")
    End Sub

    <Fact>
    Public Sub CanadianAndCaribbeanExchangesMapToTheirCountry()
        Dim serializer As New JavaScriptSerializer()
        Dim canada = serializer.DeserializeObject(Fetch("api/?apikey=" & ApiKey & "&CountryID=CA&NPA=604&NXX=250").Item2)
        ' Assert.Equal compares the arrays element by element. The province sits under the key
        ' "state/prov".
        Assert.Equal({"CA", "Vancouver", "BC"}, {canada("meta")("country"), canada("meta")("city"), canada("meta")("state/prov")})
        ' A Canadian build adds a route for 310 numbers: exactly +310 followed by four digits.
        Assert.Equal("^\+310\d{4}$", canada("data")("routes")("310numbers")("pattern"))
        Dim jamaica = serializer.DeserializeObject(Fetch("api/?apikey=" & ApiKey & "&CountryID=JM&NPA=876&NXX=950").Item2)
        Assert.Equal({"JM", "Kingston"}, {jamaica("meta")("country"), jamaica("meta")("city")})
    End Sub

    <Fact>
    Public Sub UnknownExchangeAnswersTheServicesError()
        Dim page = Fetch("process.aspx", "UserID=" & WebUser & "&CountryID=US&NPA=425&NXX=999&GWType=MSTeams")
        ' NXX 999 has no entry in the exchange data, and the page passes that error on to the
        ' user.
        Assert.Contains("No local calling area found for prefix 425-999.<BR>Please input a valid telephone prefix.", page.Item2)
    End Sub

    <Fact>
    Public Sub CachesAreReadBackAndServeTheNumberLookup()
        ' Deleting the cache row forces the first request to fetch 206-200 from the service and
        ' store it.
        Sql("DELETE FROM NANPA_Prefix WHERE Prefix = '206200'")
        Dim first = Fetch("api/?apikey=" & ApiKey & "&CountryID=US&NPA=206&NXX=200").Item2
        Assert.Contains("""city"": ""Seattle""", first)
        ' The stored ruleset, the OCN with today's date, the carrier name and the NPA's country
        ' must all have been written by that first build.
        Assert.Matches(CStr(Sql("SELECT CAST(UNCOMPRESS(Ruleset) AS CHAR) FROM NANPA_Prefix WHERE Prefix = '206200'")), "+12062000123")
        Assert.Equal("9101", Sql("SELECT OCN FROM NANPA_Prefix WHERE Prefix = '206200' AND LastUpdate = CURDATE()"))
        Assert.Equal("Emerald Sound Telephone Co", Sql("SELECT LECName FROM NANPA_LEC WHERE OCN = '9101'"))
        Assert.Equal("US", Sql("SELECT CountryID FROM NANPA_NPA WHERE NPA = '206' AND LastUpdate IS NOT NULL"))
        ' The number lookup then reads its city and carrier from those cached rows.
        Dim lookup = Fetch("rnlapi/?apikey=" & ApiKey & "&phonenumber=12062000123").Item2
        Assert.Contains("""city"": ""Seattle"", ""stateprov"": ""WA""", lookup)
        Assert.Contains("""provider"": ""Emerald Sound Telephone Co""", lookup)
        ' The next build reads the cached exchange data, not the service.
        Sql("UPDATE NANPA_Prefix SET XMLData = COMPRESS(REPLACE(CAST(UNCOMPRESS(XMLData) AS CHAR), '<rc>Seattle</rc>', '<rc>Cached Seattle</rc>')) WHERE Prefix = '206200'")
        Assert.Contains("""city"": ""Cached Seattle""", Fetch("api/?apikey=" & ApiKey & "&CountryID=US&NPA=206&NXX=200").Item2)
    End Sub

End Class
