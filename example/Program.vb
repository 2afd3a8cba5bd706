' Prints the local-dialing pattern of a NANPA country and the Teams routes of an extension range.
' Usage: mono Example.exe CountryID BaseNumber FirstExtension LastExtension
Module Program
    Sub Main(args As String())
        If args.Length <> 4 Then
            Console.Error.WriteLine("usage: Example.exe CountryID BaseNumber FirstExtension LastExtension")
            Environment.Exit(2)
        End If
        Using db = DBHelper.GetDBConnectionVB()
            Console.WriteLine(NANPABuilder.GetNANPACountryAC(args(0), "MSTeams", "", "", "Example", db))
            ' The extension form as a web page would post it.
            Dim form As New HttpRequest("", "http://localhost/", "ExtName0=Extensions&Base0=" & HttpUtility.UrlEncode(args(1)) &
                "&Start0=" & HttpUtility.UrlEncode(args(2)) & "&End0=" & HttpUtility.UrlEncode(args(3)))
            Console.Write(PSBuilder.BuildPSExtensions("Example", "", 0, "RouteOnly", "MSTeams", "Internal", "No", "Normalization for", "Local",
                "for", "Remove", "calls from", "Example", "Route for", "", form, db))
        End Using
    End Sub
End Module
