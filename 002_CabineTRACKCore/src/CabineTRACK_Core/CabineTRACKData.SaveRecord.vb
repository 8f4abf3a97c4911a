' Sends the fields of one CabinetRecord to the database as parameters of a single ODBC non-query
' command, and reports the outcome through a Boolean result and two ByRef outputs. The connection
' string comes from ConnectionStrings, and TestConnection checks the connection before any command
' is built. The command text, parameter names, sizes, flags, expected row count and log levels are
' all read from StringTable and ResourceReader rather than written as literals. Any exception is
' caught, its message is copied into errorDetails, and it is passed to
' NAApplication.RegisterException.
Imports System.Data.Odbc
Imports Holders
Imports RenleTro.ExceptionManagement
Imports RenleTro.Logger

Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData
    Implements RenleTro.CabineTRACK.Omega.ICabineTRACKData

    ''' <summary>
    ''' The result is true only when the number of affected rows equals the configured count.
    ''' Callers must read the two ByRef outputs as well: errorDetails holds a message on failure,
    ''' and connectionProblems tells a failed connection test apart from a failed command.
    ''' </summary>
    Friend Function SaveRecord(ByVal RecordToSave As CabinetRecord, ByRef errorDetails As String, ByRef connectionProblems As Boolean) As Boolean
        ' Saved starts at a configured value. It keeps that value on every path except a completed
        ' ExecuteNonQuery, so the exception paths and the failed-test path return it unchanged.
        Dim Saved As Boolean = ResourceReader.ReadInt(4196) <> 0
        errorDetails = ""
        ' connectionProblems is set only here and after a failed TestConnection. When the test
        ' passes, it keeps this initial value.
        connectionProblems = ResourceReader.ReadInt(4200) <> 0
        ' The Using block disposes the connection on every exit, including the Return statements
        ' inside the Try.
        Using MainConnection As OdbcConnection = New OdbcConnection(ConnectionStrings.BuildOdbcConnectionString())
            ' TestConnection may write to errorDetails. When it returns false, no command is
            ' created and control falls through to the connectionProblems assignment.
            If TestConnection(MainConnection, errorDetails) Then
                Try
                    Using IssueCommand As OdbcCommand = MainConnection.CreateCommand()
                        ' The ODBC provider binds parameters by their position in the collection,
                        ' not by their names. The Add calls below must therefore follow the
                        ' placeholder order in this command text, and moving one line would put a
                        ' value into the wrong column.
                        IssueCommand.CommandText = StringTable.DecodeString(18323)
                        ' This overload takes a name, a value, an integer and a flag, all read
                        ' from ResourceReader. The text fields below use the same pattern.
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(12195), RecordToSave._stationId, ResourceReader.ReadInt(4204), ResourceReader.ReadInt(4208) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15174), RecordToSave._textValue1, ResourceReader.ReadInt(4212), ResourceReader.ReadInt(4216) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15191), RecordToSave._textValue2, ResourceReader.ReadInt(4220), ResourceReader.ReadInt(4224) <> 0))
                        ' Numeric, decimal and coordinate fields use the two-argument overload,
                        ' with no size or flag.
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15214), RecordToSave._numberValue1))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15231), RecordToSave._textValue3, ResourceReader.ReadInt(4228), ResourceReader.ReadInt(4232) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15252), RecordToSave._textValue4, ResourceReader.ReadInt(4236), ResourceReader.ReadInt(4240) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15269), RecordToSave._textValue5, ResourceReader.ReadInt(4244), ResourceReader.ReadInt(4248) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15280), RecordToSave._textValue6, ResourceReader.ReadInt(4252), ResourceReader.ReadInt(4256) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15293), RecordToSave._textValue7, ResourceReader.ReadInt(4260), ResourceReader.ReadInt(4264) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15310), RecordToSave._textValue8, ResourceReader.ReadInt(4268), ResourceReader.ReadInt(4272) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15323), RecordToSave._numberValue2))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15342), RecordToSave._latitude))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15361), RecordToSave._longitude))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15380), RecordToSave._altitude))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15395), RecordToSave._textValue9, ResourceReader.ReadInt(4276), ResourceReader.ReadInt(4280) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15414), RecordToSave._numberValue3))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15431), RecordToSave._textValue10, ResourceReader.ReadInt(4284), ResourceReader.ReadInt(4288) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15470), RecordToSave._textValue11, ResourceReader.ReadInt(4292), ResourceReader.ReadInt(4296) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15487), RecordToSave._textValue12, ResourceReader.ReadInt(4300), ResourceReader.ReadInt(4304) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15516), RecordToSave._decimalValue1))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15539), RecordToSave._decimalValue2))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15564), RecordToSave._decimalValue3))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15589), RecordToSave._decimalValue4))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15616), RecordToSave._textValue13, ResourceReader.ReadInt(4308), ResourceReader.ReadInt(4312) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15649), RecordToSave._textValue14, ResourceReader.ReadInt(4316), ResourceReader.ReadInt(4320) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(13135), RecordToSave._eventCode))
                        ' The transaction time is sent as a string from ToString(), so its format
                        ' follows the current culture. This overload takes a flag but no integer.
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(13158), RecordToSave._transactionTime.ToString(), ResourceReader.ReadInt(4324) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(13177), RecordToSave._cardNumber, ResourceReader.ReadInt(4328), ResourceReader.ReadInt(4332) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15680), RecordToSave._statusCode))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15713), RecordToSave._textValue15, ResourceReader.ReadInt(4336), ResourceReader.ReadInt(4340) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15724), RecordToSave._operatorName, ResourceReader.ReadInt(4344), ResourceReader.ReadInt(4348) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15743), RecordToSave._message, ResourceReader.ReadInt(4352), ResourceReader.ReadInt(4356) <> 0))
                        ' This parameter's value comes from ResourceReader, not from the record,
                        ' so every call sends the same value in this position.
                        IssueCommand.Parameters.AddWithValue(StringTable.DecodeString(15764), ResourceReader.ReadInt(4360))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(15785), RecordToSave._textValue16, ResourceReader.ReadInt(4364), ResourceReader.ReadInt(4368) <> 0))
                        IssueCommand.Parameters.Add(CreateParameter(StringTable.DecodeString(13217), RecordToSave._textValue17, ResourceReader.ReadInt(4372), ResourceReader.ReadInt(4376) <> 0))
                        ' ExecuteNonQuery returns the number of affected rows. The save counts as
                        ' successful only when that number matches the configured value, so a zero
                        ' or an extra row gives false.
                        Saved = IssueCommand.ExecuteNonQuery() = ResourceReader.ReadInt(4380)
                        ' Returning from here disposes the command and then the connection.
                        Return Saved
                    End Using
                Catch Exp As OdbcException
                    ' OdbcException is caught before the general Exception handler, so database
                    ' errors go to their own log level and message.
                    errorDetails = Exp.Message
                    NAApplication.RegisterException(CType(ResourceReader.ReadInt(4384), LogLevel), StringTable.DecodeString(30521), Exp)
                    Return Saved
                Catch Exp As Exception
                    ' Any other exception, such as one thrown while a parameter is created, ends
                    ' up here. Saved is still at its initial value.
                    errorDetails = Exp.Message
                    NAApplication.RegisterException(CType(ResourceReader.ReadInt(4396), LogLevel), StringTable.DecodeString(30636), Exp)
                    Return Saved
                End Try
            End If
            ' This runs only when TestConnection failed, because every path inside the Try returns
            ' first.
            connectionProblems = ResourceReader.ReadInt(4408) <> 0
        End Using
        ' This return is reached only after a failed connection test.
        Return Saved
    End Function
End Class
End Namespace
