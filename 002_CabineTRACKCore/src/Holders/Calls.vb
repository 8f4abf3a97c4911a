' The Holders call members: each stands for one plain framework call that its argument and result types imply
' (DESIGN.md, "Hidden strings and values"). They hide calls, not strings.
Imports System.Data.Odbc
Imports System.Data.SqlClient

Namespace Holders
    Friend NotInheritable Class InstanceHolder030
        Friend Shared Function Apply(ByVal connectionString As String) As SqlConnection
            Return New SqlConnection(connectionString)
        End Function
    End Class

    Friend NotInheritable Class InstanceHolder103
        Friend Shared Function Invoke(ByVal connection As SqlConnection) As SqlCommand
            Return connection.CreateCommand()
        End Function
    End Class

    Friend NotInheritable Class Sentinel14
        Friend Shared Sub Invoke(ByVal command As SqlCommand, ByVal procedureName As String)
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = procedureName
        End Sub
    End Class

    Friend NotInheritable Class InstanceHolder1122
        Friend Shared Function Invoke(ByVal command As SqlCommand) As SqlParameterCollection
            Return command.Parameters
        End Function
    End Class

    Friend NotInheritable Class InstanceHolder0852
        Friend Shared Function Invoke(ByVal parameters As SqlParameterCollection, ByVal name As String, ByVal value As Object) As SqlParameter
            Return parameters.AddWithValue(name, value)
        End Function
    End Class

    Friend NotInheritable Class SharedHolder134
        Friend Shared Function Invoke(ByVal command As SqlCommand) As SqlDataReader
            Return command.ExecuteReader()
        End Function
    End Class

    Friend NotInheritable Class InstanceHolder017
        Friend Shared Function Invoke(ByVal reader As SqlDataReader) As Boolean
            Return reader.Read()
        End Function
    End Class

    Friend NotInheritable Class InstanceHolder035
        Friend Shared Function Invoke(ByVal reader As SqlDataReader, ByVal column As String) As Object
            Return reader(column)
        End Function
    End Class

    ''' <summary>A database null becomes Nothing.</summary>
    Friend NotInheritable Class InstanceHolder080
        Friend Shared Function Apply(ByVal value As Object) As Object
            Return If(Convert.IsDBNull(value), Nothing, value)
        End Function
    End Class

    Friend NotInheritable Class Holder145
        Friend Shared Function Apply(ByVal value As Object, ByVal defaultValue As String, ByVal trim As Boolean) As String
            Return RenleTro.NTypeManipulation.ToStringOrEmpty(value, defaultValue, trim)
        End Function

        Friend Shared Function Invoke(ByVal value As Object, ByVal defaultValue As String, ByVal trim As Boolean) As String
            Return Apply(value, defaultValue, trim)
        End Function
    End Class

    Friend NotInheritable Class Holder103
        Friend Shared Function Apply(ByVal value As Object, ByVal defaultValue As Integer) As Integer
            Return If(value Is Nothing OrElse Convert.IsDBNull(value), defaultValue, Convert.ToInt32(value))
        End Function

        Friend Shared Function Invoke(ByVal value As Object, ByVal defaultValue As Integer) As Integer
            Return Apply(value, defaultValue)
        End Function
    End Class

    Friend NotInheritable Class InstanceHolder078
        Friend Shared Function Apply(ByVal value As Object, ByVal defaultValue As Date) As Date
            Return CabineTRACK_Core.BaseUtil.DateOf(value, defaultValue)
        End Function

        Friend Shared Function Invoke(ByVal value As Object, ByVal defaultValue As Date) As Date
            Return Apply(value, defaultValue)
        End Function
    End Class

    Friend NotInheritable Class InstanceHolder018
        Friend Shared Function Apply(ByVal value As Object, ByVal defaultValue As Double) As Double
            Return CabineTRACK_Core.DBUtil.AsDouble(value, defaultValue)
        End Function
    End Class

    Friend NotInheritable Class Sentinel108
        Friend Shared Function Apply(ByVal value As Object) As Long
            Return Convert.ToInt64(value)
        End Function
    End Class

    Friend NotInheritable Class Holder054
        Friend Shared Sub Invoke(ByVal resource As IDisposable)
            resource.Dispose()
        End Sub
    End Class

    Friend NotInheritable Class InstanceHolder059
        Friend Shared Function Invoke(ByVal name As String, ByVal value As Object, ByVal size As Integer, ByVal isNullable As Boolean) As SqlParameter
            Return New SqlParameter(name, SqlDbType.NVarChar, size) With {.Value = value, .IsNullable = isNullable}
        End Function
    End Class

    Friend NotInheritable Class DefaultInstanceHolder94
        Friend Shared Function Invoke(ByVal name As String, ByVal value As Integer) As SqlParameter
            Return New SqlParameter(name, SqlDbType.Int) With {.Value = value}
        End Function
    End Class

    Friend NotInheritable Class Sentinel53
        Friend Shared Function Invoke(ByVal name As String, ByVal value As Double) As SqlParameter
            Return New SqlParameter(name, SqlDbType.Float) With {.Value = value}
        End Function
    End Class

    Friend NotInheritable Class Sentinel08
        Friend Shared Function Invoke(ByVal name As String, ByVal value As Date, ByVal isNullable As Boolean) As SqlParameter
            Return New SqlParameter(name, SqlDbType.DateTime) With {.Value = value, .IsNullable = isNullable}
        End Function
    End Class

    Friend NotInheritable Class Holder117
        Friend Shared Function Invoke(ByVal value As Boolean) As String
            Return value.ToString()
        End Function
    End Class

    Friend NotInheritable Class InstanceHolder122
        Friend Shared Function Invoke(ByVal value As Date) As Object
            Return value.ToShortDateString()
        End Function
    End Class

    Friend NotInheritable Class InstanceHolder001
        Friend Shared Function Invoke(ByVal name As String, ByVal value As Integer) As OdbcParameter
            Return New OdbcParameter(name, OdbcType.Int) With {.Value = value}
        End Function
    End Class

    Friend NotInheritable Class InstanceHolder025
        Friend Shared Function Invoke(ByVal value As Date) As Object
            Return value
        End Function
    End Class

    Friend NotInheritable Class InstanceHolder070
        Friend Shared Function Invoke(ByVal name As String, ByVal value As Object, ByVal isNullable As Boolean) As OdbcParameter
            Return New OdbcParameter(name, value) With {.IsNullable = isNullable}
        End Function
    End Class

    Friend NotInheritable Class DefaultInstanceHolder109
        Friend Shared Function Invoke(ByVal name As String, ByVal value As String, ByVal size As Integer, ByVal isNullable As Boolean) As OdbcParameter
            Return New OdbcParameter(name, OdbcType.NVarChar, size) With {.Value = value, .IsNullable = isNullable}
        End Function
    End Class

    Friend NotInheritable Class BasilHolder
        Friend Shared Sub Invoke(ByVal level As RenleTro.Logger.LogLevel, ByVal format As String, ByVal args As Object())
            RenleTro.Logger.Log(level, format, args)
        End Sub
    End Class
End Namespace
