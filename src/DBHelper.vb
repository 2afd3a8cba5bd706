Imports Microsoft.VisualBasic
Imports System.Configuration
Imports MySqlConnector

Public Module DBHelper

    Public Function GetDBConnectionVB() As MySqlConnection
        ' The configured connection string is a format template whose placeholders {0} to {3} take
        ' server, database, user and password in that order; an unset variable comes back as
        ' Nothing and formats as empty text.
        Dim connString As String = ConfigurationManager.ConnectionStrings("UCDialplansDB").ConnectionString
        Dim strDBServer = System.Environment.GetEnvironmentVariable("DB_SERVER")
        Dim strDBName = System.Environment.GetEnvironmentVariable("DB_DATABASE")
        Dim strDBUser = System.Environment.GetEnvironmentVariable("DB_USERNAME")
        Dim strDBPassword = System.Environment.GetEnvironmentVariable("DB_PASSWORD")

        Dim strConn = String.Format(connString, strDBServer, strDBName, strDBUser, strDBPassword)

        Dim oConn As New MySqlConnection(strConn)
        ' Returned already open, so the caller owns the connection and must close it.
        oConn.Open()

        Return oConn
    End Function
End Module
