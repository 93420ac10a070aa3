Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySqlConnector
Imports System.Text.RegularExpressions
Imports System.Web.SessionState
Imports SkypeOptimizer.Helpers.FunctionHelper


Partial Class AlmeRia
    Inherits System.Web.UI.Page
    Implements IRequiresSessionState


    Private Shared Function ToFileNameSegment(ByVal strName As String) As String
        For Each c As Char In Path.GetInvalidFileNameChars()
            strName = strName.Replace(c, "-"c)
        Next
        Return strName
    End Function

    Protected Sub MakeInternationalTables(ByVal strInputNPA As String, ByVal strExtAccessNum As String, ByVal strCountryCode As String, ByVal strInternationalCode As String, ByVal strNationalRuleBase As String, ByVal strServiceNormRule As String)
        Dim CSName, CSNameDir, strScriptDir, strDLlink As String
        Response.Clear()
        Response.Write(strHTMLHeader)
        Response.Write("<P>Processing. Please wait...</P>")
        ' Retreive NPA for Area code by ID
        strSQL = "SELECT AreaCode, Region FROM AreaCodes WHERE ID = @RegionID"
        Command = New MySqlCommand(strSQL, DBO)
        Command.Parameters.AddWithValue("@RegionID", strRegionID)
        RS = Command.ExecuteReader
        Do While RS.Read
            strInputNPA = RS.Item("AreaCode")
        Loop
        RS.Close()
        strNPANXX = ""

        If InStr(strLocalRuleBase, "DialRules_") Then strLocalRuleBase = GetLocalRuleBase(strCountryID, strCountryCode, strInputNPA, DBO)

        iCSCombinedCount = 0
        strInternationalRoute = "((1[2-9]\d\d[2-9]\d{6})|((?!(" & strCountryCode & "))([2-9]\d{5,14})))"

        Select Case strGWType
            Case "JSON"
            Case Else 'If not writing to internal JSON file, create the script file for the ruleset
                'Create directory for local rules
                Dim strNameDate As String = "-" & strGWType & "-" & Date.Now.ToString("yyyy-MM-dd_HH-mm-ss")
                'Remove single quotes, if any
                strNameDate = Replace(strNameDate, "'", "")
                'Create partial filename prefix for the rules
                Dim strNamePartial As String
                If strCustomRule <> Replace(strCity, "/", "-") And strCustomRule <> "UNKNOWN" And strCustomRule <> "" Then
                    'There may be more than one group of normalization rules for a specific area code, so we will use a name provided by the user
                    strNamePartial = strCountryID & "-" & strCustomRule
                Else
                    'All of the normalization rules for an area code can fit into one script
                    strNamePartial = strCountryID & "-" & Replace(strCity, "/", "-")
                End If
                strNamePartial = Replace(strNamePartial, "---", "-") 'To prevernt "---" between City and StateProv because one is City/StateProv and the other is blank
                strNamePartial = Replace(strNamePartial, " ", "") 'To prevernt space between City and StateProv if they are both blank

                'Create name for sub-directory
                CSNameDir = strNamePartial
                CSNameDir = ToFileNameSegment(CSNameDir & strNameDate) 'Use consistent timestamp
                'Create script filename
                CSName = ToFileNameSegment(strNamePartial & "-" & strGWType & ".ps1")
                'Create sub-directory name for containing script files
                strScriptDir = strDialRuleDir & "/" & CSNameDir

                If Not Directory.Exists(strScriptDir) Then
                    Directory.CreateDirectory(strScriptDir)
                End If

                CSNameDir = "../rulesets/" & CSNameDir
                'Assign filenames using partial prefix that was generated before
                If bNANPA = True Then   'If this is NANPA, then make scripts esier to read by using names that contain both City+StateProv, CustomRule+Statprov, or Custom Rule+City, in that order of preference.  If this is not NANPA, then use different script naming to avoid very long script names (even though this could cause name confusion for the user when each script is different for different locations in the same country.
                    If strCountryID = "US" Or strCountryID = "CA" Then
                        strRuleBase = strStateProv & "-" & Replace(strCity, " ", "")
                    Else
                        strRuleBase = Replace(strCity, " ", "")
                    End If
                    If strCustomRule <> strRuleBase And strCustomRule <> "" Then
                        strNamePrefix = strCountryID & "-" & strCustomRule
                    Else
                        strNamePrefix = strCountryID & "-" & strRuleBase
                        strCustomRule = ""
                    End If
                Else
                    If strCustomRule <> Replace(strCity, " ", "") And strCustomRule <> "" Then
                        strNamePrefix = strCountryID & "-" & strCustomRule
                    Else
                        strNamePrefix = strCountryID & "-" & Replace(strCity, " ", "")
                        strCustomRule = ""
                    End If
                End If
        End Select

        Dim strOutput As String
        Select Case strGWType
            Case "Skype4B"
                strOutput = BuildLyncPS(CSName, strNamePrefix, strCity, strCountryName, strExtAccessNum, strFileCache, bNANPA)
            Case "MSTeams"
                strOutput = BuildTeamsPS(CSName, strNamePrefix, strCity, strCountryName, strCountryID, strlocalNormRules, strLocalRoutes, bNANPA)
        End Select

        CombinedFile = File.CreateText(strScriptDir & "/" & CSName) 'Write to combined file
        CombinedFile.WriteLine(strOutput)
        CombinedFile.Close()

        Call SignScript(strScriptDir, CSName)
        CombinedFile = Nothing

        strDLlink = "<B><A class='buttonlink' HREF='" & Server.HtmlEncode(CSNameDir & "/" & CSName) & "'>DOWNLOAD " & Server.HtmlEncode(CSName) & "</A></B><BR>"

        If strCountryID = "NN" Then
            'Remove the temporary ruleset from Netsapiens DB
            strSQL = "DELETE FROM Rulesets WHERE ID = @RuleSetID;"
            Command = New MySqlCommand(strSQL, DBO)
            Command.Parameters.AddWithValue("@RuleSetID", iRuleSetID)
        Else
            strSQL = "UPDATE Rulesets SET CountryID = @CountryID, City = @City, StateProv = @StateProv, CustomRule = @CustomRule WHERE ID = @RuleSetID;"
            Command = New MySqlCommand(strSQL, DBO)
            Command.Parameters.AddWithValue("@CountryID", strCountryID)
            Command.Parameters.AddWithValue("@City", strCity)
            Command.Parameters.AddWithValue("@StateProv", strStateProv)
            Command.Parameters.AddWithValue("@CustomRule", strCustomRule)
            Command.Parameters.AddWithValue("@RuleSetID", iRuleSetID)
        End If
        RS = Command.ExecuteNonQuery 'Delete or update ruleset table as required


        Dim dRunningTime As String = FormatNumber(CDbl(Date.Now.Ticks - dStartTime.Ticks) / 10000000, 3)
        Dim strInfo As String
        strInfo = strInfo & "<P>Ruleset build completed!</P>" & "<P style='margin-top: 17px; margin-bottom: 17px'>" & strDLlink & "</P>"
        'Define which usage instructions to provide
        If strGWType = "Skype4B" Then
            strInfo = strInfo & "<P><a href='https://dialplans-blog.example/2012/01/complete-guide-to-lync-optimizer.html' target='_blank'>Usage Instructions</A><P>"
        ElseIf strGWType = "MSTeams" Then
            strInfo = strInfo & "<P><a href='https://dialplans-blog.example/2020/02/almeria-for-teams-guide.html' target='_blank'>Usage Instructions</A><P>"
        End If
        strInfo = strInfo & strHTMLFooter
        Me.Response.Write(strInfo)
    End Sub
    Protected Sub MakeInternationalTablesAPI(ByVal strInputNPA, ByVal strExtAccessNum, ByVal strCountryCode, ByVal strInternationalCode, ByVal strNationalRuleBase, ByVal strServiceNormRule)
        Me.Response.ContentType = "application/json"
        ' Retreive NPA for Area code by ID
        strSQL = "SELECT AreaCode, Region FROM AreaCodes WHERE ID = @RegionID"
        Command = New MySqlCommand(strSQL, DBO)
        Command.Parameters.AddWithValue("@RegionID", strRegionID)
        RS = Command.ExecuteReader
        Do While RS.Read
            strInputNPA = RS.Item("AreaCode")
        Loop
        RS.Close()
        strNPANXX = ""

        If InStr(strLocalRuleBase, "DialRules_") Then strLocalRuleBase = GetLocalRuleBase(strCountryID, strCountryCode, strInputNPA, DBO)

        strNamePrefix = strCountryID & "-" & Replace(strCity, " ", "")

        strInternationalRoute = "((1[2-9]\d\d[2-9]\d{6})|((?!(" & strCountryCode & "))([2-9]\d{5,14})))"

        Me.Response.Write(JSONQueryAPI(strCity, strCountryName, bNANPA))
        If strCountryID = "NN" Then
            'Remove the temporary ruleset from Netsapiens DB
            strSQL = "DELETE FROM Rulesets WHERE ID = @RuleSetID;"
            Command = New MySqlCommand(strSQL, DBO)
            Command.Parameters.AddWithValue("@RuleSetID", iRuleSetID)
        Else
            strSQL = "UPDATE Rulesets SET CountryID = @CountryID, City = @City, StateProv = @StateProv, CustomRule= @CustomRule WHERE ID = @RuleSetID;"
            Command = New MySqlCommand(strSQL, DBO)
            Command.Parameters.AddWithValue("@CountryID", strCountryID)
            Command.Parameters.AddWithValue("@City", strCity)
            Command.Parameters.AddWithValue("@StateProv", strStateProv)
            Command.Parameters.AddWithValue("@CustomRule", strCustomRule)
            Command.Parameters.AddWithValue("@RuleSetID", iRuleSetID)
        End If
        RS = Command.ExecuteNonQuery 'Delete or update ruleset table as required

    End Sub

End Class
