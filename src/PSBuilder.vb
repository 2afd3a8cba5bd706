Imports System.Web
Imports MySqlConnector

Public Module PSBuilder

    Public Function BuildPSExtensions(strNamePrefix As String, strCountryStateProv As String, iRuleSetID As Integer, strRuleType As String, strGWType As String, strInternal As String, strSimpleRules As String, strNormRules As String, strLocal As String, strFor As String, strRemove As String, strCallsFrom As String, strLocationName As String, strRouteFor As String, strCopyright As String, request As HttpRequest, DBO As MySqlConnection) As String

        Dim strExtensions As String = ""
        Dim iExtNum As Integer = 0
        Dim strExtName, strExtDigits, strBase, strExtStart, strExtEnd, strDID, strExt, strExtSuffix, strSingleNum, strLyncOnly, strExtStartx, strExtEndSeparator, strTranslationTail As String
        Dim strExtension, strExtPattern, strExtStrip As String
        Dim iExtCount As Integer = 0
        Dim strDPType As String
        Dim strDPName As String
        Dim objExtEnd As Object
        Dim strExtDP As String
        Dim strNRPrefix As String
        Dim strNRSuffix As String

        If strGWType = "MSTeams" Then
            strDPType = "Online"
            strDPName = "$ExtDPParent"
            strNRPrefix = vbTab + "$ExtNR += "
            strNRSuffix = " -InMemory"
            strExtDP = ""
        Else
            strDPType = ""
            strDPName = "$DPParent"
            strNRPrefix = ""
            strNRSuffix = ""
            strExtDP = " | Out-Null"
        End If

        If strGWType = "MSTeams" And Not strRuleType = "RouteOnly" Then
            strExtensions = vbCrLf + vbTab + "$ExtNR = @()" + vbCrLf +
            vbTab + "$ExtDPParent = $DPParent" + vbCrLf +
            vbTab + "If ($DPParent -ne 'Global') {" + vbCrLf +
            vbTab + vbTab + "# Prompt user if they want to apply extension norm rules to the Global dialplan." + vbCrLf +
            vbTab + vbTab + "Write-Host" + vbCrLf +
            vbTab + vbTab + "Write-Host 'If desired, internal extension dialing rules can be applied at the global level, and will be automatically applied to new dialplans.'" + vbCrLf +
            vbTab + vbTab + "$Local = New-Object System.Management.Automation.Host.ChoiceDescription '&Local','Assign to this dialplan only'" + vbCrLf +
            vbTab + vbTab + "$Global = New-Object System.Management.Automation.Host.ChoiceDescription '&Global','Assign to the global dialplan'" + vbCrLf +
            vbTab + vbTab + "$choices = [System.Management.Automation.Host.ChoiceDescription[]]($Local,$Global)" + vbCrLf +
            vbTab + vbTab + "$message = 'Assign internal dialing rules to the local or Global dialplan?'" + vbCrLf +
            vbTab + vbTab + "$ExtDPSelect = $Host.UI.PromptForChoice($caption,$message,$choices,0)" + vbCrLf +
            vbTab + vbTab + "Write-Host" + vbCrLf + vbCrLf

            strExtensions = strExtensions + vbTab + vbTab + "If ($ExtDPSelect -eq 1) {" + vbCrLf +
            vbTab + vbTab + vbTab + "Write-Host ""Using tenant global dial plan for internal dialing rules""" + vbCrLf +
            vbTab + vbTab + vbTab + "$ExtDPParent = ""Global""" + vbCrLf +
            vbTab + vbTab + "}" + vbCrLf +
            vbTab + vbTab + "Else {" + vbCrLf +
            vbTab + vbTab + vbTab + "$ExtDPParent = $DPParent" + vbCrLf +
            vbTab + vbTab + "}" + vbCrLf +
            vbTab + "}" + vbCrLf + vbCrLf
        End If

        If strRuleType = "NormOnly" Or strRuleType = "All" Then
            strExtensions = strExtensions + vbTab + "#Create normalization and trunk translation rules for internal extensions" + vbCrLf +
            vbTab + "Write-Host ""Creating internal dialing rules""" + vbCrLf
        End If
        If strRuleType = "RouteOnly" Or strRuleType = "All" Then
            strExtensions = strExtensions + vbCrLf + "#Create routes for internal extensions" + vbCrLf +
        "Write-Host ""Creating internal extension routes""" + vbCrLf
        End If

        For iExtNum = 0 To 49
            strExtName = request("ExtName" & CStr(iExtNum)) ' Individual name of the extensions, such as "Sales","Accounting","Human Resources", etc.
            strBase = request("Base" & CStr(iExtNum)) ' Base number for extensions, i.e. the portion that comes before the extension numbers. For example, if extension numbers are 1101-1199, the base number is 11 because it comes before the actual extension numbers.
            strExtStartx = request("Start" & CStr(iExtNum)) ' Beginning extension number in the range, i.e. the first extension number in the range, such as 1101 in the above example range of 1101-1199.
            strExtEnd = request("End" & CStr(iExtNum)) ' Ending extension number in the range.
            strDID = request("DID" & CStr(iExtNum)) ' Checkbox to specify if these extension numbers deliver a direct inward dial (DID) connection or if they are simply an internal extension only.
            strExtDigits = request("ExtDigits" & CStr(iExtNum)) 'Drop-down value that indicates how many digits long the private extensions are, from 2-6 digits.
            strSingleNum = request("SingleNum" & CStr(iExtNum)) 'Checkbox to specify if these are not a range of numbers but a single number. For example, fax and modem numbers where there is no range to be considered.
            strLyncOnly = request("LyncOnly" & CStr(iExtNum)) 'Checkbox to specify if these should only route to the Skype for Business Server and not to the carrier trunk. For example, conferencing numbers or anything else that would cause you to incur substantial inbound PSTN traffic. 
            'If a base number was provided, build a normalization rule
            If Not strBase = "" Then
                strBase = "+" & strBase 'Add a plus to the base number.
                If strDID = "Yes" Then 'If DID is selected then strExtSuffix is empty. If not a DID then strExtSuffix is a semicolon followed by ext=.
                    strExtSuffix = ""
                Else
                    strDID = "No"
                    strExtDigits = "0" 'Digits length is set to 0 to avoid stripping digits from non-DIDs.
                    strExtSuffix = ";ext="
                End If
                If strExtName = "" Then 'If extension name was left blank use the name from the preset. If extension name was left blank but more than one user created a dial plan with that preset, add a dash and a number so they don't overwrite each other when imported into Skype for Business.                
                    iExtCount = iExtCount + 1
                    strExtName = strInternal
                    strExt = "-" + CStr(iExtCount)
                Else
                    strExt = ""
                End If
                If strSingleNum = "Yes" Or strExtEnd = "" Then
                    strExtStart = strExtStartx
                    strExtEnd = ""
                    strExtEndSeparator = ""
                    strTranslationTail = PSSingleQuoted(strExtStartx) & "'"
                Else
                    strExtStart = RegexBuilder.RegexRange(strExtStartx, strExtEnd)
                    strExtEndSeparator = " - x"
                    strTranslationTail = "$1'"
                End If

                If strDID = "Yes" And Not Len(strExtStartx) = CInt(strExtDigits) And Not strSingleNum = "Yes" Then
                    strExtDigits = CInt(strExtDigits)
                    strExtension = Mid(strExtStart, 2) 'Remove the caret, which is the first character of the extension.
                    strExtPattern = "(" + Mid(strExtension, Len(strExtStartx) - strExtDigits + 1) 'Get the last X digits out of the extension, which are the digits that we leave alone.
                    strExtStrip = Left(strExtension, Len(strExtStartx) - strExtDigits) 'Get the first X digits of the extension that we want to strip off. If less digits are dialed the call will fail since no range will be matched.
                    strExtension = strExtStrip + strExtPattern 'Reassemble the extension pattern from the stripped and the kept digits
                Else
                    strExtDigits = CInt(strExtDigits)
                    strExtension = strExtStart
                    strExtPattern = strExtStart
                    strExtStrip = ""
                End If
                If strRuleType = "NormOnly" Or strRuleType = "All" Then
                    If Not strDID = "Yes" Then 'Normalization data for dial plan based rules
                        strExtensions = strExtensions + strNRPrefix + "New-CsVoiceNormalizationRule -Name """ + strNamePrefix + "-" + PSDoubleQuoted(strExtName) + strExt + """ -Parent " + strDPName + " -Pattern '^(\" + PSSingleQuoted(Replace(strBase, "+", "+?")) + "\D+)?" + PSSingleQuoted(strExtension) + "$' -Translation '" + PSSingleQuoted(strBase) + strExtSuffix + If(strExtEnd = "", PSSingleQuoted(strExtStartx), "$2") + "' -IsInternalExtension:$TRUE -Priority 0" + strNRSuffix + " -Description """ + strNormRules + " " + PSDoubleQuoted(strExtName) + " (x" + PSDoubleQuoted(strExtStartx) + " - x" + PSDoubleQuoted(strExtEnd) + ")" + strCopyright + """" + strExtDP + vbCrLf
                    Else
                        strExtensions = strExtensions + strNRPrefix + "New-CsVoiceNormalizationRule -Name """ + strNamePrefix + "-" + PSDoubleQuoted(strExtName) + strExt + """ -Parent " + strDPName + " -Pattern '^" + PSSingleQuoted(strExtension) + "$' -Translation '" + PSSingleQuoted(strBase) + strExtSuffix + strTranslationTail + " -IsInternalExtension:$TRUE -Priority 0" + strNRSuffix + " -Description """ + strNormRules + " " + PSDoubleQuoted(strExtName) + " (x" + PSDoubleQuoted(strExtStartx) + strExtEndSeparator + PSDoubleQuoted(strExtEnd) + ")" + strCopyright + """" + strExtDP + vbCrLf
                    End If
                    If Not String.IsNullOrEmpty(strExtEnd) Then 'Store a database null if no extension end was given
                        objExtEnd = strExtEnd
                    Else
                        objExtEnd = DBNull.Value
                    End If
                    Dim objExtDigits As Object
                    If String.IsNullOrEmpty(strExtDigits) Then 'Store a database null if no extension digits were given
                        objExtDigits = DBNull.Value
                    Else
                        objExtDigits = CInt(strExtDigits)
                    End If
                    ' Add extension rule to database. The parameters are bound in the same order as they are called. The initializing parameters are essentially just mapping out the parameters and the SQL statement to use.
                    Dim sqlAddExt As String = "INSERT INTO Extensions (RulesetID, Name, BaseNum, ExtStart, ExtEnd, DID, SingleNum, LyncOnly, ExtDigits) VALUES (@RuleSetID, @ExtName, @BaseNum, @ExtStart, @ExtEnd, @DID, @SingleNum, @LyncOnly, @ExtDigits);"
                    Dim cmdAddExt As New MySqlCommand(sqlAddExt, DBO)

                    cmdAddExt.Parameters.AddWithValue("@RuleSetID", iRuleSetID) ' Add parameters to save to the database.
                    cmdAddExt.Parameters.AddWithValue("@ExtName", strExtName + strExt)
                    cmdAddExt.Parameters.AddWithValue("@BaseNum", strBase)
                    cmdAddExt.Parameters.AddWithValue("@ExtStart", strExtStartx)
                    cmdAddExt.Parameters.AddWithValue("@ExtEnd", objExtEnd)
                    cmdAddExt.Parameters.AddWithValue("@DID", FunctionHelper.ConvBool(strDID))
                    cmdAddExt.Parameters.AddWithValue("@SingleNum", FunctionHelper.ConvBool(strSingleNum))
                    cmdAddExt.Parameters.AddWithValue("@LyncOnly", FunctionHelper.ConvBool(strLyncOnly))
                    cmdAddExt.Parameters.AddWithValue("@ExtDigits", objExtDigits)
                    cmdAddExt.ExecuteNonQuery() ' Execute the command.
                End If

                If strRuleType = "RouteOnly" Or strRuleType = "All" Then
                    If Not strSimpleRules = "Yes" And Not strSingleNum = "Yes" And Not strLyncOnly = "Yes" Then
                        strExtensions = strExtensions + "New-Cs" + strDPType + "VoiceRoute -Name """ + strNamePrefix + "-" + PSDoubleQuoted(strExtName) + strExt + """ -" + strDPType + "PstnUsages """ + strNamePrefix + "-" + strLocal + """ -" + strDPType + "PstnGatewayList $PSTNGW.Identity -NumberPattern '^\" + PSSingleQuoted(strBase) + strExtSuffix + PSSingleQuoted(strExtPattern) + "$' -Priority 0 -Description """ + PSDoubleQuoted(strExtName) + " " + strRouteFor + " " + PSDoubleQuoted(strBase) + " (x" + PSDoubleQuoted(strExtStartx) + strExtEndSeparator + PSDoubleQuoted(strExtEnd) + ")" + strCopyright + """" + " | Out-Null" + vbCrLf
                    End If
                    Dim strTransPattern As String
                    If strSingleNum = "Yes" Then
                        strTransPattern = strExtStartx
                        strTranslationTail = PSSingleQuoted(strExtPattern) + "'"

                    Else
                        strTransPattern = strExtPattern
                    End If
                    If Not strLyncOnly = "Yes" And strGWType = "Skype4B" Then
                        strExtensions = strExtensions + "New-CSOutboundTranslationRule -Name """ + strNamePrefix + "-" + PSDoubleQuoted(strExtName) + strExt + """ -Parent $PSTNGW.Identity -Pattern '^\" + PSSingleQuoted(strBase) + strExtSuffix + PSSingleQuoted(strTransPattern) + "$' -Translation '" + PSSingleQuoted(strExtStrip) + strTranslationTail + " -Priority 0 -Description """ + strRemove + " " + PSDoubleQuoted(strBase) + " " + strFor + " " + PSDoubleQuoted(strExtName) + " " + strCallsFrom + " " + strLocationName + " (x" + PSDoubleQuoted(strExtStartx) + strExtEndSeparator + PSDoubleQuoted(strExtEnd) + ")" + strCopyright + """ | Out-Null" + vbCrLf + vbCrLf
                    ElseIf Not strLyncOnly = "Yes" And strGWType = "MSTeams" Then
                        strExtensions = strExtensions + "New-CsTeamsTranslationRule -Identity """ + strNamePrefix + "-" + PSDoubleQuoted(strExtName) + strExt + """ -Pattern '^\" + PSSingleQuoted(strBase) + strExtSuffix + PSSingleQuoted(strTransPattern) + "$' -Translation '" + PSSingleQuoted(strExtStrip) + strTranslationTail + " -Description """ + strRemove + " " + PSDoubleQuoted(strBase) + " " + strFor + " " + PSDoubleQuoted(strExtName) + " " + strCallsFrom + " " + strLocationName + " (x" + PSDoubleQuoted(strExtStartx) + strExtEndSeparator + PSDoubleQuoted(strExtEnd) + ")" + strCopyright + """ | Out-Null" + vbCrLf + "$OutboundPSTNNumberTranslations.Insert(0,""" + strNamePrefix + "-" + PSDoubleQuoted(strExtName) + strExt + """)" + vbCrLf + vbCrLf
                    End If

                End If
            End If
        Next

        If strGWType = "MSTeams" And Not strRuleType = "RouteOnly" Then
            strExtensions = strExtensions + vbTab + "Set-CsTenantDialPlan -Identity $ExtDPParent -NormalizationRules @{add=$ExtNR}" + vbCrLf
        End If

        Return strExtensions
    End Function

    Public Function BuildPSOnlineLocalRoute(strNamePrefix As String, iCSCombinedCount As Integer, strCity As String, strStateProv As String, ByRef strTempFileCache As String, strSimpleRules As String, strNPANXX As String, strCopyright As String) As String
        Dim strRoutes As String
        If Not strSimpleRules = "Yes" Then
            strRoutes = vbCrLf + "Write-Host ""Creating optimized local route #" + CStr(iCSCombinedCount) + """" + vbCrLf +
            "New-CsOnlineVoiceRoute -Name """ + strNamePrefix + "-Local-" + CStr(iCSCombinedCount) + """ -Priority " + CStr(iCSCombinedCount - 1) + " -OnlinePstnUsages """ + strNamePrefix + "-Local"" -OnlinePstnGatewayList @{Add=$PSTNGWList.Identity} -NumberPattern '^\+1(" + strTempFileCache + ")' -Description ""Local routing for " + strCity + ", " + strStateProv + strNPANXX + strCopyright + """ | Out-Null" + vbCrLf
        Else
            strRoutes = "" 'Don't add a local rule if Simple Rules is enabled
        End If
        Return strRoutes
    End Function


    Public Function BuildPSLocalRoute(ByVal strNamePrefix As String, ByVal iCSCombinedCount As Integer, ByVal strCity As String, ByVal strStateProv As String, ByRef strTempFileCache As String, ByVal iExtAccessNum As String, ByVal strNPANXX As String, ByVal strOutboundTransRuleSuffix As String, ByVal strSimpleRules As String, ByVal strSIPTrunk As String, ByVal strBlockCallID As String, ByVal strBlockCallIDRepl As String, ByVal b7Digit As Boolean, ByVal strCopyright As String) As String
        Dim strRoutes As String = ""

        If Not strSimpleRules = "Yes" Then
            strRoutes = vbCrLf + "Write-Host ""Creating optimized local route #" + CStr(iCSCombinedCount) + """" + vbCrLf
            strRoutes = strRoutes + "New-CSVoiceRoute -Name """ + strNamePrefix + "-Local-" + CStr(iCSCombinedCount) + """ -Priority " + CStr(iCSCombinedCount - 1) + " -PSTNUsages """ + strNamePrefix + "-Local"" -PSTNGatewayList $PSTNGW.Identity -NumberPattern '^\+1(" + strTempFileCache + ")' -Description ""Local routing for " + strCity + ", " + strStateProv + strNPANXX + strCopyright + """" + " | Out-Null" + vbCrLf + "Set-CSVoiceRoute -Identity """ + strNamePrefix + "-Local-" + CStr(iCSCombinedCount) + """ -PSTNGatewayList @{Add=$PSTNGW.Identity}" + " | Out-Null" + vbCrLf
            If strBlockCallID = "Yes" Then
                strRoutes = strRoutes + "New-CSVoiceRoute -Name """ + strNamePrefix + "-Local-BlockID-" + CStr(iCSCombinedCount) + """ -Priority " + CStr(iCSCombinedCount - 1) + " -PSTNUsages """ + strNamePrefix + "-Local"" -PSTNGatewayList $PSTNGW.Identity -NumberPattern '^\+1((" + strTempFileCache + ")\d{4});callerid=block' -SuppressCallerID:$TRUE -AlternateCallerID '" + strBlockCallIDRepl + "' -Description ""Local routing for " + strCity + ", " + strStateProv + strNPANXX + strCopyright + """" + " | Out-Null" + vbCrLf + "Set-CSVoiceRoute -Identity """ + strNamePrefix + "-Local-BlockID-" + CStr(iCSCombinedCount) + """ -PSTNGatewayList @{Add=$PSTNGW.Identity}" + " | Out-Null" + vbCrLf
            End If
        End If

        If Not strSIPTrunk = "Yes" And b7Digit = vbFalse Then
            strRoutes = strRoutes +
            "New-CSOutboundTranslationRule -Name """ + strNamePrefix + "-Local-" + CStr(iCSCombinedCount) + """ -Parent $PSTNGW.Identity -Priority " + CStr(iCSCombinedCount - 1) + " -Pattern '^\+1((" + strTempFileCache + ")\d{4})" + strOutboundTransRuleSuffix + "' -Translation '" + iExtAccessNum + "$1' -Description ""Removes +1 for local calls from " + strCity + ", " + strStateProv + strNPANXX + strCopyright + """ | Out-Null" + vbCrLf
        End If
        Return strRoutes
    End Function


    Public Function BuildCS7DigitRules(ByVal strNPA As String, ByRef strFileCache As String, ByVal strNamePrefix As String, ByVal strCity As String, ByVal strStateProv As String, ByVal strSIPTrunk As String, ByVal strGWType As String, ByVal strBlockCallID As String, ByVal strBlockCallIDPattern As String, ByVal strOutboundTransRuleSuffix As String, ByVal strNPANXX As String, ByVal iExtAccessNum As String, ByVal strCopyright As String) As String
        Dim strRule As String
        Dim strNRSuffix, strNR As String
        If strGWType = "MSTeams" Then
            strRule += vbTab + "$NR += "
            strNRSuffix = " -InMemory"
            strNR = ""
        Else
            strNRSuffix = ""
            strNR = " -Priority 0"
        End If

        strRule = strRule + "New-CsVoiceNormalizationRule -Name """ + strNamePrefix + "-" + strNPA + "-Local"" -Parent $DPParent" + strNR + " -Pattern '^" + strFileCache + "$' -Translation '+1" + strNPA + "$1'" + strNRSuffix + " -Description ""7-digit local dialing for area code " + strNPA + " in " + strCity + ", " + strStateProv + strNPANXX + strCopyright + """" + vbCrLf
        If strBlockCallID = "Yes" Then
            strRule = strRule + "New-CsVoiceNormalizationRule -Name """ + strNamePrefix + "-" + strNPA + "-Local-BlockID"" -Parent $DPParent -Priority 1 -Pattern '^(?:" + strBlockCallIDPattern + ")" + strFileCache + "$' -Translation '+1" + strNPA + "$1;callerid=block' -Description ""7-digit local dialing for area code " + strNPA + " in " + strCity + ", " + strStateProv + strNPANXX + strCopyright + """" + vbCrLf
        End If

        If Not strSIPTrunk = "Yes" And strGWType = "Skype4B" Then
            strRule = strRule + "New-CSOutboundTranslationRule -Name """ + strNamePrefix + "-" + strNPA + "-Local"" -Parent $PSTNGW.Identity -Priority 0 -Pattern '^\+1" + strNPA + strFileCache + strOutboundTransRuleSuffix + "' -Translation '" + iExtAccessNum + "$1' -Description ""Removes +1" + strNPA + " for local calls from " + strCity + ", " + strStateProv + strNPANXX + strCopyright + """" + vbCrLf
        End If
        Return strRule
    End Function

    Public Function BuildPSCallPark(iRulesetID As Integer, strNormRules As String, strNamePrefix As String, strStart As String, strEnd As String, DBO As MySqlConnection) As String
        Dim strCallPark As String = ""
        'Create call park orbit in SfB
        strCallPark = vbCrLf + "#Create call park orbits for selected site" + vbCrLf +
        "Write-Host ""Creating call park orbits""" + vbCrLf +
        "New-CsCallParkOrbit -CallParkService $AppSrv.Identity -Identity """ + strNamePrefix + "-CallPark"" -NumberRangeStart '" + PSSingleQuoted(strStart) +
        "' -NumberRangeEnd '" + PSSingleQuoted(strEnd) + "' | Out-Null" + vbCrLf
        'Create normalization rule
        strCallPark = strCallPark + vbCrLf + "#Create top-level normalization rule to ensure call park range is left alone" + vbCrLf +
        "New-CsVoiceNormalizationRule -Name """ + strNamePrefix + "-CallPark"" -Parent $DPParent -Description """ + strNormRules + " Call Park"" -Pattern '^" + PSSingleQuoted(RegexBuilder.RegexRange(strStart, strEnd)) + "$' -Translation '$1' -Priority 0 | Out-Null" + vbCrLf
        ' Update the ruleset's call park ranges in the database
        Dim sqlUpdateCallPark As String = "UPDATE Rulesets SET CallParkStart = @Start, CallParkEnd = @End WHERE ID = @RuleSetID;"
        Dim cmdUpdateCallPark As New MySqlCommand(sqlUpdateCallPark, DBO)
        cmdUpdateCallPark.Parameters.AddWithValue("@Start", strStart)
        cmdUpdateCallPark.Parameters.AddWithValue("@End", strEnd)
        cmdUpdateCallPark.Parameters.AddWithValue("@RuleSetID", iRulesetID)
        cmdUpdateCallPark.ExecuteNonQuery()
        Return strCallPark
    End Function

    Public Function BuildPSBlockPrem(arrPremNumStart As Object, arrPremNumEnd() As Object, strAnnouncement As String, strMSLangCode As String, strCountryID As String) As String
        Dim strBlockPrem As String
        Dim i As Integer
        strBlockPrem = vbCrLf + "#Use unassigned number range to block premium rate numbers" + vbCrLf +
        "Write-Host ""Creating premium number blocking rules""" + vbCrLf +
        "New-CsAnnouncement -Parent $AppSrv.Identity -Name 'Announce_BlockedNumber_" + strCountryID + "' -TextToSpeechPrompt """ + strAnnouncement + """ -Language '" + strMSLangCode + "' | Out-Null" + vbCrLf
        For i = 0 To UBound(arrPremNumStart)
            strBlockPrem = strBlockPrem & "New-CsUnassignedNumber -Identity 'PremiumRate_" & strCountryID & "_" & CStr(i + 1) & "' -NumberRangeStart '" & arrPremNumStart(i) & "' -NumberRangeEnd '" & arrPremNumEnd(i) & "' -AnnouncementService $AppSrv.Identity" & " -AnnouncementName 'Announce_BlockedNumber_" & strCountryID & "' | Out-Null" & vbCrLf
        Next
        Return strBlockPrem
    End Function

    ' Doubles every PowerShell single-quote character so the text stays literal inside a single-quoted string.
    Private Function PSSingleQuoted(value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each c As Char In value
            If c = "'"c OrElse c = ChrW(&H2018) OrElse c = ChrW(&H2019) OrElse c = ChrW(&H201A) OrElse c = ChrW(&H201B) Then sb.Append(c)
            sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    ' Prefixes a backtick to characters with special meaning so the text stays literal inside a double-quoted string.
    Private Function PSDoubleQuoted(value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Dim sb As New System.Text.StringBuilder(value.Length)
        For Each c As Char In value
            If c = "`"c OrElse c = "$"c OrElse c = """"c OrElse c = ChrW(&H201C) OrElse c = ChrW(&H201D) OrElse c = ChrW(&H201E) Then sb.Append("`"c)
            sb.Append(c)
        Next
        Return sb.ToString()
    End Function
End Module
