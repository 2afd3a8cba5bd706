Imports System.IO

' Needs stubs/make-codesign run, stubs/tsa listening, stubs/ on PATH and http_proxy pointing at the stand-in, as .ci/run does.
Public Class SignScriptTests
    <Fact>
    Public Sub SignScriptSignsAndTimestampsInPlace()
        ' The space in the folder name means the signer must cope with a path containing a space.
        Dim folder = Path.Combine(Path.GetTempPath(), "sign test " & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "rules.ps1"), "Write-Host ""Creating dial plan""" & vbCrLf)

        ' Signs the file in place, keeping its name.
        FunctionHelper.SignScript(folder, "rules.ps1")

        Dim script = File.ReadAllText(Path.Combine(folder, "rules.ps1"))
        Assert.StartsWith("Write-Host ""Creating dial plan""", script)
        ' The original text stays first, and the signature follows as a block of # comment lines.
        Assert.Matches("# SIG # Begin signature block(\r?\n# \S+)+\r?\n# SIG # End signature block", script)

        ' osslsigncode checks both the signature and its timestamp; TSA_DIR, when set, chooses
        ' where the timestamp certificate is read from.
        Dim verify = Process.Start(New ProcessStartInfo("osslsigncode", "verify -in """ & Path.Combine(folder, "rules.ps1") & """ -CAfile /app/codesign/kl_codesign.pem -TSA-CAfile " &
            If(Environment.GetEnvironmentVariable("TSA_DIR"), "/tmp/tsa-stub") & "/tsa.crt") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim report = verify.StandardOutput.ReadToEnd()
        verify.WaitForExit()
        ' The verifier's output serves as the failure message.
        Assert.True(verify.ExitCode = 0, report)
        Assert.Contains("Timestamp Server Signature verification: ok", report)
        Assert.Contains("Signature verification: ok", report)
        ' A file that does not exist must raise an exception.
        Assert.ThrowsAny(Of Exception)(Sub() FunctionHelper.SignScript(folder, "missing.ps1"))
        Directory.Delete(folder, True)
    End Sub
End Class
