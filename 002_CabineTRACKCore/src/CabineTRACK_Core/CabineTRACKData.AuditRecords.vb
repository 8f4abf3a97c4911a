' Reads and writes audit data for the partial CabineTRACKData class through two database
' providers. TryLoadRecord uses a SqlClient connection to look up one row by client name and
' connection time and copies it into a PageRecord. TryInsertRecord and TryUpdateRecord use an ODBC
' connection instead; each binds fields of an AuditRecord as typed parameters and judges success
' by the affected-row count. Each method opens and disposes its own connection, checks it with
' TestConnection before building a command, and shares no state with the others. Command texts,
' parameter and column names, and the Boolean and size values all come from StringTable and
' ResourceReader lookups.
Imports System.Data.Odbc
Imports System.Data.SqlClient

Imports Holders
Imports RenleTro

Imports RenleTro.CabineTRACK.Omega

Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData
    Implements ICabineTRACKData

#Region "Private Functions"

    ''' <summary>
    ''' Returns a Boolean that starts from a ResourceReader flag and is replaced by a second flag
    ''' only after a row is read. When no row comes back, pageRecord is never assigned and keeps
    ''' whatever the caller passed in. Exceptions from opening the connection or running the reader
    ''' are not caught here and reach the caller.
    ''' </summary>
    Friend Function TryLoadRecord(ByVal criteria As LookupCriteria,
                                  ByRef pageRecord As PageRecord) As Boolean
        Dim result As Boolean = ResourceReader.ReadInt(4000) <> 0

        Using sqlConnection As New SqlConnection(ConnectionStrings.BuildSqlConnectionString())
            Dim sqlCommand As SqlCommand
            Dim sqlReader As SqlDataReader

            If (Me.TestConnection(sqlConnection, "")) Then
                sqlCommand = sqlConnection.CreateCommand()
                sqlCommand.CommandText = StringTable.DecodeString(29723)
                ' AddWithValue infers the SQL types from the values. These two parameter names use
                ' the same string-table entries as the station and logged-at parameters in the
                ' ODBC methods below.
                Dim clientParameter As SqlParameter = sqlCommand.Parameters.AddWithValue(StringTable.DecodeString(12195), criteria._clientName)
                Dim connectedAtParameter As SqlParameter = sqlCommand.Parameters.AddWithValue(StringTable.DecodeString(13158), criteria._connectedAt)

                sqlReader = sqlCommand.ExecuteReader()

                Using (sqlReader)

                    ' Check to make sure we have data
                    If (sqlReader.Read()) Then
                        ' Only the first row is consumed; any further rows the query returns are
                        ' ignored.
                        pageRecord = New PageRecord()

                        With pageRecord
                            ' Every column read passes a fallback value. String columns use ""
                            ' plus their own ResourceReader flag, the date uses DateTime.MinValue,
                            ' and the integer columns use ResourceReader defaults.
                            ._stationId = NTypeManipulation.ToStringOrEmpty(sqlReader(StringTable.DecodeString(10362)), "", ResourceReader.ReadInt(4004) <> 0)
                            ._transactionTime = BaseUtil.DateOf(sqlReader(StringTable.DecodeString(10862)), DateTime.MinValue)
                            ._cardNumber = NTypeManipulation.ToStringOrEmpty(sqlReader(StringTable.DecodeString(10881)), "", ResourceReader.ReadInt(4008) <> 0)
                            ._tagCode = NTypeManipulation.ToStringOrEmpty(sqlReader(StringTable.DecodeString(30119)), "", ResourceReader.ReadInt(4012) <> 0)
                            ._amountCents = DBUtil.AsInt32(sqlReader(StringTable.DecodeString(30134)), ResourceReader.ReadInt(4016))
                            ._quantity = DBUtil.AsInt32(sqlReader(StringTable.DecodeString(21548)), ResourceReader.ReadInt(4020))
                            ._operatorName = NTypeManipulation.ToStringOrEmpty(sqlReader(StringTable.DecodeString(10944)), "", ResourceReader.ReadInt(4024) <> 0)
                            ._remarks = NTypeManipulation.ToStringOrEmpty(sqlReader(StringTable.DecodeString(11007)), "", ResourceReader.ReadInt(4028) <> 0)
                        End With

                        result = ResourceReader.ReadInt(4032) <> 0
                    End If

                End Using

            End If

        End Using

        Return result

    End Function

    ''' <summary>
    ''' Writes one AuditRecord through ODBC. Both ByRef outputs are reset before any work, so every
    ''' return path leaves them defined. On an exception, message receives the exception text.
    ''' isConnectionProblem is changed again only in the branch where TestConnection fails.
    ''' </summary>
    Friend Function TryInsertRecord(ByVal auditRecord As AuditRecord,
                                    ByRef message As String,
                                    ByRef isConnectionProblem As Boolean) As Boolean
        Dim result As Boolean = ResourceReader.ReadInt(4036) <> 0
        Dim args As Object()

        message = ""
        isConnectionProblem = ResourceReader.ReadInt(4040) <> 0

        Using odbcConnection As New OdbcConnection(ConnectionStrings.BuildOdbcConnectionString())

            If (TestConnection(odbcConnection, message)) Then
                Try
                    ' OdbcCommand binds parameters by position rather than by name, so the order
                    ' of these six Add calls must match the placeholders in the command text.
                    ' Reordering them would shift values into the wrong columns without an error.
                    Using odbcCommand As OdbcCommand = odbcConnection.CreateCommand()
                        odbcCommand.CommandText = StringTable.DecodeString(17365)
                        Dim eventCodeParameter As OdbcParameter = odbcCommand.Parameters.Add(New OdbcParameter(StringTable.DecodeString(13135), OdbcType.Int) With {.Value = auditRecord._eventCode})
                        ' The logged-at time is sent twice. The first copy is a parameter whose
                        ' type is inferred from the DateTime value. The second is text formatted
                        ' with a string-table pattern into a sized NVarChar.
                        Dim loggedAtParameter As OdbcParameter = odbcCommand.Parameters.Add(New OdbcParameter(StringTable.DecodeString(13158), auditRecord._loggedAt) With {.IsNullable = ResourceReader.ReadInt(4044) <> 0})
                        Dim loggedAtTextParameter As OdbcParameter = odbcCommand.Parameters.Add(New OdbcParameter(StringTable.DecodeString(13177), OdbcType.NVarChar, ResourceReader.ReadInt(4048)) With {.Value = auditRecord._loggedAt.ToString(StringTable.DecodeString(12486)), .IsNullable = ResourceReader.ReadInt(4052) <> 0})
                        Dim messageParameter As OdbcParameter = odbcCommand.Parameters.Add(New OdbcParameter(StringTable.DecodeString(13196), OdbcType.NVarChar, ResourceReader.ReadInt(4056)) With {.Value = auditRecord._message, .IsNullable = ResourceReader.ReadInt(4060) <> 0})
                        odbcCommand.Parameters.Add(New OdbcParameter(StringTable.DecodeString(13217), OdbcType.NVarChar, ResourceReader.ReadInt(4064)) With {.Value = auditRecord._details, .IsNullable = ResourceReader.ReadInt(4068) <> 0})
                        odbcCommand.Parameters.Add(New OdbcParameter(StringTable.DecodeString(12195), OdbcType.NVarChar, ResourceReader.ReadInt(4072)) With {.Value = auditRecord._stationId, .IsNullable = ResourceReader.ReadInt(4076) <> 0})

                        ' The comparison yields True only when the affected-row count equals the
                        ' configured value; any other count makes result False.
                        result = (odbcCommand.ExecuteNonQuery() = ResourceReader.ReadInt(4080))
                    End Using
                Catch ex As OdbcException
                    ' The OdbcException handler must stay ahead of the general Exception handler,
                    ' because Visual Basic runs the first Catch whose type matches. This handler
                    ' logs only the message text, while the general one logs the exception object.
                    ' On either path, result keeps its initial value.
                    message = ex.Message
                    Dim levelValue As Integer = ResourceReader.ReadInt(4084)
                    Dim logFormat As String = StringTable.DecodeString(30159)
                    args = New Object(ResourceReader.ReadInt(4088) - 1) {}
                    args(ResourceReader.ReadInt(4092)) = ex.Message
                    Logger.Log(CType(levelValue, RenleTro.Logger.LogLevel), logFormat, args)
                Catch ex As Exception
                    message = ex.Message
                    Dim levelValue As Integer = ResourceReader.ReadInt(4096)
                    Dim logFormat As String = StringTable.DecodeString(17734)
                    args = New Object(ResourceReader.ReadInt(4100) - 1) {}
                    args(ResourceReader.ReadInt(4104)) = ex
                    Logger.Log(CType(levelValue, RenleTro.Logger.LogLevel), logFormat, args)
                End Try
            Else
                ' This branch is reached only when TestConnection fails. No command is created,
                ' and result keeps its initial value.
                isConnectionProblem = ResourceReader.ReadInt(4108) <> 0
            End If

        End Using

        Return result

    End Function

    ''' <summary>
    ''' Follows the same shape as TryInsertRecord, including the output resets and success judged by
    ''' the affected-row count. It binds eight parameters, among them operator, severity and source,
    ''' which the insert does not send.
    ''' </summary>
    Friend Function TryUpdateRecord(ByVal auditRecord As AuditRecord,
                                    ByRef message As String,
                                    ByRef isConnectionProblem As Boolean) As Boolean
        Dim result As Boolean = ResourceReader.ReadInt(4112) <> 0
        Dim args As Object()

        message = ""
        isConnectionProblem = ResourceReader.ReadInt(4116) <> 0

        Using odbcConnection As New OdbcConnection(ConnectionStrings.BuildOdbcConnectionString())

            If (TestConnection(odbcConnection, message)) Then
                Try
                    Using odbcCommand As OdbcCommand = odbcConnection.CreateCommand()
                        odbcCommand.CommandText = StringTable.DecodeString(17845)
                        ' Binding is again positional, so this eight-item order, from station
                        ' first to details last, must match the placeholders in the update text.
                        Dim stationParameter As OdbcParameter = odbcCommand.Parameters.Add(New OdbcParameter(StringTable.DecodeString(12195), OdbcType.NVarChar, ResourceReader.ReadInt(4120)) With {.Value = auditRecord._stationId, .IsNullable = ResourceReader.ReadInt(4124) <> 0})
                        Dim eventCodeParameter As OdbcParameter = odbcCommand.Parameters.Add(New OdbcParameter(StringTable.DecodeString(13135), OdbcType.Int) With {.Value = auditRecord._eventCode})
                        Dim operatorParameter As OdbcParameter = odbcCommand.Parameters.Add(New OdbcParameter(StringTable.DecodeString(15724), OdbcType.NVarChar, ResourceReader.ReadInt(4128)) With {.Value = auditRecord._operatorName, .IsNullable = ResourceReader.ReadInt(4132) <> 0})
                        Dim messageParameter As OdbcParameter = odbcCommand.Parameters.Add(New OdbcParameter(StringTable.DecodeString(15743), OdbcType.NVarChar, ResourceReader.ReadInt(4136)) With {.Value = auditRecord._message, .IsNullable = ResourceReader.ReadInt(4140) <> 0})
                        ' Unlike the insert, only the DateTime-typed form of the logged-at time is
                        ' sent, with no text copy.
                        Dim loggedAtParameter As OdbcParameter = odbcCommand.Parameters.Add(New OdbcParameter(StringTable.DecodeString(16399), auditRecord._loggedAt) With {.IsNullable = ResourceReader.ReadInt(4144) <> 0})
                        Dim severityParameter As OdbcParameter = odbcCommand.Parameters.Add(New OdbcParameter(StringTable.DecodeString(16422), OdbcType.Int) With {.Value = auditRecord._severity})
                        odbcCommand.Parameters.Add(New OdbcParameter(StringTable.DecodeString(16445), OdbcType.NVarChar, ResourceReader.ReadInt(4148)) With {.Value = auditRecord._source, .IsNullable = ResourceReader.ReadInt(4152) <> 0})
                        Dim detailsParameter As OdbcParameter = odbcCommand.Parameters.Add(New OdbcParameter(StringTable.DecodeString(13217), OdbcType.NVarChar, ResourceReader.ReadInt(4156)) With {.Value = auditRecord._details, .IsNullable = ResourceReader.ReadInt(4160) <> 0})

                        result = (odbcCommand.ExecuteNonQuery() = ResourceReader.ReadInt(4164))
                    End Using
                Catch ex As OdbcException
                    ' Both handlers here log the exception object, whereas the insert's ODBC
                    ' handler logs only its message. message still receives ex.Message in either
                    ' case.
                    message = ex.Message
                    Dim levelValue As Integer = ResourceReader.ReadInt(4168)
                    Dim logFormat As String = StringTable.DecodeString(30270)
                    args = New Object(ResourceReader.ReadInt(4172) - 1) {}
                    args(ResourceReader.ReadInt(4176)) = ex
                    Logger.Log(CType(levelValue, RenleTro.Logger.LogLevel), logFormat, args)
                Catch ex As Exception
                    message = ex.Message
                    Dim levelValue As Integer = ResourceReader.ReadInt(4180)
                    Dim logFormat As String = StringTable.DecodeString(30400)
                    args = New Object(ResourceReader.ReadInt(4184) - 1) {}
                    args(ResourceReader.ReadInt(4188)) = ex
                    Logger.Log(CType(levelValue, RenleTro.Logger.LogLevel), logFormat, args)
                End Try
            Else
                ' This branch is reached only when TestConnection fails. No command runs, and
                ' result keeps its initial value.
                isConnectionProblem = ResourceReader.ReadInt(4192) <> 0
            End If

        End Using

        Return result

    End Function

#End Region

End Class
End Namespace
