' Stand-in for SQL Server: starts the TDS listener on 127.0.0.1 with the settings of its app.config.

Module Program
    Public Login As String
    Public Password As String

    ''' <summary>Arguments: [port] [databaseFile]; both override the app.config settings.</summary>
    Sub Main(args As String())
        Dim settings = ConfigurationManager.AppSettings
        Dim exeDirectory = AppDomain.CurrentDomain.BaseDirectory
        Dim port = Integer.Parse(If(args.Length > 0, args(0), settings("Port")))
        Login = settings("Login")
        Password = settings("Password")
        Dim databaseFile = If(args.Length > 1, Path.GetFullPath(args(1)), Path.Combine(exeDirectory, settings("DatabaseFile")))
        SqlEngine.Open(databaseFile, FindDirectory(settings("SchemaDirectory"), exeDirectory))

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() TdsSession.Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ''' <summary>A relative directory is looked for under the working directory, then under the exe's folder and its parents.</summary>
    Private Function FindDirectory(relative As String, exeDirectory As String) As String
        If Directory.Exists(relative) Then Return Path.GetFullPath(relative)
        Dim folder = New DirectoryInfo(exeDirectory)
        While folder IsNot Nothing AndAlso Not Directory.Exists(Path.Combine(folder.FullName, relative))
            folder = folder.Parent
        End While
        Return If(folder Is Nothing, relative, Path.Combine(folder.FullName, relative))
    End Function
End Module
