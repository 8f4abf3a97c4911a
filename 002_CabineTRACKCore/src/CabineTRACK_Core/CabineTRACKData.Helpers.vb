Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports RenleTro
Imports RenleTro.CabineTRACK.Omega
Imports CabineTRACKCoreLibrary
Imports ErrorCode = RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode

Namespace CabineTRACK_Core
    ' The helpers, constants and log wrappers that the CabineTRACKData partial files call.
    Partial Public Class CabineTRACKData

#Region " SQL text and names "
        ''' <summary>
        ''' Holds the SQL text, the parameter and command builders, the reader conversions and the
        ''' logging wrappers that the other CabineTRACKData methods share. On the way in, values go
        ''' through AddParameter or CreateParameter, which send Nothing as DBNull. On the way out,
        ''' reader values go through NullTo, and the FN_Station getters build on it.
        ''' UpdateSpaceAvailable runs on a command the caller already owns, so it fits inside the
        ''' caller's transaction. Failures come back either as objects built from an error code and
        ''' a message, or as a False result after a log entry.
        ''' </summary>
        Friend Const queryStringDailyRecord As String = "SELECT * FROM tDailyRecord WHERE bar_code = @po OR tag_id = @po"
        Friend Const queryStringDailyRecordOdbc As String = "SELECT * FROM tDailyRecord WHERE bar_code = ?"
        Friend Const queryStringDailyTable As String = "GetDailyTable"
        Friend Const DBQUERY_READ_STATION_TEXT As String = "SELECT * FROM tStation WHERE Num = @StationNumber"
        Friend Const DBQUERY_READ_STATION_PARAMETER As String = "@StationNumber"
        Friend Const S_READ_WHY_LIST As String = "SELECT Why, Description FROM tWhyReason ORDER BY Why"
        Friend Const S_READ_WHY_LIST_WHY As String = "Why"
        Friend Const S_READ_WHY_LIST_DESCRIPTION As String = "Description"
        Friend Const S_UPDATE_SPACE_AVAILABLE As String = "UPDATE tSpaceAvailable SET Bar_Code = @Bar_Code, tag_id = @tag_id WHERE cartno = @cartno AND sectionno = @sectionno AND slotno = @slotno"
        Friend Const s_InspectorCodeParameter As String = "@insp_code"
        Friend Const s_StringEmpty As String = ""
        Friend Const M_CANNOT_LOG_ON_STATION As String = "The station could not be logged on."
        Friend Const M_CANNOT_COMMUNICATE_WITH_STATION As String = "The station record could not be updated."
        Friend Const M_WHY_REASON_TABLE As String = "WhyReasonCodeTable"
        ' What ExecuteNonQuery returns for a procedure that sets NOCOUNT ON.
        Friend Const SUCCESS_RETURN_VALUE As Integer = -1
        Friend Const CT_ERR_RECORD_NOT_FOUND As Integer = 1
        Friend Const CT_ERR_GENERIC_ERROR As Integer = 2
        Friend Shared LoggingVerbose As Boolean = False
        ' The calls' own log; closed after a failed commit or rollback.
        Private Shared ReadOnly gLogger As New TraceSource("CabineTRACKData")

        Friend Enum OdbcConnectionType
            Client
        End Enum

        Private Shared ReadOnly Property CabineTRACKSQLInstance As String
            Get
                ' Read from Config on each access, so a change to Config is seen by the next
                ' caller.
                Return Config.ConnectStringSQLServer
            End Get
        End Property
#End Region

#Region " Connections and faults "
        ' The connections are returned unopened: TestConnection opens them.
        Private Shared Function GetSQLConnection(connectionString As String) As SqlConnection
            Return DB.GetSQLServerCnn(connectionString)
        End Function

        Private Shared Function GetODBCConnection(kind As OdbcConnectionType) As OdbcConnection
            Return DB.GetODBCConnection(Config.ConnectStringODBC)
        End Function

        ' The one fault test: a StationMaster that carries an error instead of data.
        Private Shared Function IsFaulted(station As StationMaster) As Boolean
            Return station.Failed
        End Function

        Public Shared Function StationExists(station As StationMaster) As Boolean
            Return IsFaulted(station)
        End Function

        Private Shared Function ErrorToken(code As ErrorCode, message As String) As StationMaster
            Return New StationMaster(code, message)
        End Function

        Private Shared Function ErrorStation(code As ErrorCode, message As String) As Station
            Return Station.Create(code, message)
        End Function

        Private Shared Function CreateCabineTRACKDataResponse(code As ErrorCode, message As String) As InspectdrRecord
            Return InspectdrRecord.Create(code, message)
        End Function

        ' The calls share one connection, owned by a Using block of the caller; nothing is held here.
        Private Sub Close_Connection()
        End Sub
#End Region

#Region " Commands and readers "
        Private Shared Function GetSprocCommand(conn As SqlConnection) As SqlCommand
            Dim cmd As SqlCommand = conn.CreateCommand()
            ' With CommandType set to StoredProcedure, the caller must put a procedure name in
            ' CommandText rather than SQL text.
            cmd.CommandType = CommandType.StoredProcedure
            Return cmd
        End Function

        Private Shared Function AddParameter(parameters As SqlParameterCollection, name As String, value As Object) As SqlParameter
            ' AddWithValue infers the database type from the value, and a Nothing value is sent as
            ' NULL.
            Return parameters.AddWithValue(name, If(value, DBNull.Value))
        End Function

        Private Shared Function GetDataReaderValue(reader As IDataReader, column As String) As Object
            Return reader(column)
        End Function

        Private Shared Function NullTo(Of T)(value As Object) As T
            ' For a value type such as Date, returning Nothing yields its default, so a NULL date
            ' reads as Date.MinValue rather than failing.
            If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
            ' Convert.ChangeType throws when the stored value cannot be turned into T, for example
            ' text that is not a date when T is Date.
            Return CType(Convert.ChangeType(value, GetType(T)), T)
        End Function

        Private Shared Function GetStringFromReader(reader As IDataReader, column As String) As String
            Return NullTo(Of String)(reader(column))
        End Function

        Private Shared Function GetDateFromReader(reader As IDataReader, column As String) As Date
            Return NullTo(Of Date)(reader(column))
        End Function

        ' Nothing becomes "", trim removes the blanks, a width pads the text on the left with zeros.
        Private Shared Function FormatStringOutput(value As String, Optional width As Integer = 0, Optional trim As Boolean = False) As String
            ' Example: " 42 " with width 5 and trim True becomes "42" and then "00042". Trimming
            ' runs first, so blanks do not count toward the width, and PadLeft never shortens text
            ' that is already longer.
            Dim text As String = If(value, "")
            If trim Then text = text.Trim()
            If width > 0 Then text = text.PadLeft(width, "0"c)
            Return text
        End Function

        ' The station table has one column per FN_Station member, named as the member.
        Private Shared Function getCstring(reader As IDataReader, field As FN_Station) As String
            ' The column name is the enum member's name, and both NULL and Nothing come back as
            ' "".
            Return If(NullTo(Of String)(reader(field.ToString())), "")
        End Function

        Private Shared Function getCbool(reader As IDataReader, field As FN_Station) As Boolean
            Dim text As String = getCstring(reader, field)
            ' Empty text reads as False. Otherwise CBool accepts "True", "False" or a numeric
            ' string such as "0" or "1", and it throws InvalidCastException on any other text.
            Return text <> "" AndAlso CBool(text)
        End Function

        Private Shared Function getCdate(reader As IDataReader, field As FN_Station) As Date
            Return NullTo(Of Date)(reader(field.ToString()))
        End Function
#End Region

#Region " Parameters "
        Private Shared Function cGetParameter(name As String, type As SqlDbType, Optional value As Integer = 0) As SqlParameter
            ' The value defaults to 0 and is an Integer whatever SqlDbType is given.
            Return New SqlParameter(name, type) With {.Value = value}
        End Function

        ' The flag tells whether the parameter may carry NULL; Nothing is sent as NULL.
        Friend Shared Function CreateParameter(name As String, value As Object, Optional nullable As Boolean = True) As OdbcParameter
            ' Every other overload starts from this one, so they all share the Nothing-to-DBNull
            ' rule. The name has no effect on ODBC binding order.
            Return New OdbcParameter(name, If(value, DBNull.Value)) With {.IsNullable = nullable}
        End Function

        Friend Shared Function CreateParameter(name As String, value As Object, type As OdbcType, nullable As Boolean) As OdbcParameter
            Dim parameter As OdbcParameter = CreateParameter(name, value, nullable)
            parameter.OdbcType = type
            Return parameter
        End Function

        Friend Shared Function CreateParameter(name As String, value As Object, size As Integer, nullable As Boolean) As OdbcParameter
            Dim parameter As OdbcParameter = CreateParameter(name, value, nullable)
            ' Size bounds a string value, as in the 50-character fields that TryExecuteTransaction
            ' sends.
            parameter.Size = size
            Return parameter
        End Function
#End Region

#Region " Daily records "
        ' Puts the record's bar code and tag into its cart slot, on the caller's transaction command.
        Private Function UpdateSpaceAvailable(cmd As SqlCommand, record As DailyRecord) As Boolean
            Try
                ' The command belongs to the caller and may still carry parameters from its last
                ' use, so they are cleared before the new ones are added.
                cmd.Parameters.Clear()
                cmd.CommandType = CommandType.Text
                cmd.CommandText = S_UPDATE_SPACE_AVAILABLE
                ' A missing bar code or tag id clears that slot column to NULL.
                cmd.Parameters.AddWithValue("@Bar_Code", If(record.Bar_Code, CObj(DBNull.Value)))
                cmd.Parameters.AddWithValue("@tag_id", If(record.tag_id, CObj(DBNull.Value)))
                cmd.Parameters.AddWithValue("@cartno", record.cartno)
                cmd.Parameters.AddWithValue("@sectionno", record.sectionno)
                cmd.Parameters.AddWithValue("@slotno", record.slotno)
                ' True only when exactly one slot matches the cart, section and slot numbers. No
                ' match, or more than one, returns False, and so does any exception, which is
                ' logged. The caller decides what to do with its transaction.
                Return cmd.ExecuteNonQuery() = 1
            Catch ex As Exception
                CT_Log(Logger.LogLevel.Error, "Unable to update the space available for " & record.Bar_Code, ex)
                Return False
            End Try
        End Function

        ' Queues a record that the legacy database did not take, with its state, for the R4 sync.
        Private Function SaveDailyRecord(record As DailyRecord, state As ScanStatus) As Boolean
            ' The bar code goes into _clientName and the scan time into _connectedAt, so these
            ' LookupCriteria fields do not keep their usual meaning here.
            Return InsertTransaction(New LookupCriteria With {._clientName = record.Bar_Code, ._connectedAt = record.Scan_Date, ._state = state})
        End Function

        ' The legacy SQL texts are settings (appSettings), keyed by name.
        Private Shared Function DetermineSQLData(key As String) As String
            ' AppSettings returns Nothing when the key is missing, and callers receive that
            ' Nothing as the SQL text.
            Return System.Configuration.ConfigurationManager.AppSettings(key)
        End Function

        Private Function GetInsertScanstatement(serverType As Database.DatabaseServerType) As String
            ' The key is "sqlInsertScan" followed by the enum member's name, so each server type
            ' needs its own entry in the settings.
            Return DetermineSQLData("sqlInsertScan" & serverType.ToString())
        End Function

        Private Shared Function ConvertCBTF(value As Boolean) As String
            Return If(value, "T", "F")
        End Function

        Private Shared Function ConvertDateYYYYDDMM(value As Date) As String
            ' The day comes before the month in this format, so any consumer must parse it as
            ' year, day, month.
            Return value.ToString("yyyyddMM")
        End Function
#End Region

#Region " Logging "
        Private Shared Sub Log(level As Logger.LogLevel, format As String, ParamArray args() As Object)
            Logger.Log(level, format, args)
        End Sub

        Private Shared Sub CT_Log(level As Logger.LogLevel, message As String, Optional ex As Exception = Nothing)
            Logger.Log(level, "{0} {1}", message, ex)
        End Sub

        Private Shared Sub LogCTEvent(message As String, type As EventLogEntryType)
            ' Only Error entries keep error level; every other EventLogEntryType, warnings
            ' included, is logged as Info.
            Logger.Log(If(type = EventLogEntryType.Error, Logger.LogLevel.Error, Logger.LogLevel.Info), "{0}", message)
        End Sub

        Private Shared Sub LogTimedMessage(watch As Stopwatch)
            ' Reports the watch's elapsed time at Debug level. The caller starts and stops the
            ' watch.
            Logger.Log(Logger.LogLevel.Debug, "Execution Time (ms): {0}", watch.ElapsedMilliseconds)
        End Sub

        Private Shared Function ErrorHandler(code As Integer, message As String) As Boolean
            Logger.Log(Logger.LogLevel.Error, "Error {0}: {1}", code, message)
            ' Always returns False, so a caller can log and fail in one statement with Return
            ' ErrorHandler(...).
            Return False
        End Function

        Private Shared Function ErrorHandler(code As Integer, ex As Exception, method As String) As Boolean
            ' ex.ToString() includes the exception type and stack trace as well as the message.
            Return ErrorHandler(code, method & ": " & ex.ToString())
        End Function

        Private Shared Function GetCurrentMethodName() As String
            ' Frame 0 is this method itself and frame 1 is the method that called it, so the name
            ' returned is the caller's.
            Return New StackFrame(1).GetMethod().Name
        End Function
#End Region

    End Class
End Namespace
