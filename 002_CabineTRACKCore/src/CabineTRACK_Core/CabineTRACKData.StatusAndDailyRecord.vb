' Handles station calls that report status or fetch daily data. Each public method opens a SQL
' Server connection, checks it with TestConnection, then resolves the caller's auth token to a
' station through FindStationMaster. If the station carries an error code, the call ends with that
' error. Otherwise the method raises a notification event and, for daily data, loads results keyed
' by barcode through the Read helpers, which reset their ByRef result before handing off to shared
' loaders. Failures are reported by replacing the reply with a new object that carries an error
' code and message.
Imports RenleTro.CabineTRACK.Omega
Imports System.Data.SqlClient
Imports RenleTro.CabineTRACK.Omega.CabineTRACKData

Imports CabineTRACKCoreLibrary
Imports RenleTro.Logger
Imports System.ServiceModel
Imports System.Security
Imports System.Drawing.Imaging
Imports System.Data.Odbc
Imports Holders

Namespace CabineTRACK_Core

    Partial Public Class CabineTRACKData
        Implements ICabineTRACKData



#Region " Members "


        ''' <summary>
        ''' Shared, so handlers subscribe on the class itself and receive reports from every
        ''' instance. SetStationStatus raises it only after the token has matched a station record.
        ''' </summary>
        Public Shared Event ClientStatusUpdated As ClientStatusUpdatedDelegate
#End Region

