Imports System.Web

Public Class PSBuilderTests
    ' As a web page hands the form in: a DID range keeping 3 of its 4 digits, an unnamed single number,
    ' an unnamed range and a LyncOnly range.
    Private Shared Function Form() As HttpRequest
        ' Each field carries its entry number as a suffix; entries 1 and 2 post no ExtName, so
        ' they take generated names.
        Return New HttpRequest("", "http://localhost/", "ExtName0=Sales&Base0=1425555&Start0=1100&End0=1199&DID0=Yes&ExtDigits0=3" &
            "&Base1=1425555&Start1=5000&SingleNum1=Yes&Base2=1425555&Start2=200&End2=299&ExtName3=Conf&Base3=1425556&Start3=300&End3=399&LyncOnly3=Yes")
    End Function

    Private Shared Function Extensions(gateway As String) As String
        ' No connection is passed, so these tests check only the returned script text.
        Return PSBuilder.BuildPSExtensions("SO", "WA", 1, "RouteOnly", gateway, "Internal", "No", "Norm", "Local", "for", "Remove", "calls from", "Seattle", "Route for", "", Form(), Nothing)
    End Function

    <Fact>
    Public Sub RouteOnlyExtensionsForSkype4B()
        Dim script = Extensions("Skype4B")
        ' The DID range routes +1425555 plus three digits, and the outbound rule puts the dropped
        ' 1 back: +1425555150 goes out as 1150.
        Assert.Contains("New-CsVoiceRoute -Name ""SO-Sales"" -PstnUsages ""SO-Local"" -PstnGatewayList $PSTNGW.Identity -NumberPattern '^\+1425555(1\d{2})$'", script)
        Assert.Contains("New-CSOutboundTranslationRule -Name ""SO-Sales"" -Parent $PSTNGW.Identity -Pattern '^\+1425555(1\d{2})$' -Translation '1$1'", script)
        ' The single number is translated from its ext form back to 5000 but gets no route of its
        ' own.
        Assert.Contains("-Name ""SO-Internal-1"" -Parent $PSTNGW.Identity -Pattern '^\+1425555;ext=5000$' -Translation '5000'", script)
        Assert.DoesNotContain("VoiceRoute -Name ""SO-Internal-1""", script)
        ' Unnamed entries are numbered in order, so entry 2 becomes Internal-2 and is routed by
        ' its ext form.
        Assert.Contains("VoiceRoute -Name ""SO-Internal-2"" -PstnUsages ""SO-Local"" -PstnGatewayList $PSTNGW.Identity -NumberPattern '^\+1425555;ext=(2\d{2})$'", script)
        Assert.DoesNotContain("SO-Conf", script)
        Assert.DoesNotContain("Normalization", script)
    End Sub

    <Fact>
    Public Sub RouteOnlyExtensionsForMSTeams()
        Dim script = Extensions("MSTeams")
        Assert.Contains("New-CsOnlineVoiceRoute -Name ""SO-Sales"" -OnlinePstnUsages ""SO-Local"" -OnlinePstnGatewayList $PSTNGW.Identity -NumberPattern '^\+1425555(1\d{2})$'", script)
        ' Teams uses a tenant translation rule with the same pattern and translation as Skype4B.
        Assert.Contains("New-CsTeamsTranslationRule -Identity ""SO-Sales"" -Pattern '^\+1425555(1\d{2})$' -Translation '1$1'", script)
        ' Internal-2's rule is inserted at the front of the outbound translation list.
        Assert.Contains("$OutboundPSTNNumberTranslations.Insert(0,""SO-Internal-2"")", script)
        Assert.DoesNotContain("$ExtNR", script)
    End Sub

    <Fact>
    Public Sub LocalRoutes()
        ' Six-digit prefixes joined by |, which the patterns wrap in a group.
        Dim cache = "425555|425556"
        Dim routes = PSBuilder.BuildPSLocalRoute("SO", 2, "Seattle", "WA", cache, "9", "", "", "No", "No", "Yes", "Anonymous", False, "")
        Assert.Contains("New-CSVoiceRoute -Name ""SO-Local-2"" -Priority 1 -PSTNUsages ""SO-Local"" -PSTNGatewayList $PSTNGW.Identity -NumberPattern '^\+1(425555|425556)'", routes)
        ' The block variant needs all ten digits plus ;callerid=block, and sends Anonymous as the
        ' caller ID.
        Assert.Contains("-NumberPattern '^\+1((425555|425556)\d{4});callerid=block' -SuppressCallerID:$TRUE -AlternateCallerID 'Anonymous'", routes)
        ' +1 is stripped and 9 prefixed: +14255551234 goes out as 94255551234.
        Assert.Contains("-Pattern '^\+1((425555|425556)\d{4})' -Translation '9$1'", routes)
        ' With the ninth and tenth arguments also Yes, no script is produced.
        Assert.Equal("", PSBuilder.BuildPSLocalRoute("SO", 2, "Seattle", "WA", cache, "9", "", "", "Yes", "Yes", "Yes", "Anonymous", False, ""))

        Dim online = PSBuilder.BuildPSOnlineLocalRoute("SO", 1, "Seattle", "WA", cache, "No", "", "")
        Assert.Contains("New-CsOnlineVoiceRoute -Name ""SO-Local-1"" -Priority 0 -OnlinePstnUsages ""SO-Local"" -OnlinePstnGatewayList @{Add=$PSTNGWList.Identity} -NumberPattern '^\+1(425555|425556)'", online)
        ' Setting the sixth argument to Yes yields an empty string.
        Assert.Equal("", PSBuilder.BuildPSOnlineLocalRoute("SO", 1, "Seattle", "WA", cache, "Yes", "", ""))
    End Sub

    <Fact>
    Public Sub SevenDigitRules()
        Dim cache = "((555|556)\d{4})"
        Dim skype = PSBuilder.BuildCS7DigitRules("425", cache, "SO", "Seattle", "WA", "No", "Skype4B", "Yes", "\*67", "", "", "9", "")
        ' Seven dialled digits gain +1425: 5551234 becomes +14255551234.
        Assert.Contains("New-CsVoiceNormalizationRule -Name ""SO-425-Local"" -Parent $DPParent -Priority 0 -Pattern '^((555|556)\d{4})$' -Translation '+1425$1'", skype)
        ' A *67 prefix is matched without capture and the call is marked ;callerid=block, at
        ' priority 1 after the plain rule.
        Assert.Contains("-Name ""SO-425-Local-BlockID"" -Parent $DPParent -Priority 1 -Pattern '^(?:\*67)((555|556)\d{4})$' -Translation '+1425$1;callerid=block'", skype)
        ' Outbound, +1425 is dropped and 9 prefixed, so +14255551234 goes out as 95551234.
        Assert.Contains("New-CSOutboundTranslationRule -Name ""SO-425-Local"" -Parent $PSTNGW.Identity -Priority 0 -Pattern '^\+1425((555|556)\d{4})' -Translation '9$1'", skype)

        Dim teams = PSBuilder.BuildCS7DigitRules("425", cache, "SO", "Seattle", "WA", "No", "MSTeams", "No", "", "", "", "9", "")
        ' Teams rules are tab-indented, gathered into $NR in memory and carry no priority.
        Assert.StartsWith(vbTab & "$NR += New-CsVoiceNormalizationRule -Name ""SO-425-Local"" -Parent $DPParent -Pattern '^((555|556)\d{4})$' -Translation '+1425$1' -InMemory", teams)
        Assert.DoesNotContain("OutboundTranslationRule", teams)
    End Sub

    <Fact>
    Public Sub PremiumRateBlocking()
        ' Starts and ends pair by position, and each range's name counts from 1.
        Dim script = PSBuilder.BuildPSBlockPrem(New Object() {"+1900", "+1976"}, New Object() {"+1900999", "+1976999"}, "Blocked", "en-US", "US")
        Assert.Contains("New-CsAnnouncement -Parent $AppSrv.Identity -Name 'Announce_BlockedNumber_US' -TextToSpeechPrompt ""Blocked"" -Language 'en-US'", script)
        Assert.Contains("New-CsUnassignedNumber -Identity 'PremiumRate_US_1' -NumberRangeStart '+1900' -NumberRangeEnd '+1900999'", script)
        Assert.Contains("New-CsUnassignedNumber -Identity 'PremiumRate_US_2' -NumberRangeStart '+1976' -NumberRangeEnd '+1976999'", script)
    End Sub
End Class
