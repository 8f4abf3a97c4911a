' Stand-in for NorthernApex.Data.SqlConnectionManager (an outside library that no registry serves): the
' base of both DBManager classes, with the connection, command, parameter, reader and conversion helpers
' they call, all through System.Data.SqlClient.
Imports System.Data.SqlClient
Imports System.Globalization

Namespace NorthernApex.Data

    Public Class SqlConnectionManager

        ''' <summary>Used by OpenConnection and Connect; a derived manager sets it.</summary>
        Protected Property ConnectionString As String

        Private mConnection As SqlConnection

        ''' <summary>Opens the manager's own connection, kept until Close; True when it opened.</summary>
        Public Function Connect() As Boolean
            Close()
            Try
                mConnection = OpenConnection()
                Return True
            Catch ex As Exception
                Logger.Write(Logger.LogLevel.Error, "Connect: {0}", ex.Message)
                Return False
            End Try
        End Function

        Public Sub Close()
            If mConnection IsNot Nothing Then mConnection.Dispose()
            mConnection = Nothing
        End Sub

        ''' <summary>A new open connection from ConnectionString; the caller disposes it.</summary>
        Protected Function OpenConnection() As SqlConnection
            Dim cn As SqlConnection = GetDbConnection(ConnectionString)
            Try
                cn.Open()
            Catch
                cn.Dispose()
                Throw
            End Try
            Return cn
        End Function

        Protected Function CreateCommand(ByVal cn As SqlConnection, ByVal procedureName As String) As SqlCommand
            Return New SqlCommand(procedureName, cn) With {.CommandType = CommandType.StoredProcedure}
        End Function

        Protected Sub AddParameterWithValue(ByVal cmd As SqlCommand, ByVal name As String, ByVal value As Object)
            AddInputParameter(cmd, name, value, False)
        End Sub

        ''' <summary>Adds an input parameter; Nothing is sent as NULL.</summary>
        Protected Function AddInputParameter(ByVal cmd As SqlCommand, ByVal name As String, ByVal value As Object, ByVal isNullable As Boolean) As SqlParameter
            Dim p As SqlParameter = cmd.Parameters.AddWithValue(name, If(value, DBNull.Value))
            p.IsNullable = isNullable
            Return p
        End Function

        Protected Function CreateSqlInputParameter(ByVal cmd As SqlCommand, ByVal name As String, ByVal value As Object) As SqlParameter
            Return AddInputParameter(cmd, name, value, False)
        End Function

        Protected Function GetDbConnection(ByVal connectionString As String) As SqlConnection
            Return New SqlConnection(connectionString)
        End Function

        Protected Function GetDbCommand(ByVal commandText As String, ByVal cn As SqlConnection) As SqlCommand
            Return New SqlCommand(commandText, cn)
        End Function

        Protected Sub OpenDbConnection(ByVal cn As SqlConnection)
            If cn.State <> ConnectionState.Open Then cn.Open()
        End Sub

        ''' <summary>Runs the command; the number of rows it changed.</summary>
        Protected Function ExecuteDbCommand(ByVal cmd As SqlCommand) As Integer
            Return cmd.ExecuteNonQuery()
        End Function

        Protected Function GetDbDataReader(ByVal cmd As SqlCommand) As SqlDataReader
            Return cmd.ExecuteReader()
        End Function

        Protected Sub CloseDbReader(ByVal reader As SqlDataReader)
            reader.Close()
        End Sub

        ''' <summary>
        ''' The date as a quoted SQL literal; an unset date (Date.MinValue) as NULL, with a space after it
        ''' (the callers put the next word straight after the closing quote).
        ''' </summary>
        Protected Function SqlDate(ByVal value As Date) As String
            If value = Date.MinValue Then Return "NULL "
            Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>The conversions below give the type's empty value for DBNull or Nothing.</summary>
        Protected Overloads Function ToString(ByVal value As Object) As String
            Return If(value Is Nothing OrElse TypeOf value Is DBNull, String.Empty, value.ToString())
        End Function

        Protected Function ToInt32(ByVal value As Object) As Integer
            Return If(value Is Nothing OrElse TypeOf value Is DBNull, 0, Convert.ToInt32(value))
        End Function

        Protected Function ToDateTime(ByVal value As Object) As Date
            Return If(value Is Nothing OrElse TypeOf value Is DBNull, Date.MinValue, Convert.ToDateTime(value))
        End Function

    End Class

End Namespace
