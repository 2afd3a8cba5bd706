Imports Microsoft.VisualBasic
Imports System.Xml
Imports System.Net
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Diagnostics
Imports MySqlConnector

Public Module FunctionHelper
    ''' <summary>
    ''' Exact, case-sensitive match, so "yes", "YES" or Nothing all give False.
    ''' </summary>
    Public Function ConvBool(ByVal strString As String) As Boolean
        If strString = "Yes" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Each AreaCode value of the country's rows is used as a regex pattern against "+" plus
    ''' country and area code (for example "+1212"), and the LocalNumber of the first matching row
    ''' in reader order is returned.
    ''' </summary>
    Public Function GetLocalRuleBase(ByVal strCountryID As String, ByVal strCountryCode As String, ByVal strAreaCode As String, ByVal DBO As MySqlConnection) As String
        Dim strMatchString As String
        Dim strRuleBase As String
        Dim oReader As MySqlDataReader

        Dim oMatch As Match = Match.Empty

        Dim strQuery = "SELECT * FROM DialRules_Local WHERE CountryID = @CountryID"
        Dim oCmd As New MySqlCommand(strQuery, DBO)
        oCmd.Parameters.AddWithValue("@CountryID", strCountryID)
        oReader = oCmd.ExecuteReader()
        If oReader.HasRows Then
            ' The loop stops once a row has matched, so strRuleBase keeps that row's LocalNumber.
            Do While oReader.Read And oMatch.Success = False
                strMatchString = oReader("AreaCode")
                strRuleBase = (oReader("LocalNumber"))
                oMatch = Regex.Match("+" & strCountryCode & strAreaCode, strMatchString)
            Loop
        End If
        oReader.Close()
        If oMatch.Success = False Then strRuleBase = Nothing 'No area code of the country matched.

        Return strRuleBase
    End Function

    Public Function GetXMLDataFromURL(ByVal URLPath As String) As XmlDocument
        Dim webRequest As HttpWebRequest = DirectCast(WebRequest.Create(URLPath), HttpWebRequest)
        ' A 30-second timeout; a timeout, HTTP error or XML that fails to parse lands in the Catch
        ' and yields Nothing rather than an exception.
        webRequest.Timeout = 30000

        Try
            Dim webResponse As HttpWebResponse = DirectCast(webRequest.GetResponse(), HttpWebResponse)

            Using reader As Stream = webResponse.GetResponseStream()
                Dim xmlReader As XmlTextReader = New XmlTextReader(reader)
                ' With no resolver, external DTDs and entities named in the document are not
                ' fetched.
                xmlReader.XmlResolver = Nothing
                Dim xmlDoc As XmlDocument = New XmlDocument()
                xmlDoc.Load(xmlReader)

                Return (xmlDoc)
            End Using
        Catch
            Return (Nothing)
        End Try
    End Function

    Function RemoveAccent(ByVal strString As String) As String
        ' The two strings are parallel: the character at index i of the first is replaced by the
        ' one at index i of the second, and the spaces line up, so both must keep the same length.
        Dim strFullAccent As Char() = "àèìòùÀÈÌÒÙ äëïöüÄËÏÖÜ âêîôûÂÊÎÔÛ áéíóúÁÉÍÓÚðÐýÝ ãñõÃÑÕšŠžŽçÇļåÅøØāĀēĒōŌūŪŏŎæ".ToCharArray
        Dim strFullRemoval As Char() = "aeiouAEIOU aeiouAEIOU aeiouAEIOU aeiouAEIOUdDyY anoANOsSzZcClaAoOaAeEoOuUoOa".ToCharArray

        For i As Integer = 0 To strFullAccent.GetUpperBound(0)
            strString = strString.Replace(strFullAccent(i), strFullRemoval(i))
        Next

        ' Handled on its own because it expands to two characters, which the one-for-one table
        ' above cannot express.
        strString = strString.Replace("ß", "ss")
        Return strString
    End Function

    ''' <summary>
    ''' Signs the file in place with jsign and blocks until it ends; the key password comes from a
    ''' file with trailing CR/LF stripped, and a non-zero exit code becomes an exception.
    ''' </summary>
    Public Function SignScript(ByVal strFolderName As String, ByVal strFileName As String)
        Dim strPassword = File.ReadAllText("/app/codesign/keypass.txt")
        Dim Proc As Process = Nothing

        Dim oStartInfo As New ProcessStartInfo("/bin/bash", "jsign --certfile /app/codesign/kl_codesign.spc --keyfile /app/codesign/kl_codesign.pvk --keypass env:JSIGN_KEYPASS --tsaurl http://timestamp.digicert.com --replace --encoding ISO-8859-1 " & QuoteArgument(strFolderName & "/" & strFileName))
        oStartInfo.UseShellExecute = False
        oStartInfo.EnvironmentVariables("JSIGN_KEYPASS") = strPassword.TrimEnd(vbCr, vbLf) 'Handed in the environment, not on the command line, where any user could read it.
        Proc = Process.Start(oStartInfo)
        ' Waiting first makes ExitCode valid for the check below.
        Proc.WaitForExit()
        Dim iExitCode As Integer = Proc.ExitCode

        Proc.Dispose()
        Proc = Nothing
        If iExitCode <> 0 Then Throw New Exception("jsign could not sign " & strFolderName & "/" & strFileName)
    End Function

    ''' <summary>
    ''' Wraps the value in double quotes and backslash-escapes any inner quote, so a"b becomes
    ''' "a\"b"; Nothing becomes "".
    ''' </summary>
    Private Function QuoteArgument(ByVal strValue As String) As String
        If strValue Is Nothing Then strValue = ""
        Return """" & strValue.Replace("""", "\""") & """"
    End Function

End Module
