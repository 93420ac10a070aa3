Imports System.IO

''' <summary>
''' The admin pages, reached as an administrator posts UserID2, and the mail that reaches the
''' relay stand-in's spool.
''' </summary>
Public Class AdminTests

    ''' <summary>
    ''' Every test instance first inserts the API key and administrator rows through AddApiKey.
    ''' INSERT IGNORE lets this repeat before each test without failing on rows that are already
    ''' there.
    ''' </summary>
    Public Sub New()
        AddApiKey()
    End Sub

    ''' <summary>
    ''' Returns the text of each .eml file in the spool whose path is missing from the `before`
    ''' snapshot. A test therefore sees only the mail sent since it took that snapshot. The
    ''' comparison is on full paths, so a file rewritten under an existing name does not count as
    ''' new.
    ''' </summary>
    Private Shared Function NewMail(ByVal before As String()) As String()
        Return Directory.GetFiles(MailSpool, "*.eml").Except(before).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    ''' <summary>
    ''' Builds a ruleset with an e-mail address through the entry form, dates it past the 60 days that
    ''' EmailUpdates waits, and returns its ID.
    ''' </summary>
    Private Shared Function OldRuleset(ByVal strForm As String, ByVal strEmail As String) As Object
        ' The ruleset is created by posting the entry form as the ordinary web user. It is then
        ' dated 90 days back, beyond the 60-day wait. ExecuteScalar returns the ID of the first
        ' matching row, which is why the tests delete every ruleset with an e-mail address before
        ' calling this.
        Fetch("process.aspx", "UserID=" & WebUser & "&" & strForm & "&Email=" & strEmail)
        Sql("UPDATE Rulesets SET Date = Date - INTERVAL 90 DAY WHERE Email = @p0", strEmail)
        Return Sql("SELECT ID FROM Rulesets WHERE Email = @p0", strEmail)
    End Function

    <Fact>
    Public Sub UpdateCacheMarksTheNorthAmericanCacheStaleForAdminsOnly()
        ' This first API build for 425-555 fills the prefix cache, so the count of dated rows is
        ' nonzero before the administrator runs the page.
        Fetch("api/?apikey=" & ApiKey & "&CountryID=US&NPA=425&NXX=555")
        Assert.Contains("Must be an administrator to run this function", Fetch("UpdateCache.aspx", "UserID2=" & WebUser).Item2)
        Assert.NotEqual(0L, Sql("SELECT COUNT(*) FROM NANPA_Prefix WHERE LastUpdate IS NOT NULL"))
        ' The administrator's request must return 200. Afterwards, no prefix row and no NPA row
        ' may keep a LastUpdate value, which is how a stale cache shows in the tables.
        Assert.Equal(200, Fetch("UpdateCache.aspx", "UserID2=" & Admin).Item1)
        Assert.Equal(0L, Sql("SELECT COUNT(*) FROM NANPA_Prefix WHERE LastUpdate IS NOT NULL"))
        Assert.Equal(0L, Sql("SELECT COUNT(*) FROM NANPA_NPA WHERE LastUpdate IS NOT NULL"))
        ' A stale cache is fetched afresh on the next build.
        Fetch("api/?apikey=" & ApiKey & "&CountryID=US&NPA=425&NXX=555")
        ' Exactly one row for 425555 now carries today's date, which shows the rebuild fetched the
        ' exchange again instead of reusing the cleared entry.
        Assert.Equal(1L, Sql("SELECT COUNT(*) FROM NANPA_Prefix WHERE Prefix = '425555' AND LastUpdate = CURDATE()"))
    End Sub

    <Fact>
    Public Sub EmailUpdatesMailsChangedRulesetsAndLogsUnchangedOnes()
        ' After this delete, the page's output holds only the two rulesets made below, and each
        ' e-mail address names a single row.
        Sql("DELETE FROM Rulesets WHERE Email <> ''")
        Dim changed = OldRuleset("CountryID=US&NPA=425&NXX=555&GWType=AudioCodes", "changed@updates.example")
        Dim same = OldRuleset("CountryID=CA&NPA=604&NXX=250&GWType=MSTeams", "same@updates.example")
        ' The stored ruleset of `changed` is overwritten with a shorter pattern, so the page's
        ' fresh build must differ from it. `same` keeps the ruleset it was built with. The doubled
        ' backslash is MySQL string escaping and stores a single one.
        Sql("UPDATE Rulesets SET Ruleset = COMPRESS('^(\\+1425(55))') WHERE ID = @p0", changed)
        ' The 604250 cache row is dated back too, so the check of `same` runs against an aged
        ' cache entry and must still report no change.
        Sql("UPDATE NANPA_Prefix SET LastUpdate = CURDATE() - INTERVAL 90 DAY WHERE Prefix = '604250'")
        Dim before = Directory.GetFiles(MailSpool, "*.eml")

        Assert.Contains("You must be an administrator to run this function", Fetch("EmailUpdates.aspx", "UserID2=" & WebUser).Item2)
        Dim page = Fetch("EmailUpdates.aspx", "UserID2=" & Admin).Item2
        Assert.Contains("Checking Ruleset #" & same & " (604-250)...No change.", page)
        Assert.Contains("Checking Ruleset #" & changed & " (425-555)...Change detected. Sending email to changed@updates.example...Email sent.", page)
        ' ORDER BY ID DESC LIMIT 1 reads the newest log row for each ruleset, so rows left by
        ' earlier runs of the page do not decide the result.
        Assert.Equal("Email Sent", Sql("SELECT Result FROM EmailLog WHERE RulesetID = @p0 ORDER BY ID DESC LIMIT 1", changed))
        Assert.Equal("No change", Sql("SELECT Result FROM EmailLog WHERE RulesetID = @p0 ORDER BY ID DESC LIMIT 1", same))
        ' The changed ruleset is replaced by the fresh build and its LastUpdate is set to today.
        ' Only that row can satisfy both conditions.
        Assert.Equal("^(\+1206(([23])))|(\+1425((55[01256])|([67])|(56)))", Sql("SELECT CAST(UNCOMPRESS(Ruleset) AS CHAR) FROM Rulesets WHERE ID = @p0 AND LastUpdate = CURDATE()", changed))
        ' Assert.Single requires exactly one new mail: the unchanged ruleset must not produce one.
        Dim mail = Assert.Single(NewMail(before))
        Assert.Contains("To: changed@updates.example", mail)
        Assert.Contains("Subject: Updated Dialing Rules for 425-555 (Bellevue, WA) using AudioCodes", mail)
        Assert.Contains("filename=US-WA-Bellevue-Updated-AudioCodes.txt", mail)
    End Sub

    <Fact>
    Public Sub EmailUpdatesBuildsFromTheCacheWhileTheServiceIsDown()
        Sql("DELETE FROM Rulesets WHERE Email <> ''")
        Dim same = OldRuleset("CountryID=CA&NPA=604&NXX=250&GWType=MSTeams", "same@updates.example")
        Sql("UPDATE NANPA_Prefix SET LastUpdate = CURDATE() - INTERVAL 90 DAY WHERE Prefix = '604250'")
        ' The calling-guide stand-in is stopped, and stubs/start.sh starts it again.
        Process.GetProcessById(CInt(File.ReadAllText("/run/almeria-stand-ins.pid"))).Kill()
        Try
            Assert.Contains("Checking Ruleset #" & same & " (604-250)...No change.", Fetch("EmailUpdates.aspx", "UserID2=" & Admin).Item2)
        Finally
            Process.Start("bash", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/start.sh")).WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub TestEmailArrivesInTheSpool()
        Dim before = Directory.GetFiles(MailSpool, "*.eml")
        ' The page sends a fixed message with no form data. Its subject and recipient are checked
        ' in the single new spool file.
        Assert.Contains("Email sent.", Fetch("TestEmail.aspx").Item2)
        Dim mail = Assert.Single(NewMail(before))
        Assert.Contains("Subject: Updated Dialing Rules for WHATEVER", mail)
        Assert.Contains("recipient@mail.example", mail)
    End Sub

End Class
