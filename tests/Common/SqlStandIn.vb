' Test helper: runs the SQL Server stand-in (stubs/SqlServer) on port 14331 with a fresh database, and runs setup SQL on it.
Public Module SqlStandIn
    Public Const ConnectionString As String = "Data Source=127.0.0.1,14331;Initial Catalog=RFID_Test;User ID=cabinetrack;Password=cabinetrack;Enlist=false"
    Private Server As Process
    Private DatabaseFile As String

    ''' <summary>Starts the stand-in once and waits until it listens; it is stopped when the test process exits.</summary>
    Public Sub Start()
        If Server IsNot Nothing AndAlso Not Server.HasExited Then Return
        Dim here = IO.Path.GetDirectoryName(GetType(SqlStandIn).Assembly.Location)
        Dim repositoryRoot = IO.Path.GetFullPath(IO.Path.Combine(here, "..", "..", "..", "..", ".."))
        Dim exe = IO.Path.Combine(here, "SqlServerStandIn.exe")
        If Not IO.File.Exists(exe) Then exe = IO.Path.Combine(repositoryRoot, "stubs", "SqlServer", "bin", "Debug", "net48", "SqlServerStandIn.exe")
        DatabaseFile = IO.Path.Combine(IO.Path.GetTempPath(), "cabinetrack-test-" & Guid.NewGuid().ToString("N") & ".db")
        Server = Process.Start(New ProcessStartInfo("mono", """" & exe & """ 14331 """ & DatabaseFile & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = repositoryRoot})
        Dim line = Server.StandardOutput.ReadLine()
        If line Is Nothing OrElse Not line.StartsWith("Listening") Then Throw New InvalidOperationException("The SQL Server stand-in did not start; its error output says why.")
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() StopServer()
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() StopServer()
    End Sub

    ''' <summary>
    ''' Points the Core's SQL settings at the stand-in. Mono reads application settings from the entry program's
    ''' config (the test runner's), so the Core's own are set here; another password makes its logins fail.
    ''' </summary>
    Public Sub PointTheCoreAtIt(core As Reflection.Assembly, Optional password As String = Nothing)
        Dim settings = CType(core.GetType("My.MySettings").GetProperty("Default").GetValue(Nothing), System.Configuration.ApplicationSettingsBase)
        Dim builder As New SqlClient.SqlConnectionStringBuilder(ConnectionString)
        settings("SQLDataSource") = builder.DataSource : settings("SQLIntegratedSecurity") = False : settings("SQLUser") = builder.UserID : settings("SQLPassword") = If(password, builder.Password)
    End Sub

    Public Sub StopServer()
        If Server Is Nothing Then Return
        If Not Server.HasExited Then Server.Kill()
        Server.WaitForExit()
        Server = Nothing
        SqlClient.SqlConnection.ClearAllPools()
        For Each suffix In {"", "-wal", "-shm"}
            IO.File.Delete(DatabaseFile & suffix)
        Next
    End Sub

    ''' <summary>Runs a statement with the values bound as @p0, @p1, ...; returns the row count.</summary>
    Public Function Exec(sql As String, ParamArray values() As Object) As Integer
        Using connection As New SqlClient.SqlConnection(ConnectionString), command = NewCommand(connection, sql, values)
            Return command.ExecuteNonQuery()
        End Using
    End Function

    Public Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using connection As New SqlClient.SqlConnection(ConnectionString), command = NewCommand(connection, sql, values)
            Return command.ExecuteScalar()
        End Using
    End Function

    Private Function NewCommand(connection As SqlClient.SqlConnection, sql As String, values() As Object) As SqlClient.SqlCommand
        connection.Open()
        Dim command As New SqlClient.SqlCommand(sql, connection)
        For i = 0 To values.Length - 1
            command.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
        Next
        Return command
    End Function
End Module
