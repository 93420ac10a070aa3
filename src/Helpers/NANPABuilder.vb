Namespace SkypeOptimizer.Helpers
''' <summary>
''' Range builders that fold a set of three-digit exchange codes into as few patterns as possible.
''' Shared by the ruleset builds and the e-mailed ruleset updates.
''' </summary>
Public Module NANPABuilder

    Sub Build10LevelRange(ByRef strRange1 As String, ByRef strRange2 As String, ByRef strMultiRange3 As String, ByRef str2DigitRange As String, ByRef arrCache As Object, ByRef iCount As Integer, ByRef objAllNXX As StringDictionary, ByRef strNPA As String, ByVal iPrefix1 As Integer, ByVal iPrefix2 As Integer, ByVal strGWType As String, ByVal b7Digit As Boolean)
        Dim iLen As Integer

        iLen = Len(strRange1)
        If iLen = 0 Then
            Exit Sub ' There are no valid numbers in the 3rd digit range.  We can eliminate this RC.
        ElseIf iLen = 19 Then
            strRange2 = AddToRange(strRange2, iPrefix2)	'This whole prefix will be local, so add 2nd digit to range
        ElseIf iLen = 1 Then	'There is only one valid number in the third digit
            If RangeCheck(strNPA, iPrefix1 & iPrefix2, strRange1, objAllNXX, b7Digit) = True Then	'This is local, and can be grouped into the 2nd digit range
                strRange2 = AddToRange(strRange2, iPrefix2)
            Else	'This is local, but the last digit cannot be added to the prior digit
                strMultiRange3 = AddToRange(strMultiRange3, iPrefix1 & iPrefix2 & strRange1)
            End If
        ElseIf RangeCheck(strNPA, iPrefix1 & iPrefix2, strRange1, objAllNXX, b7Digit) = True Then	'This is local, and can be grouped into the 2nd digit range
            strRange2 = AddToRange(strRange2, iPrefix2)
        ElseIf Len(strRange1) < 1 Then
            strRange1 = iPrefix2 & strRange1
            strRange1 = Replace(strRange1, ",", "," & iPrefix2)
            str2DigitRange = AddToRange(str2DigitRange, strRange1)
        Else
            AddToArray(arrCache, iCount, strNPA, iPrefix1 & iPrefix2, strRange1, strGWType)
        End If
    End Sub

    Sub Build100LevelRange(ByRef strRange2 As String, ByRef strRange3 As String, ByRef strMultiRange2 As String, ByRef str2DigitRange As String, ByRef arrCache As Object, ByRef iCount As Integer, ByRef objAllNXX As StringDictionary, ByVal strNPA As String, ByVal iPrefix1 As String, ByVal iPrefix2 As String, ByVal strGWType As String, ByVal b7Digit As Boolean)
        Dim iLen As Integer

        iLen = Len(strRange2)
        If iLen = 0 Then
        ElseIf iLen = 19 Then	'Whole range can be summarized into 1 entry
            strRange3 = AddToRange(strRange3, iPrefix1)
        ElseIf iLen = 1 Then
            If RangeCheck(strNPA, iPrefix1, strRange2, objAllNXX, b7Digit) = True Then
                strRange3 = AddToRange(strRange3, iPrefix1)
            Else
                strMultiRange2 = AddToRange(strMultiRange2, iPrefix1 & strRange2)
            End If
        ElseIf RangeCheck(strNPA, iPrefix1, strRange2, objAllNXX, b7Digit) = True Then	'We will query to see if there is only one non-local exchange and remove the multi-level rule if so.
            strRange3 = AddToRange(strRange3, iPrefix1)
        Else
            AddToArray(arrCache, iCount, strNPA, iPrefix1, strRange2, strGWType)
        End If

        If Len(str2DigitRange) > 9 Then
            AddToArray(arrCache, iCount, strNPA, iPrefix1, str2DigitRange, strGWType)
        ElseIf Len(str2DigitRange) > 0 Then
            iPrefix2 = Left(str2DigitRange, 1)
            str2DigitRange = Mid(str2DigitRange, 2)
            str2DigitRange = Replace(str2DigitRange, "," & iPrefix2, ",")
            AddToArray(arrCache, iCount, strNPA, iPrefix1 & iPrefix2, str2DigitRange, strGWType)
        End If
    End Sub

    Sub BuildFinalRange(ByRef strRange3 As String, ByRef strMultiRange2 As String, ByRef strMultiRange3 As String, ByRef iCount As Integer, ByRef arrCache As Object, ByVal strNPA As String, ByVal strGWType As String)
        If Len(strRange3) > 0 Then AddToArray(arrCache, iCount, strNPA, "", strRange3, strGWType)
        If Len(strMultiRange3) > 0 Then AddToArray(arrCache, iCount, strNPA, "", strMultiRange3, strGWType)
        If Len(strMultiRange2) > 0 Then AddToArray(arrCache, iCount, strNPA, "", strMultiRange2, strGWType)
    End Sub

    Function AddToRange(ByVal strRange As String, ByVal iDigit As String)
        If Len(strRange) = 0 Then
            Return iDigit
        Else
            Return strRange & "," & iDigit
        End If
    End Function

    Sub AddToArray(ByRef arrCache As Object, ByRef iCount As Integer, ByVal strNPA As String, ByVal iPrefix As String, ByRef strRange As String, ByVal strGWType As String)
        Select Case strGWType
            Case "AudioCodes"
                If Len(strRange) > 90 Then	'Split into multiple entries
                    Dim iQtdEntries As Decimal
                    iQtdEntries = Math.Round(Len(strRange) / 90 + 0.5)
                    Dim iEntryLen As Object
                    iEntryLen = Len(strRange) / iQtdEntries
                    Dim y As Object
                    For y = 1 To iQtdEntries
                        Dim iChunk
                        If Len(strRange) < iEntryLen Then
                            iChunk = strRange
                        Else
                            Dim iPos As Object = InStr(iEntryLen, strRange, ",")
                            iChunk = Left(strRange, iPos - 1)
                            strRange = Mid(strRange, iPos + 1)
                        End If
                        ReDim Preserve arrCache(2, iCount)
                        arrCache(0, iCount) = strNPA
                        arrCache(1, iCount) = iPrefix
                        arrCache(2, iCount) = iChunk
                        iCount += 1
                    Next
                Else
                    ReDim Preserve arrCache(2, iCount)
                    arrCache(0, iCount) = strNPA
                    arrCache(1, iCount) = iPrefix
                    arrCache(2, iCount) = strRange
                    iCount += 1
                End If
            Case Else
                ReDim Preserve arrCache(2, iCount)
                arrCache(0, iCount) = strNPA
                arrCache(1, iCount) = iPrefix
                arrCache(2, iCount) = strRange
                iCount += 1
        End Select
    End Sub

    Function RangeCheck(ByVal strNPA As String, ByVal iPrefix As String, ByVal strOrigRange As String, ByVal objAllNXX As StringDictionary, ByRef b7Digit As Boolean) As Boolean
        If b7Digit = True Then Return False
        Dim tmpRange As String, iContains As Integer
        tmpRange = strOrigRange
        For iContains = 0 To 9
            If InStr(tmpRange, iContains) = 0 Then
                If Len(strNPA & iPrefix) = 5 Then
                    If objAllNXX.ContainsKey(iPrefix & iContains) = False Then tmpRange = AddToRange(tmpRange, iContains)
                Else
                    Dim y As Integer
                    Dim bFoundIt As Boolean
                    bFoundIt = False
                    For y = 0 To 9
                        If objAllNXX.ContainsKey(iPrefix & iContains & y) = True Then
                            bFoundIt = True
                            Exit For
                        End If
                    Next
                    If bFoundIt = False Then tmpRange = AddToRange(tmpRange, iContains)

                End If
            End If
        Next

        If Len(tmpRange) = 19 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The "National" rule base for a North American country: a pattern of the country's own
    ''' NPAs (its AreaCodes rows), folded with the same range builders as the exchanges, followed
    ''' by [2-9]\d{6}. A country without NPAs gets "", so no national number matches.
    ''' </summary>
    Function GetNANPACountryAC(ByVal strCountryID As String, ByVal strGWType As String, ByVal strExtAccessNum As String, ByVal strCallerID As String, ByVal strNamePrefix As String, ByVal DBConn As MySqlConnection) As String
        Dim dictNPAs As New StringDictionary
        Dim Command As New MySqlCommand("SELECT AreaCode FROM AreaCodes WHERE CountryID = @CountryID", DBConn)
        Command.Parameters.AddWithValue("@CountryID", strCountryID)
        Using RS As MySqlDataReader = Command.ExecuteReader()
            While RS.Read()
                dictNPAs(CStr(RS("AreaCode"))) = CStr(RS("AreaCode"))
            End While
        End Using

        Dim arrCache As Object = New Object(2, 0) {}
        Dim iCount As Integer = 0
        Dim strRange3 As String = "", strMultiRange2 As String = "", strMultiRange3 As String = ""
        For iPrefix1 As Integer = 2 To 9
            Dim strRange2 As String = "", str2DigitRange As String = ""
            For iPrefix2 As Integer = 0 To 9
                Dim strRange1 As String = ""
                For iPrefix3 As Integer = 0 To 9
                    If dictNPAs.ContainsKey(iPrefix1 & iPrefix2 & iPrefix3) Then strRange1 = AddToRange(strRange1, iPrefix3)
                Next
                ' The range check is skipped: codes that are not the country's never join a range.
                Build10LevelRange(strRange1, strRange2, strMultiRange3, str2DigitRange, arrCache, iCount, dictNPAs, "", iPrefix1, iPrefix2, strGWType, True)
            Next
            Build100LevelRange(strRange2, strRange3, strMultiRange2, str2DigitRange, arrCache, iCount, dictNPAs, "", iPrefix1, 0, strGWType, True)
        Next
        BuildFinalRange(strRange3, strMultiRange2, strMultiRange3, iCount, arrCache, "", strGWType)

        Dim strNPAList As String = ""
        For j As Integer = 0 To iCount - 1
            Dim strRange As String = arrCache(2, j)
            If InStr(strRange, ",") <> 0 Then strRange = "[" & strRange & "]"
            strNPAList &= FormatOutput(j, strGWType, arrCache(0, j), arrCache(1, j), strRange, strExtAccessNum, strCallerID, "National", strNamePrefix)
        Next
        If strNPAList = "" Then Return ""
        Return "(" & Left(strNPAList, InStrRev(strNPAList, "|") - 1) & ")[2-9]\d{6}"
    End Function
End Module
End Namespace
