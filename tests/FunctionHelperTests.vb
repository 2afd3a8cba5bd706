Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Tasks

Public Class FunctionHelperTests
    <Fact>
    Public Sub RemoveAccentReplacesAccentedLetters()
        ' Each accented letter is expected to lose its mark, and ß to become ss.
        Assert.Equal("aeiouAEIOU aeiouAEIOU aeiouAEIOU aeiouAEIOUdDyY anoANOsSzZcClaAoOaAeEoOuUoOa Strasse",
                     FunctionHelper.RemoveAccent("àèìòùÀÈÌÒÙ äëïöüÄËÏÖÜ âêîôûÂÊÎÔÛ áéíóúÁÉÍÓÚðÐýÝ ãñõÃÑÕšŠžŽçÇļåÅøØāĀēĒōŌūŪŏŎæ Straße"))
    End Sub

    <Fact>
    Public Sub GetXMLDataFromURLLoadsTheDocument()
        ' Port 0 lets the system pick a free port; the probe is stopped so the HttpListener can
        ' take that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        Using listener As New HttpListener()
            listener.Prefixes.Add(url)
            listener.Start()
            ' Answers a single request on a background task; Wait makes sure the response is
            ' finished before the assertion.
            Dim serve = Task.Run(Sub()
                                     Dim context = listener.GetContext()
                                     Dim body = Encoding.UTF8.GetBytes("<rules><rule country=""US"">1</rule></rules>")
                                     context.Response.ContentType = "text/xml"
                                     context.Response.OutputStream.Write(body, 0, body.Length)
                                     context.Response.Close()
                                 End Sub)
            Dim doc = FunctionHelper.GetXMLDataFromURL(url & "rules.xml")
            serve.Wait()
            Assert.Equal("US", doc.SelectSingleNode("/rules/rule/@country").Value)
        End Using
        ' The listener is disposed by now, so nothing answers and Nothing is expected rather than
        ' an exception.
        Assert.Null(FunctionHelper.GetXMLDataFromURL(url & "rules.xml"))
    End Sub
End Class
