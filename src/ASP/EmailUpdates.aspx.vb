Imports MySqlConnector
Imports System.Configuration
Imports System.Text.RegularExpressions
Imports System.Collections.Specialized
Imports MimeKit
Imports MailKit.Net.Smtp

Namespace ASP
Public Class emailupdates_aspx
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Page-level fields act as shared scratch state for CreateRegEx and the script builders.
    ''' Render calls CreateRegEx once per selected ruleset on the same page instance, so any cache
    ''' or counter here carries over from the previous ruleset unless CreateRegEx resets it first.
    ''' </summary>
    Dim strUserID, strCountryID, strNPA, strNXX, strNPANXX, strGWType, strOCN, strLECName, strBlockPrem, strEmail, strRawFileCache As String
    Dim strNamePrefix, strFileCache, strCallerID As String
    Dim strLocalRange1, strLocalRange2, strLocalRange3, strNormRange1, strNormRange2, strNormRange3 As String
    Dim strLocalMultiRange2, strLocalMultiRange3, strNormMultiRange2, strNormMultiRange3, strLocal2DigitRange, strNorm2DigitRange As String
#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' RS, strSQL and RawFile are typed Object, so every call made through them is late bound and
    ''' resolved at run time.
    ''' </summary>
    Dim strBlockIDNormRule, strBlockIDTransRule, strBlockCallIDPattern, strOutboundTransRuleSuffix As String, RawFile, RS, strSQL As Object
#Enable Warning IDE1006 ' Naming Styles
    Dim strLocalFileCache, strNormLocalFileCache, strLyncFileCache, strTempFileCache, strTempRawFileCache As String
    Dim Command, objCityinXML, objStateinXML, objRecord, objRoot, objData, objNXXRoot, objNXXRecord, objAllNXXinXML, objNPAinXML, objNXXinXML As Object
    Dim strLocalNXX, strAllNXX, strLeft, strRight As String, dirLocalList, dirAllNXX, Elem As Object
    Dim iPrefix1, iPrefix2, iPrefix3, iLocalCount, iNormLocalCount, iCSCombinedCount, iTotalCount, iTotalLocal, iPos, x As Integer
    ''' <summary>
    ''' Two-dimensional caches with three rows in the first dimension and one column per generated
    ''' pattern in the second. They are re-dimensioned for each area code inside CreateRegEx before
    ''' any range builder writes to them.
    ''' </summary>
    Dim arrLocalCache(0, 0), arrNormCache(0, 0) As Object
    Dim bLocalDialing, bNANPA, bNewLocalNXXFile, bNewNPAFile As Boolean
    Dim xmlText As Object
    ''' <summary>
    ''' Connection-string pieces: the configured template, plus the four environment values that are
    ''' substituted into it.
    ''' </summary>
    Dim connectionStringTemplate As String
    Dim dbServer As String
    Dim dbDatabase As String
    Dim dbUsername As String
    Dim dbPassword As String
    Dim connectionString As String

    ''' <summary>
    ''' The connection string is built once per page instance. The "AlmeRiaDB" template holds
    ''' positional placeholders {0} to {3}, filled in order with server, database, user name and
    ''' password. An unset environment variable yields Nothing, which String.Format inserts as an
    ''' empty string.
    ''' </summary>
    Sub New()
        connectionStringTemplate = ConfigurationManager.ConnectionStrings("AlmeRiaDB").ConnectionString

        ' Load environment variables at runtime based on the environment (dev versus prod), this differes
        ' when run locally using Visual Studio versus in Docker or Azure App Service.
        dbServer = System.Environment.GetEnvironmentVariable("DB_SERVER")
        dbDatabase = System.Environment.GetEnvironmentVariable("DB_DATABASE")
        dbUsername = System.Environment.GetEnvironmentVariable("DB_USERNAME")
        dbPassword = System.Environment.GetEnvironmentVariable("DB_PASSWORD")

        ' Initialize the connection string
        connectionString = String.Format(connectionStringTemplate, dbServer, dbDatabase, dbUsername, dbPassword)
    End Sub

    ''' <summary>
    ''' Builds the local-calling dialing rules for one NPA-NXX. It reads the prefix's local-calling
    ''' XML from the NANPA_Prefix cache or the remote feed, walks every local area code's NXXs digit
    ''' by digit, and formats the patterns for the gateway type. It returns a two-element array: the
    ''' gateway text, and the raw regex body without its leading "^" and final ")". A feed failure
    ''' while loading an area code returns {"ERROR-INVALID","ERROR-INVALID"}, and Render checks
    ''' element 0 for that value.
    ''' </summary>
    Function CreateRegEx(ByVal strRulesetID As String, ByVal strInputNPA As String, ByVal strInputNXX As String, ByVal strCity As String, ByVal strStateProv As String, ByVal strNamePrefix As String, ByVal strGWType As String, ByVal strExtAccessNum As String, ByVal bSIPTrunk As Boolean, ByVal b7Digit As Boolean, ByVal strBlockCallID As String, ByVal strBlockCallIDCode As String, ByVal strBlockCallIDRepl As String)
        Dim dbconn As New MySqlConnection(connectionString)
        Dim LastUpdate As Date
        Dim NPALastUpdate As Date
        dbconn.Open()
        b7Digit = False
        ' A SortedDictionary, so the local area codes are visited in ascending string order, for
        ' example "416", "647", "905". The key and the value are the same NPA.
        Dim dictLocalRate As New SortedDictionary(Of String, String)
        ' Holds the set of local NXX codes for the area code being processed. It is cleared at the
        ' end of each area-code pass so that codes from one NPA never leak into the next.
        Dim objLocalNXX As New StringDictionary
        ' The first document holds the parsed local-calling data. The second is a trimmed copy,
        ' containing only npa/nxx pairs plus rc/region for the input prefix, which is compressed
        ' into NANPA_Prefix when the data was freshly fetched.
        Dim xmlLocalPrefixDoc As New Xml.XmlDocument
        Dim xmlLocalPrefixDoc2 As New Xml.XmlDocument


        ' The cache row key is NPA and NXX concatenated, so "905" and "555" look up "905555". The
        ' XML is stored compressed and is uncompressed in the query.
        strSQL = "SELECT CAST(UNCOMPRESS(XMLData) AS VARCHAR(400000)) as XMLData,LastUpdate FROM NANPA_Prefix WHERE Prefix = @Prefix"
        Command = New MySqlCommand(strSQL, dbconn)
        Command.Parameters.AddWithValue("@Prefix", strInputNPA & strInputNXX)
        RS = Command.ExecuteReader
        If RS.HasRows Then
            While RS.Read
                ' If LastUpdate is NULL or does not parse, the variable keeps Date.MinValue. The
                ' age test below then far exceeds 14 days and forces a refresh.
                If Not IsDBNull(RS.Item("LastUpdate")) Then
                    Date.TryParse(RS.Item("LastUpdate"), LastUpdate)
                End If
                ' Cached data older than 14 days is refetched. For example, a row updated 20 days
                ' ago gives DateDiff = 20, which is greater than 14, so the feed is called. VB's
                ' Or evaluates both operands.
                If DateDiff(DateInterval.Day, LastUpdate, Now()) > 14 Or IsNothing(RS.Item("XMLData")) Then
                    xmlLocalPrefixDoc = FunctionHelper.GetXMLDataFromURL("http://www.localcallingguide.com/xmllocalprefix.php?npa=" & strInputNPA & "&nxx=" & strInputNXX)
                    ' When the fetch gives nothing back, the stale cached XML is used instead, and
                    ' the flag stays False so the cache row is not rewritten.
                    If IsNothing(xmlLocalPrefixDoc) Then
                        xmlLocalPrefixDoc = New Xml.XmlDocument
                        xmlLocalPrefixDoc.LoadXml(RS.Item("XMLData"))
                        bNewLocalNXXFile = False
                    Else
                        ' Starts the skeleton root/lca-data in the storage document. Prefix
                        ' entries are appended to objData later, in the area-code loop, and the
                        ' result is saved only because bNewLocalNXXFile is True.
                        objRoot = xmlLocalPrefixDoc2.CreateElement("root")
                        xmlLocalPrefixDoc2.AppendChild(objRoot)
                        objData = xmlLocalPrefixDoc2.CreateElement("lca-data")
                        objRoot.appendChild(objData)
                        bNewLocalNXXFile = True
                    End If
                Else
                    ' The cache is fresh: parse it directly and skip the write-back.
                    xmlLocalPrefixDoc.LoadXml(RS.Item("XMLData"))
                    bNewLocalNXXFile = False
                End If
            End While
        Else
            ' No cache row exists, so the XML is loaded straight from the feed and the storage
            ' copy is always marked for insertion.
            xmlLocalPrefixDoc.Load("http://www.localcallingguide.com/xmllocalprefix.php?npa=" & strInputNPA & "&nxx=" & strInputNXX)
            If IsNothing(xmlLocalPrefixDoc) Then
                Response.Write("XML Load Failed while accessing http://www.localcallingguide.com/xmllocalprefix.php?npa=" & strInputNPA & "&nxx=" & strInputNXX)
                Response.Write("<br><br>Error accessing raw telephony data source.  Please try again later.")
                dbconn.Close()
                Return Nothing
            Else
                bNewLocalNXXFile = True
                objRoot = xmlLocalPrefixDoc2.CreateElement("root")
                xmlLocalPrefixDoc2.AppendChild(objRoot)
                objData = xmlLocalPrefixDoc2.CreateElement("lca-data")
                objRoot.appendChild(objData)
            End If
        End If
        RS.Close()
        ' Gathers every npa element under the local prefixes. The dictionary check removes
        ' duplicates, because each local NXX repeats its NPA.
        dirLocalList = xmlLocalPrefixDoc.DocumentElement.SelectNodes("lca-data/prefix/npa")
        For Each Elem In dirLocalList
            strNPA = Elem.InnerText
            If dictLocalRate.ContainsKey(strNPA) = False Then
                dictLocalRate.Add(strNPA, strNPA)
            End If
        Next

        ' When the ruleset has no city or state, both are taken from the input prefix's own entry
        ' (its rc and region elements). They are then written back to that ruleset's row on a
        ' second connection.
        If strCity = "" Or strStateProv = "" Then
            strCity = xmlLocalPrefixDoc.DocumentElement.SelectSingleNode("lca-data/prefix[npa='" & strInputNPA & "'][nxx='" & strInputNXX & "']/rc").InnerText
            strStateProv = xmlLocalPrefixDoc.DocumentElement.SelectSingleNode("lca-data/prefix[npa='" & strInputNPA & "'][nxx='" & strInputNXX & "']/region").InnerText
            strSQL = "UPDATE Rulesets SET City = @City, StateProv = @StateProv WHERE ID = @ID"
            Dim dbconn1 = New MySqlConnection(connectionString)
            dbconn1.Open()
            Command = New MySqlCommand(strSQL, dbconn1)
            Command.Parameters.AddWithValue("@City", strCity)
            Command.Parameters.AddWithValue("@StateProv", strStateProv)
            Command.Parameters.AddWithValue("@ID", strRulesetID)
            Command.ExecuteNonQuery()
            dbconn1.Close()
        End If
        ' Example: "Coeur d'Alene: North" becomes "Coeur dAlene- North". The cleaned city is what
        ' goes into the stored XML and the database.
        strCity = Replace(strCity, ":", "-")
        strCity = Replace(strCity, "'", "")

        ' A block-caller-ID dial code containing * or # gets a leading backslash so it can sit in
        ' a regex. For example, "*67" becomes "\*67", while "1167" is used as is.
        If strBlockCallIDCode <> "" Then
            If InStr(strBlockCallIDCode, "*") Or InStr(strBlockCallIDCode, "#") Then
                strBlockCallIDPattern = "\" & strBlockCallIDCode
            Else
                strBlockCallIDPattern = strBlockCallIDCode
            End If
            ' strOutboundTransRuleSuffix is a page field, not a parameter, and BuildCS7DigitRules
            ' reads it directly. It must therefore be set here before the area-code loop calls
            ' that builder. With a block code, the suffix also accepts ";callerid=block" before
            ' the end anchor.
            strOutboundTransRuleSuffix = "(;ext=\d+|;callerid=block)?$"
        Else
            strOutboundTransRuleSuffix = "(;ext=\d+)?$"
            strBlockCallIDCode = ""
            strBlockCallIDPattern = ""
            strBlockCallIDRepl = ""
        End If
        ' Resets the output caches and counters, because these fields survive from the previous
        ' ruleset processed in the same Render loop.
        strLocalFileCache = ""
        strNormLocalFileCache = ""
        strRawFileCache = ""
        strFileCache = ""
        strLyncFileCache = ""
        strTempFileCache = ""
        iTotalCount = 0
        iTotalLocal = 0
        ' Numbers the combined "-Local-N" routes and starts at 1. It increases each time a batch
        ' of area codes is flushed.
        iCSCombinedCount = 1

        ' The outer pass runs once per local area code. The field strNPA is reused as the loop
        ' variable, so after the loop it holds the last NPA visited.
        For Each strNPA In dictLocalRate.Values
            strLocalRange3 = ""
            strLocalMultiRange2 = ""
            strLocalMultiRange3 = ""
            strNormRange3 = ""
            strNormMultiRange2 = ""
            strNormMultiRange3 = ""
            strLocalFileCache = ""
            strTempRawFileCache = ""
            strNormLocalFileCache = ""
            ' Re-dimensioning without Preserve discards the previous area code's patterns and
            ' leaves three rows with a single column.
            ReDim arrLocalCache(2, 0)
            ReDim arrNormCache(2, 0)
            Dim NPARecord = New Xml.XmlDocument
            Dim NPARecord2 = New Xml.XmlDocument

            ' The per-NPA list of all existing NXX codes follows the same cache pattern as the
            ' prefix data: it is refetched when older than 14 days, or fetched when no row exists.
            strSQL = "SELECT CAST(UNCOMPRESS(XMLData) AS VARCHAR(400000)) as XMLData, LastUpdate FROM NANPA_NPA WHERE NPA=@NPA"
            Command = New MySqlCommand(strSQL, dbconn)	'Open Command
            Command.Parameters.AddWithValue("@NPA", strNPA)
            RS = Command.ExecuteReader
            If RS.HasRows Then
                While RS.Read
                    If Not IsDBNull(RS.Item("LastUpdate")) Then
                        Date.TryParse(RS.Item("LastUpdate"), NPALastUpdate)
                    End If
                    If DateDiff("d", NPALastUpdate, Now()) > 14 Or IsNothing(RS.Item("XMLData")) Then

                        Try
                            ' A failed load aborts the whole ruleset. The shared connection is
                            ' closed first, and the error pair is returned so that Render skips
                            ' this ruleset without emailing.
                            NPARecord.Load("http://www.localcallingguide.com/xmlprefix.php?npa=" & strNPA)	'All non-local areacodes in the same LATA
                        Catch
                            Response.Write("ERROR PULLING PREFIX DATA FROM http://www.localcallingguide.com/xmlprefix.php?npa=" & strNPA & "<BR>")
                            Response.Flush()
                            dbconn.Close()
                            Return New Object() {"ERROR-INVALID", "ERROR-INVALID"}
                        End Try
                        If IsNothing(NPARecord) Then
                            NPARecord2.LoadXml(RS.Item("XMLData"))
                            bNewNPAFile = False
                        Else
                            bNewNPAFile = True
                            ' Rebuilds a minimal document of the form root/prefixdata/nxx, with
                            ' one prefixdata element per NXX, for example
                            ' <root><prefixdata><nxx>201</nxx></prefixdata>…</root>. It is later
                            ' stored compressed and read back with the same XPath.
                            objNXXRoot = NPARecord2.CreateElement("root")
                            NPARecord2.AppendChild(objNXXRoot)
                            dirAllNXX = NPARecord.DocumentElement.SelectNodes("prefixdata/nxx")
                            ' Only the extracted node list is needed from here on, so the full
                            ' feed document is released.
                            NPARecord = Nothing
                            For Each Elem In dirAllNXX
                                strAllNXX = Elem.InnerText
                                objNXXRecord = NPARecord2.CreateElement("prefixdata")
                                objNXXRoot.appendChild(objNXXRecord)
                                objAllNXXinXML = NPARecord2.CreateElement("nxx")
                                objAllNXXinXML.InnerText = strAllNXX
                                objNXXRecord.appendChild(objAllNXXinXML)
                            Next
                        End If
                    Else
                        NPARecord2.LoadXml(RS.Item("XMLData"))	'Load from database source file
                        bNewNPAFile = False
                    End If
                End While

            Else
                Try
                    NPARecord.Load("http://www.localcallingguide.com/xmlprefix.php?npa=" & strNPA)	'All non-local areacodes in the same LATA
                Catch
                    Response.Write("ERROR PULLING PREFIX DATA FROM http://www.localcallingguide.com/xmlprefix.php?npa=" & strNPA & "<BR>")
                    Response.Flush()
                    dbconn.Close()
                    Return New Object() {"ERROR-INVALID", "ERROR-INVALID"}
                End Try
                If IsNothing(NPARecord) Then
                    Response.Write("XML Load Failed")
                    dbconn.Close()
                    Exit Function
                Else
                    bNewNPAFile = True
                    dirAllNXX = NPARecord.DocumentElement.SelectNodes("prefixdata/nxx")
                    objNXXRoot = NPARecord2.CreateElement("root")
                    NPARecord2.AppendChild(objNXXRoot)
                    For Each Elem In dirAllNXX
                        strAllNXX = Elem.InnerText
                        objNXXRecord = NPARecord2.CreateElement("prefixdata")
                        objNXXRoot.appendChild(objNXXRecord)
                        objAllNXXinXML = NPARecord2.CreateElement("nxx")
                        objAllNXXinXML.InnerText = strAllNXX
                        objNXXRecord.appendChild(objAllNXXinXML)
                    Next
                End If
            End If

            RS.Close()
            ' Upserts the rebuilt NPA document. On a duplicate key only XMLData and LastUpdate
            ' change, so the CountryID and Region written by the first insert remain. If the
            ' fields are Nothing, they are replaced with empty strings.
            If bNewNPAFile = True Then
                strSQL = "INSERT INTO NANPA_NPA (NPA,CountryID,Region,XMLData,LastUpdate) VALUES (@NPA,@CountryID,@Region,COMPRESS(@XMLData),@LastUpdate) ON DUPLICATE KEY UPDATE XMLData = COMPRESS(@XMLData), LastUpdate=@LastUpdate;"
                Command = New MySqlCommand(strSQL, dbconn)
                Command.Parameters.AddWithValue("@NPA", strNPA)
                Command.Parameters.AddWithValue("@CountryID", If(strCountryID, ""))
                Command.Parameters.AddWithValue("@Region", If(strStateProv, ""))
                Command.Parameters.AddWithValue("@XMLData", NPARecord2.InnerXml)
                Command.Parameters.AddWithValue("@LastUpdate", Date.Now.ToString("yyyy-MM-dd"))
                RS = Command.ExecuteNonQuery
            End If
            ' dictAllNXX is the set of every NXX that exists in this area code, local or not. It
            ' is handed to the range builders along with the local set.
            dirAllNXX = NPARecord2.DocumentElement.SelectNodes("prefixdata/nxx")
            Dim dictAllNXX As New StringDictionary
            For Each Elem In dirAllNXX
                strAllNXX = Elem.InnerText
                If dictAllNXX.ContainsKey(strAllNXX) = False Then
                    dictAllNXX.Add(strAllNXX, strAllNXX)
                End If
            Next

            ' Selects only the NXXs of the current area code that are local to the input prefix,
            ' for example "lca-data/prefix[npa='905']/nxx".
            strLocalNXX = "lca-data/prefix[npa='" & strNPA & "']/nxx"
            dirLocalList = xmlLocalPrefixDoc.DocumentElement.SelectNodes(strLocalNXX)
            For Each Elem In dirLocalList
                strNXX = Elem.InnerText
                ' Each NXX is counted once. Its first appearance is also copied into the storage
                ' document when that document is being rebuilt.
                If objLocalNXX.ContainsKey(strNXX) = False Then
                    objLocalNXX.Add(strNXX, strNXX)
                    If bNewLocalNXXFile = True Then
                        objRecord = xmlLocalPrefixDoc2.CreateElement("prefix")
                        objData.appendChild(objRecord)
                        objNPAinXML = xmlLocalPrefixDoc2.CreateElement("npa")
                        objNPAinXML.InnerText = strNPA
                        objRecord.appendChild(objNPAinXML)
                        objNXXinXML = xmlLocalPrefixDoc2.CreateElement("nxx")
                        objNXXinXML.InnerText = strNXX
                        objRecord.appendChild(objNXXinXML)
                        ' The city and region elements are attached only to the entry matching the
                        ' input NPA-NXX. The comparison is numeric, so "905" and "0905" would
                        ' match.
                        If CInt(strNPA) = CInt(strInputNPA) And CInt(strNXX) = CInt(strInputNXX) Then
                            objCityinXML = xmlLocalPrefixDoc2.CreateElement("rc")
                            objCityinXML.InnerText = strCity
                            objRecord.appendChild(objCityinXML)
                            objStateinXML = xmlLocalPrefixDoc2.CreateElement("region")
                            objStateinXML.InnerText = strStateProv
                            objRecord.appendChild(objStateinXML)
                        End If
                    End If
                End If
            Next

            ' Enumerates all NXX codes 200 through 999 as three digits. The first digit starts at
            ' 2 because NANP central-office codes begin with 2–9. The key is built by string
            ' concatenation, for example 2 & 0 & 1 gives "201".
            iLocalCount = 0
            iNormLocalCount = 0
            iPrefix1 = 2    'AreaCode 
            Do
                strLocalRange2 = ""
                strLocal2DigitRange = ""
                strNormRange2 = ""
                strNorm2DigitRange = ""
                iPrefix2 = 0    'Prefix Range 1                    
                Do
                    strLocalRange1 = ""
                    iPrefix3 = 0    '3rd Digit Range
                    Do
                        ' The third-digit range collects each digit whose full code is local. For
                        ' example, if only 201, 203 and 204 are local under "20", AddToRange is
                        ' called for 1, 3 and 4 in that order.
                        If objLocalNXX.ContainsKey(iPrefix1 & iPrefix2 & iPrefix3) = True Then
                            strLocalRange1 = AddToRange(strLocalRange1, iPrefix3)
                        End If
                        iPrefix3 += 1 'Build 3rd digit rule
                    Loop Until iPrefix3 = 10
                    ' The normalization variant starts from the same third-digit range as the
                    ' local variant.
                    strNormRange1 = strLocalRange1

                    ' After each block of ten codes, the block's range, the running second-level
                    ' strings, the cache array and its count are all handed to Build10LevelRange.
                    ' The normalization set is processed only when b7Digit is True.
                    Build10LevelRange(strLocalRange1, strLocalRange2, strLocalMultiRange3, strLocal2DigitRange, arrLocalCache, iLocalCount, dictAllNXX, strNPA, iPrefix1, iPrefix2, strGWType, b7Digit)
                    If b7Digit = True Then Build10LevelRange(strNormRange1, strNormRange2, strNormMultiRange3, strNorm2DigitRange, arrNormCache, iNormLocalCount, dictAllNXX, strNPA, iPrefix1, iPrefix2, strGWType, True)
                    iPrefix2 += 1
                Loop Until iPrefix2 = 10
                ' Runs after all ten second digits for one first digit; iPrefix2 equals 10 at this
                ' point. It folds the hundred-block into the third-level strings.
                Build100LevelRange(strLocalRange2, strLocalRange3, strLocalMultiRange2, strLocal2DigitRange, arrLocalCache, iLocalCount, dictAllNXX, strNPA, iPrefix1, iPrefix2, strGWType, b7Digit)
                If b7Digit = True Then Build100LevelRange(strNormRange2, strNormRange3, strNormMultiRange2, strNorm2DigitRange, arrNormCache, iNormLocalCount, dictAllNXX, strNPA, iPrefix1, iPrefix2, strGWType, True)
                iPrefix1 += 1	'AreaCode 
            Loop Until iPrefix1 = 10
            ' Final per-area-code stage. It receives the accumulated multi-range strings and the
            ' count for the whole 200–999 sweep.
            BuildFinalRange(strLocalRange3, strLocalMultiRange2, strLocalMultiRange3, iLocalCount, arrLocalCache, strNPA, strGWType)
            If b7Digit = True Then BuildFinalRange(strNormRange3, strNormMultiRange2, strNormMultiRange3, iNormLocalCount, arrNormCache, strNPA, strGWType)

            ' Each column of the cache becomes one pattern. A third-row value containing a comma
            ' is wrapped in brackets, so "3,5" is passed as "[3,5]". Every entry is formatted
            ' twice: once for the gateway, and once in "Raw" form for the stored regex.
            For x = 0 To UBound(arrLocalCache, 2)
                If InStr(arrLocalCache(2, x), ",") Then
                    strLocalFileCache = strLocalFileCache & FormatOutput(x, strGWType, arrLocalCache(0, x), arrLocalCache(1, x), "[" & arrLocalCache(2, x) & "]", strExtAccessNum, strCallerID, "Local", strNamePrefix)
                    strTempRawFileCache = strTempRawFileCache & FormatOutput(x, "Raw", arrLocalCache(0, x), arrLocalCache(1, x), "[" & arrLocalCache(2, x) & "]", strExtAccessNum, strCallerID, "Local", strNamePrefix)
                Else
                    strLocalFileCache = strLocalFileCache & FormatOutput(x, strGWType, arrLocalCache(0, x), arrLocalCache(1, x), arrLocalCache(2, x), strExtAccessNum, strCallerID, "Local", strNamePrefix)
                    strTempRawFileCache = strTempRawFileCache & FormatOutput(x, "Raw", arrLocalCache(0, x), arrLocalCache(1, x), arrLocalCache(2, x), strExtAccessNum, strCallerID, "Local", strNamePrefix)

                End If
            Next
            ' For Microsoft gateways, everything up to the last "|" is kept and the NPA is
            ' prepended. For example, "a|b|" becomes "(905(a|b))". InStrRev returns 0 when no "|"
            ' is present, and Left would then be asked for length -1, which raises an error.
            If strGWType = "Lync" Or strGWType = "Skype4B" Or strGWType = "S4BOnline" Or strGWType = "MSTeams" Then
                strLocalFileCache = "(" & strNPA & "(" & Left(strLocalFileCache, InStrRev(strLocalFileCache, "|") - 1) & "))"
            End If

            If b7Digit = True Then
                For x = 0 To UBound(arrNormCache, 2)
                    If InStr(arrNormCache(2, x), ",") Then
                        strNormLocalFileCache = strNormLocalFileCache & FormatOutput(x, strGWType, arrNormCache(0, x), arrNormCache(1, x), "[" & arrNormCache(2, x) & "]", strExtAccessNum, strCallerID, "Local", strNamePrefix)
                    Else
                        strNormLocalFileCache = strNormLocalFileCache & FormatOutput(x, strGWType, arrNormCache(0, x), arrNormCache(1, x), arrNormCache(2, x), strExtAccessNum, strCallerID, "Local", strNamePrefix)
                    End If
                Next
                ' The normalized set is trimmed and wrapped the same way and then followed by
                ' \d{4} for the four line digits. For example, "x|y|" becomes "((x|y)\d{4})".
                strNormLocalFileCache = "(" & Left(strNormLocalFileCache, InStrRev(strNormLocalFileCache, "|") - 1) & ")"
                strNormLocalFileCache = "(" & strNormLocalFileCache & "\d{4})"

                ' Appends this area code's 7-digit normalization and translation rules. The Lync
                ' copy is derived from the accumulated text with "$CSSite.Identity" replaced by
                ' "Global".
                strFileCache = strFileCache & BuildCS7DigitRules(strGWType, strNPA, strNormLocalFileCache, strNamePrefix, strCity, strStateProv, bSIPTrunk, strBlockCallID, strBlockCallIDPattern)
                strLyncFileCache = Replace(strFileCache, "$CSSite.Identity", "Global")
            End If

            ' Batches several area codes into one route pattern while their combined length stays
            ' under 1000 characters. Newer codes are placed before older ones with "|". For
            ' example, 700 characters already batched plus 400 new gives 1100, so the
            ' 700-character batch is emitted as route N and the new code starts the next batch.
            If strGWType = "Lync" Or strGWType = "Skype4B" Or strGWType = "S4BOnline" Or strGWType = "MSTeams" Then
                If Len(strTempFileCache) + Len(strLocalFileCache) < 1000 Then
                    If Len(strTempFileCache) = 0 Then
                        strTempFileCache = strLocalFileCache
                    Else
                        strTempFileCache = strLocalFileCache & "|" & strTempFileCache
                    End If
                Else
                    ' When a batch is flushed, the Lync chain is rebuilt from strFileCache before
                    ' that line appends its own route text. The two chains therefore differ only
                    ' in their use of BuildPSBasic versus BuildPSLocalRoute.
                    strLyncFileCache = strFileCache & BuildPSBasic(strGWType, strNamePrefix, iCSCombinedCount, strCity, strStateProv, strTempFileCache, strExtAccessNum, bSIPTrunk, b7Digit, strBlockCallID, strOutboundTransRuleSuffix)
                    strFileCache = strFileCache & BuildPSLocalRoute(strGWType, strNamePrefix, iCSCombinedCount, strCity, strStateProv, strTempFileCache, strExtAccessNum, bSIPTrunk, b7Digit, strBlockCallID, strOutboundTransRuleSuffix)
                    strTempFileCache = strLocalFileCache
                    iCSCombinedCount = iCSCombinedCount + 1
                End If
                ' For Microsoft gateways the running total adds this area code's pattern count.
                ' For other gateways each pattern is written immediately with iTotalCount as its
                ' index, so numbering continues across area codes instead of restarting at 0.
                iTotalCount = iTotalCount + iLocalCount
            Else
                For x = 0 To UBound(arrLocalCache, 2)	'Normal write for Cisco Analog.
                    If InStr(arrLocalCache(2, x), ",") Then
                        strFileCache = strFileCache & FormatOutput(iTotalCount, strGWType, arrLocalCache(0, x), arrLocalCache(1, x), "[" & arrLocalCache(2, x) & "]", strExtAccessNum, strCallerID, "Local", strNamePrefix)
                        iTotalCount = iTotalCount + 1
                    Else
                        strFileCache = strFileCache & FormatOutput(iTotalCount, strGWType, arrLocalCache(0, x), arrLocalCache(1, x), arrLocalCache(2, x), strExtAccessNum, strCallerID, "Local", strNamePrefix)
                        iTotalCount = iTotalCount + 1
                    End If
                Next
            End If
            ' Empties the local set before the next area code. Otherwise, NXXs local in one NPA
            ' would be treated as local in the next.
            objLocalNXX.Clear()
            ' Each area code contributes "(\+1NPA(body))|" to the raw regex. For example, 905 with
            ' body "a|b" adds "(\+1905(a|b))|".
            strRawFileCache = strRawFileCache & "(\+1" & strNPA & "(" & Left(strTempRawFileCache, InStrRev(strTempRawFileCache, "|") - 1) & "))|"
            iTotalLocal = iTotalLocal + iLocalCount
        Next

        ' Cuts the string at the last "|" and also drops the ")" just before it. For example,
        ' "(\+1905(a))|(\+1416(b))|" becomes "(\+1905(a))|(\+1416(b)". When stored, "^" is
        ' prefixed and ")" is appended back, giving "^(\+1905(a))|(\+1416(b))".
        strRawFileCache = Left(strRawFileCache, InStrRev(strRawFileCache, "|") - 2)
        ' Flushes the last open batch, which the in-loop flush never emits, and then makes the
        ' Lync chain the returned text for these gateway types.
        If strGWType = "Lync" Or strGWType = "Skype4B" Or strGWType = "S4BOnline" Or strGWType = "MSTeams" Then
            strFileCache = strFileCache & BuildPSLocalRoute(strGWType, strNamePrefix, iCSCombinedCount, strCity, strStateProv, strTempFileCache, strExtAccessNum, bSIPTrunk, b7Digit, strBlockCallID, strOutboundTransRuleSuffix)
            strLyncFileCache = strLyncFileCache & BuildPSBasic(strGWType, strNamePrefix, iCSCombinedCount, strCity, strStateProv, strTempFileCache, strExtAccessNum, bSIPTrunk, b7Digit, strBlockCallID, strOutboundTransRuleSuffix)
            strFileCache = strLyncFileCache
        End If

        ' Merges neighbouring area-code groups where three digits are followed by "))|((" and then
        ' three more digits. For example, "201))|((305" becomes "201|305".
        If strGWType = "AudioCodes" Then
            ' Remove Redundant Parentheses on AudioCodes Files.
            strRawFileCache = Regex.Replace(strRawFileCache, "(\d{3})\)\)\|\(\((\d{3})", "$1|$2")
        End If

        ' Stored only when the local-calling data was freshly fetched. The raw ruleset is saved
        ' anchored, as "^" plus the body plus ")", which matches the form Render compares against
        ' the ruleset's stored value. The carrier name is upserted by OCN alongside it.
        If bNewLocalNXXFile = True Then
            strSQL = "INSERT INTO NANPA_Prefix (Prefix,City,StateProv,Ruleset,XMLData,LastUpdate,OCN) VALUES (@Prefix,@City,@StateProv,COMPRESS(@Ruleset),COMPRESS(@XMLData),@LastUpdate,@OCN) ON DUPLICATE KEY UPDATE City=@City,StateProv=@StateProv,Ruleset=COMPRESS(@Ruleset),XMLData=COMPRESS(@XMLData),LastUpdate=@LastUpdate,OCN=@OCN;"
            Command = New MySqlCommand(strSQL, dbconn)
            Command.Parameters.AddWithValue("@Prefix", strInputNPA & strInputNXX)
            Command.Parameters.AddWithValue("@City", If(strCity, ""))
            Command.Parameters.AddWithValue("@StateProv", If(strStateProv, ""))
            Command.Parameters.AddWithValue("@Ruleset", "^" & strRawFileCache & ")")
            Command.Parameters.AddWithValue("@XMLData", xmlLocalPrefixDoc2.InnerXml)
            Command.Parameters.AddWithValue("@LastUpdate", Date.Now.ToString("yyyy-MM-dd"))
            Command.Parameters.AddWithValue("@OCN", If(strOCN, ""))
            RS = Command.ExecuteNonQuery

            strSQL = "INSERT INTO NANPA_LEC (OCN,LECName) VALUES (@OCN,@LECName) ON DUPLICATE KEY UPDATE LECName=@LECName;"
            Command = New MySqlCommand(strSQL, dbconn)
            Command.Parameters.AddWithValue("@OCN", If(strOCN, ""))
            Command.Parameters.AddWithValue("@LECName", If(strLECName, ""))
            RS = Command.ExecuteNonQuery
        End If

        dbconn.Close()
        ' Element 0 is the gateway-specific text that is emailed. Element 1 is the unanchored raw
        ' regex body.
        Return New Object() {strFileCache, strRawFileCache}
    End Function

    ''' <summary>
    ''' Produces the PowerShell lines for one route batch. The cmdlet nouns are chosen by gateway
    ''' type, and any other type leaves them empty. For example, prefix "CA-ON-Toronto", count 2 and
    ''' batch "905(x)" give "Set-CsVoiceRoute -Identity 'CA-ON-Toronto-Local-2' -NumberPattern
    ''' '^\+1(905(x))'". It begins with a line break, unlike BuildPSBasic.
    ''' </summary>
    Function BuildPSLocalRoute(ByVal strGWType, ByVal strNamePrefix, ByVal iCSCombinedCount, ByVal strCity, ByVal strStateProv, ByRef strTempFileCache, ByVal strExtAccessNum, ByVal bSIPTrunk, ByVal b7Digit, ByVal strBlockCallID, ByVal strOutboundTransRuleSuffix) As String
        Dim strRoute, strTrans As String
        Select Case strGWType
            Case "MSTeams", "S4BOnline"
                strRoute = "CsOnlineVoiceRoute"
                strTrans = "CsTeamsTranslationRule"
            Case "Lync", "Skype4B"
                strRoute = "CsVoiceRoute"
                strTrans = "CsOutboundTranslationRule"
        End Select

        BuildPSLocalRoute = vbCrLf & "Set-" & strRoute & " -Identity '" & strNamePrefix & "-Local-" & iCSCombinedCount & "' -NumberPattern '^\+1(" & strTempFileCache & ")'" & vbCrLf
        ' The BlockID route matches the same numbers followed by four line digits and the
        ' ";callerid=block" marker. It is emitted only when strBlockCallID is exactly "Yes".
        If strBlockCallID = "Yes" Then BuildPSLocalRoute = BuildPSLocalRoute & "Set-" & strRoute & " -Identity '" & strNamePrefix & "-Local-BlockID-" & iCSCombinedCount & "' -NumberPattern '^\+1((" & strTempFileCache & ")\d{4});callerid=block'" & vbCrLf
        ' The translation rule is updated only when neither SIP trunking nor 7-digit rules apply.
        ' The existing rule is located by its name "<prefix>-Local-N", so renamed rules are not
        ' touched.
        If (bSIPTrunk <> True And b7Digit <> True) Then
            BuildPSLocalRoute = BuildPSLocalRoute & "Get-" & strTrans & " | Where {$_.Name -eq '" & strNamePrefix & "-Local-" & iCSCombinedCount & "'} | Set-" & strTrans & " -Pattern '^\+1((" & strTempFileCache & ")\d{4})" & strOutboundTransRuleSuffix & "'" & vbCrLf & vbCrLf
        End If
    End Function

    ''' <summary>
    ''' Emits the same route, BlockID and translation lines as BuildPSLocalRoute, but without a
    ''' leading line break. It has no declared return type, so it returns Object.
    ''' </summary>
    Function BuildPSBasic(ByVal strGWType, ByVal strNamePrefix, ByVal iCSCombinedCount, ByVal strCity, ByVal strStateProv, ByRef strTempFileCache, ByVal strExtAccessNum, ByVal bSIPTrunk, ByVal b7Digit, ByVal strBlockCallID, ByVal strOutboundTransRuleSuffix)
        Dim strRoute, strTrans As String
        Select Case strGWType
            Case "MSTeams", "S4BOnline"
                strRoute = "CsOnlineVoiceRoute"
                strTrans = "CsTeamsTranslationRule"
            Case "Lync", "Skype4B"
                strRoute = "CsVoiceRoute"
                strTrans = "CsOutboundTranslationRule"
        End Select

        BuildPSBasic = "Set-" & strRoute & " -Identity '" & strNamePrefix & "-Local-" & iCSCombinedCount & "' -NumberPattern '^\+1(" & strTempFileCache & ")'" & vbCrLf
        If strBlockCallID = "Yes" Then BuildPSBasic = BuildPSBasic & "Set-" & strRoute & " -Identity '" & strNamePrefix & "-Local-BlockID-" & iCSCombinedCount & "' -NumberPattern '^\+1((" & strTempFileCache & ")\d{4});callerid=block'" & vbCrLf
        If (bSIPTrunk <> True And b7Digit <> True) Then
            BuildPSBasic = BuildPSBasic & "Get-" & strTrans & " | Where {$_.Name -eq '" & strNamePrefix & "-Local-" & iCSCombinedCount & "'} | Set-" & strTrans & " -Pattern '^\+1((" & strTempFileCache & ")\d{4})" & strOutboundTransRuleSuffix & "'" & vbCrLf & vbCrLf
        End If
    End Function

    ''' <summary>
    ''' Builds the 7-digit normalization rule "&lt;prefix&gt;-&lt;NPA&gt;-Local" matching
    ''' "^&lt;pattern&gt;$", plus an optional BlockID variant whose pattern is preceded by the
    ''' escaped dial code in a non-capturing group. Unless SIP trunking is used, it also sets the
    ''' matching translation rule to "^\+1&lt;NPA&gt;&lt;pattern&gt;". The suffix for that rule
    ''' comes from the page field set earlier in CreateRegEx, not from a parameter.
    ''' </summary>
    Function BuildCS7DigitRules(ByVal strGWType, ByVal strNPA, ByRef strFileCache, ByVal strNamePrefix, ByVal strCity, ByVal strStateProv, ByVal bSIPTrunk, ByVal strBlockCallID, ByVal strBlockCallIDPattern)
        Dim strTrans As String
        Select Case strGWType
            Case "MSTeams", "S4BOnline"
                strTrans = "CsTeamsTranslationRule"
            Case "Lync", "Skype4B"
                strTrans = "CsOutboundTranslationRule"
        End Select
        Dim strScript As Object
        strScript = "Set-CsVoiceNormalizationRule -Identity '" & strNamePrefix & "-" & strNPA & "-Local'" & " -Pattern '^" & strFileCache & "$'" & vbCrLf
        If strBlockCallID = "Yes" Then strScript = strScript & "Set-CsVoiceNormalizationRule -Identity """ & strNamePrefix & "-" & strNPA & "-Local-BlockID""" & " -Pattern '^(?:" & strBlockCallIDPattern & ")" & strFileCache & "$'" & vbCrLf
        If bSIPTrunk <> True Then
            strScript = strScript & "Get-" & strTrans & " | Where {$_.Name -eq '" & strNamePrefix & "-" & strNPA & "-Local'} | Set-" & strTrans & " -Pattern '^\+1" & strNPA & strFileCache & strOutboundTransRuleSuffix & "'" & vbCrLf
        End If

        Return strScript
    End Function

    ''' <summary>
    ''' Mails the updated rules for one ruleset and records the outcome in EmailLog. The log entry
    ''' is either the fixed text "Email Sent" or the first 500 characters of the exception. The
    ''' gateway text is attached as a UTF-8 .txt file named
    ''' "&lt;prefix&gt;-Updated-&lt;gateway&gt;.txt".
    ''' </summary>
    Sub EmailResults(ByVal strRulesetID, ByVal strNPA, ByVal strNXX, ByVal strNamePrefix, ByVal strCity, ByVal strStateProv, ByVal strGWType, ByVal strExtAccessNum, ByVal strFileCache, ByVal strEmail)
        Dim strSubject, strBodyText As Object
        strSubject = "Updated Dialing Rules for " & strNPA & "-" & strNXX & " (" & strCity & ", " & strStateProv & ") using " & strGWType & " gateway (Ruleset ID #" & strRulesetID & ")"
        strBodyText = "<i><font size=2>This is an automatically generated email. If you do not wish to receive notifications about this specific dialing ruleset, please email <a href='mailto:support@rulesite.example?Subject=Remove " & strEmail & " for " & strNPA & "-" & strNXX & " (Ruleset ID#" & strRulesetID & ")'>support@rulesite.example</a></i></font>" & "<p>The dialing rules you obtained for " & strNPA & "-" & strNXX & " (" & strCity & ", " & strStateProv & ") using a"
        ' Chooses "an" when the gateway name starts with an uppercase vowel, for example "an
        ' AudioCodes" but "a Cisco". For an empty gateway type, Left returns "" and InStr returns
        ' 1, so "an" is chosen.
        If InStr("AEIOU", Left(strGWType, 1)) Then
            strBodyText = strBodyText & "n "
        Else
            strBodyText = strBodyText & " "
        End If
        strBodyText = strBodyText & strGWType & " gateway have been updated.  " & "Attached are the updated files for that gateway.<p>"
        ' The note about renamed routes and translation rules is added only for Lync and Skype4B,
        ' not for the online gateway types.
        If strGWType = "Lync" Or strGWType = "Skype4B" Then strBodyText = strBodyText & "Please note that these rules assumes you have not changed the names of the voice routes or outbound translation rules. " & "If you did change the names, you will have to update the script accordingly before applying it.</P>"
        strBodyText = strBodyText & "Any questions about the usage of these rules should be directed to " & "<a href='mailto:support@rulesite.example'>Alex Morgan</a>. For immediate support, try contacting Alex on Teams " & "at <a href='sip:amorgan@workplace.example'>amorgan@workplace.example</a>."
        Dim dbconn = New MySqlConnection(connectionString)
        dbconn.Open()

        Dim BytedFileCache As Byte() = System.Text.Encoding.UTF8.GetBytes(strFileCache)

        Try
            ' Sets the process-wide default protocol for ServicePointManager-based connections
            ' before sending.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            Dim message = New MimeMessage

            message = New MimeMessage()

            message.From.Add(New MailboxAddress("AlmeRia Email Update", "emailupdates@rulesite.example"))

            message.To.Add(New MailboxAddress("", strEmail))

            message.Bcc.Add(New MailboxAddress("Alex Morgan", "support@rulesite.example"))
            message.Subject = strSubject

            ' Create the HTML body of the message
            Dim bodyBuilder As New BodyBuilder()
            bodyBuilder.HtmlBody = strBodyText

            ' The attachment holds the gateway text as UTF-8 bytes, for example
            ' "US-WA-PortAngeles-Updated-Lync.txt".
            bodyBuilder.Attachments.Add(strNamePrefix & "-Updated-" & strGWType & ".txt", BytedFileCache)

            ' Assign the MIME message body
            message.Body = bodyBuilder.ToMessageBody()

            Dim smtp = New MailKit.Net.Smtp.SmtpClient()
            ' Connects on port 587 and upgrades the connection with STARTTLS before
            ' authenticating.
            smtp.Connect("smtp.sendgrid.net", 587, MailKit.Security.SecureSocketOptions.StartTls)
            smtp.Authenticate("apikey", "YOUR_SENDGRID_API_KEY")
            smtp.Send(message)
            smtp.Disconnect(True)

            Response.Write("Email sent.<BR>")
            Response.Flush()
            ' Success is logged on the connection opened before the try block, with a timestamp
            ' that includes the time.
            strSQL = "INSERT INTO EmailLog (RulesetID,Date,EmailAddress,Result) VALUES (@RulesetID, @Date, @EmailAddress, 'Email Sent');"
            Command = New MySqlCommand(strSQL, dbconn)
            Command.Parameters.AddWithValue("@RulesetID", strRulesetID)
            Command.Parameters.AddWithValue("@Date", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            Command.Parameters.AddWithValue("@EmailAddress", strEmail)
            Command.ExecuteNonQuery()
        Catch ex As Exception
            Response.Write(Left(ex.ToString(), 150))
            Response.Flush()
            strSQL = "INSERT INTO EmailLog (RulesetID,Date,EmailAddress,Result) VALUES (@RulesetID, @Date, @EmailAddress, @Result);"
            Response.Write(strSQL)
            Command = New MySqlCommand(strSQL, dbconn)
            Command.Parameters.AddWithValue("@RulesetID", strRulesetID)
            Command.Parameters.AddWithValue("@Date", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            Command.Parameters.AddWithValue("@EmailAddress", strEmail)
            Command.Parameters.AddWithValue("@Result", Left(ex.ToString(), 500))
            Command.ExecuteNonQuery()

        End Try
        dbconn.Close()

    End Sub

    ''' <summary>
    ''' Replaces normal page rendering with a batch job. It writes its own HTML head, requires an
    ''' admin user, selects up to 25 due rulesets, regenerates each one, and on change stores the
    ''' new ruleset and emails it. Progress is flushed to the browser line by line.
    ''' </summary>
    Protected Overrides Sub Render(writer As System.Web.UI.HtmlTextWriter)
        Response.Buffer = True
        writer.Write(vbCrLf & "<html>" & vbCrLf & "<head>" & vbCrLf & "<title>rulesite.example Code</title>" & vbCrLf &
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

        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Dim result(1) As Object
        ' These locals shadow the page fields of the same names and rebuild the same connection
        ' string as the constructor.
        Dim connectionStringTemplate As String = ConfigurationManager.ConnectionStrings("AlmeRiaDB").ConnectionString
        Dim dbServer As String = System.Environment.GetEnvironmentVariable("DB_SERVER")
        Dim dbDatabase As String = System.Environment.GetEnvironmentVariable("DB_DATABASE")
        Dim dbUsername As String = System.Environment.GetEnvironmentVariable("DB_USERNAME")
        Dim dbPassword As String = System.Environment.GetEnvironmentVariable("DB_PASSWORD")
        Dim connectionString As String
        connectionString = String.Format(connectionStringTemplate, dbServer, dbDatabase, dbUsername, dbPassword)

        'Connect to the DB
        Dim dbconn = New MySqlConnection(connectionString)
        dbconn.Open()

        ' Check if user is an Admin before allowing them to run this function
        Dim UserID As String
        ' The user ID comes from the posted form field "UserID2". ExecuteScalar returns Nothing
        ' when no user matches, and VB compares Nothing as "", so an unknown user fails the admin
        ' test too. Response.End stops the request there.
        UserID = Request.Form("UserID2")
        Dim strSQL As Object = "SELECT Class FROM Users WHERE UserID = @UserID"
        Dim Command As Object = New MySqlCommand(strSQL, dbconn)
        Command.Parameters.AddWithValue("@UserID", UserID)
        Dim UserClass As String
        UserClass = Command.ExecuteScalar()
        If UserClass <> "Admin" Then
            Response.Write("You must be an administrator to run this function")
            dbconn.Close()
            Response.End()
        End If


        '25 is the new number of rulesets... Enough to just call from the Web site.
        strSQL = "SELECT Rulesets.ID, Rulesets.CountryID, Rulesets.Date, Rulesets.GWType, Rulesets.NPA, Rulesets.NXX, Rulesets.City, Rulesets.StateProv, Rulesets.CustomRule, Rulesets.SIPTrunk, Rulesets.SevenDigitRules, Rulesets.ExtAccessNum, Rulesets.BlockCallIDCode, Rulesets.BlockCallIDRepl, Rulesets.Email, CAST(UNCOMPRESS(Rulesets.Ruleset) AS VARCHAR(400000)) AS UserRuleset, CAST(UNCOMPRESS(PrefixList.Ruleset) AS VARCHAR(400000)) AS PrefixRuleset, CAST(UNCOMPRESS(PrefixList.XMLData) AS VARCHAR(400000)) AS XMLData FROM Rulesets Rulesets JOIN NANPA_Prefix PrefixList ON PrefixList.Prefix = CONCAT(Rulesets.NPA,Rulesets.NXX) WHERE (Rulesets.Email <> '' AND Rulesets.Ruleset IS NOT NULL AND SimpleRules = 0 AND (DateDiff(CURDATE(),Rulesets.Date) > 60 AND (DateDiff(CURDATE(),Rulesets.LastUpdate) > 60 OR Rulesets.LastUpdate IS NULL))) AND (Rulesets.Ruleset <> PrefixList.Ruleset OR Rulesets.Ruleset IS NULL OR PrefixList.Ruleset IS NULL OR DateDiff(CURDATE(), PrefixList.LastUpdate) > 60) ORDER BY PrefixList.LastUpdate, Rulesets.LastUpdate ASC LIMIT 25;"
        Command = New MySqlCommand(strSQL, dbconn)
        Dim RulesetReader = Command.ExecuteReader

        Dim y As Object = 1
        Do While RulesetReader.Read
            Dim strSimpleRulesID, strCSExtAccessNum, strCSBlockCallID, strCSBlockCallIDCode, strCSBlockCallIDRepl, strFileCache, RulesetID, strDate, strGWType, strNPA, strNXX, strCity, strStateProv, strCountryID, strCustomRule, UserRuleset, PrefixRuleset, XMLData, strEmail As String
            Dim bSIPTrunk, b7Digit As Boolean
            strSimpleRulesID = ""
            strCSExtAccessNum = ""
            strCSBlockCallIDCode = ""
            strCSBlockCallIDRepl = ""
            strEmail = ""
            ' Columns assigned without .ToString raise an InvalidCastException when NULL, because
            ' VB cannot convert DBNull to String. The columns read with .ToString accept NULL as
            ' "".
            RulesetID = RulesetReader.Item("ID")
            strDate = RulesetReader.Item("Date")
            strGWType = RulesetReader.Item("GWType")
            strNPA = RulesetReader.Item("NPA")
            strNXX = RulesetReader.Item("NXX")
            strCity = RulesetReader.Item("City")
            strStateProv = RulesetReader.Item("StateProv")
            strCountryID = RulesetReader.Item("CountryID")
            strCustomRule = RulesetReader.Item("CustomRule")
            bSIPTrunk = RulesetReader.Item("SIPTrunk")
            b7Digit = RulesetReader.Item("SevenDigitRules")
            strCSExtAccessNum = RulesetReader.Item("ExtAccessNum")
            strCSBlockCallIDCode = (RulesetReader.Item("BlockCallIDCode")).ToString
            strCSBlockCallIDRepl = (RulesetReader.Item("BlockCallIDRepl")).ToString
            strEmail = RulesetReader.Item("Email")
            UserRuleset = (RulesetReader.Item("UserRuleset")).ToString
            PrefixRuleset = (RulesetReader.Item("PrefixRuleset")).ToString
            XMLData = (RulesetReader.Item("XMLData")).ToString

            Dim CSBlockCallID As String
            ' The builders test for the exact string "Yes", so any non-empty block code enables
            ' the BlockID variants.
            If strCSBlockCallIDCode <> "" Then
                CSBlockCallID = "Yes"
            Else
                CSBlockCallID = "No"
            End If

            ' Builds the name prefix for routes and rules. A custom name gets the country in
            ' front. US, CA and NA use country-state-city with spaces removed, for example
            ' "US-WA-PortAngeles". Other countries use country-city.
            If strCustomRule <> "" Then
                strCustomRule = strCountryID & "-" & strCustomRule
            ElseIf strCountryID = "US" Or strCountryID = "CA" Or strCountryID = "NA" Then 'Start Automatically generating Custom rulename
                strCustomRule = strCountryID & "-" & strStateProv & "-" & Replace(strCity, " ", "")
            Else
                strCustomRule = strCountryID & "-" & Replace(strCity, " ", "")
            End If

            Response.Write("Checking Ruleset #" & RulesetID & " (" & strNPA & "-" & strNXX & ")...")
            Response.Flush()
            ' The city and state passed in may be empty, in which case CreateRegEx fills them from
            ' the feed and writes them to the ruleset.
            result = CreateRegEx(RulesetID, strNPA, strNXX, strCity, strStateProv, strCustomRule, strGWType, strCSExtAccessNum, bSIPTrunk, b7Digit, CSBlockCallID, strCSBlockCallIDCode, strCSBlockCallIDRepl)
            If result(0) <> "ERROR-INVALID" Then
                Dim ruleset As String = result(0)
                ' Re-adds the anchor and the closing parenthesis so the string has the same form
                ' as the stored ruleset and can be compared directly.
                Dim rawruleset As String = "^" & result(1) & ")"

                ' Only continue if the generated ruleset is different than the ruleset in the database
                Dim dbconn2 = New MySqlConnection(connectionString)
                dbconn2.Open()
                ' On a change, the new anchored ruleset and today's date are stored before the
                ' email is sent. The updated LastUpdate keeps this ruleset out of the selection
                ' for the next 60 days. The email carries the gateway text, not the raw regex.
                If rawruleset <> UserRuleset Or UserRuleset = "" Or IsNothing(UserRuleset) Then
                    Response.Write("Change detected. Sending email to " & strEmail & "...")
                    Response.Flush()
                    strSQL = "UPDATE Rulesets SET Ruleset = COMPRESS(@Ruleset), LastUpdate=@LastUpdate  WHERE ID = @ID;"
                    Command = New MySqlCommand(strSQL, dbconn2)
                    Command.Parameters.AddWithValue("@Ruleset", rawruleset)
                    Command.Parameters.AddWithValue("@LastUpdate", Date.Now.ToString("yyyy-MM-dd"))
                    Command.Parameters.AddWithValue("@ID", RulesetID)
                    Command.ExecuteNonQuery()
                    EmailResults(RulesetID, strNPA, strNXX, strCustomRule, strCity, strStateProv, strGWType, strCSExtAccessNum, ruleset, strEmail)
                Else
                    Response.Write("No change.<BR>")
                    Response.Flush()
                    ' An unchanged ruleset is only logged, using its own short-lived connection,
                    ' and no email is sent.
                    Dim dbconn3 = New MySqlConnection(connectionString)
                    dbconn3.Open()
                    strSQL = "INSERT INTO EmailLog (RulesetID,Date,EmailAddress,Result) VALUES (@RulesetID, @Date, @EmailAddress, 'No change');"
                    Command = New MySqlCommand(strSQL, dbconn3)
                    Command.Parameters.AddWithValue("@RulesetID", RulesetID)
                    Command.Parameters.AddWithValue("@Date", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                    Command.Parameters.AddWithValue("@EmailAddress", strEmail)
                    Command.ExecuteNonQuery()
                    dbconn3.Close()
                End If
                dbconn2.Close()
            End If
        Loop
        dbconn.Close()

        ' Closes the HTML document opened at the start of Render, after all rulesets have been
        ' processed.
        writer.Write(vbCrLf & "</body>" & vbCrLf & "</html>")
    End Sub

End Class
End Namespace
