Imports Microsoft.VisualBasic
Imports System
Imports System.Data

Public Module OutputBuilder
    ' Format gateway-specific output
    Public Function FormatOutput(ByVal iRuleNum As Integer, ByVal strGWType As String, ByVal strNPA As String, ByVal iPrefix As String, ByVal strRange As String, ByVal iExtAccessNum As String, ByVal strCallerID As String, ByVal strRuleType As String, ByVal strNamePrefix As String) As String
        Dim strRestofNumber As String
        Dim inpos As Integer
        Dim iLocalRuleID As Integer
        Dim strRangeList As String = ""
        Dim strNumToRemove As String

        ' Every type but Raw pads the pattern with "x" so it spans ten digits after +1; Raw
        ' builds no padding.
        If strGWType <> "Raw" Then
            If iPrefix <> "" Or InStr(strRange, "[") Then
                inpos = InStr(strRange, ",")
                ' A range like "[1,2]" has its first comma at position 3, so it counts as one
                ' digit. NPA "425" plus prefix "555" gives 10 - (6 + 1) = 3 x's.
                For intIterator As Integer = 1 To 10 - ((strNPA & iPrefix).Length + (inpos - 2))
                    strRestofNumber = strRestofNumber & "x"
                Next
            Else
                If strRange <> "" Then
                    ' Example: NPA "425" and range "55" give 10 - 5 = 5 x's.
                    For intIterator As Integer = 1 To 10 - (strNPA & strRange).Length
                        strRestofNumber = strRestofNumber & "x"
                    Next
                Else
                    ' With no prefix and no range, only the area code is fixed, so all seven
                    ' remaining digits are wildcards.
                    strRestofNumber = "xxxxxxx"
                End If
            End If
        End If

        ' Any rule type other than "LD" maps to 2; only the AudioCodes line uses this value.
        If strRuleType = "LD" Then
            iLocalRuleID = 1
        Else
            iLocalRuleID = 2
        End If

        Select Case strGWType
            Case "AudioCodes"
                ' "+" binds tighter than "&", so iRuleNum + 11 and iRuleNum + 1 are summed
                ' before being joined as text.
                strRangeList = "NumberMapIp2Tel " & iRuleNum + 11 & " = " & Chr(34) & strNamePrefix & "-" & iRuleNum + 1 & Chr(34) & ", " & Chr(34) & "+1" & strNPA & iPrefix & strRange & strRestofNumber & "#" & Chr(34) & ", " & Chr(34) & "*" & Chr(34) & ", " & Chr(34) & "*" & Chr(34) & ", " & Chr(34) & "*" & Chr(34) & ", " & Chr(34) & "*" & Chr(34) & ", 255, 255, " & iLocalRuleID & ", 0, 255, " & Chr(34) & iExtAccessNum & Chr(34) & ", " & Chr(34) & Chr(34) & ", 255, " & Chr(34) & "Any" & Chr(34) & ";" & vbCrLf
            Case "Cisco"
                strRangeList = strNamePrefix & "-" & iRuleNum + 1 & ", " & Chr(34) & "\+1" & strNPA & iPrefix & strRange & strRestofNumber & Chr(34) & vbCrLf
            Case "Generic"
                strRangeList = "+1" & strNPA & iPrefix & strRange & strRestofNumber
            Case "Skype4B", "MSTeams", "JSON"
                inpos = InStr(strRange, ",")
                ' A comma at position 3 means single-digit choices, so "[1,2,3]" becomes the
                ' class "[123]". Otherwise "[12,34]" becomes the group "(12|34)".
                If inpos = 3 Then
                    'Remove extra characters, as they are no longer needed
                    strRange = Replace(strRange, ",", "")
                Else
                    strRange = Replace(strRange, ",", "|")
                    strRange = Replace(strRange, "[", "(")
                    strRange = Replace(strRange, "]", ")")
                End If

                'Handle exclusion list. If there are 6 or more exclusions (out of 9 possible digits), excluded digits become inclusive.
                If InStr(strRange, "|") = 0 And Len(strRange) > 7 Then         'First check that there are no ranges
                    ' Example: "[0123456]" is longer than 7 with no "|", so it becomes
                    ' "[^789]".
                    For intIterator As Integer = 0 To 9
                        'Reverse list - first, go through digit range and if not excluded, load concatenated string
                        If InStr(strRange, CStr(intIterator)) = 0 Then
                            strNumToRemove = strNumToRemove & CStr(intIterator)
                        End If
                    Next
                    'Output reversed list in standard format
                    strRange = "[^" & strNumToRemove & "]"
                End If

                If Len(iPrefix) = 0 And InStr(strRange, "|") = 0 And InStr(strRange, "[") = 1 Then
                    strRangeList = iPrefix & strRange & "\d\d|"
                ElseIf Len(iPrefix) + InStr(strRange, "|") < 2 Or Len(iPrefix) + InStr(strRange, "|") = 4 Then
                    'Due to optional users creating international rules based on 11digit numbers, we need to adjust if the prefix + range are 2 digits or less
                    If Len(iPrefix) = 0 And InStr(strRange, "|") = 0 And Len(strRange) = 3 Then
                        'This is a NPA rule with an area code, so no change
                        strRangeList = iPrefix & strRange & "|"
                    Else
                        'This rule needs special handling, so we add an extra \d for characters 1 and 2
                        strRangeList = iPrefix & strRange & "\d|"
                    End If
                Else
                    strRangeList = iPrefix & strRange & "|"
                End If

                'Special handler if there is NO prefix, there is a range specified in the range field, but there is no national/local separator
                If Len(iPrefix) = 0 And Len(strRange) = 1 Then
                    strRangeList = strRange & "\d\d|"
                End If

                ' Example: "(123|456)" has "|" at position 5 and yields "123|456|".
                If Len(iPrefix) = 0 And InStr(strRange, "|") = 5 Then
                    strRangeList = Replace(strRangeList, "(", "")
                    strRangeList = Replace(strRangeList, ")", "")
                End If

            Case "Raw"
                inpos = InStr(strRange, ",")
                If inpos = 3 Then
                    'Remove extra characters, as they are no longer needed
                    strRange = Replace(strRange, ",", "")
                Else
                    strRange = Replace(strRange, ",", "|")
                    strRange = Replace(strRange, "[", "(")
                    strRange = Replace(strRange, "]", ")")
                End If

                strRangeList = "(" & iPrefix & strRange & ")|"
        End Select
        ' An unrecognized gateway type returns an empty string.
        Return strRangeList
    End Function
End Module
