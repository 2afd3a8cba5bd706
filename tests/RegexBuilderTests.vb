Imports System.Text.RegularExpressions

Public Class RegexBuilderTests
    ' The pattern must match exactly the numbers of the span among all numbers of that digit count.
    <Theory>
    <InlineData("5", "5")>
    <InlineData("123", "127")>
    <InlineData("1200", "1399")>
    <InlineData("234", "567")>
    <InlineData("0050", "0149")>
    <InlineData("1000", "1999")>
    Public Sub RegexRangeMatchesExactlyTheSpan(first As String, last As String)
        Dim pattern As New Regex("^" & RegexBuilder.RegexRange(first, last) & "$")
        For n As Integer = 0 To CInt(10 ^ first.Length) - 1
            Dim number = n.ToString().PadLeft(first.Length, "0"c)
            Assert.True(pattern.IsMatch(number) = (n >= CInt(first) And n <= CInt(last)), number & " against " & pattern.ToString())
        Next
    End Sub
End Class
