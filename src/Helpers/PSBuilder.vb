Namespace SkypeOptimizer.Helpers
''' <summary>
''' PowerShell that creates the local normalization rules, voice routes and outbound translation
''' rules of a North American ruleset, for Skype for Business Server (Skype4B) and Microsoft Teams
''' (MSTeams). The names are the ones the e-mailed updates look up: '&lt;prefix&gt;-Local-&lt;n&gt;' for
''' the local routes and '&lt;prefix&gt;-&lt;NPA&gt;-Local' for the 7-digit rules. The whole scripts
''' (BuildLyncPS, BuildTeamsPS) set $DialPlan, $Trunk and $PSTNGW before these lines run.
''' </summary>
Public Class PSBuilder

    ''' <summary>
    ''' Quotes a value for PowerShell as a single-quoted string.
    ''' </summary>
    Public Shared Function Q(ByVal strValue As String) As String
        Return "'" & Replace(strValue, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' With simple rules a local route names whole NPAs, so "(425(55[0-2]\d|6\d\d))|(206(...))"
    ''' becomes "(425|206)\d{3}".
    ''' </summary>
    Private Shared Function LocalList(ByVal strNXXList As String, ByVal strSimpleRules As String) As String
        If strSimpleRules <> "Yes" Then Return strNXXList
        Dim arrNPAs As New List(Of String)
        For Each m As Match In Regex.Matches(strNXXList, "\((\d{3})\(")
            If Not arrNPAs.Contains(m.Groups(1).Value) Then arrNPAs.Add(m.Groups(1).Value)
        Next
        Return "(" & String.Join("|", arrNPAs) & ")\d{3}"
    End Function

    ''' <summary>
    ''' The 7-digit normalization rule of one NPA, its caller-ID-blocking twin, and (unless the
    ''' gateway is a SIP trunk) the outbound translation that dials the 7 digits again.
    ''' strPattern is the captured 7-digit pattern, e.g. "((55[0-2]|6)\d{4})".
    ''' </summary>
    Public Shared Function BuildCS7DigitRules(ByVal strNPA As String, ByVal strPattern As String, ByVal strNamePrefix As String, ByVal strCity As String, ByVal strStateProv As String, ByVal strSIPTrunk As String, ByVal strGWType As String, ByVal strBlockCallID As String, ByVal strBlockCallIDPattern As String, ByVal strOutboundTransRuleSuffix As String, ByVal strNPANXX As String, ByVal strExtAccessNum As String, ByVal strCopyright As String) As String
        Dim strName As String = strNamePrefix & "-" & strNPA & "-Local"
        Dim strDesc As String = Q("7-digit local dialing in " & strCity & ", " & strStateProv & " (" & strNPANXX & ")" & strCopyright)
        Dim strNorm As String = " -Description " & strDesc & " -Pattern " & Q("^" & strPattern & "$") & " -Translation " & Q("+1" & strNPA & "$1")
        Dim strBlockNorm As String = " -Description " & strDesc & " -Pattern " & Q("^(?:" & strBlockCallIDPattern & ")" & strPattern & "$") & " -Translation " & Q("+1" & strNPA & "$1;callerid=block")
        Dim strTrans As String = " -Description " & strDesc & " -Pattern " & Q("^\+1" & strNPA & strPattern & strOutboundTransRuleSuffix) & " -Translation " & Q(strExtAccessNum & "$1")
        Dim strOut As String
        If strGWType = "MSTeams" Then
            strOut = "$NR += New-CsVoiceNormalizationRule -Parent Global -Name " & Q(strName) & strNorm & " -InMemory" & vbCrLf
            If strBlockCallID = "Yes" Then strOut &= "$NR += New-CsVoiceNormalizationRule -Parent Global -Name " & Q(strName & "-BlockID") & strBlockNorm & " -InMemory" & vbCrLf
            If strSIPTrunk <> "Yes" Then strOut &= "New-CsTeamsTranslationRule -Identity " & Q(strName) & strTrans & vbCrLf
        Else
            strOut = "New-CsVoiceNormalizationRule -Parent $DialPlan -Name " & Q(strName) & strNorm & vbCrLf
            If strBlockCallID = "Yes" Then strOut &= "New-CsVoiceNormalizationRule -Parent $DialPlan -Name " & Q(strName & "-BlockID") & strBlockNorm & vbCrLf
            If strSIPTrunk <> "Yes" Then strOut &= "New-CsOutboundTranslationRule -Parent $Trunk -Name " & Q(strName) & strTrans & vbCrLf
        End If
        Return strOut
    End Function

    ''' <summary>
    ''' One Skype for Business local voice route for a list of NPA-NXX patterns, its
    ''' caller-ID-blocking twin, and (unless the gateway is a SIP trunk or the 7-digit rules
    ''' translate instead) the outbound translation that dials the 10 digits.
    ''' </summary>
    Public Shared Function BuildPSLocalRoute(ByVal strNamePrefix As String, ByVal iCSCombinedCount As Integer, ByVal strCity As String, ByVal strStateProv As String, ByVal strNXXList As String, ByVal strExtAccessNum As String, ByVal strNPANXX As String, ByVal strOutboundTransRuleSuffix As String, ByVal strSimpleRules As String, ByVal strSIPTrunk As String, ByVal strBlockCallID As String, ByVal strBlockCallIDRepl As String, ByVal b7Digit As Boolean, ByVal strCopyright As String) As String
        Dim strName As String = strNamePrefix & "-Local-" & iCSCombinedCount
        Dim strList As String = LocalList(strNXXList, strSimpleRules)
        Dim strDesc As String = " -Description " & Q("Local calls from " & strCity & ", " & strStateProv & " (" & strNPANXX & ")" & strCopyright)
        Dim strRoute As String = " -PstnUsages @{Add=" & Q(strNamePrefix & "-Local") & "} -PstnGatewayList @{Add=$PSTNGW}"
        Dim strOut As String = "New-CsVoiceRoute -Identity " & Q(strName) & strDesc & " -NumberPattern " & Q("^\+1(" & strList & ")") & strRoute & vbCrLf
        If strBlockCallID = "Yes" Then strOut &= "New-CsVoiceRoute -Identity " & Q(strNamePrefix & "-Local-BlockID-" & iCSCombinedCount) & strDesc & " -NumberPattern " & Q("^\+1((" & strList & ")\d{4});callerid=block") & strRoute & vbCrLf
        If strSIPTrunk <> "Yes" And Not b7Digit Then
            strOut &= "New-CsOutboundTranslationRule -Parent $Trunk -Name " & Q(strName) & strDesc & " -Pattern " & Q("^\+1((" & strList & ")\d{4})" & strOutboundTransRuleSuffix) & " -Translation " & Q(strExtAccessNum & "$1") & vbCrLf
            If strBlockCallID = "Yes" Then strOut &= "New-CsOutboundTranslationRule -Parent $Trunk -Name " & Q(strNamePrefix & "-Local-BlockID-" & iCSCombinedCount) & strDesc & " -Pattern " & Q("^\+1((" & strList & ")\d{4});callerid=block$") & " -Translation " & Q(strExtAccessNum & strBlockCallIDRepl & "$1") & vbCrLf
        End If
        Return strOut
    End Function

    ''' <summary>
    ''' One Microsoft Teams local voice route for a list of NPA-NXX patterns.
    ''' </summary>
    Public Shared Function BuildPSOnlineLocalRoute(ByVal strNamePrefix As String, ByVal iCSCombinedCount As Integer, ByVal strCity As String, ByVal strStateProv As String, ByVal strNXXList As String, ByVal strSimpleRules As String, ByVal strNPANXX As String, ByVal strCopyright As String) As String
        Return "New-CsOnlineVoiceRoute -Identity " & Q(strNamePrefix & "-Local-" & iCSCombinedCount) & " -Description " & Q("Local calls from " & strCity & ", " & strStateProv & " (" & strNPANXX & ")" & strCopyright) &
            " -NumberPattern " & Q("^\+1(" & LocalList(strNXXList, strSimpleRules) & ")") & " -OnlinePstnUsages " & Q(strNamePrefix & "-Local") & " -OnlinePstnGatewayList $PSTNGW" & vbCrLf
    End Function

End Class
End Namespace
