''' <summary>
''' Checks how OutputBuilder.FormatOutput renders an area code, an exchange and a bracketed list of
''' numbers for each gateway family: gateway families give one configuration line ending in CRLF,
''' most pattern families give a fragment ending in | for joining, and an unknown family gives an
''' empty string.
''' </summary>
Public Class OutputBuilderTests
    <Fact>
    Public Sub GatewayFamiliesFormatTheirLines()
        Assert.Equal("NumberMapIp2Tel 11 = ""SO-1"", ""+1425555[1,2]xxx#"", ""*"", ""*"", ""*"", ""*"", 255, 255, 2, 0, 255, ""9"", """", 255, ""Any"";" & vbCrLf,
                     OutputBuilder.FormatOutput(0, "AudioCodes", "425", "555", "[1,2]", "9", "", "Local", "SO"))
        Assert.Equal("SO-3, ""\+142555xxxxx""" & vbCrLf, OutputBuilder.FormatOutput(2, "Cisco", "425", "", "55", "9", "", "LD", "SO"))
        Assert.Equal("+1425xxxxxxx", OutputBuilder.FormatOutput(0, "Generic", "425", "", "", "", "", "Local", "SO"))
        Assert.Equal("24[26]|", OutputBuilder.FormatOutput(0, "MSTeams", "", "24", "[2,6]", "", "", "Local", "SO"))
        Assert.Equal("(24(12|34))|", OutputBuilder.FormatOutput(0, "Raw", "", "24", "[12,34]", "", "", "Local", "SO"))
        Assert.Equal("", OutputBuilder.FormatOutput(0, "Unknown", "425", "", "55", "", "", "Local", "SO"))
    End Sub

    <Fact>
    Public Sub SkypeRangesBecomeClassesGroupsOrExclusions()
        ' Seven of the ten digits are listed, so the three missing ones form a negated class.
        Assert.Equal("24[^789]|", OutputBuilder.FormatOutput(0, "Skype4B", "", "24", "[0,1,2,3,4,5,6]", "", "", "Local", "SO"))
        Assert.Equal("441|649|", OutputBuilder.FormatOutput(0, "JSON", "", "", "[441,649]", "", "", "Local", "SO"))
        Assert.Equal("809|", OutputBuilder.FormatOutput(0, "Skype4B", "", "", "809", "", "", "Local", "SO"))
        ' Single-digit entries form a class, padded with \d to three digits.
        Assert.Equal("[23]\d\d|", OutputBuilder.FormatOutput(0, "Skype4B", "", "", "[2,3]", "", "", "Local", "SO"))
    End Sub
End Class
