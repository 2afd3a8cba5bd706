Imports System.Text.RegularExpressions

Public Module RegexBuilder

    ' Returns a regular expression string that matches the integers between iStart and iEnd inclusive. Both should be positive integers with equal number of digits and iStart <= iEnd.
    Function RegexRange(ByVal iStart As String, ByVal iEnd As String) As String
        Dim iBottom As Integer, iTop As Integer, shrdLetters As String, curLetter As String
        Dim iFinish As String, [sTop] As String, sBottom As String, shrdStart As String, shrdEnd As String, strTemp As String
        Dim shrdStartLeft As String, shrdEndLeft As String
        Dim bFound As Boolean, i As Integer, iLen As Integer
        Dim iCurStart As String, iCurEnd As String, iTopNext As Integer, iLimit As Integer
        Dim iFirst As Integer, iLast As Integer
        Dim shrdRegex As String
        Dim shrdAddText As String
        Dim shrdStartText As String
        Dim shrdEndText As String
        Dim shrdTail As String
        Dim n As Integer
        Dim regex0s As New Regex("^0+$")
        Dim regex9s As New Regex("^9+$")

        If iStart = iEnd Then
            RegexRange = "(" + iStart + ")"
        Else
            iLen = Len(iStart)
            i = 0

            ' Find the shared leftmost digits and return them in shrdLetters.
            Do
                i = i + 1
                ' iStart differs from iEnd here, so the loop stops at the first differing position
                ' i, leaving sBottom and sTop as those digits; shrdLetters stays empty when the
                ' first digits already differ.
                curLetter = Left(iStart, i)
                strTemp = Left(iEnd, i)
                If curLetter = strTemp Then
                    shrdLetters = curLetter
                    bFound = True
                Else
                    bFound = False
                    sBottom = Mid(iStart, i, 1)
                    [sTop] = Mid(iEnd, i, 1)
                End If
            Loop While bFound = True

            ' Example: "1200".."1399" gives i = 2, shrdLetters "1", shrdStart "200" and shrdEnd
            ' "399".
            shrdStart = Mid(iStart, i)
            shrdEnd = Mid(iEnd, i)

            ' Check if we can use the neat [n-m] pattern for the first digit after the shared digits.
            If (sBottom <> "0" Or [sTop] <> "9") And regex0s.IsMatch(Mid(shrdStart, 2)) And regex9s.IsMatch(Mid(shrdEnd, 2)) Then
                If Len(shrdStart) - 1 = 1 Then
                    shrdRegex = shrdLetters + "[" + sBottom + "-" + [sTop] + "]\d"
                Else
                    shrdRegex = shrdLetters + "[" + sBottom + "-" + [sTop] + "]\d{" + CStr(Len(shrdStart) - 1) + "}"
                End If
                RegexRange = "(" + shrdRegex + ")"
                Exit Function
            End If

            ' Only reached with sBottom "0" and sTop "9", e.g. "1000".."1999" gives 1\d{3}.
            If regex0s.IsMatch(shrdStart) And regex9s.IsMatch(shrdEnd) Then
                ' We have a special case of a range with the ends 0000..., 999... where we can just return shared regex chars + \d{n}
                shrdRegex = shrdLetters + "\d{" + CStr(Len(shrdStart)) + "}"
            Else
                ' Only the last digit differs, e.g. "123".."127" gives 12[3-7]; shrdRegex stays
                ' empty and is set from shrdLetters below.
                If i = iLen Then
                    shrdLetters = shrdLetters + "[" + shrdStart + "-" + shrdEnd + "]"
                Else
                    ' Value of shrdStart with its first digit dropped, converted to a number, e.g.
                    ' "200" Mod 100 = 0 and "234" Mod 100 = 34. Zero means the start is a round
                    ' d00... value, so the whole lower block needs no separate alternatives.
                    iTop = shrdStart Mod (10 ^ (Len(shrdStart) - 1))

                    ' Check for special case where it is the form [0-n][0-9][0-9]...  and we can just omit the first digit range.
                    If iTop = 0 And sBottom < [sTop] Then
                        ' sTop is a string, so the subtraction and comparison rely on implicit
                        ' numeric conversion.
                        If sBottom = [sTop] - 1 Then
                            ' We don't want a redundent bracket for just one possibility.
                            shrdRegex = sBottom
                        Else
                            shrdRegex = "[" + sBottom + "-" + CStr([sTop] - 1) + "]"
                        End If
                        For n = 1 To Len(shrdStart) - 1
                            shrdRegex = shrdRegex + "\d"
                        Next n

                        ' Loop through the rest of the digits constructing the upper limits but noting the the first digit must be > 0
                        iLen = Len(shrdStart)
                        For i = 2 To iLen
                            iCurStart = Left(shrdEnd, i - 1)
                            iBottom = CLng(Mid(shrdEnd, i, 1))
                            If iBottom > 0 Then
                                ' At the last position Mid returns an empty string, which "^9+$"
                                ' does not match, so the last digit always takes the else branch.
                                shrdTail = Mid(shrdEnd, i + 1)
                                ' Check if text after current position are all 9
                                If regex9s.IsMatch(shrdTail) Then
                                    iCurEnd = iCurStart + "[0-" + CStr(iBottom) + "]"
                                    For n = i To iLen - 1
                                        iCurEnd = iCurEnd + "\d"
                                    Next n
                                    ' Forces the loop to stop after this pass, since a tail of all
                                    ' 9s is already covered by the \d run.
                                    i = iLen
                                Else
                                    ' Before the last position, lower this digit by one, because
                                    ' values that keep the exact digit are covered by the longer
                                    ' prefixes of later iterations.
                                    If Len(iCurStart) < iLen - 1 Then iBottom = iBottom - 1
                                    If iBottom = 9 Then
                                        iCurEnd = iCurStart + "\d"
                                    ElseIf iBottom > 0 Then
                                        iCurEnd = iCurStart + "[0-" + CStr(iBottom) + "]"
                                    Else
                                        iCurEnd = iCurStart + "0"
                                    End If
                                    For n = i To iLen - 1
                                        iCurEnd = iCurEnd + "\d"
                                    Next n
                                End If
                            Else
                                iCurEnd = iCurStart + "0"
                            End If

                            ' Add to the regexp if the regexp constructed is same length as original
                            If Len(iCurEnd) >= iLen Then shrdEndText = shrdEndText + "|" + iCurEnd
                        Next i

                        shrdRegex = shrdRegex + shrdEndText
                    End If

                    ' If the max possible (in the shared range) begins with [1-9] and is followed by all 9s, then
                    ' do until same digit count as upperbound, since we can just use [1-9]\d{n} to reach it
                    If regex9s.IsMatch(Mid(shrdEnd, 2)) And Left(shrdStart, 1) < Left(shrdEnd, 1) Then
                        ' sBottom + 1 adds numerically, e.g. "2" + 1 gives 3.
                        shrdRegex = "[" + CStr(sBottom + 1) + "-" + [sTop] + "]"
                        For n = 1 To Len(shrdStart) - 2
                            shrdRegex = shrdRegex + "\d"
                        Next n

                        ' Loop through the rest of the digits constructing the lesser limits
                        iLen = Len(shrdStart)
                        For i = iLen To 2 Step -1
                            iCurStart = Left(shrdStart, i - 1)
                            iBottom = CLng(Mid(shrdStart, i, 1))
                            If iBottom < 9 Then
                                ' Before the last position, raise this digit by one, because
                                ' values that keep the exact digit are covered by the longer
                                ' prefixes of earlier iterations.
                                If Len(iCurStart) < iLen - 1 Then iBottom = iBottom + 1
                                If iBottom = 0 Then
                                    iCurEnd = iCurStart + "\d"
                                ElseIf iBottom < 9 Then
                                    iCurEnd = iCurStart + "[" + CStr(iBottom) + "-9]"
                                Else
                                    iCurEnd = iCurStart + "9"
                                End If
                                For n = i To iLen - 1
                                    iCurEnd = iCurEnd + "\d"
                                Next n
                            Else
                                iCurEnd = iCurStart + "9"
                            End If

                            If Len(iCurEnd) >= iLen Then shrdStartText = shrdStartText + iCurEnd + "|"
                        Next i

                        shrdRegex = shrdStartText + shrdRegex
                    End If

                    If iTop <> 0 Then
                        shrdStartLeft = Left(shrdStart, 1)
                        shrdEndLeft = Left(shrdEnd, 1)
                        iLen = Len(shrdStart)

                        ' Difference of the first differing digits, e.g. "234".."567" gives 3, so
                        ' the middle block is [3-4]\d\d; a difference of 1 leaves no middle block.
                        iFinish = CLng(shrdEndLeft) - CLng(shrdStartLeft)
                        If iLen = 1 Then
                            shrdAddText = shrdAddText + "[" + shrdStart + "-" + shrdEnd + "]"
                        Else

                            ' Loop through the rest of the digits constructing the lesser limits
                            For i = iLen To 2 Step -1
                                iCurStart = Left(shrdStart, i - 1)
                                iBottom = CLng(Mid(shrdStart, i, 1))
                                If iBottom < 9 Then
                                    If Len(iCurStart) < iLen - 1 Then iBottom = iBottom + 1
                                    If iBottom = 0 Then
                                        iCurEnd = iCurStart + "\d"
                                    ElseIf iBottom < 9 Then
                                        iCurEnd = iCurStart + "[" + CStr(iBottom) + "-9]"
                                    Else
                                        iCurEnd = iCurStart + "9"
                                    End If
                                    For n = i To iLen - 1
                                        iCurEnd = iCurEnd + "\d"
                                    Next n
                                Else
                                    iCurEnd = iCurStart + "9"
                                End If

                                If Len(iCurEnd) >= iLen Then shrdStartText = shrdStartText + iCurEnd + "|"
                            Next i

                            ' Loop through the rest of the digits constructing the upper limits
                            For i = 2 To iLen
                                iCurStart = Left(shrdEnd, i - 1)
                                iBottom = CLng(Mid(shrdEnd, i, 1))
                                If iBottom > 0 Then
                                    shrdTail = Mid(shrdEnd, i + 1)
                                    If regex9s.IsMatch(shrdTail) Then
                                        iCurEnd = iCurStart + "[0-" + CStr(iBottom) + "]"
                                        For n = i To iLen - 1
                                            iCurEnd = iCurEnd + "\d"
                                        Next n
                                        i = iLen
                                    Else
                                        If Len(iCurStart) < iLen - 1 Then iBottom = iBottom - 1
                                        If iBottom = 9 Then
                                            iCurEnd = iCurStart + "\d"
                                        ElseIf iBottom > 0 Then
                                            iCurEnd = iCurStart + "[0-" + CStr(iBottom) + "]"
                                        Else
                                            iCurEnd = iCurStart + "0"
                                        End If
                                        For n = i To iLen - 1
                                            iCurEnd = iCurEnd + "\d"
                                        Next n
                                    End If
                                Else
                                    iCurEnd = iCurStart + "0"
                                End If

                                If Len(iCurEnd) >= iLen Then shrdEndText = shrdEndText + "|" + iCurEnd
                            Next i

                            ' If first digit up is more than one less than from digit (like [1-3]) we can have e.g. [1-3][0-9][0-9]
                            If iFinish = 2 Then
                                iTopNext = CLng(shrdStartLeft) + 1
                                shrdAddText = iTopNext
                            ElseIf iFinish > 2 Then
                                iLimit = CLng(shrdStartLeft) + 1
                                iTopNext = CLng(shrdEndLeft) - 1
                                shrdAddText = "[" + CStr(iLimit) + "-" + CStr(iTopNext) + "]"
                            End If

                            ' Add in rest of digits
                            If iFinish > 1 Then
                                For n = 1 To iLen - 1
                                    shrdAddText = shrdAddText + "\d"
                                Next n
                            End If

                            ' Check if the coincidental digits make an extra bracket that is not needed
                            iFirst = -1
                            If shrdAddText <> "" Then
                                iFirst = UBound(Split(shrdAddText, "\d"))
                            End If
                            iLast = UBound(Split(iCurEnd, "\d"))
                            If iFirst = iLast Then
                                If iFinish = 2 Then
                                    shrdAddText = "[" + CStr(iTopNext) + CStr(iTopNext + 1) + "]"
                                ElseIf iFinish > 2 Then
                                    shrdAddText = "[" + CStr(iLimit) + "-" + CStr(iTopNext + 1) + "]"
                                End If
                                For n = 1 To iLen - 1
                                    shrdAddText = shrdAddText + "\d"
                                Next n
                                shrdEndText = ""
                            End If

                            shrdRegex = shrdStartText + shrdAddText + shrdEndText

                        End If

                    End If
                End If

                ' Remove any empty alternations...
                shrdRegex = Replace(shrdRegex, "||", "|")
                ' Lower alternatives are appended with a trailing "|", which is removed here.
                If Right(shrdRegex, 1) = "|" Then shrdRegex = Mid(shrdRegex, 1, Len(shrdRegex) - 1)

                ' Add any shared digits to output.
                If shrdLetters <> "" And shrdRegex <> "" Then shrdRegex = shrdLetters + "(" + shrdRegex + ")"
                If shrdLetters <> "" And shrdRegex = "" Then shrdRegex = shrdLetters

            End If


            shrdRegex = Replace(shrdRegex, "*", "\*")

            ' Now cycle through each of the "\d" to find the longest sequence
            If Len(iStart) > 3 Then
                shrdAddText = "\d\d"
                For n = 3 To Len(iStart) - 1
                    shrdAddText = shrdAddText + "\d"
                Next n
                For n = Len(iStart) - 1 To 3 Step -1
                    shrdRegex = Replace(shrdRegex, shrdAddText, "\d{" + CStr(n) + "}")
                    ' Drops one "\d" token, which is two characters.
                    shrdAddText = Left(shrdAddText, Len(shrdAddText) - 2)
                Next n
            End If

            ' Every return path wraps the result in parentheses.
            shrdRegex = "(" + shrdRegex + ")"
            RegexRange = shrdRegex
        End If
    End Function
End Module
