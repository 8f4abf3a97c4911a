Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports RenleTro

Namespace CabineTRACK_Core
    ' The value converters, command and parameter factories, settings and log helpers that the
    ' CabineTRACKData partial files call by these names.

    ''' <summary>Column selector of ReadStation: each member names a column of the station table.</summary>
    Friend Enum FN_Station
        Num
        Name
        act
        his
        Mlog1
        Mlog2
        Mchar1
        Mchar2
        Mint1
        Mint2
        ware_house
        Location
        listItem01
        listItem02
        listItem03
        listItem04
        listItem05
        listItem06
        listItem07
        listItem08
        listItem09
        listItem10
        listItem11
        listItem12
        listItem13
        listItem14
        listItem15
        listItem16
        listItem17
        listItem18
        listItem19
        listItem20
        WaitMsg
        createby
        createdate
        createtime
        modifyby
        modifydate
        modifytime
        remake
        rework
        Associate
        char900
        barcode
        reject
        Mlog3
        stn_prt_name
        lbl_01
        lbl_02
        lbl_03
        lbl_04
        lbl_05
        lbl_06
        lbl_07
        lbl_08
        lbl_09
        lbl_10
        lbl_11
        lbl_12
    End Enum

    ''' <summary>ReadStation's result, returned as a Boolean: only Unknow_Return is False.</summary>
    Friend Enum CabineTRACK_Host
        Unknow_Return = 0
        Record_Found = 1
        Processing = 2
    End Enum

    Friend Enum LogMessageCodes
        DBINSERTERROR = Logger.LogLevel.Error
    End Enum

    Friend NotInheritable Class Constants
        ''' <summary>
        ''' Evaluated once, when the class is first used, from the assembly that holds this code;
        ''' GetFileName drops the folder, so a location ending in \bin\Core.dll gives Core.dll.
        ''' </summary>
        Friend Shared ReadOnly FileName As String = IO.Path.GetFileName(Reflection.Assembly.GetExecutingAssembly().Location)
        ''' <summary>
        ''' Schema-qualified procedure names; the dbo prefix names the schema outright, so SQL
        ''' Server does not resolve the name through the caller's default schema.
        ''' </summary>
        Friend Const Sproc_CommandText_InsertInterfaceBarcodeNoDupes As String = "dbo.InsertInterfaceBarcodeNoDupes"
        Friend Const Sproc_CommandText_InsertInterfaceReasonNoDupes As String = "dbo.InsertInterfaceReasonNoDupes"
        ' Non-zero: text goes as VarChar, dates as DateTime (VBS_DBx.CreateSQLParam).
        Friend Const VarChar_Code_Value As Integer = 1
        Friend Const SqlDate_Value As Integer = 1
    End Class

    Friend NotInheritable Class BaseUtil
        ''' <summary>
        ''' Nothing and DBNull both give fallback; any other value goes through ToString, so an
        ''' empty string comes back as it is rather than being replaced.
        ''' </summary>
        Friend Shared Function StrOf(value As Object, Optional fallback As String = "") As String
            Return If(value Is Nothing OrElse IsDBNull(value), fallback, value.ToString())
        End Function

        ''' <summary>
        ''' Goes through DBUtil.AsInt32 with fallback 0, so a missing or DBNull column reads as 0.
        ''' </summary>
        Friend Shared Function NumberOf(value As Object) As Integer
            Return DBUtil.AsInt32(value, 0)
        End Function

        Friend Shared Function DoubleOf(value As Object) As Double
            Return DBUtil.AsDouble(value, 0)
        End Function

        ''' <summary>
        ''' CDate passes Date values through and parses strings by the current culture, so the same
        ''' date text can read differently on machines with different regional settings.
        ''' </summary>
        Friend Shared Function DateOf(value As Object, fallback As Date) As Date
            Return If(value Is Nothing OrElse IsDBNull(value), fallback, CDate(value))
        End Function

        ''' <summary>
        ''' AndAlso stops before CBool when the value is missing, which keeps CBool from being
        ''' handed DBNull; numbers give True when non-zero, e.g. 1 or -1, and False for 0.
        ''' </summary>
        Friend Shared Function BooleanOf(value As Object) As Boolean
            Return Not (value Is Nothing OrElse IsDBNull(value)) AndAlso CBool(value)
        End Function
    End Class

    Friend NotInheritable Class DBCommon
        ''' <summary>
        ''' If(value, DBNull.Value) turns Nothing into DBNull, because ADO.NET does not send a
        ''' parameter whose Value is Nothing and the procedure would then report it as not supplied;
        ''' IsNullable is metadata only and does not reject values.
        ''' </summary>
        Friend Shared Function CreateSqlParameter(name As String, value As Object, type As SqlDbType, nullable As Boolean) As SqlParameter
            Return New SqlParameter(name, type) With {.Value = If(value, DBNull.Value), .IsNullable = nullable}
        End Function

        ''' <summary>
        ''' ODBC binds parameters by their position against the ? markers, so the order in which
        ''' they are added matters, not the names.
        ''' </summary>
        Friend Shared Function CreateOdbcParameter(name As String, value As Object, type As OdbcType, nullable As Boolean) As OdbcParameter
            Return New OdbcParameter(name, type) With {.Value = If(value, DBNull.Value), .IsNullable = nullable}
        End Function
    End Class

    Friend NotInheritable Class DataHandle
        ''' <summary>
        ''' CObj gives the If operator a common type, because String and DBNull have none; Size also
        ''' limits variable-length values, which ADO.NET truncates to that many characters when
        ''' sending.
        ''' </summary>
        Friend Shared Function CreateSqlParameter(name As String, value As String, size As Integer, nullable As Boolean) As SqlParameter
            Return New SqlParameter(name, SqlDbType.NVarChar, size) With {.Value = If(value, CObj(DBNull.Value)), .IsNullable = nullable}
        End Function
    End Class

    Friend NotInheritable Class DBUtil
        ''' <summary>
        ''' Works on any IDbCommand, SQL or ODBC; both the type and the name must be set before the
        ''' command executes.
        ''' </summary>
        Friend Shared Sub SetSPName(cmd As IDbCommand, name As String)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = name
        End Sub

        ''' <summary>
        ''' Any collection that is not a SqlParameterCollection is cast to OdbcParameterCollection,
        ''' so a collection from any other provider throws InvalidCastException; AddWithValue infers
        ''' the database type from the value's runtime type.
        ''' </summary>
        Friend Shared Sub AddParamWithValue(parameters As IDataParameterCollection, name As String, value As Object)
            If TypeOf parameters Is SqlParameterCollection Then
                DirectCast(parameters, SqlParameterCollection).AddWithValue(name, value)
            Else
                DirectCast(parameters, OdbcParameterCollection).AddWithValue(name, value)
            End If
        End Sub

        ''' <summary>
        ''' Only writes value into the caller's variable through ByRef; nothing is converted or
        ''' checked against a row.
        ''' </summary>
        Friend Shared Sub SetDataRowValueIfColumnExists(ByRef target As Object, value As Object)
            target = value
        End Sub

        ''' <summary>
        ''' Unlike StrOf, the default fallback is Nothing, so a missing or DBNull value yields
        ''' Nothing unless a fallback is passed.
        ''' </summary>
        Friend Shared Function AsString(value As Object, Optional fallback As String = Nothing) As String
            Return BaseUtil.StrOf(value, fallback)
        End Function

        ''' <summary>
        ''' Convert.ToInt32 rounds a Double half to even, so 2.5 gives 2 and 3.5 gives 4; numeric
        ''' text is parsed, and any other text or a value beyond the Int32 range throws.
        ''' </summary>
        Friend Shared Function AsInt32(value As Object, fallback As Integer) As Integer
            Return If(value Is Nothing OrElse IsDBNull(value), fallback, Convert.ToInt32(value))
        End Function

        ''' <summary>
        ''' CLng also rounds half to even, so 2.5 gives 2, and it parses numeric strings.
        ''' </summary>
        Friend Shared Function AsInt64(value As Object, fallback As Long) As Long
            Return If(value Is Nothing OrElse IsDBNull(value), fallback, CLng(value))
        End Function

        Friend Shared Function AsDouble(value As Object, fallback As Double) As Double
            Return If(value Is Nothing OrElse IsDBNull(value), fallback, CDbl(value))
        End Function
    End Class

    Friend NotInheritable Class VBS_DBx
        ''' <summary>
        ''' isVarChar picks single-byte VarChar over Unicode NVarChar; Constants.VarChar_Code_Value
        ''' being non-zero is the switch for it, and Nothing is sent as DBNull.
        ''' </summary>
        Friend Shared Function CreateSQLParam(name As String, value As String, size As Integer, isVarChar As Boolean) As SqlParameter
            Return New SqlParameter(name, If(isVarChar, SqlDbType.VarChar, SqlDbType.NVarChar), size) With {.Value = If(value, CObj(DBNull.Value))}
        End Function

        ''' <summary>
        ''' An Integer argument binds to this overload rather than the Object one, and it cannot
        ''' carry NULL.
        ''' </summary>
        Friend Shared Function CreateSQLParam(name As String, value As Integer) As SqlParameter
            Return New SqlParameter(name, SqlDbType.Int) With {.Value = value}
        End Function

        ''' <summary>
        ''' DateTime on SQL Server only covers years 1753 to 9999, so Date.MinValue fails when sent
        ''' that way; Date keeps only the day.
        ''' </summary>
        Friend Shared Function CreateSQLParam(name As String, value As Date, isDateTime As Boolean) As SqlParameter
            Return New SqlParameter(name, If(isDateTime, SqlDbType.DateTime, SqlDbType.Date)) With {.Value = value}
        End Function

        ''' <summary>
        ''' No SqlDbType is given, so ADO.NET infers it from the value's runtime type; Nothing is
        ''' sent as DBNull.
        ''' </summary>
        Friend Shared Function CreateSQLParam(name As String, value As Object) As SqlParameter
            Return New SqlParameter(name, If(value, DBNull.Value))
        End Function
    End Class

    Friend NotInheritable Class Database
        ''' <summary>
        ''' GetServerType picks a member, and its ToString name is appended to an appSettings key,
        ''' so renaming a member changes which key is read.
        ''' </summary>
        Friend Enum DatabaseServerType
            ACCESS
            SQLSERVER
        End Enum

        ''' <summary>
        ''' ExecuteNonQuery returns the rows affected, or -1 when the procedure runs with SET
        ''' NOCOUNT ON; the caller must set CommandText and give the command an open connection.
        ''' </summary>
        Friend Shared Function ExecuteSprocNonQuery(cmd As SqlCommand) As Integer
            cmd.CommandType = CommandType.StoredProcedure
            Return cmd.ExecuteNonQuery()
        End Function
    End Class

    ''' <summary>The connection strings that Holders.ConnectionStrings builds from the settings.</summary>
    Friend NotInheritable Class Config
        ''' <summary>
        ''' The getter calls the builder on every read; nothing is cached here.
        ''' </summary>
        Friend Shared ReadOnly Property ConnectStringSQLServer As String
            Get
                Return Holders.ConnectionStrings.BuildSqlConnectionString()
            End Get
        End Property

        Friend Shared ReadOnly Property ConnectStringODBC As String
            Get
                Return Holders.ConnectionStrings.BuildOdbcConnectionString()
            End Get
        End Property
    End Class

    Friend NotInheritable Class DB
        ' Connections are returned unopened.
        Friend Shared Function GetSQLServerCnn(connectionString As String) As SqlConnection
            ' The caller owns the connection: it must Open it before use and dispose of it, for
            ' example in a Using block.
            Return New SqlConnection(connectionString)
        End Function

        Friend Shared Function GetODBCConnection(connectionString As String) As OdbcConnection
            Return New OdbcConnection(connectionString)
        End Function

        ''' <summary>
        ''' The driver name is uppercased, so case does not matter: odbcjt32.dll becomes
        ''' ODBCJT32.DLL and gives ACCESS, and a name containing neither ODBCJT nor ACE gives
        ''' SQLSERVER.
        ''' </summary>
        Friend Shared Function GetServerType(cn As OdbcConnection) As Database.DatabaseServerType
            Dim driver As String = cn.Driver.ToUpperInvariant()
            Return If(driver.Contains("ODBCJT") OrElse driver.Contains("ACE"), Database.DatabaseServerType.ACCESS, Database.DatabaseServerType.SQLSERVER)
        End Function

        Friend Shared Function GetInspectorByInspectorCodeSelectStatement(serverType As Database.DatabaseServerType) As String
            ' For SQLSERVER the key read is sqlInspectorByInspectorCodeSQLSERVER; AppSettings
            ' returns Nothing when the key is absent.
            Return System.Configuration.ConfigurationManager.AppSettings("sqlInspectorByInspectorCode" & serverType.ToString())
        End Function
    End Class

    Friend NotInheritable Class Logging
        Friend Shared Sub LogMessage(level As Logger.LogLevel, format As String, ParamArray args() As Object)
            Logger.Log(level, format, args)
        End Sub

        ' Writes where the last logged error was caught.
        Friend Shared Sub ErrorDump()
            ' Environment.StackTrace is captured at this call, so it lists the callers of
            ' ErrorDump (with ErrorDump on top) rather than the stack carried by an exception.
            Logger.Log(Logger.LogLevel.Debug, "{0}", Environment.StackTrace)
        End Sub
    End Class
End Namespace
