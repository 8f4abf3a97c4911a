' Builds SQL Server and ODBC connection strings from the shared Settings values, taking fixed
' parts from StringTable and ResourceReader. Each call reads Settings afresh and returns the
' builder's text.
Imports System.Data.Odbc
Imports System.Data.SqlClient

Namespace Holders
    Friend Module ConnectionStrings

        Friend Function BuildSqlConnectionString() As String
            Dim builder As New SqlConnectionStringBuilder()
            builder.ApplicationName = StringTable.DecodeString(1)
            builder.ConnectTimeout = ResourceReader.ReadInt(4772)
            builder.InitialCatalog = Settings.SQLInitialCatalog
            builder.DataSource = Settings.SQLDataSource
            ' With integrated security set, no user or password is written, and the flag still
            ' comes from a resource integer where nonzero means True.
            If Settings.SQLIntegratedSecurity Then
                builder.IntegratedSecurity = ResourceReader.ReadInt(4776) <> 0
            Else
                builder.IntegratedSecurity = ResourceReader.ReadInt(4780) <> 0
                ' Only in the non-integrated path are SQLUser and SQLPassword placed in the
                ' string.
                builder.UserID = Settings.SQLUser
                builder.Password = Settings.SQLPassword
            End If
            Return builder.ConnectionString
        End Function

        Friend Function BuildOdbcConnectionString() As String
            Dim builder As New OdbcConnectionStringBuilder()
            builder.Dsn = Settings.OdbcDSN
            ' Adds one extra keyword, named by a decoded string, with an empty value.
            builder(StringTable.DecodeString(32943)) = ""
            Return builder.ConnectionString
        End Function

    End Module
End Namespace
