' Stand-in for SQL Server: runs the T-SQL it is given on SQLite (statements split by ";", stored procedures, synonyms, schemas).

''' <summary>An error with a SQL Server error number, sent to the client as an ERROR token.</summary>
Friend Class SqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Sub New(number As Integer, message As String)
        MyBase.New(message)
        Me.Number = number
    End Sub
End Class

''' <summary>A result column; Type is int, bigint, bit, float, datetime or nvarchar (Size in characters, 0 for max).</summary>
Friend Class Column
    Public Name As String, Type As String, Size As Integer
End Class

''' <summary>What one statement gave: its command code (0xC1 select, 0xC3 insert, 0xC4 delete, 0xC5 update), its row count, and for a SELECT its rows.</summary>
Friend Class Result
    Public Command As Integer, Count As Long, Counted As Boolean
    Public Columns As List(Of Column)
    Public Rows As New List(Of Object())
End Class

Friend Class Procedure
    ''' <summary>Name and default literal (Nothing when the parameter must be given) of each parameter.</summary>
    Public Params As New List(Of String())
    Public Body As List(Of List(Of String))
End Class

Friend Class SqlEngine
    Implements IDisposable

    Private Shared DatabaseFile As String
    Private Shared ReadOnly Schemas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"dbo"}
    Private Shared ReadOnly Synonyms As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly Procedures As New Dictionary(Of String, Procedure)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Db As SqliteConnection
    Private NoCount As Boolean
    Private InTransaction As Boolean

    Public Sub New()
        Db = New SqliteConnection("Data Source=" & DatabaseFile)
        Db.Open()
        Run("PRAGMA busy_timeout=30000")
    End Sub

    ''' <summary>Opens the database file; a new one gets the schema's *.sql files (batches split by GO, files in name order).</summary>
    Public Shared Sub Open(file As String, schemaDirectory As String)
        DatabaseFile = file
        Dim isNew = Not IO.File.Exists(file)
        Using engine As New SqlEngine()
            If Not isNew Then
                Using r = New SqliteCommand("SELECT kind, name, definition FROM tds_object", engine.Db).ExecuteReader()
                    While r.Read()
                        Register(r.GetString(0), r.GetString(1), r.GetString(2))
                    End While
                End Using
                Return
            End If
            Try
                engine.Run("PRAGMA journal_mode=WAL")
                engine.Run("CREATE TABLE tds_object (kind TEXT, name TEXT, definition TEXT)")
                For Each schemaFile In Directory.GetFiles(schemaDirectory, "*.sql").OrderBy(Function(f) f, StringComparer.Ordinal)
                    For Each batch In Regex.Split(IO.File.ReadAllText(schemaFile), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                        engine.ExecuteBatch(batch, New Dictionary(Of String, Object), New List(Of Result))
                    Next
                Next
            Catch ex As Exception
                engine.Dispose()
                For Each suffix In {"", "-wal", "-shm"}
                    IO.File.Delete(file & suffix)
                Next
                Throw New Exception("Schema not loaded from " & schemaDirectory & ": " & ex.Message, ex)
            End Try
        End Using
    End Sub

    Public Sub Run(sql As String)
        Using cmd As New SqliteCommand(sql, Db)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The connection-pool reset: session options back to their defaults, an open transaction rolled back.</summary>
    Public Sub Reset()
        NoCount = False
        Rollback()
    End Sub

    ''' <summary>A SQL batch, or the statement of sp_executesql. CREATE PROCEDURE takes the whole batch, as in T-SQL.</summary>
    Public Sub ExecuteBatch(sql As String, params As Dictionary(Of String, Object), results As List(Of Result), Optional scoped As Boolean = False)
        Dim tokens = StripSchemas(Tokenize(sql))
        If tokens.Count > 2 AndAlso Keyword(tokens, 0, "CREATE") AndAlso (Keyword(tokens, 1, "PROC") OrElse Keyword(tokens, 1, "PROCEDURE")) Then
            ' A procedure of the same name is replaced here, because Save deletes the stored row
            ' before inserting the new one, whereas SQL Server rejects CREATE PROCEDURE for a name
            ' that is already in use.
            Save("PROCEDURE", Unquote(tokens(2)), sql)
            Return
        End If
        Dim saved = NoCount
        ' Statements are split only at a semicolon, so two statements with no ';' between them are
        ' passed to SQLite as one command text, whereas SQL Server does not need the semicolon to
        ' end a statement.
        For Each statement In SplitStatements(tokens)
            ExecuteStatement(statement, params, results)
        Next
        If scoped Then NoCount = saved ' sp_executesql: SET options end with it
    End Sub

    ''' <summary>Runs a procedure of the schema with the bound parameters (by name, or by position when unnamed).</summary>
    Public Sub ExecuteProcedure(name As String, params As List(Of KeyValuePair(Of String, Object)), results As List(Of Result))
        Dim key = Unquote(StripSchemas(Tokenize(name)).Last())
        Dim proc As Procedure = Nothing
        SyncLock Procedures
            If Not Procedures.TryGetValue(key, proc) Then Throw New SqlError(2812, "Could not find stored procedure '" & name & "'.")
        End SyncLock
        Dim bound As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To params.Count - 1
            Dim paramName = If(params(i).Key = "" AndAlso i < proc.Params.Count, proc.Params(i)(0), params(i).Key)
            If Not proc.Params.Any(Function(p) String.Equals(p(0), paramName, StringComparison.OrdinalIgnoreCase)) Then Throw New SqlError(8145, paramName & " is not a parameter for procedure " & key & ".")
            bound(paramName) = params(i).Value
        Next
        For Each p In proc.Params
            If bound.ContainsKey(p(0)) Then Continue For
            If p(1) Is Nothing Then Throw New SqlError(201, "Procedure or function '" & key & "' expects parameter '" & p(0) & "', which was not supplied.")
            bound(p(0)) = Literal(p(1))
        Next
        Dim saved = NoCount
        Try
            For Each statement In proc.Body
                ExecuteStatement(statement, bound, results)
            Next
        Finally
            NoCount = saved
        End Try
    End Sub

    ''' <summary>One statement, its schema prefixes already dropped.</summary>
    Private Sub ExecuteStatement(t As List(Of String), params As Dictionary(Of String, Object), results As List(Of Result))
        Dim first = t(0).ToUpperInvariant()
        If first = "SET" Then
            If Keyword(t, 1, "NOCOUNT") Then NoCount = Keyword(t, 2, "ON")
            Return ' other SET options change nothing here
        End If
        If first = "CREATE" AndAlso (Keyword(t, 1, "SCHEMA") OrElse Keyword(t, 1, "SYNONYM")) Then
            Save(t(1).ToUpperInvariant(), Unquote(t(2)), If(t.Count > 4, Unquote(t(4)), ""))
            Return
        End If

        ' T-SQL to SQLite: GETDATE(), ISNULL, (max), datetime, DELETE without FROM, SELECT TOP n, synonyms; parameters must be declared
        Dim sql As New List(Of String), names As New HashSet(Of String)
        Dim i = 0
        While i < t.Count
            Dim word = t(i)
            If Keyword(t, i, "GETDATE") AndAlso i + 2 < t.Count AndAlso t(i + 1) = "(" AndAlso t(i + 2) = ")" Then
                word = "(strftime('%Y-%m-%d %H:%M:%f','now','localtime'))"
                i += 2
            ElseIf word = "(" AndAlso Keyword(t, i + 1, "MAX") AndAlso i + 2 < t.Count AndAlso t(i + 2) = ")" Then
                word = "(2147483647)"
                i += 2
            ElseIf Keyword(t, i, "ISNULL") AndAlso i + 1 < t.Count AndAlso t(i + 1) = "(" Then
                word = "ifnull"
            ElseIf (first = "CREATE" OrElse first = "ALTER") AndAlso Keyword(t, i, "datetime") Then
                word = "sqldatetime" ' a type name the SQLite provider does not convert: the text is parsed in ColumnOf
            ElseIf word.StartsWith("@") Then
                ' A DECLARE of a local variable also ends here with error 137, as its name is not
                ' among the bound parameters; SQL Server accepts DECLARE, so here only parameters
                ' passed in by the client or a procedure call can be used.
                If Not params.ContainsKey(word) Then Throw New SqlError(137, "Must declare the scalar variable """ & word & """.")
                names.Add(word)
            Else
                SyncLock Synonyms
                    If Synonyms.ContainsKey(Unquote(word)) Then word = Synonyms(Unquote(word))
                End SyncLock
            End If
            sql.Add(word)
            i += 1
        End While
        If first = "DELETE" AndAlso Not Keyword(t, 1, "FROM") Then sql.Insert(1, "FROM")
        If first = "SELECT" AndAlso Keyword(sql, 1, "TOP") Then
            sql.Add("LIMIT " & sql(2))
            sql.RemoveRange(1, 2)
        End If

        Using cmd As New SqliteCommand(String.Join(" ", sql), Db)
            For Each paramName In names
                cmd.Parameters.Add(New SqliteParameter(paramName, ToSqlite(params(paramName))))
            Next
            Dim res As New Result With {.Counted = Not NoCount}
            Select Case first
                Case "SELECT"
                    res.Command = &HC1
                    Using r = cmd.ExecuteReader()
                        Dim declared = Enumerable.Range(0, r.FieldCount).Select(Function(c) r.GetDataTypeName(c)).ToList()
                        While r.Read()
                            Dim row(r.FieldCount - 1) As Object
                            r.GetValues(row)
                            res.Rows.Add(row)
                        End While
                        res.Columns = Enumerable.Range(0, r.FieldCount).Select(Function(c) ColumnOf(r.GetName(c), declared(c), res.Rows, c)).ToList()
                    End Using
                    res.Count = res.Rows.Count
                Case "INSERT", "UPDATE", "DELETE"
                    res.Command = If(first = "INSERT", &HC3, If(first = "DELETE", &HC4, &HC5))
                    res.Count = cmd.ExecuteNonQuery()
                Case Else
                    cmd.ExecuteNonQuery() ' CREATE TABLE and the like: no count
                    Return
            End Select
            results.Add(res)
        End Using
    End Sub

    ''' <summary>Types a result column from its declared type, or from its values when it has none; converts the values to that type.</summary>
    Private Shared Function ColumnOf(name As String, declared As String, rows As List(Of Object()), index As Integer) As Column
        Dim d = If(declared, "").ToLowerInvariant()
        Dim values = rows.Select(Function(r) r(index)).Where(Function(v) v IsNot Nothing AndAlso Not IsDBNull(v)).ToList()
        Dim col As New Column With {.Name = name, .Type = "nvarchar"}
        If d.Contains("bigint") Then
            col.Type = "bigint"
        ElseIf d.Contains("int") Then
            col.Type = "int"
        ElseIf d.StartsWith("bit") Then
            col.Type = "bit"
        ElseIf {"float", "real", "double", "dec", "num", "money"}.Any(Function(n) d.Contains(n)) Then
            col.Type = "float"
        ElseIf d.Contains("date") OrElse d.Contains("time") Then
            col.Type = "datetime"
        ElseIf d = "" AndAlso values.Count > 0 Then
            Dim v = values(0)
            If TypeOf v Is Long OrElse TypeOf v Is Integer Then
                col.Type = If(values.All(Function(x) CLng(x) >= Integer.MinValue AndAlso CLng(x) <= Integer.MaxValue), "int", "bigint")
            ElseIf TypeOf v Is Double Then
                col.Type = "float"
            ElseIf values.All(Function(x) Regex.IsMatch(x.ToString(), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d+)?$")) Then
                col.Type = "datetime" ' GETDATE() and MAX() of a datetime column
            End If
        End If
        Dim size = Regex.Match(d, "\d+")
        col.Size = If(size.Success AndAlso CLng(size.Value) <= 4000, CInt(size.Value), 0)
        For Each row In rows
            Dim v = row(index)
            If v Is Nothing OrElse IsDBNull(v) Then row(index) = Nothing : Continue For
            Select Case col.Type
                Case "int" : row(index) = Convert.ToInt32(v, CultureInfo.InvariantCulture)
                Case "bigint" : row(index) = Convert.ToInt64(v, CultureInfo.InvariantCulture)
                Case "bit" : row(index) = If(TypeOf v Is String, CStr(v) <> "0" AndAlso Not CStr(v).Equals("False", StringComparison.OrdinalIgnoreCase), Convert.ToBoolean(v))
                Case "float" : row(index) = Convert.ToDouble(v, CultureInfo.InvariantCulture)
                Case "datetime" : row(index) = If(TypeOf v Is Date, v, Date.Parse(CStr(v), CultureInfo.InvariantCulture))
                Case Else : row(index) = If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff"), Convert.ToString(v, CultureInfo.InvariantCulture))
            End Select
        Next
        Return col
    End Function

    ''' <summary>Values as SQLite stores them: dates as ISO text, booleans as 1/0.</summary>
    Private Shared Function ToSqlite(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return Convert.ToDouble(v)
        If TypeOf v Is Guid Then Return v.ToString()
        If TypeOf v Is Byte OrElse TypeOf v Is Short OrElse TypeOf v Is Integer Then Return Convert.ToInt64(v)
        Return v
    End Function

    Private Shared Function Literal(text As String) As Object
        If text.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then Return DBNull.Value
        If text.StartsWith("'") Then Return text.Substring(1, text.Length - 2).Replace("''", "'")
        ' A default that is neither NULL nor quoted is read as a Double, whereas SQL Server
        ' converts a default to the parameter's declared type; for example, a default of 5 binds
        ' as 5.0.
        Return Double.Parse(text, CultureInfo.InvariantCulture)
    End Function

    Private Sub Save(kind As String, name As String, definition As String)
        Using cmd As New SqliteCommand("DELETE FROM tds_object WHERE kind = @k AND name = @n; INSERT INTO tds_object VALUES (@k, @n, @d)", Db)
            cmd.Parameters.Add(New SqliteParameter("@k", kind))
            cmd.Parameters.Add(New SqliteParameter("@n", name))
            cmd.Parameters.Add(New SqliteParameter("@d", definition))
            cmd.ExecuteNonQuery()
        End Using
        Register(kind, name, definition)
    End Sub

    Private Shared Sub Register(kind As String, name As String, definition As String)
        Select Case kind
            Case "SCHEMA"
                SyncLock Schemas
                    Schemas.Add(name)
                End SyncLock
            Case "SYNONYM"
                SyncLock Synonyms
                    Synonyms(name) = definition
                End SyncLock
            Case "PROCEDURE"
                ' CREATE PROC[EDURE] name [(] @p type [= default] [OUTPUT], ... [)] AS [BEGIN] statement; ... [END]
                Dim t = StripSchemas(Tokenize(definition))
                Dim proc As New Procedure, i = 3
                While Not Keyword(t, i, "AS")
                    ' Only the name and default of each parameter are kept; its type is dropped
                    ' and an OUTPUT marker is skipped, so unlike SQL Server no value is handed
                    ' back to the caller.
                    If t(i).StartsWith("@") Then proc.Params.Add({t(i), Nothing})
                    If t(i) = "=" Then proc.Params.Last()(1) = t(i + 1)
                    i += 1
                End While
                Dim body = t.GetRange(i + 1, t.Count - i - 1)
                If Keyword(body, 0, "BEGIN") Then
                    body.RemoveAt(0)
                    While body.Count > 0 AndAlso body.Last() = ";"
                        body.RemoveAt(body.Count - 1)
                    End While
                    If Keyword(body, body.Count - 1, "END") Then body.RemoveAt(body.Count - 1)
                End If
                proc.Body = SplitStatements(body)
                SyncLock Procedures
                    Procedures(name) = proc
                End SyncLock
        End Select
    End Sub

    ''' <summary>Tokens without blanks and comments: words (with @), numbers, quoted strings and names, operators. N'..' becomes '..'.</summary>
    Private Shared Function Tokenize(sql As String) As List(Of String)
        Dim tokens As New List(Of String), i = 0
        While i < sql.Length
            Dim c = sql(i), j = i + 1
            If Char.IsWhiteSpace(c) Then
                i = j : Continue While
            ElseIf c = "-"c AndAlso j < sql.Length AndAlso sql(j) = "-"c Then
                j = sql.IndexOf(vbLf, i)
                i = If(j < 0, sql.Length, j) : Continue While
            ElseIf c = "/"c AndAlso j < sql.Length AndAlso sql(j) = "*"c Then
                j = sql.IndexOf("*/", i + 2)
                i = If(j < 0, sql.Length, j + 2) : Continue While
            ElseIf (c = "N"c OrElse c = "n"c) AndAlso j < sql.Length AndAlso sql(j) = "'"c Then
                i = j : Continue While
            ElseIf c = "'"c OrElse c = """"c OrElse c = "["c Then
                Dim close = If(c = "["c, "]"c, c)
                Do
                    j = sql.IndexOf(close, j)
                    If j < 0 Then j = sql.Length : Exit Do
                    j += 1
                    If j < sql.Length AndAlso sql(j) = close Then j += 1 Else Exit Do
                Loop
            ElseIf Char.IsLetterOrDigit(c) OrElse "_@#".Contains(c) Then
                While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse "_@#$".Contains(sql(j)) OrElse (Char.IsDigit(c) AndAlso sql(j) = "."c))
                    j += 1
                End While
            ElseIf "<>=!|".Contains(c) Then
                While j < sql.Length AndAlso "<>=!|".Contains(sql(j))
                    j += 1
                End While
            End If
            tokens.Add(sql.Substring(i, j - i))
            i = j
        End While
        Return tokens
    End Function

    ''' <summary>Drops the schema prefixes (dbo. and each CREATE SCHEMA name).</summary>
    Private Shared Function StripSchemas(t As List(Of String)) As List(Of String)
        Dim result As New List(Of String)
        For i = 0 To t.Count - 1
            Dim isSchema As Boolean
            SyncLock Schemas
                isSchema = i + 1 < t.Count AndAlso t(i + 1) = "." AndAlso Schemas.Contains(Unquote(t(i)))
            End SyncLock
            If isSchema Then
                i += 1
            Else
                result.Add(t(i))
            End If
        Next
        Return result
    End Function

    Private Shared Function SplitStatements(t As List(Of String)) As List(Of List(Of String))
        Dim statements As New List(Of List(Of String)) From {New List(Of String)}
        For Each token In t
            If token = ";" Then statements.Add(New List(Of String)) Else statements.Last().Add(token)
        Next
        Return statements.Where(Function(s) s.Count > 0).ToList()
    End Function

    Private Shared Function Keyword(t As List(Of String), i As Integer, word As String) As Boolean
        Return i >= 0 AndAlso i < t.Count AndAlso t(i).Equals(word, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function Unquote(name As String) As String
        Return If(name.StartsWith("[") OrElse name.StartsWith(""""), name.Substring(1, name.Length - 2), name)
    End Function

    Public Sub Begin()
        ' SQLite does not nest transactions, so a second Begin before Commit or Rollback fails,
        ' whereas SQL Server nests them and counts the depth in @@TRANCOUNT.
        Run("BEGIN IMMEDIATE")
        InTransaction = True
    End Sub

    Public Sub Commit()
        If Not InTransaction Then Throw New SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        Run("COMMIT")
        InTransaction = False
    End Sub

    Public Sub Rollback()
        If InTransaction Then Run("ROLLBACK")
        InTransaction = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Db.Dispose()
    End Sub
End Class
