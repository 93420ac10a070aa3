Namespace SkypeOptimizer.Helpers
''' <summary>
''' Builds regular expressions for ranges of digit strings.
''' </summary>
Public Class RegexBuilder

    ''' <summary>
    ''' Returns a pattern that matches exactly the digit strings from strFirst to strLast, which
    ''' have the same length. For example, 1250 to 1399 gives 1(2[5-9]|3\d)\d.
    ''' </summary>
    Public Shared Function RegexRange(ByVal strFirst As String, ByVal strLast As String) As String
        Dim iLen As Integer = strFirst.Length
        If strFirst = strLast Then Return strFirst
        Dim iFirst As Integer = CInt(Left(strFirst, 1))
        Dim iLast As Integer = CInt(Left(strLast, 1))
        Dim strFirstRest As String = Mid(strFirst, 2)
        Dim strLastRest As String = Mid(strLast, 2)
        If iFirst = iLast Then Return iFirst & RegexRange(strFirstRest, strLastRest)

        ' Split into the rest of the first digit, the whole digits between, and the start of the
        ' last digit. A first digit whose rest is all zeros, or a last digit whose rest is all
        ' nines, counts as whole.
        Dim arrParts As New List(Of String)
        Dim iLow As Integer = iFirst
        Dim iHigh As Integer = iLast
        If strFirstRest <> New String("0"c, iLen - 1) Then
            arrParts.Add(iFirst & RegexRange(strFirstRest, New String("9"c, iLen - 1)))
            iLow += 1
        End If
        If strLastRest <> New String("9"c, iLen - 1) Then iHigh -= 1
        If iLow <= iHigh Then arrParts.Add(DigitClass(iLow, iHigh) & AnyDigits(iLen - 1))
        If iHigh < iLast Then arrParts.Add(iLast & RegexRange(New String("0"c, iLen - 1), strLastRest))
        If arrParts.Count = 1 Then Return arrParts(0)
        Return "(" & String.Join("|", arrParts) & ")"
    End Function

    Private Shared Function DigitClass(ByVal iLow As Integer, ByVal iHigh As Integer) As String
        If iLow = iHigh Then Return CStr(iLow)
        If iLow = 0 And iHigh = 9 Then Return "\d"
        If iHigh = iLow + 1 Then Return "[" & iLow & iHigh & "]"
        Return "[" & iLow & "-" & iHigh & "]"
    End Function

    Private Shared Function AnyDigits(ByVal iCount As Integer) As String
        If iCount = 0 Then Return ""
        If iCount = 1 Then Return "\d"
        Return "\d{" & iCount & "}"
    End Function

End Class
End Namespace
