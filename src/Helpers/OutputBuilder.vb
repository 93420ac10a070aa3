Namespace SkypeOptimizer.Helpers
''' <summary>
''' Writes one range-table entry in the syntax of the gateway type.
''' </summary>
Public Module OutputBuilder

    Function FormatOutput(ByVal iRuleNum, ByVal strGWType, ByVal strNPA, ByVal iPrefix, ByVal strRange, ByVal strExtAccessNum, ByVal strCallerID, ByVal strRuleType, ByVal strNamePrefix)
        Dim strLeftBracket, y, z, iPos As Object

        ' Outside Raw, one "x" is added for each digit still missing to make ten. NPA "212",
        ' prefix "55" and range "[1,2]" count 3+2+1 digits, which leaves "xxxx".
        If strGWType <> "Raw" Then
            'Start conversion to IP2Tel if necessary.
            If iPrefix <> "" Or InStr(strRange, "[") Then
                iPos = InStr(strRange, ",")
                For y = 1 To 10 - ((strNPA & iPrefix).Length + (iPos - 2))
                    strLeftBracket = strLeftBracket & "x"
                Next
            Else
                If strRange <> "" Then
                    For y = 1 To 10 - (strNPA & strRange).Length
                        strLeftBracket = strLeftBracket & "x"
                    Next
                Else
                    ' With no prefix, brackets or range, the seven digits after the NPA are all
                    ' padded.
                    strLeftBracket = "xxxxxxx"
                End If
            End If
        End If

        Dim bIsStarNumber As Object
        ' "LD" rules get 1 and every other type gets 2. The value is written into the AudioCodes
        ' entry.
        If strRuleType = "LD" Then
            bIsStarNumber = 1
        Else
            bIsStarNumber = 2
        End If

        Select Case strGWType
            Case "AudioCodes"
                ' Entry numbers start at 11 and name suffixes at 1: iRuleNum 0 gives
                ' NumberMapIp2Tel 11 named "<prefix>-1". The "#" closes the number.
                FormatOutput = "NumberMapIp2Tel " & (iRuleNum + 11) & " = """ & strNamePrefix & "-" & (iRuleNum + 1) & """, ""+1" & strNPA & iPrefix & strRange & strLeftBracket & "#"", ""*"", ""*"", ""*"", ""*"", 255, 255, " & bIsStarNumber & ", 0, 255, """ & strExtAccessNum & """, """", 255, ""Any"";" & vbCrLf
            Case "Generic"
                FormatOutput = "+1" & strNPA & iPrefix & strRange & strLeftBracket
            Case "Cisco"
                'A list of single digits becomes a character class, a list of longer codes a group of alternatives.
                If InStr(strRange, ",") = 3 Then
                    strRange = Replace(strRange, ",", "")
                Else
                    strRange = Replace(Replace(Replace(strRange, ",", "\|"), "[", "\("), "]", "\)")
                End If
                FormatOutput = "rule " & (iRuleNum + 1) & " /^\+1\(" & strNPA & iPrefix & strRange & Replace(strLeftBracket, "x", ".") & "\)$/ /" & strExtAccessNum & "\1/" & vbCrLf
            Case "Lync", "Skype4B", "S4BOnline", "MSTeams", "JSON"
                'Convert all commas to | for CS Syntax.
                iPos = InStr(strRange, ",")
                If iPos = 3 Then
                    strRange = Replace(strRange, ",", "")
                Else
                    strRange = Replace(strRange, ",", "|")
                    strRange = Replace(strRange, "[", "(")
                    strRange = Replace(strRange, "]", ")")
                End If
                ' A one-token class longer than seven characters becomes a negated class of the
                ' absent digits: "[1234567]" gives "[^089]".
                If InStr(strRange, "|") = 0 And Len(strRange) > 7 Then 'Figure out what we dont want and build an exclusion list.
                    For y = 0 To 9
                        If InStr(strRange, y) = 0 Then z = z & y
                    Next
                    strRange = "[^" & z & "]"
                End If

                ' A bare class such as "[23]" stands for the first digit of three, so it gives
                ' "[23]\d\d|".
                If Len(iPrefix) = 0 And (InStr(strRange, "|") = 0 And InStr(strRange, "[") = 1) Then
                    FormatOutput = iPrefix & strRange & "\d\d|"
                Else
                    ' Prefix "2" with "[01]" adds up to 1 and gives "2[01]\d|". Prefix "21" with
                    ' "[23]" adds up to 2 and gives "21[23]|".
                    If (Len(iPrefix) + InStr(strRange, "|")) < 2 Or (Len(iPrefix) + InStr(strRange, "|")) = 4 Then
                        If Len(iPrefix) = 0 And InStr(strRange, "|") = 0 And Len(strRange) = 3 Then
                            FormatOutput = iPrefix & strRange & "|"
                        Else
                            FormatOutput = iPrefix & strRange & "\d|"
                        End If
                    Else
                        FormatOutput = iPrefix & strRange & "|"
                    End If
                End If
                If Len(iPrefix) = 0 And Len(strRange) = 1 Then
                    FormatOutput = strRange & "\d\d|"
                End If
                ' Three-digit alternatives with no prefix lose their parentheses, so "(212|213)|"
                ' becomes "212|213|".
                If Len(iPrefix) = 0 And InStr(strRange, "|") = 5 Then
                    FormatOutput = Replace(FormatOutput, "(", "")
                    FormatOutput = Replace(FormatOutput, ")", "")
                End If
            Case "Raw"
                'Convert all commas to | for CS Syntax.
                iPos = InStr(strRange, ",")
                If iPos = 3 Then
                    strRange = Replace(strRange, ",", "")
                Else
                    strRange = Replace(strRange, ",", "|")
                    strRange = Replace(strRange, "[", "(")
                    strRange = Replace(strRange, "]", ")")
                End If
                ' Each entry ends with "|". GetNANPACountryAC trims the last one with InStrRev.
                FormatOutput = "(" & iPrefix & strRange & ")|"
        End Select
    End Function
End Module
End Namespace