#Region " Client Methods "

        ''' <summary>
        ''' Looks up the station row for an auth token through a stored procedure and maps its
        ''' columns onto a StationMaster. Each failing outcome still returns a StationMaster holding
        ''' an error, so callers test IsFaulted instead of catching exceptions.
        ''' </summary>
        Private Function FindStationMaster(ByVal conn As SqlConnection, ByVal AuthToken As String) As StationMaster
            ' This default is what survives if the query throws, so after logging, an exception
            ' reaches the caller as the VerifyStationAuthentication error.
            Dim returnValue As StationMaster = New StationMaster(ErrorCode.VerifyStationAuthentication, "Verify Station Authentication had unknown result.")

            Try

                Using Sqlcmd As SqlCommand = GetSprocCommand(conn)

                    Sqlcmd.CommandText = "CabineTRACK_GetSetting"

                    AddParameter(Sqlcmd.Parameters, "AuthToken", AuthToken)

                    Using rdr As SqlDataReader = Sqlcmd.ExecuteReader()

                        ' Only the first row is used; any further rows matching the same token are
                        ' ignored.
                        If rdr.Read() Then

                            returnValue = New StationMaster
                            returnValue.Name = FormatStringOutput(GetStringFromReader(rdr, "Name"), , True)
                            returnValue.SerialNumber = FormatStringOutput(GetStringFromReader(rdr, "SerialNumber"), , True)
                            returnValue.IPAddress = FormatStringOutput(GetStringFromReader(rdr, "IPAddress"))
                            returnValue.StationNumber = FormatStringOutput(GetStringFromReader(rdr, "StationNumber"), 4)

                            returnValue.AuthToken = FormatStringOutput(GetStringFromReader(rdr, "AuthToken"), , True)
                            returnValue.AuthTimestamp = GetDateFromReader(rdr, "AuthTimestamp")

                            returnValue.ActivationKey = FormatStringOutput(GetStringFromReader(rdr, "ActivationKey"), , True)
                            returnValue.LicenseKey = FormatStringOutput(GetStringFromReader(rdr, "LicenseKey"), , True)

                            returnValue.CreationDate = GetDateFromReader(rdr, "CreationDate")

                        Else

                            ' An unknown token is not treated as an exception. It yields the
                            ' NoStationAuthentication error for the caller to pass back.
                            returnValue = New StationMaster(ErrorCode.NoStationAuthentication, "No matching record for Station Authentication.")

                        End If

                    End Using

                End Using

            Catch ex As Exception
                Log(LogLevel.OmegaError, "Exception in CabineTRACKData.VerifyStationAuthentication: {0}", ex)

            End Try

            Return returnValue

        End Function
        ''' <summary>
        ''' Accepts a status report from a station, answers with the station's token and number, and
        ''' hands the reported values to ClientStatusUpdated subscribers.
        ''' </summary>
        Public Function SetStationStatus(ByVal AuthToken As String, _
                                            ByVal UpTime As TimeSpan, _
                                            ByVal IsEnabled As Boolean, _
                                            ByVal IsRunning As Boolean, _
                                            ByVal ReaderOnLine As Boolean) _
                                            As RenleTro.CabineTRACK.Omega.AuthenticationReply _
            Implements RenleTro.CabineTRACK.Omega.ICabineTRACKData.SetStationStatus
            Dim methodStart As Stopwatch = Stopwatch.StartNew()
            Dim returnValue As RenleTro.CabineTRACK.Omega.AuthenticationReply
            Dim SourceName As String = GetClientIpAddress()

            Dim Station As StationMaster = Nothing
            ' This default reply stays in place when FindStationMaster returns Nothing, because
            ' that branch below assigns nothing.
            returnValue = New RenleTro.CabineTRACK.Omega.AuthenticationReply(ErrorCode.GetStationStatus, "Get Station Status had unknown result.")
            Using conn As SqlConnection = New SqlConnection(ConnectionStrings.BuildSqlConnectionString())

                Dim ConnectionError As String = ""

                If TestConnection(conn, ConnectionError) Then

                    Station = FindStationMaster(conn, AuthToken)

                    If Station Is Nothing Then

                    ElseIf IsFaulted(Station) Then
                        ' Passes the lookup's code and message through unchanged; for example, an
                        ' unknown token comes back as NoStationAuthentication.
                        returnValue = New RenleTro.CabineTRACK.Omega.AuthenticationReply(Station.ErrCode, Station.ErrMsg)

                    Else

                        returnValue = New RenleTro.CabineTRACK.Omega.AuthenticationReply(Station.AuthToken, Station.StationNumber)

                        Dim status As StationStatus = New StationStatus(UpTime, IsEnabled, IsRunning, ReaderOnLine)

                        ' RaiseEvent runs handlers synchronously while the connection is still
                        ' open, so they finish before the reply is returned.
                        RaiseEvent ClientStatusUpdated(Station, status)
                    End If

                Else
                    returnValue = New RenleTro.CabineTRACK.Omega.AuthenticationReply(ErrorCode.HomeAuthentication, "Home Authentication Failed")

                End If
            End Using
            methodStart.Stop()
            ' Runs after the Using block, so the timestamp is set on every path, including
            ' failures.
            returnValue.CurrentTime = Date.UtcNow
            Return returnValue
        End Function

        ''' <summary>
        ''' Returns the daily table for a barcode to an authenticated station, with each failing
        ''' stage mapped to its own error code.
        ''' </summary>
        Public Function GetDailyTable(AuthToken As String, BarCode As String, TagTID As String) As DailyTable Implements ICabineTRACKData.GetDailyTable
            Dim methodStart As Stopwatch = Stopwatch.StartNew()
            Dim returnValue As DailyTable
            Dim SourceName As String = GetClientIpAddress()

            Dim Station As StationMaster = Nothing
            returnValue = New DailyTable
            Using conn As SqlConnection = New SqlConnection(ConnectionStrings.BuildSqlConnectionString())

                Dim ConnectionError As String = ""

                If TestConnection(conn, ConnectionError) Then

                    Station = FindStationMaster(conn, AuthToken)
                    If Station Is Nothing Then
                        returnValue = New DailyTable(ErrorCode.VerifyStationAuthentication, "Verify Station Authentication had unknown result.")

                    ElseIf IsFaulted(Station) Then
                        ' Copies the error onto the blank table created above instead of building
                        ' a new one.
                        returnValue.ErrCode = Station.ErrCode
                        returnValue.ErrMsg = Station.ErrMsg

                    Else
                        ' Raised before the data is read, so the transaction is reported even when
                        ' the lookup then finds nothing.
                        RaiseEvent ClientTransactionReceived(Station, "DailyTable")

                        If ReadDailyTable(conn, BarCode, returnValue) Then

                        Else
                            ' When ReadDailyTable returns False, any partly loaded table is
                            ' discarded and NoTireRecordReceived is reported.
                            returnValue = New DailyTable(ErrorCode.NoTireRecordReceived, "No result from SQL!")


                        End If

                        ' Covers the loader reporting success while leaving the ByRef result
                        ' unset; ReadDailyTable cleared it to Nothing beforehand, so that case
                        ' shows up here.
                        If returnValue Is Nothing Then
                            returnValue = New DailyTable(ErrorCode.NoResultReceived, "Unknown result.")

                        End If
                    End If

                Else
                    returnValue = New DailyTable(ErrorCode.HomeAuthentication, "Home Authentication Failed")

                End If
            End Using
            methodStart.Stop()

            Return returnValue
        End Function

        ''' <summary>
        ''' Follows the same sequence as GetDailyTable for a single daily record, reporting
        ''' NoDailyDataReceived when the read fails.
        ''' </summary>
        Public Function GetDailyRecord(AuthToken As String, Barcode As String, TagTID As String) As RenleTro.CabineTRACK.Omega.DailyRecord Implements ICabineTRACKData.GetDailyRecord
            Dim methodStart As Stopwatch = Stopwatch.StartNew()
            Dim returnValue As RenleTro.CabineTRACK.Omega.DailyRecord
            Dim SourceName As String = GetClientIpAddress()

            Dim Station As StationMaster = Nothing
            returnValue = New RenleTro.CabineTRACK.Omega.DailyRecord
            Using conn As SqlConnection = New SqlConnection(ConnectionStrings.BuildSqlConnectionString())

                Dim ConnectionError As String = ""

                If TestConnection(conn, ConnectionError) Then

                    Station = FindStationMaster(conn, AuthToken)
                    If Station Is Nothing Then
                        returnValue = New RenleTro.CabineTRACK.Omega.DailyRecord(ErrorCode.VerifyStationAuthentication, "Verify Station Authentication had unknown result.")

                    ElseIf IsFaulted(Station) Then
                        returnValue.ErrCode = Station.ErrCode
                        returnValue.ErrMsg = Station.ErrMsg

                    Else
                        ' Raised before reading, exactly as in GetDailyTable, with the label
                        ' identifying which request the station made.
                        RaiseEvent ClientTransactionReceived(Station, "DailyRecord")

                        If ReadDailyRecord(conn, Barcode, returnValue) Then

                        Else
                            returnValue = New RenleTro.CabineTRACK.Omega.DailyRecord(ErrorCode.NoDailyDataReceived, "No result from SQL!")

                        End If

                        ' Reached only when ReadDailyRecord returned True yet assigned no record.
                        If returnValue Is Nothing Then
                            returnValue = New RenleTro.CabineTRACK.Omega.DailyRecord(ErrorCode.NoResultReceived, "Unknown result.")

                        End If
                    End If

                Else
                    returnValue = New RenleTro.CabineTRACK.Omega.DailyRecord(ErrorCode.HomeAuthentication, "Home Authentication Failed")

                End If
            End Using
            methodStart.Stop()

            Return returnValue
        End Function

        ''' <summary>
        ''' Hands the connection to the shared IDbConnection reader, which serves both SQL Server
        ''' and ODBC.
        ''' </summary>
        Private Function ReadDailyRecord(ByVal ConnParam As SqlConnection, barcodeparam As String, ByRef returnValue As RenleTro.CabineTRACK.Omega.DailyRecord) As Boolean
            Dim success As Boolean = True
            ' Cleared first so a loader that fails without assigning cannot leave the caller's
            ' earlier object in place. Callers check for Nothing afterwards.
            returnValue = Nothing
            success = ReadDailyRecord(ConnParam, queryStringDailyRecord, barcodeparam, returnValue)
            Return success
        End Function

        ''' <summary>
        ''' Clears the result and passes the SQL Server daily-table query text to TryLoadDailyTable,
        ''' returning its Boolean unchanged.
        ''' </summary>
        Private Function ReadDailyTable(ByVal ConnParam As SqlConnection, barcodeparam As String, ByRef returnValue As RenleTro.CabineTRACK.Omega.DailyTable) As Boolean
            Dim success As Boolean = True
            returnValue = Nothing
            success = TryLoadDailyTable(ConnParam, queryStringDailyTable, barcodeparam, returnValue)

            Return success
        End Function

        ''' <summary>
        ''' Opens its own ODBC connection rather than taking one as a parameter. It sends the ODBC
        ''' form of the daily-record query to the same shared reader the SQL Server overload uses.
        ''' </summary>
        Private Function ReadDailyRecordOdbc(barcodeparam As String, ByRef returnvalue As RenleTro.CabineTRACK.Omega.DailyRecord) As Boolean
            Dim success As Boolean = False
            returnvalue = Nothing

            ' Connecting database
            Using Connection As OdbcConnection = New OdbcConnection(ConnectionStrings.BuildOdbcConnectionString())
                ' Allows thirty seconds for the ODBC connection to open before the attempt fails.
                Connection.ConnectionTimeout = 30
                ' The Using block disposes the connection as soon as the reader returns, so the
                ' loaded record must not depend on it staying open.
                success = ReadDailyRecord(Connection, queryStringDailyRecordOdbc, barcodeparam, returnvalue)
            End Using

            Return success
        End Function

#End Region

    End Class

End Namespace
