' Reads and writes station master records through stored procedures in the cabinetrack schema,
' each call running on a SqlConnection supplied by the caller. Four Boolean helpers each build one
' stored-procedure command from StationMaster fields and report True only when ExecuteNonQuery
' returns exactly 0. LoadStationBySerial instead returns either a populated StationMaster or an
' ErrorToken result. None of these methods opens, closes or stores the connection, and none lets
' an exception escape: every failure is logged, then turned into False or an error token.
Imports RenleTro.CabineTRACK.Omega
Imports RenleTro.Logger
Imports CabineTRACKCoreLibrary

Namespace CabineTRACK_Core
    Partial Public Class CabineTRACKData
        Implements ICabineTRACKData

#Region "Station Master"

        ''' <summary>
        ''' Sends the station's IP address, auth token, auth timestamp and serial number to
        ''' prActivateStationMaster; the serial number is the only identifying field passed.
        ''' </summary>
        Private Function SaveStationAuth(ByVal conn As SqlClient.SqlConnection, stationMaster As StationMaster) As Boolean
            ' Initialization
            Dim success As Boolean = False

            ' Execute
            Try
                ' conn must already be open, because this method never opens it; on a closed
                ' connection the call throws, and the Catch below turns that into False. The Using
                ' disposes only the command, never the connection.
                Using cmd As SqlClient.SqlCommand = conn.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "cabinetrack.prActivateStationMaster"

                    cmd.Parameters.AddWithValue("@IPAddress", stationMaster.IPAddress)
                    cmd.Parameters.AddWithValue("@AuthToken", stationMaster.AuthToken)
                    cmd.Parameters.AddWithValue("@AuthTimestamp", stationMaster.AuthTimestamp)
                    cmd.Parameters.AddWithValue("@SerialNumber", stationMaster.SerialNumber)

                    ' The result depends only on the count ExecuteNonQuery returns: 0 gives True,
                    ' while 1 (one row reported changed) or -1 (no count reported) both give
                    ' False.
                    success = cmd.ExecuteNonQuery() = 0
                End Using
            Catch ex As Exception
                success = False
                ' The exception is logged and ErrorDump is called, but it is not rethrown, so
                ' callers only ever see False.
                Logging.LogMessage(LogLevel.Error, "CabineTRACKData::ActivateDriver: An exception occurred whilst inserting stationmaster record! Exception:{0}", ex)
                Logging.ErrorDump()
            End Try

            ' Finished
            Return success
        End Function

        ''' <summary>
        ''' ByRef makes the cleared token and new timestamp visible to the caller through its own
        ''' variable.
        ''' </summary>
        Private Function ResetStationAuthToken(ByVal conn As SqlClient.SqlConnection, ByRef stationMaster As StationMaster) As Boolean
            ' Initialization
            Dim success As Boolean = False

            ' Both fields change before the query runs, so the caller's object is altered even
            ' when the update fails and the method returns False.
            stationMaster.AuthToken = Nothing
            stationMaster.AuthTimestamp = Date.Now

            ' Execute
            Try
                Using cmd As SqlClient.SqlCommand = conn.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "cabinetrack.prUpdateAuthToken"

                    ' Only the new local timestamp and the serial number reach prUpdateAuthToken;
                    ' the cleared AuthToken is set locally and never passed as a parameter.
                    cmd.Parameters.AddWithValue("@AuthTimestamp", stationMaster.AuthTimestamp)
                    cmd.Parameters.AddWithValue("@SerialNumber", stationMaster.SerialNumber)

                    success = cmd.ExecuteNonQuery() = 0
                End Using
            Catch ex As Exception
                success = False
                Logging.LogMessage(LogLevel.Error, "CabineTRACKData::UpdateDriverAuthExpiry: An exception occurred whilst updating the driver auth token expiry! Driver:{0} Exception:{1}", stationMaster, ex)
                Logging.ErrorDump()
            End Try

            ' Finished
            Return success
        End Function

        ''' <summary>
        ''' Runs prDeactivateStationMaster, keyed by both station number and serial number, and
        ''' applies the same exactly-0 rule to the returned count.
        ''' </summary>
        Private Function VerifyStationSerial(ByVal conn As SqlClient.SqlConnection, ByVal stationMaster As StationMaster) As Boolean
            ' Initialization
            Dim success As Boolean = False

            ' Execute
            Try
                Using cmd As SqlClient.SqlCommand = conn.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "cabinetrack.prDeactivateStationMaster"

                    cmd.Parameters.AddWithValue("@StationNumber", stationMaster.StationNumber)
                    cmd.Parameters.AddWithValue("@SerialNumber", stationMaster.SerialNumber)

                    success = cmd.ExecuteNonQuery() = 0
                End Using
            Catch ex As Exception
                success = False
                Logging.LogMessage(LogLevel.Error, "CabineTRACKData::DeactivateDriver: An exception occurred whilst deactivating the driver! Exception:{0}", ex)
                Logging.ErrorDump()
            End Try

            ' Finished
            Return success
        End Function

        ''' <summary>
        ''' Runs prDeleteStationMaster with the serial number as its only key, so the result comes
        ''' from the affected-row rule rather than from reading any row.
        ''' </summary>
        Private Function IsSerialNumberRegistered(ByVal conn As SqlClient.SqlConnection, ByVal stationMaster As StationMaster) As Boolean
            ' Initialization
            Dim success As Boolean = False

            ' Execute
            Try
                Using cmd As SqlClient.SqlCommand = conn.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "cabinetrack.prDeleteStationMaster"

                    cmd.Parameters.AddWithValue("@SerialNumber", stationMaster.SerialNumber)

                    success = cmd.ExecuteNonQuery() = 0
                End Using
            Catch ex As Exception
                success = False
                Logging.LogMessage(LogLevel.Error, "CabineTRACKData::DeleteDriver: An exception occurred whilst deleting the driver! Driver:{0} Exception:{1}", stationMaster, ex)
                Logging.ErrorDump()
            End Try

            ' Finished
            Return success
        End Function

        ''' <summary>
        ''' Looks the station up by the key passed as authToken (its activation key). Failures come back as an ErrorToken result rather
        ''' than an exception: AuthenticationFailure when no row matches, InfrastructureFault when
        ''' the query throws.
        ''' </summary>
        Private Function LoadStationBySerial(ByVal conn As SqlClient.SqlConnection, ByVal authToken As String) As StationMaster
            ' Initialization
            Dim stationMaster As StationMaster = ErrorToken(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.InfrastructureFault, "CabineTRACKData::GetAuthenticatedStationMaster: Unhandled error")

            ' Execute
            Try
                ' The authToken argument is passed unchanged as @AuthToken, and the procedure's
                ' result set decides which station matches.
                Using cmd As SqlClient.SqlCommand = conn.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "cabinetrack.prGetAuthenticatedStationMaster"
                    cmd.Parameters.AddWithValue("@AuthToken", authToken)

                    Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        ' Only the first row is read. If several rows match, the first one wins
                        ' and the rest are ignored.
                        If reader.Read() Then
                            stationMaster = New StationMaster
                            With stationMaster
                                ' Columns are fetched by name, so if the procedure's result set
                                ' lacks one of these names, the reader throws. The Catch then
                                ' returns an InfrastructureFault token instead of a partly filled
                                ' station.
                                .Name = NullTo(Of String)(reader("Name"))
                                .SerialNumber = NullTo(Of String)(reader("SerialNumber"))
                                .IPAddress = NullTo(Of String)(reader("IPAddress"))
                                .StationNumber = NullTo(Of Integer)(reader("StationNumber"))
                                .AuthToken = NullTo(Of String)(reader("AuthToken"))
                                .AuthTimestamp = NullTo(Of Date)(reader("AuthTimestamp"))
                                .ActivationKey = NullTo(Of String)(reader("ActivationKey"))
                                .LicenseKey = NullTo(Of String)(reader("LicenseKey"))
                            End With
                        Else
                            ' Authentication failed
                            stationMaster = ErrorToken(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.AuthenticationFailure, "CabineTRACKData::GetAuthenticatedStationMaster: Authentication failure")
                        End If
                    End Using
                End Using
            Catch ex As Exception
                Logging.LogMessage(LogLevel.Error, "CabineTRACKData::GetAuthenticatedStationMaster: An exception occurred whilst retrieving the strong authToken! Exception:{0}", ex)

                ' Replaces any partly built StationMaster, so a failure after the row was read
                ' still returns only the error token.
                stationMaster = ErrorToken(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.InfrastructureFault, "CabineTRACKData::GetAuthenticatedStationMaster: An exception occurred whilst retrieving the strong authToken! Exception:{0}")
                Logging.ErrorDump()
            End Try

            ' Finished
            Return stationMaster
        End Function
#End Region
    End Class
End Namespace
