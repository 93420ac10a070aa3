' Builds the JSON document of dialing rules that the page's query API returns, as one string
' joined from page-level fields that must already be set. Four parts follow in fixed order: meta,
' normalization rules that turn dialed digits into E.164, routes that match E.164 numbers, and
' outbound translations that turn E.164 back into dialable digits. JSONQueryAPI calls
' SetNANPADialing part-way through, and the national rule base and international route it sets are
' read by the later parts. Shared fields such as strMobileRuleBase and strMobilePrefix are
' overwritten during the build, so a second call on the same state can give different output.
Imports System
Imports MySqlConnector
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Text.RegularExpressions
Imports SkypeOptimizer.Helpers

Partial Public Class AlmeRia
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Country, area code and rule bases come from shared fields, and only strCity and bNANPA are
    ''' read from the parameters. Most entries end with a comma, so each object closes with a fixed
    ''' entry that has none.
    ''' </summary>
    Function JSONQueryAPI(strCity, strCountryStateProv, bNANPA)

        If strCountryID = "NZ" Then strInputNPA = Left(strInputNPA, 1) 'since we are not having the 0 in the strInputNPA by default for the city we pass just the 2nd digit to build the user-level routing validation rules then there would be no need for an additional input on the API. Enterprise-level routing rules require more as handled
        If strCountryID = "IT" Then strInputNPA = "0" & strInputNPA 'due to the 0 being part of the area code in strInputNPA

        Dim strNatCode As Object
        ' The "?" makes the national code optional in routes and outbound patterns, e.g. country
        ' code "44" and national code "0" start the local route as "^\+440?".
        If bNatCodeinDisplay = True Then strNatCode = strNationalCode & "?" Else strNatCode = ""
        ' The area code is written as a JSON string, so a leading zero (Italy) is kept.
        Dim strAPIRegex As Object = "{""meta"": {""country"": """ & strCountryID & """,""areacode"": """ & strInputNPA & strInputNXX & """,""city"": """ & strCity
        ' The state/province key is written only when one is set.
        If strStateProv <> "" Then strAPIRegex = strAPIRegex & """,""state/prov"": """ & strStateProv
        strAPIRegex = strAPIRegex & """,""apiversion"": """ & cAPIVersion & """},""data"": {""normrules"": {"

        If bLocalDialing = True Or strMobileTransLocalPreAC <> "" Or strMobileTransLocalPostAC <> "" Then
            ' The prefix before the group is dropped and the area code is re-added, e.g. country
            ' code "44", NPA "20" and dialed "71234567" give "+442071234567".
            If bLocalDialing = True Then strAPIRegex = strAPIRegex & """local"": [{""pattern"": ""^(" & strLocalRuleBase & ")$"",""translation"": ""+" & strCountryCode & strInputNPA & "$1""}"
            ' Local digits dialed after strMobileTransLocalPostAC are normalized with the mobile
            ' prefix translation between the country code and the area code.
            If strMobileTransLocalPostAC <> "" Then strAPIRegex = strAPIRegex & ",{""pattern"": ""^" & strMobileTransLocalPostAC & "(" & strLocalRuleBase & ")$"",""translation"": ""+" & strCountryCode & strMobilePrefixTrans & strInputNPA & "$1""}"
            strAPIRegex = strAPIRegex & "],"
        End If

        ' Only "]," is added here, so the cached text must carry its own key and opening bracket.
        If b7Digit = True Then strAPIRegex = strAPIRegex & strJSONNormRuleCache & "],"

        ' The toll-free prefix sits outside the group and any trailing digits after it are
        ' dropped, because the translation keeps only $1.
        If strTollFreeRuleBase <> "" And bNANPA = False Then strAPIRegex = strAPIRegex & """tollfree"": {""pattern"": ""^" & strTollFreePrefix & "(" & strTollFreeRuleBase & ")\d*$"",""translation"": ""+" & strCountryCode & "$1""},"

        If strPremiumRuleBase <> "" And bNANPA = False Then strAPIRegex = strAPIRegex & """premium"": {""pattern"": ""^" & strPremiumPrefix & "(" & strPremiumRuleBase & ")$"",""translation"": ""+" & strCountryCode & "$1""},"

        ' No group is added here, so any group in strMobileNormTrans must come from
        ' strMobileRuleBase.
        If strMobileRuleBase <> "" Then strAPIRegex = strAPIRegex & """mobile"": {""pattern"": ""^" & strPreMobCarrierCode & strMobilePrefix & strPostMobCarrierCode & strMobileRuleBase & "$"",""translation"": ""+" & strCountryCode & strMobilePrefixTrans & strMobileNormTrans & """},"

        ' The national entry is always written. The optional (\D+\d+)? tail is matched but
        ' dropped, since only $1 is kept.
        strAPIRegex = strAPIRegex & """national"": {""pattern"": ""^" & strPreNatCarrierCode & strNationalCode & strPostNatCarrierCode & "(" & strNationalRuleBase & ")\d*(\D+\d+)?$"",""translation"": ""+" & strCountryCode & "$1""},"

        If bCustomNormRules = True Then
            strAPIRegex = strAPIRegex & """custom"": ["
            ' Patterns and translations are paired by index, so the translation array needs at
            ' least as many entries.
            For i As Integer = 0 To UBound(arrCustomNormRule)
                strAPIRegex = strAPIRegex & "{""pattern"": """ & arrCustomNormRule(i) & """,""translation"": """ & arrCustomNormTranslation(i) & """},"
            Next
            ' Drops the comma after the last custom object before closing the array.
            strAPIRegex = Left(strAPIRegex, Len(strAPIRegex) - 1) & "],"
        End If

        If strServiceNormRule <> "" Then strAPIRegex = strAPIRegex & """service"": {""pattern"": ""^" & strServiceNormRule & "$"",""translation"": ""$1""},"

        ' InStr returns 1 when strStateProv is empty, so an empty state/province also adds the
        ' 310numbers rule, e.g. "3101234" becomes "+3101234".
        If bNANPA And InStr(cCanadaProv, strStateProv) <> 0 Then strAPIRegex = strAPIRegex & """310numbers"": {""pattern"": ""^(310\d{4})$"",""translation"": ""+$1""},"

        ' The group after strInternationalNormRuleBase is referenced as $2, which lines up only
        ' when the rule base holds exactly one group.
        strAPIRegex = strAPIRegex & """international"": {""pattern"": ""^(?:\+|" & strPreIntCarrierCode & strInternationalCode & strPostIntCarrierCode & ")" & strInternationalNormRuleBase & "(\D+\d+)?$"",""translation"": ""+$1$2""}},""routes"": {"

        If strLocalRuleBase <> "" Then
            Dim strNumberType As Object
            If strMobilePrefixTrans <> "" Then
                ' Each character of the mobile prefix translation becomes an optional class
                ' member, e.g. "7" gives "[7]?".
                strNumberType = "[" & strMobilePrefixTrans & "]?"
            Else
                strNumberType = ""
            End If
            strAPIRegex = strAPIRegex & """local"": [{""pattern"": ""^\+" & strCountryCode & strNatCode & strNumberType & strInputNPA & "(" & strLocalRuleBase & ")""}],"
        End If

        If bNANPA = True Then
            ' The cached route text is inserted raw and must end with a comma.
            strAPIRegex = strAPIRegex & strJSONRouteCache
        End If
        If strMobileRuleBase <> "" Then
            ' Overwrites the shared rule base, so the outbound mobile translation below also uses
            ' the custom route.
            If strMobileCustomRoute <> "" Then strMobileRuleBase = strMobileCustomRoute
            strAPIRegex = strAPIRegex & """mobile"": {""pattern"": ""^\+" & strCountryCode & strMobilePrefixTrans & strMobileRuleBase & "$""},"
        End If
        If strTollFreeRuleBase <> "" Then strAPIRegex = strAPIRegex & """tollfree"": {""pattern"": ""^\+" & strCountryCode & strTollFreeRuleBase & "$""},"
        If strPremiumRuleBase <> "" Then strAPIRegex = strAPIRegex & """premium"": {""pattern"": ""^\+" & strCountryCode & strPremiumRuleBase & "$""},"
        ' Runs before the national and international routes so they use its values. The NANPA
        ' national rule base is replaced again below, so the choice affects routes only.
        If bNANPA = True Then SetNANPADialing()
        strAPIRegex = strAPIRegex & """national"": {""pattern"": ""^\+" & strCountryCode & strNatCode & strNationalRuleBase & "$""},"
        strAPIRegex = strAPIRegex & """international"": {""pattern"": ""^\+" & strInternationalRoute & """}"

        ' International is the last route entry with no leading comma. Service and 310numbers,
        ' which may be missing, each start with one, so this order must be kept.
        If strServiceNormRule <> "" Then strAPIRegex = strAPIRegex & ",""service"": {""pattern"": ""^\+?" & strServiceNormRule & "$""}"
        If InStr(cCanadaProv, strStateProv) <> 0 And bNANPA = True Then strAPIRegex = strAPIRegex & ",""310numbers"": {""pattern"": ""^\+310\d{4}$""}"
        strAPIRegex = strAPIRegex & "},""outboundtranslation"": {"

        If bNANPA = True Then strAPIRegex = strAPIRegex & strJSONTransRuleCache & "],"

        If bNANPA = True Then
            ' Outbound national translation for NANPA always uses national code 1 and any NPA/NXX
            ' starting 2-9.
            strNationalCode = "1"
            strNationalRuleBase = "[2-9]\d\d[2-9]\d{6}"
        End If
        If bLocalDialing = True Or strMobileTransLocalPreAC <> "" Or strMobileTransLocalPostAC <> "" Then
            If bLocalDialing = True Then strAPIRegex = strAPIRegex & """local"": [{""pattern"": ""^\+" & strCountryCode & strNatCode & strInputNPA & "(" & strLocalRuleBase & ")" & strOutboundTransRuleSuffix & """,""translation"": ""$1""}"
            ' Rebuilds the dialed local form: strMobileTransLocalPreAC, area code,
            ' strMobileTransLocalPostAC, then the local digits.
            If strMobileTransLocalPreAC <> "" Or strMobileTransLocalPostAC <> "" Then strAPIRegex = strAPIRegex & ",{""pattern"": ""^\+" & strCountryCode & strMobilePrefixTrans & strInputNPA & "(" & strLocalRuleBase & ")" & strOutboundTransRuleSuffix & """,""translation"": """ & strMobileTransLocalPreAC & strInputNPA & strMobileTransLocalPostAC & "$1""}"
            strAPIRegex = strAPIRegex & "],"
        End If

        If strMobileRuleBase <> "" Or strPreMobCarrierCode <> "" Or strPostMobCarrierCode <> "" Or strMobileTransPattern <> "" Then
            Dim strMobilePattern As Object
            ' Overwrites the shared mobile prefix with its translated form, which is written
            ' before the number.
            If strMobileTrans <> "" Then strMobilePrefix = strMobileTrans
            ' Without a custom replacement, the translation keeps only the first group.
            If strMobileTransRepl = "" Then strMobileTransRepl = "$1"
            If strMobileTransPattern <> "" Then strMobilePattern = strMobileTransPattern Else strMobilePattern = "(" & strMobileRuleBase & ")"
            strAPIRegex = strAPIRegex & """mobile"": {""pattern"": ""^\+" & strCountryCode & strMobilePrefixTrans & strMobilePattern & strOutboundTransRuleSuffix & """,""translation"": """ & strPreMobCarrierCode & strMobilePrefix & strPostMobCarrierCode & strMobileTransRepl & """},"
        End If

        If strTollFreeRuleBase <> "" And bNANPA = False Then strAPIRegex = strAPIRegex & """tollfree"": {""pattern"": ""^\+" & strCountryCode & "(" & strTollFreeRuleBase & ")" & strOutboundTransRuleSuffix & """,""translation"": """ & strTollFreePrefix & "$1""},"
        If strPremiumRuleBase <> "" And bNANPA = False Then strAPIRegex = strAPIRegex & """premium"": {""pattern"": ""^\+" & strCountryCode & "(" & strPremiumRuleBase & ")" & strOutboundTransRuleSuffix & """,""translation"": """ & strPremiumPrefix & "$1""},"

        strAPIRegex = strAPIRegex & """national"": {""pattern"": ""^\+" & strCountryCode & strNatCode & "(" & strNationalRuleBase & ")" & strOutboundTransRuleSuffix & """,""translation"": """ & strPreNatCarrierCode & strNationalCode & strPostNatCarrierCode & "$1""},"
        ' Unlike the normalization rule, this entry is written even when strServiceNormRule is
        ' empty, which gives the pattern "^\+$".
        strAPIRegex = strAPIRegex & """service"": {""pattern"": ""^\+" & strServiceNormRule & "$"",""translation"": ""$1""},"

        If bCustomTrunkRules = True Then
            strAPIRegex = strAPIRegex & """custom"": ["
            For i As Integer = 0 To UBound(arrCustomTrunkPattern)
                strAPIRegex = strAPIRegex & "{""pattern"": """ & arrCustomTrunkPattern(i) & """,""translation"": """ & arrCustomTrunkTranslation(i) & """},"
            Next
            strAPIRegex = Left(strAPIRegex, Len(strAPIRegex) - 1) & "],"
        End If

        strAPIRegex = strAPIRegex & """international"": {""pattern"": ""^\+" & strInternationalNormRuleBase & strOutboundTransRuleSuffix & """,""translation"": """ & strPreIntCarrierCode & strInternationalCode & strPostIntCarrierCode & "$1$2"""
        If InStr(cCanadaProv, strStateProv) <> 0 And bNANPA = True Then strAPIRegex = strAPIRegex & ",""310numbers"": {""pattern"": ""^\+(310\d{4})$"",""translation"": ""$1""}"
        ' Closes the international entry, outboundtranslation, data and the root object.
        strAPIRegex = strAPIRegex & "}}}}"

        ' For this one user ID every digit becomes 9, including digits in quantifiers, so "\d{6}"
        ' becomes "\d{9}".
        If strUserID = "abc1234567890xyz" Then strAPIRegex = Regex.Replace(strAPIRegex, "\d", "9")
        ' Runs last so every regex backslash, custom rules included, is escaped once for JSON; an
        ' already doubled backslash would be doubled again.
        strAPIRegex = strAPIRegex.Replace("\", "\\")
        Return strAPIRegex
    End Function

    ''' <summary>
    ''' Sets the national rule base and the international route of a North American country for the
    ''' NANPADialing choice: its own NPAs, the US and Canada, all of North America, or blocked.
    ''' </summary>
    Private Sub SetNANPADialing()
        ' A value matching no case leaves both fields unchanged.
        Select Case strNANPADialing
            Case "National"
                ' The national rule base is whatever NANPABuilder returns for this country and
                ' gateway data.
                strNationalRuleBase = NANPABuilder.GetNANPACountryAC(strCountryID, strGWType, strExtAccessNum, strCallerID, strNamePrefix, dbo)
                ' Routes internationally a 1 plus any NANPA number not starting 900 or 976, or 6
                ' to 15 digits starting 2-9.
                strInternationalRoute = "((1(?!(900|976))[2-9]\d\d[2-9]\d{6})|([2-9]\d{5,14}))"
            Case "USCan"
                If strCountryID = "US" Then
                    ' The lookahead excludes the listed NPAs from national routing. Any country
                    ' other than US or CA keeps its previous rule base.
                    strNationalRuleBase = "(?!(24[26]|26[48]|284|345|441|473|649|664|721|[67]58|767|784|8[024]9|86[89]|876|900|976))[2-9]\d\d[2-9]\d{6}"
                ElseIf strCountryID = "CA" Then
                    strNationalRuleBase = "(?!(24[26]|26[48]|284|34[05]|441|473|649|664|721|[67]58|767|78[47]|8[024]9|86[89]|876|900|939|976))[2-9]\d\d[2-9]\d{6}"
                End If
                strInternationalRoute = "((1(?!(900|976))[2-9]\d\d[2-9]\d{6})|([2-9]\d{5,14}))"
            Case "All"
                strNationalRuleBase = "(?!(900|976))[2-9]\d\d[2-9]\d{6}"
                ' Without a leading-1 branch, numbers beginning with 1 match only the national
                ' route.
                strInternationalRoute = "[2-9]\d{5,14}"
            Case "Block"
                ' Uses the same exclusions as the US list with no leading-1 international branch,
                ' so the excluded NPAs match neither route.
                strNationalRuleBase = "(?!(24[26]|26[48]|284|345|441|473|649|664|721|[67]58|767|784|8[024]9|86[89]|876|900|976))[2-9]\d\d[2-9]\d{6}"
                strInternationalRoute = "[2-9]\d{5,14}"
        End Select
    End Sub

End Class
