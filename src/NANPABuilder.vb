Imports Microsoft.VisualBasic
Imports System.Collections.Specialized
Imports MySqlConnector

Public Module NANPABuilder

    ''' <summary>
    ''' Three nested digit loops find which NPAs exist, the Build helpers fold complete digit sets
    ''' into shorter prefixes and put the rest into arrCache rows, and each row is formatted by
    ''' OutputBuilder.FormatOutput and concatenated into one pattern.
    ''' </summary>
    Public Function GetNANPACountryAC(ByVal strCountryID As String, ByVal strGWType As String, ByVal iExtAccessNum As String, ByVal strCallerID As String, ByVal strNamePrefix As String, ByVal DBO As MySqlConnection) As String
        Dim arrCache(0, 0)
        Dim oNPAList As StringDictionary
        Dim strNPA, strRange1 As String
        Dim strQuery As String
        Dim oCmd As MySqlCommand
        Dim oReader As MySqlDataReader
        Dim iCount As Integer
        Dim iPrefix1 As Integer
        Dim iPrefix2 As Integer = 0
        Dim oAllNXX As StringDictionary
        Dim iNPACount As Integer
        Dim str2DigitRange, strRange2, strRange3, strMultiRange2, strMultiRange3 As String
        Dim strFinal As String = ""
        Dim bSkipRangeCheck As Boolean

        oNPAList = New StringDictionary
        ' With this True, RangeCheck always returns False, so no gaps are filled and oAllNXX,
        ' never assigned, is never read.
        bSkipRangeCheck = True

        'Get all NPAs for country
        strQuery = "SELECT NPA FROM NANPA_NPA WHERE CountryID = @CountryID"
        oCmd = New MySqlCommand(strQuery, DBO)
        oCmd.Parameters.AddWithValue("@CountryID", strCountryID)
        oReader = oCmd.ExecuteReader

        Do While oReader.Read
            strNPA = oReader("NPA")
            ' StringDictionary.Add throws on a duplicate key, so each NPA must appear once per
            ' country.
            oNPAList.Add(strNPA, strNPA)
        Loop
        oReader.Close()

        ' Row 0 holds the NPA, row 1 the prefix, row 2 the digit range; entries are columns
        ' because ReDim Preserve can only grow the last dimension.
        ReDim arrCache(2, 0)
        ' Only NPAs starting with 2 to 9 are looked at.
        For iPrefix1 = 2 To 9
            strRange2 = ""
            str2DigitRange = ""
            For iPrefix2 = 0 To 9
                strRange1 = ""
                For iNPACount = 0 To 9
                    ' The key is the three digits concatenated, for example 2, 1 and 2 give "212".
                    If oNPAList.ContainsKey(iPrefix1 & iPrefix2 & iNPACount) = True Then
                        strRange1 = AddToRange(strRange1, iNPACount)
                    End If
                Next
                Build10LevelRange(strRange1, strRange2, strMultiRange3, str2DigitRange, arrCache, iCount, oAllNXX, strNPA, iPrefix1, iPrefix2, strGWType, bSkipRangeCheck)
            Next

            Build100LevelRange(strRange2, strRange3, strMultiRange2, str2DigitRange, arrCache, iCount, oAllNXX, strNPA, iPrefix1, iPrefix2, strGWType, bSkipRangeCheck)

        Next

        ' strNPA still holds the last NPA read from the query and is stored in every cache row.
        BuildFinalRange(strRange3, strMultiRange2, strMultiRange3, iCount, arrCache, strNPA, strGWType)

        Dim i As Integer

        For i = 0 To UBound(arrCache, 2)
            ' A comma list such as "1,3,5" is handed on wrapped as "[1,3,5]".
            If InStr(arrCache(2, i), ",") Then
                strFinal = strFinal & OutputBuilder.FormatOutput(i, strGWType, arrCache(0, i), arrCache(1, i), "[" & arrCache(2, i) & "]", iExtAccessNum, strCallerID, "Local", strNamePrefix)
            Else
                strFinal = strFinal & OutputBuilder.FormatOutput(i, strGWType, arrCache(0, i), arrCache(1, i), arrCache(2, i), iExtAccessNum, strCallerID, "Local", strNamePrefix)
            End If
        Next

        ' Keeps everything before the last "|" of the formatted output, then appends the 8xx
        ' codes; with no "|" at all, Left gets a negative length and throws.
        strFinal = "(" & Left(strFinal, InStrRev(strFinal, "|", -1) - 1) & "|8(00|33|44|55|66|77|88))"

        oNPAList.Clear()
        oNPAList = Nothing

        ' The lookahead rejects numbers starting 900 or 976, and the tail requires seven digits
        ' whose first is 2 to 9.
        strFinal = "(?!(900|976))" & strFinal & "[2-9]\d{6}$"

        Return strFinal

    End Function

    ''' <summary>
    ''' strRange1 lists the third digits present under first digit iPrefix1 and second digit
    ''' iPrefix2; its length picks the case, since ten digits give 19 characters and one digit gives
    ''' 1.
    ''' </summary>
    Public Sub Build10LevelRange(ByRef strRange1 As String, ByRef strRange2 As String, ByRef strMultiRange3 As String, ByRef str2DigitRange As String, ByRef arrCache As Object,
		   ByRef iCount As Integer, ByRef objAllNXX As StringDictionary, ByRef strNPA As String, ByVal iPrefix1 As Integer, ByVal iPrefix2 As Integer, ByVal strGWType As String,
           ByVal bSkipRangeCheck As Boolean)

        Select Case Len(strRange1)
            Case 0
            Case 19
                ' All ten NPAs exist, so the second digit alone can stand for them at the next
                ' level.
                strRange2 = AddToRange(strRange2, iPrefix2)
            Case 1
                If RangeCheck(strNPA, iPrefix1 & iPrefix2, strRange1, objAllNXX, bSkipRangeCheck) = True Then
                    strRange2 = AddToRange(strRange2, iPrefix2)
                Else
                    ' A lone NPA such as "215" is kept whole in the three-digit list.
                    strMultiRange3 = AddToRange(strMultiRange3, iPrefix1 & iPrefix2 & strRange1)
                End If
            Case Else
                If RangeCheck(strNPA, iPrefix1 & iPrefix2, strRange1, objAllNXX, bSkipRangeCheck) = True Then
                    strRange2 = AddToRange(strRange2, iPrefix2)
                Else
                    If Len(strRange1) < 1 Then
                        strRange1 = iPrefix2 & strRange1
                        strRange1 = Replace(strRange1, ",", "," & iPrefix2)
                        str2DigitRange = AddToRange(str2DigitRange, strRange1)
                    Else
                        ' For example prefix "21" with range "1,3,5" becomes its own cache row.
                        AddToArray(arrCache, iCount, strNPA, iPrefix1 & iPrefix2, strRange1, strGWType)
                    End If
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Repeats the folding one level up: strRange2 lists the second digits whose ten NPAs all exist
    ''' under first digit iPrefix1.
    ''' </summary>
    Public Sub Build100LevelRange(ByRef strRange2 As String, ByRef strRange3 As String, ByRef strMultiRange2 As String, ByRef str2DigitRange As String, ByRef arrCache As Object,
		   ByRef iCount As Integer, ByRef objAllNXX As StringDictionary, ByVal strNPA As String, ByVal iPrefix1 As String, ByVal iPrefix2 As String, ByVal strGWType As String,
           ByVal bSkipRangeCheck As Boolean)

        Select Case Len(strRange2)
            Case 0
            Case 19
                ' All hundred NPAs with this first digit exist, so the first digit alone covers
                ' them.
                strRange3 = AddToRange(strRange3, iPrefix1)
            Case 1
                If RangeCheck(strNPA, iPrefix1, strRange2, objAllNXX, bSkipRangeCheck) = True Then
                    strRange3 = AddToRange(strRange3, iPrefix1)
                Else
                    ' A single full second digit gives a two-digit prefix such as "21".
                    strMultiRange2 = AddToRange(strMultiRange2, iPrefix1 & strRange2)
                End If
            Case Else
                If RangeCheck(strNPA, iPrefix1, strRange2, objAllNXX, bSkipRangeCheck) = True Then
                    strRange3 = AddToRange(strRange3, iPrefix1)
                Else
                    AddToArray(arrCache, iCount, strNPA, iPrefix1, strRange2, strGWType)
                End If
        End Select

        If Len(str2DigitRange) > 9 Then
            AddToArray(arrCache, iCount, strNPA, iPrefix1, str2DigitRange, strGWType)
            'Check if 2-digit range is short enough for a single statement
        ElseIf Len(str2DigitRange) > 0 Then
            ' Entries carry their second digit, for example "51,53": the leading 5 becomes part of
            ' the prefix and replacing ",5" with "," leaves the range "1,3".
            iPrefix2 = Left(str2DigitRange, 1)
            str2DigitRange = Mid(str2DigitRange, 2)
            str2DigitRange = Replace(str2DigitRange, "," & iPrefix2, ",")
            AddToArray(arrCache, iCount, strNPA, iPrefix1 & iPrefix2, str2DigitRange, strGWType)
        End If

    End Sub

    ''' <summary>
    ''' Each of the three collected lists already holds whole leading digits, so each becomes one
    ''' cache row with an empty prefix.
    ''' </summary>
    Public Sub BuildFinalRange(ByRef strRange3 As String, ByRef strMultiRange2 As String, ByRef strMultiRange3 As String, ByRef iCount As Integer, ByRef arrCache As Object, ByVal strNPA As String, ByVal strGWType As String)
        'Final cleanup and conversion
        If Len(strRange3) > 0 Then AddToArray(arrCache, iCount, strNPA, "", strRange3, strGWType)
        If Len(strMultiRange3) > 0 Then AddToArray(arrCache, iCount, strNPA, "", strMultiRange3, strGWType)
        If Len(strMultiRange2) > 0 Then AddToArray(arrCache, iCount, strNPA, "", strMultiRange2, strGWType)

    End Sub

    ''' <summary>
    ''' Appends at column iCount and advances it; strRange is ByRef and gets shortened as parts are
    ''' cut off, which changes the caller's variable.
    ''' </summary>
    Public Sub AddToArray(ByRef arrCache As Object, ByRef iCount As Integer, ByVal strNPA As String, ByVal iPrefix As String, ByRef strRange As String, strGWType As String)
        'Check Length of Range. If it's longer than 90 characters, break up into multiple lines
        Dim iStartPos, iPartLength, strNewRange, iLoop As Object
        Dim iNum As Decimal

        Select Case strGWType
            Case "AudioCodes", "Cisco"
                If Len(strRange) > 90 Then
                    ' The part count is rounded up with banker's rounding: 199 characters give
                    ' 2.71, so 3 parts of about 66; 180 characters give exactly 2.5, which rounds
                    ' to 2 parts of 90.
                    iNum = Math.Round((Len(strRange) / 90) + 0.5)

                    iPartLength = Len(strRange) / iNum
                    For iLoop = 1 To iNum
                        If Len(strRange) < iPartLength Then
                            strNewRange = strRange
                        Else
                            ' Each part ends at the first comma at or after the target length, so
                            ' no digit is split.
                            iStartPos = InStr(iPartLength, strRange, ",")
                            strNewRange = Left(strRange, iStartPos - 1)
                            strRange = Mid(strRange, iStartPos + 1)
                        End If

                        ReDim Preserve arrCache(2, iCount)
                        arrCache(0, iCount) = strNPA
                        arrCache(1, iCount) = iPrefix
                        arrCache(2, iCount) = strNewRange

                        iCount = iCount + 1
                    Next
                Else
                    ReDim Preserve arrCache(2, iCount)
                    arrCache(0, iCount) = strNPA
                    arrCache(1, iCount) = iPrefix
                    arrCache(2, iCount) = strRange
                    iCount = iCount + 1
                End If
            Case Else
                ReDim Preserve arrCache(2, iCount)
                arrCache(0, iCount) = strNPA
                arrCache(1, iCount) = iPrefix
                arrCache(2, iCount) = strRange
                iCount = iCount + 1
        End Select
    End Sub

    ''' <summary>
    ''' Joins digits with commas: "" and 3 give "3", then "3" and 5 give "3,5"; a full set of ten
    ''' digits is 19 characters long.
    ''' </summary>
    Public Function AddToRange(ByVal strRange As String, ByVal iDigit As String) As String
        If Len(strRange) = 0 Then
            Return iDigit
        Else
            Return strRange & "," & iDigit
        End If
    End Function

    ''' <summary>
    ''' Tries to complete a digit list by adding every missing digit that has no numbers in use, and
    ''' reports whether the list then covers all ten digits.
    ''' </summary>
    Public Function RangeCheck(ByVal strNPA As String, ByVal iPrefix As String, ByVal strOrigRange As String, ByVal objAllNXX As StringDictionary, ByRef bSkipRangeCheck As Boolean) As Boolean
        Dim strNewRange As String
        Dim bCornerCaseFound As Boolean
        ' For easy dialing like Local calls, we can skip the range checks entirely
        If bSkipRangeCheck = True Then Return False
        'Check for a valid NANP range
        strNewRange = strOrigRange
        For iLoop As Integer = 0 To 9
            If InStr(strNewRange, iLoop) = 0 Then
                ' When NPA and prefix make five digits, a missing digit is free if prefix plus
                ' digit is absent from objAllNXX; for shorter prefixes it is free only if no
                ' following digit makes a known entry.
                If Len(strNPA & iPrefix) = 5 Then
                    If objAllNXX.ContainsKey(iPrefix & iLoop) = False Then
                        strNewRange = AddToRange(strNewRange, iLoop)
                    End If
                Else
                    bCornerCaseFound = False
                    For iLoop2 As Integer = 0 To 9
                        If objAllNXX.ContainsKey(iPrefix & iLoop & iLoop2) = True Then
                            bCornerCaseFound = True
                            Exit For
                        End If
                    Next
                    If bCornerCaseFound = False Then
                        strNewRange = AddToRange(strNewRange, iLoop)
                    End If
                End If
            End If
        Next
        If Len(strNewRange) = 19 Then Return True Else Return False
    End Function
End Module
