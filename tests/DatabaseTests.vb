Imports System.Web
Imports MySqlConnector

' Needs the schema of src/schema.sql loaded and DB_SERVER, DB_DATABASE, DB_USERNAME and DB_PASSWORD set, as .ci/run does.
Public Class DatabaseTests
    Private Shared Function Command(db As MySqlConnection, sql As String, ParamArray values() As Object) As MySqlCommand
        Command = New MySqlCommand(sql, db)
        For i As Integer = 0 To values.Length - 1
            Command.Parameters.AddWithValue("@p" & i, values(i))
        Next
    End Function

    Private Shared Function Execute(db As MySqlConnection, sql As String, ParamArray values() As Object) As MySqlCommand
        ' An array passed to a ParamArray parameter goes through as it is, so values keeps its
        ' positions; the command is returned so callers can read LastInsertedId.
        Execute = Command(db, sql, values)
        Execute.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Deletes the country's rows before inserting, so the result depends only on the NPAs given
    ''' here, whatever earlier runs left behind.
    ''' </summary>
    Private Shared Sub LoadNPAs(db As MySqlConnection, country As String, ParamArray npas() As String)
        Execute(db, "DELETE FROM NANPA_NPA WHERE CountryID = @p0", country)
        For Each npa In npas
            Execute(db, "INSERT INTO NANPA_NPA (NPA, CountryID) VALUES (@p0, @p1)", npa, country)
        Next
    End Sub

    <Fact>
    Public Sub GetDBConnectionVBOpensTheDatabase()
        Using db = DBHelper.GetDBConnectionVB()
            Assert.Equal(Data.ConnectionState.Open, db.State)
            Assert.Equal(Environment.GetEnvironmentVariable("DB_DATABASE"), db.Database)
        End Using
    End Sub

    <Fact>
    Public Sub GetLocalRuleBaseTakesTheFirstMatchingAreaCode()
        Using db = DBHelper.GetDBConnectionVB()
            ' Removing both countries' rows keeps rules from earlier runs out; TB is left empty
            ' for the no-row case.
            Execute(db, "DELETE FROM DialRules_Local WHERE CountryID IN ('TA', 'TB')")
            Execute(db, "INSERT INTO DialRules_Local (CountryID, AreaCode, LocalNumber) VALUES ('TA', @p0, @p1), ('TA', @p2, @p3), ('TA', @p4, @p5)",
                    "^\+442", "[2-9]\d{7}", "^\+441", "[2-9]\d{6}", "^\+44", "\d{10}")
            ' For 44 and 161 both ^\+441 and ^\+44 match, and the expected value is that of
            ' ^\+441, the earlier-inserted of the two.
            Assert.Equal("[2-9]\d{6}", FunctionHelper.GetLocalRuleBase("TA", "44", "161", db))
            ' 33 matches none of TA's three patterns, so Nothing is expected.
            Assert.Null(FunctionHelper.GetLocalRuleBase("TA", "33", "1", db))
            Assert.Null(FunctionHelper.GetLocalRuleBase("TB", "44", "161", db))
        End Using
    End Sub

    <Fact>
    Public Sub GetNANPACountryACBuildsTheLocalPattern()
        ' Every expected pattern opens with a lookahead rejecting 900 and 976 and ends with the 8
        ' alternatives and seven digits whose first is 2 to 9.
        Const Tail = "|8(00|33|44|55|66|77|88))[2-9]\d{6}$"
        Using db = DBHelper.GetDBConnectionVB()
            LoadNPAs(db, "T1", "809")
            Assert.Equal("(?!(900|976))(809" & Tail, NANPABuilder.GetNANPACountryAC("T1", "MSTeams", "9", "", "SO", db))
            LoadNPAs(db, "T2", "242", "246")
            ' 242 and 246 share 24, so they fold into 24[26].
            Assert.Equal("(?!(900|976))(24[26]" & Tail, NANPABuilder.GetNANPACountryAC("T2", "MSTeams", "9", "", "SO", db))
            ' The Raw family keeps its fragment in an extra pair of parentheses.
            Assert.Equal("(?!(900|976))((24[26])" & Tail, NANPABuilder.GetNANPACountryAC("T2", "Raw", "9", "", "SO", db))
            LoadNPAs(db, "T3", "242", "246", "441", "649")
            ' 441 and 649 share no prefix with the others, so they stay separate alternatives.
            Assert.Equal("(?!(900|976))(24[26]|441|649" & Tail, NANPABuilder.GetNANPACountryAC("T3", "Skype4B", "9", "", "SO", db))
        End Using
    End Sub

    <Fact>
    Public Sub BuildPSExtensionsStoresEachEntry()
        Dim form As New HttpRequest("", "http://localhost/", "ExtName0=Sales&Base0=1425555&Start0=1100&End0=1199&DID0=Yes&ExtDigits0=3" &
            "&Base1=1425555&Start1=5000&SingleNum1=Yes&ExtName2=Conf&Base2=1425556&Start2=300&End2=399&LyncOnly2=Yes")
        Using db = DBHelper.GetDBConnectionVB()
            ' A row of defaults gives a fresh ruleset ID, so the Extensions rows read below belong
            ' to this test only.
            Dim ruleset = CInt(Execute(db, "INSERT INTO Rulesets () VALUES ()").LastInsertedId)
            Dim script = PSBuilder.BuildPSExtensions("SO", "WA", ruleset, "All", "Skype4B", "Internal", "No", "Norm", "Local", "for", "Remove", "calls from", "Seattle", "Route for", "", form, db)
            ' With ExtDigits 3 the DID range drops the leading 1: dialling 1150 captures 150 and
            ' becomes +1425555150.
            Assert.Contains("New-CsVoiceNormalizationRule -Name ""SO-Sales"" -Parent $DPParent -Pattern '^1(1\d{2})$' -Translation '+1425555$1' -IsInternalExtension:$TRUE", script)
            Assert.Contains("New-CsVoiceNormalizationRule -Name ""SO-Internal-1"" -Parent $DPParent -Pattern '^(\+?1425555\D+)?5000$' -Translation '+1425555;ext=5000' -IsInternalExtension:$TRUE", script)
            ' Group 1 is the optional base prefix, so the extension itself is $2.
            Assert.Contains("New-CsVoiceNormalizationRule -Name ""SO-Conf"" -Parent $DPParent -Pattern '^(\+?1425556\D+)?(3\d{2})$' -Translation '+1425556;ext=$2' -IsInternalExtension:$TRUE", script)
            Assert.Contains("New-CsVoiceRoute -Name ""SO-Sales""", script)

            Dim rows As New List(Of String)
            ' IFNULL turns a missing end into text, since CStr throws on DBNull.
            Using reader = Command(db, "SELECT Name, BaseNum, ExtStart, IFNULL(ExtEnd, 'NULL'), DID, SingleNum, LyncOnly, ExtDigits FROM Extensions WHERE RulesetID = @p0 ORDER BY ID", ruleset).ExecuteReader()
                While reader.Read()
                    rows.Add(String.Join(" ", Enumerable.Range(0, reader.FieldCount).Select(Function(i) CStr(reader(i)))))
                End While
            End Using
            ' Bases come back with a leading +, flags as True or False, and an unposted ExtDigits
            ' as 0.
            Assert.Equal({"Sales +1425555 1100 1199 True False False 3", "Internal-1 +1425555 5000 NULL False True False 0", "Conf +1425556 300 399 False False True 0"}, rows)

            ' Teams applies the rules once, to the dial plan the user chose for them.
            Dim teams = PSBuilder.BuildPSExtensions("SO", "WA", ruleset, "NormOnly", "MSTeams", "Internal", "No", "Norm", "Local", "for", "Remove", "calls from", "Seattle", "Route for", "", form, db)
            Assert.Contains("Set-CsTenantDialPlan -Identity $ExtDPParent -NormalizationRules @{add=$ExtNR}", teams)
            Assert.DoesNotContain("Set-CsTenantDialPlan -Identity $DPParent", teams)
        End Using
    End Sub

    <Fact>
    Public Sub BuildPSCallParkStoresTheSpan()
        Using db = DBHelper.GetDBConnectionVB()
            Dim ruleset = CInt(Execute(db, "INSERT INTO Rulesets () VALUES ()").LastInsertedId)
            Dim script = PSBuilder.BuildPSCallPark(ruleset, "Norm", "SO", "7000", "7099", db)
            Assert.Contains("New-CsCallParkOrbit -CallParkService $AppSrv.Identity -Identity ""SO-CallPark"" -NumberRangeStart '7000' -NumberRangeEnd '7099'", script)
            ' The span 7000 to 7099 becomes 70 followed by two digits.
            Assert.Contains("-Pattern '^(70\d{2})$' -Translation '$1'", script)
            Dim stored = Command(db, "SELECT CONCAT(CallParkStart, '-', CallParkEnd) FROM Rulesets WHERE ID = @p0", ruleset).ExecuteScalar()
            Assert.Equal("7000-7099", stored)
        End Using
    End Sub
End Class
