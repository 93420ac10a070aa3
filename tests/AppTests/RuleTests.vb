''' <summary>
''' The rules the builds rest on: digit-range patterns, gateway output lines and the range
''' builders that fold exchange codes.
''' </summary>
Public Class RuleTests

    <Fact>
    Public Sub RegexRangeMatchesExactlyTheRange()
        ' The ranges cover leading zeros (007-093), a crossing of tens (19-20), a full span of
        ' hundreds (100-999) and a single digit.
        For Each range In {Tuple.Create("1250", "1399"), Tuple.Create("007", "093"), Tuple.Create("19", "20"), Tuple.Create("100", "999"), Tuple.Create("3", "7")}
            Dim rx As New Regex("^" & RegexBuilder.RegexRange(range.Item1, range.Item2) & "$")
            Dim iLen As Integer = range.Item1.Length
            ' Every digit string of the range's length is tried: for 1250-1399 that is all 10,000
            ' values from 0000 to 9999.
            For n As Integer = 0 To CInt(10 ^ iLen) - 1
                Dim strDigits As String = n.ToString().PadLeft(iLen, "0"c)
                ' For zero-padded strings of equal length, ordinal comparison gives the same order
                ' as numbers, so this is the exact membership test.
                Dim bInRange As Boolean = String.CompareOrdinal(strDigits, range.Item1) >= 0 And String.CompareOrdinal(strDigits, range.Item2) <= 0
                Assert.True(bInRange = rx.IsMatch(strDigits), rx.ToString() & " on " & strDigits)
            Next
        Next
    End Sub

    <Fact>
    Public Sub FormatOutputWritesEachGatewaysSyntax()
        ' The first argument is an entry index. AudioCodes numbers from 11 (index 0 becomes entry
        ' 11), while Cisco numbers from 1 (index 4 becomes rule 5, index 0 becomes rule 1).
        Assert.Equal("NumberMapIp2Tel 11 = ""US-WA-Bellevue-1"", ""+142555[0,1,2]xxxx#"", ""*"", ""*"", ""*"", ""*"", 255, 255, 2, 0, 255, ""9"", """", 255, ""Any"";" & vbCrLf,
                     OutputBuilder.FormatOutput(0, "AudioCodes", "425", "55", "[0,1,2]", "9", "", "Local", "US-WA-Bellevue"))
        Assert.Equal("rule 5 /^\+1\(42555[012]....\)$/ /9\1/" & vbCrLf, OutputBuilder.FormatOutput(4, "Cisco", "425", "55", "[0,1,2]", "9", "", "Local", "US-WA-Bellevue"))
        ' With no second-digit prefix, the bracketed list holds whole exchanges and becomes an
        ' escaped alternation (555|556).
        Assert.Equal("rule 1 /^\+1\(425\(555\|556\)....\)$/ /\1/" & vbCrLf, OutputBuilder.FormatOutput(0, "Cisco", "425", "", "[555,556]", "", "", "Local", "US-WA-Bellevue"))
        Assert.Equal("55[012]|", OutputBuilder.FormatOutput(0, "MSTeams", "425", "55", "[0,1,2]", "", "", "Local", "x"))
        ' A lone digit with no prefix stands for a whole hundred: 5 becomes 5\d\d.
        Assert.Equal("5\d\d|", OutputBuilder.FormatOutput(0, "JSON", "425", "", "5", "", "", "Local", "x"))
        Assert.Equal("555|556|", OutputBuilder.FormatOutput(0, "Skype4B", "425", "", "[555,556]", "", "", "Local", "x"))
        Assert.Equal("(55[012])|", OutputBuilder.FormatOutput(0, "Raw", "425", "55", "[0,1,2]", "", "", "Local", "x"))
    End Sub

    <Fact>
    Public Sub TenLevelRangeFoldsAWholeTenOrOneWithoutOtherExchanges()
        ' Only 550-552 and 560-561 exist, so which tens count as complete depends on these five
        ' exchanges.
        Dim allNXX As New StringDictionary
        For Each nxx In {"550", "551", "552", "560", "561"}
            allNXX.Add(nxx, nxx)
        Next
        ' The cache is a two-dimensional array holding one entry per column. Row 1 holds the
        ' leading digits and row 2 the digit list, as the assertions below read them.
        Dim cache As Object = New Object(2, 0) {}
        Dim count As Integer = 0
        Dim range2 As String = "", multi3 As String = "", twoDigit As String = ""
        ' 55x: only 550-552 exist and all are local, so the whole ten folds into the second digit.
        NANPABuilder.Build10LevelRange("0,1,2", range2, multi3, twoDigit, cache, count, allNXX, "425", 5, 5, "MSTeams", False)
        Assert.Equal("5", range2)
        ' 56x: 561 exists but isn't local, so 560 stays a single three-digit code.
        NANPABuilder.Build10LevelRange("0", range2, multi3, twoDigit, cache, count, allNXX, "425", 5, 6, "MSTeams", False)
        Assert.Equal("560", multi3)
        ' 57x: all ten are local.
        NANPABuilder.Build10LevelRange("0,1,2,3,4,5,6,7,8,9", range2, multi3, twoDigit, cache, count, allNXX, "425", 5, 7, "MSTeams", False)
        Assert.Equal("5,7", range2)
        ' With the check skipped (7-digit tables) a partial ten becomes its own entry.
        NANPABuilder.Build10LevelRange("0,1,2", range2, multi3, twoDigit, cache, count, allNXX, "425", 5, 5, "MSTeams", True)
        ' Skipping the check adds the partial ten to the cache as one entry: prefix "55", digits
        ' "0,1,2".
        Assert.Equal(1, count)
        Assert.Equal("55", cache(1, 0))
        Assert.Equal("0,1,2", cache(2, 0))
    End Sub

    <Fact>
    Public Sub HundredAndFinalRangesCollectWhatTheTensLeft()
        Dim cache As Object = New Object(2, 0) {}
        Dim count As Integer = 0
        Dim range3 As String = "", multi2 As String = "", twoDigit As String = ""
        ' The full hundred at 2 goes to range3 as "2". The single ten at 3 becomes "34" in multi2.
        ' The partial ten at 5 is cached as its own entry.
        NANPABuilder.Build100LevelRange("0,1,2,3,4,5,6,7,8,9", range3, multi2, twoDigit, cache, count, New StringDictionary, "425", 2, 0, "JSON", True)
        NANPABuilder.Build100LevelRange("4", range3, multi2, twoDigit, cache, count, New StringDictionary, "425", 3, 0, "JSON", True)
        NANPABuilder.Build100LevelRange("1,2", range3, multi2, twoDigit, cache, count, New StringDictionary, "425", 5, 0, "JSON", True)
        Assert.Equal("2", range3)
        Assert.Equal("34", multi2)
        ' BuildFinalRange adds range3, "678" and multi2 as entries 1 to 3, so count reaches 4. The
        ' cache starts with one column and ends with four, so the builders must grow it.
        NANPABuilder.BuildFinalRange(range3, multi2, "678", count, cache, "425", "JSON")
        Assert.Equal(4, count)
        Assert.Equal({"5", "1,2"}, {cache(1, 0), cache(2, 0)})
        Assert.Equal({"2", "678", "34"}, {cache(2, 1), cache(2, 2), cache(2, 3)})
    End Sub

    <Fact>
    Public Sub AudioCodesEntriesAreSplitUnderNinetyCharacters()
        Dim cache As Object = New Object(2, 0) {}
        Dim count As Integer = 0
        ' Forty codes, 200 to 239, joined with commas make 159 characters. They must split into
        ' two entries of at most 90 characters each, and rejoining the entries with a comma must
        ' give back the original list, so the cut falls on a comma and no code is lost.
        Dim codes As String = String.Join(",", Enumerable.Range(200, 40).Select(Function(n) n.ToString()))
        NANPABuilder.AddToArray(cache, count, "425", "", String.Copy(codes), "AudioCodes")
        Assert.Equal(2, count)
        Assert.Equal(codes, cache(2, 0) & "," & cache(2, 1))
        Assert.True(Len(cache(2, 0)) <= 90 And Len(cache(2, 1)) <= 90)
    End Sub

    <Fact>
    Public Sub NationalRuleBaseListsTheCountrysOwnNPAs()
        Using conn = OpenDB()
            ' The national pattern is built from the country's NPAs read over a live connection
            ' and anchored at both ends.
            Dim rx As New Regex("^" & NANPABuilder.GetNANPACountryAC("US", "JSON", "", "", "US-WA-Bellevue", conn) & "$")
            For Each number In {"2015550100", "2125550100", "4155550100", "4255550100"}
                Assert.Matches(rx, number)
            Next
            ' 4251550100 has a listed NPA but an exchange starting with 1, so the pattern must
            ' also check the exchange digit.
            For Each number In {"2055550100", "4165550100", "3055550100", "4251550100"}
                Assert.DoesNotMatch(rx, number)
            Next
        End Using
    End Sub

End Class
