Partial Public Class AlmeRia
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The country's normalization rules, routes and outbound translations, the same ones
    ''' JSONQueryAPI writes as JSON, each as {name, pattern, translation}. Routes have no
    ''' translation; a route's PSTN usage takes the route's name.
    ''' </summary>
    Private Sub BuildCountryRules(ByVal strNamePrefix As String, ByVal bNANPA As Boolean, ByVal arrNorm As List(Of String()), ByVal arrRoutes As List(Of String()), ByVal arrTrans As List(Of String()))
        ' Area code used in every local pattern. NZ keeps only the first digit of strInputNPA, and
        ' IT gets a leading 0, so an input of "2" becomes "02".
        Dim strAC As String = strInputNPA
        If strCountryID = "NZ" Then strAC = Left(strAC, 1)
        If strCountryID = "IT" Then strAC = "0" & strAC
        ' When bNatCodeinDisplay is set, the national code followed by "?" is placed after the
        ' country code in route and translation patterns, so numbers written with or without it
        ' both match. For a one-digit code such as 0 this gives "0?".
        Dim strNatCode As String = If(bNatCodeinDisplay, strNationalCode & "?", "")
        ' Set only for North American builds where strStateProv is found inside cCanadaProv. It
        ' adds the 310 normalization rule, route and translation.
        Dim b310 As Boolean = bNANPA And InStr(cCanadaProv, strStateProv) <> 0
        ' The custom mobile route replaces the base only when both are non-empty. Otherwise the
        ' base is used, and it may be "".
        Dim strMobileRoute As String = If(strMobileRuleBase <> "" And strMobileCustomRoute <> "", strMobileCustomRoute, strMobileRuleBase)
        ' Every rule, route and usage name is the prefix plus a dash. PSTNUsages and the Teams $TR
        ' lookup both rely on this form.
        Dim P As String = strNamePrefix & "-"

        ' A bare local number gets "+", the country code and the area code put in front. With
        ' country code 49, area code 30 and local digits 1234567 the result is +49301234567.
        If bLocalDialing Then arrNorm.Add({P & "Local", "^(" & strLocalRuleBase & ")$", "+" & strCountryCode & strAC & "$1"})
        ' The post-area-code mobile marker is stripped. The mobile prefix translation goes in
        ' front of the area code.
        If strMobileTransLocalPostAC <> "" Then arrNorm.Add({P & "Local-Mobile", "^" & strMobileTransLocalPostAC & "(" & strLocalRuleBase & ")$", "+" & strCountryCode & strMobilePrefixTrans & strAC & "$1"})
        ' Trailing digits matched by \d* fall outside group 1 and are dropped. The rule is skipped
        ' for North American builds, although the TollFree route below is still added.
        If strTollFreeRuleBase <> "" And Not bNANPA Then arrNorm.Add({P & "TollFree", "^" & strTollFreePrefix & "(" & strTollFreeRuleBase & ")\d*$", "+" & strCountryCode & "$1"})
        If strPremiumRuleBase <> "" And Not bNANPA Then arrNorm.Add({P & "Premium", "^" & strPremiumPrefix & "(" & strPremiumRuleBase & ")$", "+" & strCountryCode & "$1"})
        ' This pattern has no capture group, so the translation depends entirely on
        ' strMobilePrefixTrans and strMobileNormTrans.
        If strMobileRuleBase <> "" Then arrNorm.Add({P & "Mobile", "^" & strPreMobCarrierCode & strMobilePrefix & strPostMobCarrierCode & strMobileRuleBase & "$", "+" & strCountryCode & strMobilePrefixTrans & strMobileNormTrans})
        ' Group 1 is the national rule base without the national and carrier codes. Extra digits
        ' and the optional non-digit-plus-digits tail (group 2) are matched but not kept, because
        ' the translation uses only $1.
        arrNorm.Add({P & "National", "^" & strPreNatCarrierCode & strNationalCode & strPostNatCarrierCode & "(" & strNationalRuleBase & ")\d*(\D+\d+)?$", "+" & strCountryCode & "$1"})
        If bCustomNormRules Then
            ' Custom rules are named Custom-1, Custom-2 and so on. They are read in step with
            ' arrCustomNormTranslation, so that array needs at least as many entries as
            ' arrCustomNormRule.
            For i As Integer = 0 To UBound(arrCustomNormRule)
                arrNorm.Add({P & "Custom-" & (i + 1), CStr(arrCustomNormRule(i)), CStr(arrCustomNormTranslation(i))})
            Next
        End If
        ' The translation is "$1" with no "+". strServiceNormRule therefore has to supply the
        ' capture group itself.
        If strServiceNormRule <> "" Then arrNorm.Add({P & "Service", "^" & strServiceNormRule & "$", "$1"})
        If b310 Then arrNorm.Add({P & "310", "^(310\d{4})$", "+$1"})
        ' Added last, in list order, which is the order the scripts write the rules in. The prefix
        ' group is non-capturing, so the rule base must provide exactly one group for the optional
        ' tail to land in $2.
        arrNorm.Add({P & "International", "^(?:\+|" & strPreIntCarrierCode & strInternationalCode & strPostIntCarrierCode & ")" & strInternationalNormRuleBase & "(\D+\d+)?$", "+$1$2"})

        ' The pattern has no "$", so longer numbers also match. The mobile prefix translation
        ' becomes a character class and is optional: "9" gives "[9]?".
        If strLocalRuleBase <> "" Then arrRoutes.Add({P & "Local", "^\+" & strCountryCode & strNatCode & If(strMobilePrefixTrans <> "", "[" & strMobilePrefixTrans & "]?", "") & strAC & "(" & strLocalRuleBase & ")"})
        If strMobileRuleBase <> "" Then arrRoutes.Add({P & "Mobile", "^\+" & strCountryCode & strMobilePrefixTrans & strMobileRoute & "$"})
        ' Toll-free and premium routes are built even for North American builds, where their
        ' normalization and translation rules are skipped.
        If strTollFreeRuleBase <> "" Then arrRoutes.Add({P & "TollFree", "^\+" & strCountryCode & strTollFreeRuleBase & "$"})
        If strPremiumRuleBase <> "" Then arrRoutes.Add({P & "Premium", "^\+" & strCountryCode & strPremiumRuleBase & "$"})
        ' Runs after the normalization rules and the first routes are built. Only the lines below
        ' it can see any shared fields it sets.
        If bNANPA Then SetNANPADialing()
        arrRoutes.Add({P & "National", "^\+" & strCountryCode & strNatCode & strNationalRuleBase & "$"})
        ' The pattern has no country code and no "$". strInternationalRoute supplies everything
        ' after "^\+".
        arrRoutes.Add({P & "International", "^\+" & strInternationalRoute})
        ' The "+" is optional here, unlike in every other route.
        If strServiceNormRule <> "" Then arrRoutes.Add({P & "Service", "^\+?" & strServiceNormRule & "$"})
        If b310 Then arrRoutes.Add({P & "310", "^\+310\d{4}$"})

        ' North American national numbers are always dialled as 1 and ten digits.
        Dim strNatRuleBase As String = If(bNANPA, "[2-9]\d\d[2-9]\d{6}", strNationalRuleBase)
        Dim strNatDial As String = If(bNANPA, "1", strNationalCode)
        ' strOutboundTransRuleSuffix ends every built translation pattern except Service and 310.
        ' Custom rules keep their own patterns.
        If bLocalDialing Then arrTrans.Add({P & "Local", "^\+" & strCountryCode & strNatCode & strAC & "(" & strLocalRuleBase & ")" & strOutboundTransRuleSuffix, "$1"})
        ' Unlike normalization, either local mobile marker triggers this rule. The dialed form is
        ' the pre-area-code marker, the area code, the post-area-code marker and then the local
        ' digits.
        If strMobileTransLocalPreAC <> "" Or strMobileTransLocalPostAC <> "" Then arrTrans.Add({P & "Local-Mobile", "^\+" & strCountryCode & strMobilePrefixTrans & strAC & "(" & strLocalRuleBase & ")" & strOutboundTransRuleSuffix, strMobileTransLocalPreAC & strAC & strMobileTransLocalPostAC & "$1"})
        If strMobileRuleBase <> "" Or strPreMobCarrierCode <> "" Or strPostMobCarrierCode <> "" Or strMobileTransPattern <> "" Then
            ' A custom mobile pattern replaces the "(route)" group. The replacement then defaults
            ' to "$1", and the prefix to strMobilePrefix.
            arrTrans.Add({P & "Mobile", "^\+" & strCountryCode & strMobilePrefixTrans & If(strMobileTransPattern <> "", strMobileTransPattern, "(" & strMobileRoute & ")") & strOutboundTransRuleSuffix,
                          strPreMobCarrierCode & If(strMobileTrans <> "", strMobileTrans, strMobilePrefix) & strPostMobCarrierCode & If(strMobileTransRepl <> "", strMobileTransRepl, "$1")})
        End If
        ' Puts back the dial prefix that normalization stripped.
        If strTollFreeRuleBase <> "" And Not bNANPA Then arrTrans.Add({P & "TollFree", "^\+" & strCountryCode & "(" & strTollFreeRuleBase & ")" & strOutboundTransRuleSuffix, strTollFreePrefix & "$1"})
        If strPremiumRuleBase <> "" And Not bNANPA Then arrTrans.Add({P & "Premium", "^\+" & strCountryCode & "(" & strPremiumRuleBase & ")" & strOutboundTransRuleSuffix, strPremiumPrefix & "$1"})
        ' Carrier codes wrap the national dial code, which is "1" for North American builds and
        ' strNationalCode otherwise.
        arrTrans.Add({P & "National", "^\+" & strCountryCode & strNatCode & "(" & strNatRuleBase & ")" & strOutboundTransRuleSuffix, strPreNatCarrierCode & strNatDial & strPostNatCarrierCode & "$1"})
        If strServiceNormRule <> "" Then arrTrans.Add({P & "Service", "^\+" & strServiceNormRule & "$", "$1"})
        ' Custom trunk rules are inserted after National and before International.
        If bCustomTrunkRules Then
            For i As Integer = 0 To UBound(arrCustomTrunkPattern)
                arrTrans.Add({P & "Custom-" & (i + 1), CStr(arrCustomTrunkPattern(i)), CStr(arrCustomTrunkTranslation(i))})
            Next
        End If
        ' "$1$2" keeps the number and its optional tail, put behind the international access and
        ' carrier codes.
        arrTrans.Add({P & "International", "^\+" & strInternationalNormRuleBase & strOutboundTransRuleSuffix, strPreIntCarrierCode & strInternationalCode & strPostIntCarrierCode & "$1$2"})
        If b310 Then arrTrans.Add({P & "310", "^\+(310\d{4})$", "$1"})
    End Sub

    ''' <summary>
    ''' The PSTN usages of a ruleset: one for each route, and the local one when local routes were
    ''' built. Premium numbers stay out of the policy when they are blocked.
    ''' </summary>
    Private Function PSTNUsages(ByVal strNamePrefix As String, ByVal arrRoutes As List(Of String()), ByVal bLocalRoutes As Boolean, ByVal bPolicy As Boolean) As String
        Dim arrUsages As New List(Of String)
        ' The local usage is added first when local routes exist. The route of the same name in
        ' arrRoutes is then skipped as a duplicate, so it appears once.
        If bLocalRoutes Then arrUsages.Add(PSBuilder.Q(strNamePrefix & "-Local"))
        For Each arrRoute As String() In arrRoutes
            ' Blocking affects only the policy list. The global usage list and the Premium route
            ' itself still carry the premium usage.
            If bPolicy And strBlockPrem = "Yes" And arrRoute(0) = strNamePrefix & "-Premium" Then Continue For
            ' Duplicates are compared in their quoted form, so two routes with the same name give
            ' one usage.
            If Not arrUsages.Contains(PSBuilder.Q(arrRoute(0))) Then arrUsages.Add(PSBuilder.Q(arrRoute(0)))
        Next
        ' Comma-joined so the list fits inside PowerShell's @{Add=...} array syntax.
        Return String.Join(",", arrUsages)
    End Function

    ''' <summary>
    ''' The whole Skype for Business Server script: dial plan and normalization rules, PSTN usages,
    ''' voice routes, voice policy and outbound translation rules. strLocalRules holds the North
    ''' American local rules, routes and translations that PSBuilder wrote.
    ''' </summary>
    Protected Function BuildLyncPS(ByVal strFileName As String, ByVal strNamePrefix As String, ByVal strCity As String, ByVal strStateProv As String, ByVal strExtAccessNum As String, ByVal strLocalRules As String, ByVal bNANPA As Boolean) As String
        Dim arrNorm As New List(Of String()), arrRoutes As New List(Of String()), arrTrans As New List(Of String())
        ' Each call builds new lists from the page's current fields, so the same settings always
        ' give the same rules.
        BuildCountryRules(strNamePrefix, bNANPA, arrNorm, arrRoutes, arrTrans)
        Dim strDesc As String = " -Description " & PSBuilder.Q(strCity & ", " & strStateProv & strCopyright)
        Dim sb As New StringBuilder()
        sb.Append("# " & strFileName & ": Skype for Business Server dialing rules for " & strCity & ", " & strStateProv & vbCrLf)
        sb.Append("$DialPlan = " & PSBuilder.Q(strNamePrefix) & vbCrLf)
        sb.Append("$Trunk = 'Global'" & vbCrLf)
        ' Every PSTN gateway identity is collected. Each route below is sent to all of them.
        sb.Append("$PSTNGW = @((Get-CsService -PstnGateway).Identity)" & vbCrLf)
        sb.Append("New-CsDialPlan -Identity $DialPlan -SimpleName $DialPlan" & strDesc & vbCrLf)
        ' SilentlyContinue keeps the script running when the dial plan has no "Keep All" rule.
        sb.Append("Get-CsVoiceNormalizationRule -Identity ""$DialPlan/Keep All"" -ErrorAction SilentlyContinue | Remove-CsVoiceNormalizationRule" & vbCrLf)
        ' The global usages are registered before strLocalRules and the routes that reference
        ' them.
        sb.Append("Set-CsPstnUsage -Identity Global -Usage @{Add=" & PSTNUsages(strNamePrefix, arrRoutes, strLocalRules <> "", False) & "}" & vbCrLf)
        sb.Append(strLocalRules)
        For Each arrRule As String() In arrNorm
            sb.Append("New-CsVoiceNormalizationRule -Parent $DialPlan -Name " & PSBuilder.Q(arrRule(0)) & " -Pattern " & PSBuilder.Q(arrRule(1)) & " -Translation " & PSBuilder.Q(arrRule(2)) & vbCrLf)
        Next
        For Each arrRoute As String() In arrRoutes
            ' Each route uses the usage that bears its own name.
            sb.Append("New-CsVoiceRoute -Identity " & PSBuilder.Q(arrRoute(0)) & " -NumberPattern " & PSBuilder.Q(arrRoute(1)) & " -PstnUsages @{Add=" & PSBuilder.Q(arrRoute(0)) & "} -PstnGatewayList @{Add=$PSTNGW}" & vbCrLf)
        Next
        sb.Append("New-CsVoicePolicy -Identity $DialPlan -PstnUsages @{Add=" & PSTNUsages(strNamePrefix, arrRoutes, strLocalRules <> "", True) & "}" & strDesc & vbCrLf)
        For Each arrRule As String() In arrTrans
            ' The access number is put in front of each translation, so "9" and "$1" become "9$1".
            ' The Teams script does not do this.
            sb.Append("New-CsOutboundTranslationRule -Parent $Trunk -Name " & PSBuilder.Q(arrRule(0)) & " -Pattern " & PSBuilder.Q(arrRule(1)) & " -Translation " & PSBuilder.Q(strExtAccessNum & arrRule(2)) & vbCrLf)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' The whole Microsoft Teams script: tenant dial plan and normalization rules, PSTN usages,
    ''' online voice routes, voice routing policy and translation rules on every PSTN gateway.
    ''' strLocalNormRules and strLocalRoutes hold the North American local lines PSBuilder wrote.
    ''' </summary>
    Protected Function BuildTeamsPS(ByVal strFileName As String, ByVal strNamePrefix As String, ByVal strCity As String, ByVal strCountryName As String, ByVal strCountryID As String, ByVal strLocalNormRules As String, ByVal strLocalRoutes As String, ByVal bNANPA As Boolean) As String
        Dim arrNorm As New List(Of String()), arrRoutes As New List(Of String()), arrTrans As New List(Of String())
        BuildCountryRules(strNamePrefix, bNANPA, arrNorm, arrRoutes, arrTrans)
        Dim strDesc As String = " -Description " & PSBuilder.Q(strCity & ", " & strCountryName & strCopyright)
        Dim sb As New StringBuilder()
        sb.Append("# " & strFileName & ": Microsoft Teams dialing rules for " & strCity & ", " & strCountryName & " (" & strCountryID & ")" & vbCrLf)
        sb.Append("$DialPlan = " & PSBuilder.Q(strNamePrefix) & vbCrLf)
        sb.Append("$PSTNGW = @((Get-CsOnlinePSTNGateway).Identity)" & vbCrLf)
        sb.Append("New-CsTenantDialPlan -Identity $DialPlan" & strDesc & vbCrLf)
        ' Rules are created with -InMemory and gathered in $NR. strLocalNormRules sits between
        ' here and the Set-CsTenantDialPlan line, so anything it adds to $NR is attached together
        ' with the rest.
        sb.Append("$NR = @()" & vbCrLf)
        sb.Append(strLocalNormRules)
        For Each arrRule As String() In arrNorm
            sb.Append("$NR += New-CsVoiceNormalizationRule -Parent Global -Name " & PSBuilder.Q(arrRule(0)) & " -Pattern " & PSBuilder.Q(arrRule(1)) & " -Translation " & PSBuilder.Q(arrRule(2)) & " -InMemory" & vbCrLf)
        Next
        sb.Append("Set-CsTenantDialPlan -Identity $DialPlan -NormalizationRules @{Add=$NR}" & vbCrLf)
        ' The online usages are registered before strLocalRoutes and the routes below reference
        ' them.
        sb.Append("Set-CsOnlinePstnUsage -Identity Global -Usage @{Add=" & PSTNUsages(strNamePrefix, arrRoutes, strLocalRoutes <> "", False) & "}" & vbCrLf)
        sb.Append(strLocalRoutes)
        For Each arrRoute As String() In arrRoutes
            sb.Append("New-CsOnlineVoiceRoute -Identity " & PSBuilder.Q(arrRoute(0)) & " -NumberPattern " & PSBuilder.Q(arrRoute(1)) & " -OnlinePstnUsages " & PSBuilder.Q(arrRoute(0)) & " -OnlinePstnGatewayList $PSTNGW" & vbCrLf)
        Next
        sb.Append("New-CsOnlineVoiceRoutingPolicy -Identity $DialPlan -OnlinePstnUsages " & PSTNUsages(strNamePrefix, arrRoutes, strLocalRoutes <> "", True) & strDesc & vbCrLf)
        For Each arrRule As String() In arrTrans
            ' The translation is written unchanged, with no access number.
            sb.Append("New-CsTeamsTranslationRule -Identity " & PSBuilder.Q(arrRule(0)) & " -Pattern " & PSBuilder.Q(arrRule(1)) & " -Translation " & PSBuilder.Q(arrRule(2)) & vbCrLf)
        Next
        ' Picks up every translation rule whose identity starts with the dial plan name and a
        ' dash, so rules of the same prefix from earlier runs are included too.
        sb.Append("$TR = @((Get-CsTeamsTranslationRule | Where-Object {$_.Identity -like ""$DialPlan-*""}).Identity)" & vbCrLf)
        sb.Append("ForEach ($GW in $PSTNGW) { Set-CsOnlinePSTNGateway -Identity $GW -OutboundPSTNNumberTranslationRules @{Add=$TR} }" & vbCrLf)
        Return sb.ToString()
    End Function

End Class
