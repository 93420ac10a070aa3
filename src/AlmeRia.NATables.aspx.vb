' Builds local-calling dial rules for a North American telephone prefix (area code plus exchange)
' and writes them out as a gateway file, a raw regex file or JSON. MakeNATables first loads the
' prefix's local calling area from a compressed MySQL cache. It goes to the local calling guide
' XML service instead when the cached copy is more than 30 days old or no cached row exists. For
' each area code in that calling area, it then loads or refreshes that area code's list of all
' exchanges in the same way. NANPABuilder compresses each area code's local exchanges into digit
' ranges kept in three-row tables, and OutputBuilder, PSBuilder, BuildTeamsPS, BuildLyncPS and
' JSONQueryAPI turn those ranges into text. Output builds up in page-level string fields shared
' with those builders, and any refreshed XML and the finished ruleset are saved back to the
' database before the page message is written.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Xml
Imports MySqlConnector
Imports SkypeOptimizer.Helpers

Partial Public Class AlmeRia
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region "North American Numbering Plan Builder"

    ''' <summary>
    ''' Takes the area code and exchange as digit strings, plus a gateway type that picks the output
    ''' format. The seven-digit flag adds a second set of range tables used to build 7-digit
    ''' normalization rules. The access number, caller ID and e-mail values are passed on to the
    ''' formatters or shown in the closing message. On any load failure the sub writes an error to
    ''' the response and exits before files or rulesets are finished.
    ''' </summary>
    Protected Sub MakeNATables(ByVal strInputNPA As String, ByVal strInputNXX As String, ByVal strGWType As String, ByVal b7Digit As Boolean, ByVal strBlockPrem As String, ByVal strExtAccessNum As String, ByVal strCallerID As String, ByVal strEmail As String)

        'create a tablebase to temporarily store ranges
        Dim arrLocalTable(,) As Object = New Object(0, 0) {}
        ' Each table has three rows, and each column holds the three pattern parts that
        ' OutputBuilder.FormatOutput receives for one range. Both tables are re-dimensioned for
        ' every area code in the loop below.
        Dim arrNormTable(,) As Object = New Object(0, 0) {}

        ' Shared flag that is reset on every build. It is passed to the local-table range
        ' builders, while the 7-digit table builders always receive True.
        bSkipRangeCheck = False

        'Write static section of page
        If strGWType = "JSON" Then
            ' JSON output only sets the content type, so nothing but the final JSON text is
            ' written to the response.
            Response.ContentType = "application/json"
        Else
            ' Discards anything already buffered so the HTML header is the first output of the
            ' page.
            Response.Clear()
            Response.Write(strHTMLHeader)
            Response.Write("<P>Processing. Please wait...</P>")
        End If

        'Check to see if LCG data has been cached.
        Dim strSQL As String = "SELECT CAST(UNCOMPRESS(XMLData) AS VARCHAR(400000)) as XMLData,LastUpdate FROM NANPA_Prefix WHERE Prefix = @Prefix"
        ' The cache key is the area code and exchange joined together, so "425" and "555" look up
        ' Prefix "425555".
        Command = New MySqlCommand(strSQL, DBO)
        Command.Parameters.AddWithValue("@Prefix", strInputNPA & strInputNXX)
        ' The reader must be closed before any other command runs on the same connection, which is
        ' why every exit path below calls objResult.Close().
        Dim objResult As Object = Command.ExecuteReader
        Dim iDays As Long
        Dim dtLastUpdate As DateTime
        ' True means the calling-area XML came fresh from the web service, so xmlNANPAFinal is
        ' rebuilt during the area-code loop and written back to NANPA_Prefix at the end.
        Dim bMissing As Boolean

        Dim objRoot
        ' objRoot and objData are late-bound XML elements. objData is the lca-data node that
        ' receives one prefix element per local exchange when bMissing is True.
        Dim objData

        'Create XML objects to hold the prefix data
        Dim xmlNANPA As New XmlDocument()
        Dim xmlNANPAFinal As New XmlDocument()

        ' Collects the local exchanges of the area code being processed, keyed by the three-digit
        ' exchange alone. It is cleared at the end of each loop pass.
        Dim aryExchanges As New Specialized.StringDictionary()
        ' The sorted dictionary drops duplicate area codes and makes them process in ascending
        ' order.
        Dim aryNPAs As New SortedDictionary(Of String, String)()

        If objResult.HasRows = True Then
            'XML cache exists.
            While objResult.Read
                If Not IsDBNull(objResult("LastUpdate")) Then
                    ' If LastUpdate is null or unparsable, dtLastUpdate keeps DateTime.MinValue,
                    ' the day count becomes very large and the row is treated as expired.
                    DateTime.TryParse(objResult.Item("LastUpdate"), dtLastUpdate)
                End If

                'Check each records lastupdate.  Debug to force refresh let it be greater than 30 days
                iDays = DateDiff(DateInterval.Day, dtLastUpdate, Now())
                ' A row older than 30 days triggers a new web request. The old XML is kept only as
                ' a fallback.
                If iDays > 30 Or IsNothing(objResult("XMLData")) = True Then
                    xmlNANPA = FunctionHelper.GetXMLDataFromURL("https://www.localcallingguide.com/xmllocalprefix.php?npa=" & strInputNPA & "&nxx=" & strInputNXX)

                    ' The web request gave nothing back, so the stale cached XML is used as is and
                    ' bMissing stays False, which leaves the cache row untouched.
                    If IsNothing(xmlNANPA) = True Then
                        Try
                            xmlNANPA = New XmlDocument()
                            xmlNANPA.LoadXml(objResult("XMLData"))
                            bMissing = False
                        Catch ex As Exception
                            Response.Write(Server.HtmlEncode("XML Load Failed while accessing https://www.localcallingguide.com/xmllocalprefix.php?npa=" & strInputNPA & "&nxx=" & strInputNXX))
                            Response.Write("<br><br>Error accessing raw telephony data source.  Please try again later.")
                            objResult.Close()
                            Exit Sub
                        End Try
                    Else
                        ' The web request succeeded, so an empty root/lca-data skeleton is
                        ' started. The area-code loop fills it and the cache update writes it.
                        objRoot = xmlNANPAFinal.CreateElement("root")
                        xmlNANPAFinal.AppendChild(objRoot)
                        objData = xmlNANPAFinal.CreateElement("lca-data")
                        objRoot.appendChild(objData)
                        bMissing = True
                    End If

                Else
                    Try
                        ' The cache is still current, so the stored XML is used directly and
                        ' nothing is written back.
                        xmlNANPA.LoadXml(objResult("XMLData"))
                        bMissing = False
                    Catch ex As Exception
                        Response.Write(Server.HtmlEncode("XML Load Failed while accessing https://www.localcallingguide.com/xmllocalprefix.php?npa=" & strInputNPA & "&nxx=" & strInputNXX))
                        Response.Write("<br><br>Error accessing raw telephony data source.  Please try again later.")
                        objResult.Close()
                        Exit Sub
                    End Try
                End If

            End While
        Else
            'No cached XML present, query the web.
            xmlNANPA = FunctionHelper.GetXMLDataFromURL("https://www.localcallingguide.com/xmllocalprefix.php?npa=" & strInputNPA & "&nxx=" & strInputNXX)

            If IsNothing(xmlNANPA) = True Then
                Response.Write(Server.HtmlEncode("XML Load Failed while accessing https://www.localcallingguide.com/xmllocalprefix.php?npa=" & strInputNPA & "&nxx=" & strInputNXX))
                Response.Write("<br><br>Error accessing raw telephony data source.  Please try again later.")
                objResult.Close()
                Exit Sub
            End If

            ' Fresh data always needs caching, so the same empty skeleton as the refresh path is
            ' prepared.
            bMissing = True

            objRoot = xmlNANPAFinal.CreateElement("root")
            xmlNANPAFinal.AppendChild(objRoot)
            objData = xmlNANPAFinal.CreateElement("lca-data")
            objRoot.appendChild(objData)


        End If
        objResult.Close()

        'Evaluate the response (error or return data)
        Dim arrNPAs As XmlNodeList = xmlNANPA.DocumentElement.SelectNodes("lca-data/prefix/npa")
        Dim docNPAs As XmlElement

        'Fill the NPA array
        For Each docNPAs In arrNPAs
            Dim currNPA As String = docNPAs.InnerText
            If aryNPAs.ContainsKey(currNPA) = False Then aryNPAs.Add(currNPA, currNPA)
        Next

        Dim strMessage As String

        ' An empty area-code list means the service returned no prefixes, so the text of its
        ' lca-data/error node is reported to the user instead.
        If aryNPAs.Count = 0 Then

            Dim xmlErrorNode As XmlNode = xmlNANPA.DocumentElement.SelectSingleNode("lca-data/error")
            strMessage = Server.HtmlEncode(xmlErrorNode.InnerText) & ".<BR>Please input a valid telephone prefix."
            Response.Write(strMessage)
            If strEmail <> "" Then
                'We put the email address into a temp session var and add it to the database when we build the file to prevent a bot from hijacking the ability to send mail 
                'to any arbitrary email address.  Now, if an "erroneous email" was accidentally entered during the intial web form submission, the retry may include the email that may 
                'cause the page to error out, so make sure we immediately delete the provided email address from the database and clear the temp session variable if no file is built.
                strSQL = "UPDATE Rulesets SET Email = '',Ruleset = '' WHERE ID = @RulesetID;"
                ' Blanks both Email and Ruleset on the current row, which is identified by the
                ' page-level iRuleSetID.
                Command = New MySqlCommand(strSQL, DBO)
                Command.Parameters.AddWithValue("@RuleSetID", iRuleSetID)
                objResult = Command.ExecuteNonQuery
            End If
        Else

            Dim strOCN As String
            Dim strLECName As String

            'Update global variable for Meta description in page head
            Try
                ' Each XPath picks the prefix element whose npa and nxx both match the input. If
                ' any of the four child nodes is absent, SelectSingleNode returns Nothing and
                ' reading InnerText throws, which sends control to the retry below.
                strCity = xmlNANPA.DocumentElement.SelectSingleNode("lca-data/prefix[npa='" & strInputNPA & "'][nxx='" & strInputNXX & "']/rc").InnerText
                strStateProv = xmlNANPA.DocumentElement.SelectSingleNode("lca-data/prefix[npa='" & strInputNPA & "'][nxx='" & strInputNXX & "']/region").InnerText
                strOCN = xmlNANPA.DocumentElement.SelectSingleNode("lca-data/prefix[npa='" & strInputNPA & "'][nxx='" & strInputNXX & "']/ocn").InnerText
                strLECName = xmlNANPA.DocumentElement.SelectSingleNode("lca-data/prefix[npa='" & strInputNPA & "'][nxx='" & strInputNXX & "']/company-name").InnerText
            Catch
                Try
                    ' The retry always fetches from the web service, so a cached document without
                    ' these fields is replaced for the rest of the build. A second failure,
                    ' including a null document, aborts the build.
                    xmlNANPA = FunctionHelper.GetXMLDataFromURL("https://www.localcallingguide.com/xmllocalprefix.php?npa=" & strInputNPA & "&nxx=" & strInputNXX)

                    strCity = xmlNANPA.DocumentElement.SelectSingleNode("lca-data/prefix[npa='" & strInputNPA & "'][nxx='" & strInputNXX & "']/rc").InnerText
                    strStateProv = xmlNANPA.DocumentElement.SelectSingleNode("lca-data/prefix[npa='" & strInputNPA & "'][nxx='" & strInputNXX & "']/region").InnerText
                    strOCN = xmlNANPA.DocumentElement.SelectSingleNode("lca-data/prefix[npa='" & strInputNPA & "'][nxx='" & strInputNXX & "']/ocn").InnerText
                    strLECName = xmlNANPA.DocumentElement.SelectSingleNode("lca-data/prefix[npa='" & strInputNPA & "'][nxx='" & strInputNXX & "']/company-name").InnerText
                Catch
                    Response.Write(Server.HtmlEncode("XML Load Failed while accessing https://www.localcallingguide.com/xmllocalprefix.php?npa=" & strInputNPA & "&nxx=" & strInputNXX))
                    Response.Write("<br><br>Error accessing raw telephony data source.  Please try again later.")
                    Exit Sub
                End Try
            End Try

            ' The city ends up in rule, file and folder names, so colons become hyphens and
            ' apostrophes are removed. For example, "St. John's" becomes "St. Johns".
            strCity = Replace(strCity, ":", "-")
            strCity = Replace(strCity, "'", "")

            Dim strRouteCache As String = ""
            strNormLocalFileCache = ""
            strRawFileCache = ""
            strFileCache = ""
            strlocalNormRules = ""
            strLocalRoutes = ""
            ' Each JSON cache starts as an open "local" array. Entries are added with a trailing
            ' comma, and the final comma is trimmed or the array is closed in the JSON branch at
            ' the end.
            strJSONNormRuleCache = """local"":["
            strJSONRouteCache = """local"":["
            strJSONTransRuleCache = """local"":["
            Dim strNXXListB As String = ""
            Dim strDownloadLink As String = ""
            ' Keeps each build in its own folder down to the second, with a 24-hour hour.
            Dim strSiteCode As String = "-" & strGWType & "-" & Date.Now.ToString("yyyy-MM-dd_HH-mm-ss")

            ' Region membership is a substring search in the Canadian and US constant lists.
            If InStr(cCanadaProv, strStateProv) > 0 Then
                strCountryID = "CA"
            ElseIf InStr(cUSStates, strStateProv) > 0 Then
                strCountryID = "US"
            Else
                ' Any other region code is used as the country ID directly, after six specific
                ' codes are renamed to other two-letter codes.
                If strStateProv = "SA" Then
                    strStateProv = "LC"
                ElseIf strStateProv = "TR" Then
                    strStateProv = "TT"
                ElseIf strStateProv = "BD" Then
                    strStateProv = "BB"
                ElseIf strStateProv = "BA" Then
                    strStateProv = "BS"
                ElseIf strStateProv = "GN" Then
                    strStateProv = "GD"
                ElseIf strStateProv = "SM" Then
                    strStateProv = "SX"
                End If
                strCountryID = strStateProv
            End If

            'Find out in what country to build the routes for
            strSQL = "SELECT CountryName FROM DialRules WHERE CountryID = @CountryID;"
            Command = New MySqlCommand(strSQL, DBO)
            Command.Parameters.AddWithValue("@CountryID", strCountryID)
            ' The country name is read from DialRules by that ID. ExecuteScalar yields Nothing
            ' when no row matches.
            strCountryName = Command.ExecuteScalar

            If strGWType <> "JSON" Then
                Response.Write(Server.HtmlEncode("Processing area codes for +1 (" & strInputNPA & ") " & strInputNXX & "-xxxx in " & strCity & ", " & strStateProv & ".") & "<P>")
            End If

            'bake a base string for all the site/rule names used in the file based on the city/state
            If strCountryID = "US" Or strCountryID = "CA" Then
                'The rules "base" name for CA/US uses the state/prov-city
                strRuleBase = strStateProv & "-" & Replace(strCity, " ", "")
            Else
                ' For example, region "ON" and city "Thunder Bay" give "ON-ThunderBay" in the
                ' US/CA branch, and just "ThunderBay" for other countries.
                strRuleBase = Replace(strCity, " ", "")
            End If

            'Now that we have a base name for the rules/routes
            'if there is a custom rules base and it does not match what the pre-generated rules base is
            'use it, otherwise, revert to the pre-generated rules base that is based on the CSV data.
            If strCustomRule = strRuleBase Or strCustomRule = "" Then
                ' With country "CA", the example above gives the name prefix "CA-ON-ThunderBay",
                ' which every rule, route and file name then shares.
                strNamePrefix = strCountryID & "-" & strRuleBase
                strCustomRule = "" 'a precaution to make sure the value is set to empty if it was determined that they match
            Else
                ' A custom rule name that differs from the generated base replaces the base but
                ' keeps the country ID in front.
                strNamePrefix = strCountryID & "-" & strCustomRule
            End If

            Dim strFileName As String
            Dim strCombinedFileName As String
            Dim strRawFileName As String
            Dim CombinedRawFile As Object = Nothing

            'this block is locked to prevent the creation of files if in raw format
            If strGWType <> "JSON" Then
                ' The folder name adds the gateway type and a timestamp to the name prefix, so
                ' repeated builds for the same city land in separate folders.
                strFileName = strNamePrefix & strSiteCode
                'now build a directory to hold all the normalization rulesets and associated PS script
                strFullFolderName = strDialRuleDir & "/" & strFileName
                If Not Directory.Exists(strFullFolderName) Then
                    ' CreateDirectory is only called when the folder is absent, so a rebuild
                    ' within the same second reuses the folder.
                    Directory.CreateDirectory(strFullFolderName)
                End If

                'Fix the filename with relative path for download to site
                strFileName = "./rulesets/" & strFileName

                'Build the final combined output filename (with .txt or .ps1 appropriate extension) and the raw Regex filename
                strCombinedFileName = strNamePrefix & "-" & strGWType
                ' For example, prefix "CA-ON-ThunderBay" gives "CA-ON-ThunderBay-RAW.txt", next to
                ' a combined file named "CA-ON-ThunderBay-<type>" with a .ps1 or .txt extension.
                strRawFileName = strNamePrefix & "-RAW.txt"

                If strGWType = "Skype4B" Or strGWType = "MSTeams" Then
                    strCombinedFileName = strCombinedFileName & ".ps1"
                Else
                    strCombinedFileName = strCombinedFileName & ".txt"
                End If

                'Create the file handles for the output files
                CombinedFile = File.CreateText(strFullFolderName & "/" & strCombinedFileName)
                CombinedRawFile = File.CreateText(strFullFolderName & "/" & strRawFileName)

                If b7Digit = True Then
                    ' The warning goes into strFileCache and is also copied into
                    ' strlocalNormRules, so it heads the normalization text in both script types.
                    strFileCache = vbCrLf & vbTab & "# WARNING: These normalization rules are intended only for calling areas that accept 7-digit dialing." & vbCrLf
                    strFileCache = strFileCache & vbTab & "# Using these rules in areas that do not support 7-digit dialing will lead to unpredictable results." & vbCrLf & vbCrLf
                    strlocalNormRules = strFileCache
                End If

            End If


            Dim iTotalCount As Integer = 0
            Dim iTotalLocal As Integer = 0
            ' Numbers the route chunks that the length cap in the gateway Select produces,
            ' starting at 1.
            iCSCombinedCount = 1

            'Build the local area disoverability starts here
            If strGWType <> "JSON" Then
                Response.Write("Processing area code: ")
            End If

            Dim iNPANum As Integer = 0
            Dim dtNPALastUpdate As DateTime
            Dim bNPAMissing As Boolean
            For Each npa As String In aryNPAs.Values
                iNPANum = iNPANum + 1
                If strGWType <> "JSON" Then
                    Response.Write(npa)
                    ' The comparison with Count keeps a comma off the end of the progress list.
                    If iNPANum < aryNPAs.Count And strGWType <> "JSON" Then Response.Write(", ")
                End If

                Dim strLocalRange3 As String = ""
                Dim strLocalMultiRange2 As String = ""
                Dim strLocalMultiRange3 As String = ""

                Dim strNormRange3 As String = ""
                Dim strNormMultiRange2 As String = ""
                Dim strNormMultiRange3 As String = ""

                strRouteCache = ""
                Dim strRawNPACache As String = ""
                strNormLocalFileCache = ""
                ReDim arrLocalTable(2, 0)
                ' ReDim (2, 0) gives three rows and a single empty column, discarding the previous
                ' area code's ranges.
                ReDim arrNormTable(2, 0)

                'Now get records for each exchange and merge them if appropriate
                Dim xmlNPA As XmlDocument = New XmlDocument()
                Dim xmlNPAFinal As XmlDocument = New XmlDocument()

                'Process rate centers associated with each area code
                strSQL = "SELECT CAST(UNCOMPRESS(XMLData) AS VARCHAR(400000)) as XMLData, LastUpdate FROM NANPA_NPA WHERE NPA = @NPA"
                Command = New MySqlCommand(strSQL, DBO)
                Command.Parameters.AddWithValue("@NPA", npa)
                objResult = Command.ExecuteReader

                'Is this NPA cached in the database?
                If objResult.HasRows = True Then
                    'XML cache exists.
                    While objResult.Read
                        If Not IsDBNull(objResult("LastUpdate")) Then
                            ' This uses the same staleness rule as the prefix cache. A null or
                            ' unparsable date counts as expired.
                            DateTime.TryParse(objResult.Item("LastUpdate"), dtNPALastUpdate)
                        End If

                        'Check each records lastupdate.  Debug to force refresh let it be greater than 30 days
                        iDays = DateDiff("d", dtNPALastUpdate, Now())
                        If iDays > 30 Or IsNothing(objResult("XMLData")) = True Then
                            xmlNPA = FunctionHelper.GetXMLDataFromURL("https://www.localcallingguide.com/xmlprefix.php?npa=" & npa)

                            If IsNothing(xmlNPA) = True Then
                                ' The web request failed, so the stale cached list is loaded and
                                ' not rewritten.
                                xmlNPAFinal.LoadXml(objResult.Item("XMLData"))
                                bNPAMissing = False
                            Else
                                ' Only the nxx values are kept. They are rebuilt into a minimal
                                ' root/prefixdata/nxx document, which is what gets cached and
                                ' queried below.
                                Dim codes As Xml.XmlNodeList = xmlNPA.DocumentElement.SelectNodes("prefixdata/nxx")
                                xmlNPA = Nothing
                                bNPAMissing = True
                                Dim objNXXRoot = xmlNPAFinal.CreateElement("root")
                                xmlNPAFinal.AppendChild(objNXXRoot)

                                Dim currEx As XmlElement
                                For Each currEx In codes
                                    Dim currExExchange As String = currEx.InnerText
                                    Dim objPrefixData = xmlNPAFinal.createElement("prefixdata")
                                    objNXXRoot.appendChild(objPrefixData)

                                    Dim objNXX = xmlNPAFinal.createElement("nxx")
                                    objNXX.InnerText = currExExchange
                                    objPrefixData.appendChild(objNXX)
                                Next
                            End If
                        Else
                            xmlNPAFinal.LoadXml(objResult.Item("XMLData"))
                            bNPAMissing = False
                        End If
                    End While
                Else
                    xmlNPA = FunctionHelper.GetXMLDataFromURL("https://www.localcallingguide.com/xmlprefix.php?npa=" & npa)

                    If IsNothing(xmlNPA) = True Then
                        ' With no cache and no web data, the build stops. For non-JSON types both
                        ' open files are closed first, because the single-line If applies to both
                        ' statements after the colon.
                        Response.Write("XML Load Failed")
                        objResult.Close()
                        If strGWType <> "JSON" Then CombinedFile.Close() : CombinedRawFile.Close()
                        Exit Sub
                    Else
                        bNPAMissing = True
                        Dim codes As Xml.XmlNodeList = xmlNPA.DocumentElement.SelectNodes("prefixdata/nxx")

                        Dim objNXXRoot = xmlNPAFinal.CreateElement("root")
                        xmlNPAFinal.AppendChild(objNXXRoot)

                        Dim currEx As XmlElement
                        For Each currEx In codes
                            Dim currExExchange As String = currEx.InnerText

                            Dim objPrefixData = xmlNPAFinal.CreateElement("prefixdata")
                            objNXXRoot.appendChild(objPrefixData)

                            Dim objNXX = xmlNPAFinal.CreateElement("nxx")
                            objNXX.InnerText = currExExchange
                            objPrefixData.appendChild(objNXX)
                        Next
                    End If
                End If

                objResult.Close()

                'If cache not found or expired, write the updated cache, otherwise do nothing
                If bNPAMissing = True Then

                    'Write the cache back to the database
                    strSQL = "INSERT INTO NANPA_NPA (NPA, CountryID, Region, XMLData, LastUpdate) " &
                             "VALUES (@NPA, @CountryID, @Region, COMPRESS(@XMLData), @LastUpdate) " &
                             "ON DUPLICATE KEY UPDATE XMLData = COMPRESS(@XMLData), LastUpdate = @LastUpdate;"
                    ' This is an upsert. The first fetch inserts the row, and a refresh replaces
                    ' only the compressed XML and the date.
                    Command = New MySqlCommand(strSQL, DBO)
                    Command.Parameters.AddWithValue("@NPA", npa)
                    Command.Parameters.AddWithValue("@CountryID", strCountryID)
                    Command.Parameters.AddWithValue("@Region", strStateProv)
                    Command.Parameters.AddWithValue("@XMLData", xmlNPAFinal.InnerXml)
                    Command.Parameters.AddWithValue("@LastUpdate", DateTime.Now.ToString("yyyy-MM-dd"))
                    objResult = Command.ExecuteNonQuery
                End If

                'Now query the lca-npa file for available exchanges in each area code
                Dim arrExchanges As Xml.XmlNodeList = xmlNPAFinal.DocumentElement.SelectNodes("prefixdata/nxx")

                ' Holds every exchange that exists in this area code. The range builders receive
                ' it alongside the local set.
                Dim aryAllExchanges As New Specialized.StringDictionary()

                For Each currAllEx As XmlElement In arrExchanges
                    Dim currExExchange As String = currAllEx.InnerText
                    If aryAllExchanges.ContainsKey(currExExchange) = False Then aryAllExchanges.Add(currExExchange, currExExchange)
                Next

                ' Selects only the exchanges that are local to the input prefix and lie in the
                ' current area code.
                Dim strPathtoExchanges As String = "lca-data/prefix[npa='" & npa & "']/nxx"
                Dim arrNXXs As Xml.XmlNodeList = xmlNANPA.DocumentElement.SelectNodes(strPathtoExchanges)

                For Each currNXX As XmlElement In arrNXXs
                    Dim currExchange As String = currNXX.InnerText
                    ' The ContainsKey test skips duplicates, so each local exchange gets at most
                    ' one prefix element in the rebuilt XML.
                    If aryExchanges.ContainsKey(currExchange) = False Then
                        aryExchanges.Add(currExchange, currExchange)
                        If bMissing = True Then
                            Dim objPrefix = xmlNANPAFinal.createElement("prefix")
                            objData.appendChild(objPrefix)

                            Dim objNPA = xmlNANPAFinal.createElement("npa")
                            objNPA.InnerText = npa
                            objPrefix.appendChild(objNPA)

                            Dim objNXX = xmlNANPAFinal.createElement("nxx")
                            objNXX.InnerText = currExchange
                            objPrefix.appendChild(objNXX)

                            ' The numeric comparison finds the input prefix itself. It alone gets
                            ' rc, region, ocn and company-name children, which are the fields the
                            ' XPath lookups at the top read on a later cached run.
                            If CInt(npa) = CInt(strInputNPA) And CInt(currExchange) = CInt(strInputNXX) Then
                                Dim objRC = xmlNANPAFinal.createElement("rc")
                                objRC.InnerText = strCity
                                objPrefix.appendChild(objRC)

                                Dim objRegion = xmlNANPAFinal.createElement("region")
                                objRegion.InnerText = strStateProv
                                objPrefix.appendChild(objRegion)

                                objRegion = xmlNANPAFinal.createElement("ocn")
                                objRegion.InnerText = strOCN
                                objPrefix.appendChild(objRegion)

                                objRegion = xmlNANPAFinal.createElement("company-name")
                                objRegion.InnerText = strLECName
                                objPrefix.appendChild(objRegion)
                            End If
                        End If
                    End If
                Next

                Dim iLocalCount As Integer = 0
                Dim iNormLocalCount As Integer = 0
                ' The first NXX digit runs 2 to 9, since NANP exchange codes never start with 0 or
                ' 1. Each first, second and third digit is tested as one string key, e.g. 2, 0, 1
                ' gives "201".
                For iPrefix1 As Integer = 2 To 9
                    Dim strLocalRange2 As String = ""
                    Dim strLocal2DigitRange As String = ""
                    Dim strNormRange2 As String = ""
                    Dim strNorm2DigitRange As String = ""
                    Dim iPrefix2 As Integer
                    For iPrefix2 = 0 To 9
                        Dim strLocalRange1 As String = ""
                        For iPrefix3 As Integer = 0 To 9
                            If aryExchanges.ContainsKey(iPrefix1 & iPrefix2 & iPrefix3) = True Then
                                ' NANPABuilder.AddToRange gathers every third digit that forms a
                                ' local exchange with the current first two digits.
                                strLocalRange1 = NANPABuilder.AddToRange(strLocalRange1, iPrefix3)
                            End If
                        Next
                        ' Copied before the local call so the 7-digit pass starts from the same
                        ' set of third digits.
                        Dim strNormRange1 As String = strLocalRange1
                        ' Merges the third-digit ranges for one second digit into the local table.
                        ' The 7-digit variant always skips the range check.
                        Call NANPABuilder.Build10LevelRange(strLocalRange1, strLocalRange2, strLocalMultiRange3, strLocal2DigitRange, arrLocalTable, iLocalCount, aryAllExchanges, npa, iPrefix1, iPrefix2, strGWType, bSkipRangeCheck)
                        If b7Digit = True Then Call NANPABuilder.Build10LevelRange(strNormRange1, strNormRange2, strNormMultiRange3, strNorm2DigitRange, arrNormTable, iNormLocalCount, aryAllExchanges, npa, iPrefix1, iPrefix2, strGWType, True)

                    Next
                    ' After all ten second digits of one first digit are done, the two-digit level
                    ' is combined.
                    Call NANPABuilder.Build100LevelRange(strLocalRange2, strLocalRange3, strLocalMultiRange2, strLocal2DigitRange, arrLocalTable, iLocalCount, aryAllExchanges, npa, iPrefix1, iPrefix2, strGWType, bSkipRangeCheck)
                    If b7Digit = True Then Call NANPABuilder.Build100LevelRange(strNormRange2, strNormRange3, strNormMultiRange2, strNorm2DigitRange, arrNormTable, iNormLocalCount, aryAllExchanges, npa, iPrefix1, iPrefix2, strGWType, True)
                Next

                ' Closes out the multi-level ranges for this area code and finalizes the column
                ' count of each table.
                Call NANPABuilder.BuildFinalRange(strLocalRange3, strLocalMultiRange2, strLocalMultiRange3, iLocalCount, arrLocalTable, npa, strGWType)
                If b7Digit = True Then Call NANPABuilder.BuildFinalRange(strNormRange3, strNormMultiRange2, strNormMultiRange3, iNormLocalCount, arrNormTable, npa, strGWType)

                For j As Integer = 0 To UBound(arrLocalTable, 2)
                    If InStr(arrLocalTable(2, j), ",") <> 0 Then
                        ' Every table column is formatted twice, once for the chosen gateway and
                        ' once as "Raw" for the raw regex file. A third part that contains a comma
                        ' is wrapped in square brackets.
                        strRouteCache = strRouteCache & OutputBuilder.FormatOutput(j, strGWType, arrLocalTable(0, j), arrLocalTable(1, j), "[" & arrLocalTable(2, j) & "]", strExtAccessNum, strCallerID, "Local", strNamePrefix)
                        strRawNPACache = strRawNPACache & OutputBuilder.FormatOutput(j, "Raw", arrLocalTable(0, j), arrLocalTable(1, j), "[" & arrLocalTable(2, j) & "]", strExtAccessNum, strCallerID, "Local", strNamePrefix)
                    Else
                        strRouteCache = strRouteCache & OutputBuilder.FormatOutput(j, strGWType, arrLocalTable(0, j), arrLocalTable(1, j), arrLocalTable(2, j), strExtAccessNum, strCallerID, "Local", strNamePrefix)
                        strRawNPACache = strRawNPACache & OutputBuilder.FormatOutput(j, "Raw", arrLocalTable(0, j), arrLocalTable(1, j), arrLocalTable(2, j), strExtAccessNum, strCallerID, "Local", strNamePrefix)
                    End If
                Next

                ' Everything after the last "|" is dropped and the area code is wrapped around the
                ' rest. For area code 425, the cache "A|B|" becomes "(425(A|B))".
                If strGWType = "Skype4B" Or strGWType = "MSTeams" Or strGWType = "JSON" Or b7Digit = True Then strRouteCache = "(" & npa & "(" & Left(strRouteCache, InStrRev(strRouteCache, "|") - 1) & "))"

                'fill the 7-digit side tables
                If b7Digit = True Then
                    For j As Integer = 0 To UBound(arrNormTable, 2)
                        If InStr(arrNormTable(2, j), ",") <> 0 Then
                            strNormLocalFileCache = strNormLocalFileCache & OutputBuilder.FormatOutput(j, strGWType, arrNormTable(0, j), arrNormTable(1, j), "[" & arrNormTable(2, j) & "]", strExtAccessNum, strCallerID, "Local", strNamePrefix)
                        Else
                            strNormLocalFileCache = strNormLocalFileCache & OutputBuilder.FormatOutput(j, strGWType, arrNormTable(0, j), arrNormTable(1, j), arrNormTable(2, j), strExtAccessNum, strCallerID, "Local", strNamePrefix)
                        End If
                    Next

                    ' The same trimming is applied, and then four digits are added for the line
                    ' number. The cache "A|B|" becomes "((A|B)\d{4})", which matches a full
                    ' 7-digit number.
                    strNormLocalFileCache = "(" & Left(strNormLocalFileCache, InStrRev(strNormLocalFileCache, "|") - 1) & ")"
                    strNormLocalFileCache = "(" & strNormLocalFileCache & "\d{4})"

                    If strGWType = "JSON" Then
                        ' The normalization rule captures the 7 digits as $1 and turns them into
                        ' +1 plus the area code plus those digits. The translation rule matches
                        ' that full form plus the outbound suffix and returns just the 7 digits.
                        strJSONNormRuleCache &= "{""pattern"": ""^" & strNormLocalFileCache & "$"",""translation"": ""+1" & npa & "$1""},"
                        strJSONTransRuleCache &= "{""pattern"": ""^\+1" & npa & strNormLocalFileCache & strOutboundTransRuleSuffix & """,""translation"": ""$1""},"
                    Else
                        ' strlocalNormRules keeps following strFileCache, so it always holds the
                        ' text built so far.
                        strFileCache &= PSBuilder.BuildCS7DigitRules(npa, strNormLocalFileCache, strNamePrefix, strCity, strStateProv, strSIPTrunk, strGWType, strBlockCallID, strBlockCallIDPattern, strOutboundTransRuleSuffix, strNPANXX, strExtAccessNum, strCopyright)
                        strlocalNormRules = strFileCache
                    End If
                End If

                'Start wit the field items first
                Select Case strGWType
                    Case "MSTeams"
                        ' Route patterns for successive area codes are joined with "|", newest
                        ' first, as long as the combined length stays under 1000. For example, a
                        ' 950-character list plus an 80-character pattern reaches 1030, so the
                        ' list is written out as one route and the new pattern starts the next
                        ' list.
                        If Len(strNXXListB) + Len(strRouteCache) < 1000 Then
                            If Len(strNXXListB) = 0 Then
                                strNXXListB = strRouteCache
                            Else
                                strNXXListB = strRouteCache & "|" & strNXXListB
                            End If
                        Else
                            ' These routes go into strLocalRoutes, which the script builder at the
                            ' end receives separately from strFileCache.
                            strLocalRoutes = strLocalRoutes & PSBuilder.BuildPSOnlineLocalRoute(strNamePrefix, iCSCombinedCount, strCity, strStateProv, strNXXListB, strSimpleRules, strNPANXX, strCopyright)
                            strNXXListB = strRouteCache
                            iCSCombinedCount = iCSCombinedCount + 1
                        End If
                        iTotalCount = iTotalCount + iLocalCount
                    Case "Skype4B"
                        If Len(strNXXListB) + Len(strRouteCache) < 1000 Then
                            If Len(strNXXListB) = 0 Then
                                strNXXListB = strRouteCache
                            Else
                                strNXXListB = strRouteCache & "|" & strNXXListB
                            End If
                        Else
                            ' These routes are added straight into strFileCache, after any 7-digit
                            ' rules already there.
                            strFileCache = strFileCache & PSBuilder.BuildPSLocalRoute(strNamePrefix, iCSCombinedCount, strCity, strStateProv, strNXXListB, strExtAccessNum, strNPANXX, strOutboundTransRuleSuffix, strSimpleRules, strSIPTrunk, strBlockCallID, strBlockCallIDRepl, b7Digit, strCopyright)
                            strNXXListB = strRouteCache
                            iCSCombinedCount = iCSCombinedCount + 1
                        End If
                        iTotalCount = iTotalCount + iLocalCount
                    Case "JSON"
                        If Len(strNXXListB) + Len(strRouteCache) < 1000 Then
                            If Len(strNXXListB) = 0 Then
                                strNXXListB = strRouteCache
                            Else
                                strNXXListB = strRouteCache & "|" & strNXXListB
                            End If
                        Else
                            ' A translation rule for each route chunk is added only without
                            ' 7-digit rules, because in that case the per-area-code translation
                            ' rules above already cover these numbers.
                            strJSONRouteCache &= "{""pattern"": ""^\+1(" & strNXXListB & ")""},"
                            If b7Digit = False Then strJSONTransRuleCache &= "{""pattern"": ""^\+1(" & strNXXListB & ")"",""translation"": ""$1""},"
                            strNXXListB = strRouteCache
                            iCSCombinedCount = iCSCombinedCount + 1
                        End If
                        iTotalCount = iTotalCount + iLocalCount
                    Case Else
                        ' iTotalCount runs across all NPAs, so gateway rule indexes do not
                        ' restart at 0 for each NPA.
                        For f As Integer = 0 To UBound(arrLocalTable, 2)
                            If InStr(arrLocalTable(2, f), ",") <> 0 Then
                                ' Each column becomes one indexed gateway row directly, with no
                                ' length-based chunking.
                                strFileCache = strFileCache & OutputBuilder.FormatOutput(iTotalCount, strGWType, arrLocalTable(0, f), arrLocalTable(1, f), "[" & arrLocalTable(2, f) & "]", strExtAccessNum, strCallerID, "Local", strNamePrefix)
                            Else
                                strFileCache = strFileCache & OutputBuilder.FormatOutput(iTotalCount, strGWType, arrLocalTable(0, f), arrLocalTable(1, f), arrLocalTable(2, f), strExtAccessNum, strCallerID, "Local", strNamePrefix)
                            End If
                            iTotalCount = iTotalCount + 1
                        Next
                End Select

                ' The exchange set is keyed by exchange alone, so clearing it stops an exchange
                ' from one area code being skipped as a duplicate in the next.
                aryExchanges.Clear()
                ' Each NPA adds "(\+1NPA(...))|". The trailing "|" is trimmed after the loop.
                strRawFileCache = strRawFileCache & "(\+1" & npa & "(" & Left(strRawNPACache, InStrRev(strRawNPACache, "|") - 1) & "))|"
                iTotalLocal = iTotalLocal + iLocalCount
            Next

            ' Drops the trailing "|" and the ")" just before it, and the "^" … ")" wrapping restores
            ' the ")". For "(\+1425(A))|(\+1206(B))|" the raw file (not written for JSON) and the
            ' stored ruleset get "^(\+1425(A))|(\+1206(B))".
            strRawFileCache = Left(strRawFileCache, InStrRev(strRawFileCache, "|") - 2)
            If strGWType <> "JSON" Then
                CombinedRawFile.WriteLine("^" & strRawFileCache & ")")
            End If
            If strGWType = "AudioCodes" Or strGWType = "Cisco" Then
                ' For these two gateway types the stored ruleset is then rewritten so that three
                ' digits, "))|((" and three more digits collapse into the first group, a "|" and
                ' the second group. For example, "123))|((456" becomes "123|456". The raw file has
                ' already been written from the unmodified text.
                strRawFileCache = Regex.Replace(strRawFileCache, "(\d{3})\)\)\|\(\((\d{3})", "$1|$2")
            End If

            ' The prefix cache is written only when the calling-area XML was freshly fetched. It
            ' stores the rebuilt XML, the compressed ruleset and the OCN.
            If bMissing = True Then
                strSQL = "INSERT INTO NANPA_Prefix (Prefix, City, StateProv, Ruleset, XMLData, LastUpdate, OCN) " &
                         "VALUES (@Prefix, @City, @StateProv, COMPRESS(@Ruleset), COMPRESS(@XMLData), @LastUpdate, @OCN) " &
                         "ON DUPLICATE KEY UPDATE City = @City, StateProv = @StateProv, Ruleset = COMPRESS(@Ruleset), XMLData = COMPRESS(@XMLData), LastUpdate = @LastUpdate, OCN = @OCN;"
                Command = New MySqlCommand(strSQL, DBO)
                Command.Parameters.AddWithValue("@Prefix", strInputNPA & strInputNXX)
                Command.Parameters.AddWithValue("@City", strCity)
                Command.Parameters.AddWithValue("@StateProv", strStateProv)
                Command.Parameters.AddWithValue("@Ruleset", "^" & strRawFileCache & ")")
                Command.Parameters.AddWithValue("@XMLData", xmlNANPAFinal.InnerXml)
                Command.Parameters.AddWithValue("@LastUpdate", DateTime.Now.ToString("yyyy-MM-dd"))
                Command.Parameters.AddWithValue("@OCN", strOCN)
                objResult = Command.ExecuteNonQuery

                strSQL = "INSERT INTO NANPA_LEC (OCN, LECName) " &
                         "VALUES (@OCN, @LECName) " &
                         "ON DUPLICATE KEY UPDATE LECName = @LECName;"
                ' The LEC name is upserted by OCN, so it always reflects the most recent fetch.
                Command = New MySqlCommand(strSQL, DBO)
                Command.Parameters.AddWithValue("@OCN", strOCN)
                Command.Parameters.AddWithValue("@LECName", strLECName)
                objResult = Command.ExecuteNonQuery
            End If

            'Initiate the final PS Script portion (relies on data from the entire NPA)
            Select Case strGWType
                Case "MSTeams"
                    ' The last pending chunk is flushed before the whole script is assembled.
                    ' strNXXListB is then reused to hold the finished script text.
                    strLocalRoutes = strLocalRoutes & PSBuilder.BuildPSOnlineLocalRoute(strNamePrefix, iCSCombinedCount, strCity, strStateProv, strNXXListB, strSimpleRules, strNPANXX, strCopyright)
                    strNXXListB = BuildTeamsPS(strCombinedFileName, strNamePrefix, strCity, strCountryName, strCountryID, strlocalNormRules, strLocalRoutes, bNANPA)
                    CombinedFile.WriteLine(strNXXListB)
                    CombinedFile.Close()
                    ' Signing happens after Close so the complete file is on disk.
                    FunctionHelper.SignScript(strFullFolderName, strCombinedFileName)
                    strDownloadLink = "<B><A class='buttonlink' HREF='" & Server.HtmlEncode(strFileName & "/" & strCombinedFileName) & "'>DOWNLOAD " & Server.HtmlEncode(strCombinedFileName) & "</A></B><BR>"
                Case "Skype4B"
                    strFileCache = strFileCache & PSBuilder.BuildPSLocalRoute(strNamePrefix, iCSCombinedCount, strCity, strStateProv, strNXXListB, strExtAccessNum, strNPANXX, strOutboundTransRuleSuffix, strSimpleRules, strSIPTrunk, strBlockCallID, strBlockCallIDRepl, b7Digit, strCopyright)
                    ' Assigned just before BuildLyncPS, so this page-level field holds this
                    ' pattern while the script is built.
                    strInternationalRoute = "[2-9]\d{5,14}" ' This makes an app expectation I do not like.
                    strNXXListB = BuildLyncPS(strCombinedFileName, strNamePrefix, strCity, strStateProv, strExtAccessNum, strFileCache, bNANPA)
                    CombinedFile.WriteLine(strNXXListB)
                    CombinedFile.Close()
                    FunctionHelper.SignScript(strFullFolderName, strCombinedFileName)
                    strDownloadLink = "<B><A class='buttonlink' HREF='" & Server.HtmlEncode(strFileName & "/" & strCombinedFileName) & "'>DOWNLOAD " & Server.HtmlEncode(strCombinedFileName) & "</A></B><BR>"
                Case "AudioCodes"
                    ' Gateway rows are wrapped in a NumberMapIp2Tel table section, with a FORMAT
                    ' line that lists the column order.
                    strFileCache = "[ NumberMapIp2Tel ]" & vbCrLf & vbCrLf & "FORMAT NumberMapIp2Tel_Index = NumberMapIp2Tel_ManipulationName, " &
                    "NumberMapIp2Tel_DestinationPrefix, NumberMapIp2Tel_SourcePrefix, NumberMapIp2Tel_SourceAddress, NumberMapIp2Tel_SrcHost, " &
                    "NumberMapIp2Tel_DestHost, NumberMapIp2Tel_NumberType, NumberMapIp2Tel_NumberPlan, " &
                    "NumberMapIp2Tel_RemoveFromLeft, NumberMapIp2Tel_RemoveFromRight, NumberMapIp2Tel_LeaveFromRight, " &
                    "NumberMapIp2Tel_Prefix2Add, NumberMapIp2Tel_Suffix2Add, NumberMapIp2Tel_IsPresentationRestricted, " &
                    "NumberMapIp2Tel_SrcIPGroupName;" & vbCrLf & strFileCache & vbCrLf & "[ \NumberMapIp2Tel ]"
                    CombinedFile.WriteLine(strFileCache)
                    ' The text formats are linked through download.aspx, while the .ps1 scripts
                    ' are linked directly.
                    strDownloadLink = "<B><A class='buttonlink' HREF='" & Server.HtmlEncode("download.aspx?file=" & strFileName & "/" & strCombinedFileName) & "'>DOWNLOAD " & Server.HtmlEncode(strCombinedFileName) & "</A></B><BR>"
                    CombinedFile.Close()
                Case "Cisco"
                    CombinedFile.WriteLine(strFileCache)
                    strDownloadLink = "<B><A class='buttonlink' HREF='" & Server.HtmlEncode("download.aspx?file=" & strFileName & "/" & strCombinedFileName) & "'>DOWNLOAD " & Server.HtmlEncode(strCombinedFileName) & "</A></B><BR>"
                    CombinedFile.Close()
                Case "JSON"
                    ' The last route chunk closes the route array with "]," and the Left calls
                    ' remove the trailing comma from the other two caches before JSONQueryAPI
                    ' reads them.
                    strJSONRouteCache &= "{""pattern"": ""^\+1(" & strNXXListB & ")""}],"
                    If b7Digit = False Then strJSONTransRuleCache &= "{""pattern"": ""^\+1(" & strNXXListB & ")"",""translation"": ""$1""},"
                    strJSONNormRuleCache = Left(strJSONNormRuleCache, Len(strJSONNormRuleCache) - 1)
                    strJSONTransRuleCache = Left(strJSONTransRuleCache, Len(strJSONTransRuleCache) - 1)
                    Response.Write(JSONQueryAPI(strCity, strCountryName, bNANPA))
                Case "RawRegEx"
                    ' The link points to the raw regex file, even though its label shows the
                    ' combined file name.
                    strDownloadLink = "<B><A class='buttonlink' HREF='" & Server.HtmlEncode("download.aspx?file=" & strFileName & "/" & strRawFileName) & "'>DOWNLOAD " & Server.HtmlEncode(strCombinedFileName) & "</A></B><BR>"
                    CombinedFile.Close()
            End Select

            ' The raw file is open for every non-JSON type, so it is closed here whatever the
            ' gateway.
            If strGWType <> "JSON" Then
                'close the raw file
                CombinedRawFile.Close()
            End If

            aryNPAs = Nothing
            aryExchanges = Nothing
            ' The page-level writer is set to Nothing after use, so a later build starts with no
            ' writer.
            CombinedFile = Nothing
            CombinedRawFile = Nothing
            xmlNANPA = Nothing
            arrNPAs = Nothing

            'Update information into the database so it will appear on the Recent Submissions page.
            strSQL = "UPDATE Rulesets SET CountryID=@CountryID,City=@City,StateProv=@StateProv,CustomRule=@CustomRule,Ruleset=COMPRESS(@Ruleset) " &
                     "WHERE ID=@RulesetID;"
            ' For country ID "NN" the ruleset row is deleted instead of updated. The unused
            ' parameters do no harm to the DELETE.
            If strCountryID = "NN" Then strSQL = "DELETE FROM Rulesets WHERE ID = @RulesetID;"
            Command = New MySqlCommand(strSQL, DBO)
            Command.Parameters.AddWithValue("@CountryID", strCountryID)
            Command.Parameters.AddWithValue("@City", strCity)
            Command.Parameters.AddWithValue("@StateProv", strStateProv)
            Command.Parameters.AddWithValue("@CustomRule", strCustomRule)
            ' The Rulesets row stores the same "^…)" text as NANPA_Prefix, including the merged
            ' form for AudioCodes and Cisco.
            Command.Parameters.AddWithValue("@Ruleset", "^" & strRawFileCache & ")")
            Command.Parameters.AddWithValue("@RulesetID", iRuleSetID)
            objResult = Command.ExecuteNonQuery

            If strGWType <> "JSON" Then
                Dim dEndTime As DateTime = DateTime.Now
                ' Ticks are 100-nanosecond units, so dividing by 10,000,000 gives seconds. For
                ' example, 25,000,000 ticks formats as "2.500".
                Dim tsProcessTime As String = FormatNumber((dEndTime.Ticks - dStartTime.Ticks) / 10000000, 3)
                strMessage = strMessage & "<P>Ruleset build completed!</P><P style='margin-top: 17px; margin-bottom: 17px'>" & strDownloadLink & "</P> "

                If strGWType = "Skype4B" Then
                    strMessage = strMessage & "<P><a href='https://docs.example/2012/01/complete-guide-to-lync-optimizer.html' target='_blank'>Usage Instructions</A><P>"
                ElseIf strGWType = "MSTeams" Then
                    strMessage = strMessage & "<P><a href='https://docs.example/2020/02/almeria-for-teams-guide.html' target='_blank'>Usage Instructions</A><P>"
                End If

                ' The address is HTML-encoded before it is shown, like every other user-supplied
                ' value written to the page.
                If strEmail <> "" Then strMessage = strMessage & "<P>You will be notified at <strong>" & Server.HtmlEncode(strEmail) & "</strong> when there are any changes to the dial plan.</P>"
                ' The footer and data-source attribution close every HTML response, so they stay
                ' last.
                strMessage = strMessage & strHTMLFooter & "<p style='font-size: small;'>North American raw NPA/NXX data provided by <A style='font-weight: normal;' HREF='https://www.localcallingguide.com' target='_blank'>www.localcallingguide.com</A></p>"

                Response.Write(strMessage)
            End If
        End If
    End Sub
#End Region


End Class
