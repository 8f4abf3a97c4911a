' Authenticates client stations against a SQL Server station table and records their registrations
' and logins. AuthenticateStation opens one connection per call and loads the station by the key
' the client sent. Depending on the result, it either registers the station as new, through
' ExtractSerialNumber and SaveStationRecord, or checks the key against the station's stored
' license and issues a token. Shared events publish connects and state changes to class-level
' subscribers, and two shared flags hold connection state. Activation and license keys pass
' through MaskSecret before they reach the log.
Imports System.Data.SqlClient
Imports System.Text
Imports CabineTRACKCoreLibrary
Imports RenleTro
Imports RenleTro.CabineTRACK.Omega
Imports ErrorCode = RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode

Namespace CabineTRACK_Core
    Partial Public Class CabineTRACKData
        Implements ICabineTRACKData

        Private Const EncodedKeyBlob As String = "AMAAMADGxG+dIk/VcFjy4l9ldGz29MXB2iXPePf0HWN7WofQEAeqIAok06TRry/nIc7fo0sDAAEAAQ=="

        ''' <summary>
        ''' Shared events are raised from any instance, and a subscriber stays referenced by the
        ''' class until it detaches its handler.
        ''' </summary>
        Public Shared Event ClientStationNumberChange As ClientStationNumberChangeDelegate
        Public Shared Event ClientTransactionReceived As ClientTransactionReceivedDelegate
        Public Shared Event UnAuthorizedClientConnect As UnAuthorizedClientConnectDelegate
        Public Shared Event SqlConnectionStateChange As SqlConnectionStateChangeDelegate
        Public Shared Event OdbcConnectionStateChange As OdbcConnectionStateChangeDelegate
        Public Shared Event R4SyncTransactionLogged As R4SyncTransactionLoggedDelegate

        ''' <summary>
        ''' These flags are set once, when the type is initialised, from integer resources where
        ''' nonzero means True.
        ''' </summary>
        Private Shared _isSqlConnected As Boolean = (Holders.ResourceReader.ReadInt(4528) <> 0)
        Private Shared _isOdbcConnected As Boolean = (Holders.ResourceReader.ReadInt(4532) <> 0)

        ''' <summary>
        ''' Reads the version of the assembly that defines this object's runtime type.
        ''' </summary>
        Public Function GetVersion() As String Implements ICabineTRACKData.GetVersion
            Return Reflection.Assembly.GetAssembly(MyClass.GetType()).GetName().Version.ToString()
        End Function

        Public Function AuthenticateStation(ByVal ActivationKey As String) As AuthenticationReply Implements ICabineTRACKData.AuthenticateStation
            Dim sw As New Stopwatch()
            sw.Start()
            Dim ClientIP As String = GetClientIpAddress()
            ' This is a placeholder reply, and each branch below replaces it before the method
            ' returns normally.
            Dim ReturnVal As New AuthenticationReply(CType(Holders.ResourceReader.ReadInt(84), ErrorCode), "Error Initializing.")

            ' The station lookup, any save and the auth update all share this connection, which
            ' Using disposes at the end of the call.
            Using StreamingSQLConnection As New SqlConnection(Holders.ConnectionStrings.BuildSqlConnectionString())
                Dim ConnectionError As String = ""
                ' When the test fails, no station is loaded and no connection event is raised; the
                ' client only gets the connection-failure reply.
                If TestConnection(StreamingSQLConnection, ConnectionError) Then
                    Dim Station As StationMaster = LoadStationBySerial(StreamingSQLConnection, ActivationKey)

                    If (CabineTRACKData.StationExists(Station)) Then
                        ' A lookup carrying this configured error code marks an unregistered
                        ' station. The reply stays an authentication error even after the station
                        ' is saved, so a first contact never returns a token.
                        If CInt(Station.ErrCode) = Holders.ResourceReader.ReadInt(88) Then
                            ReturnVal = New AuthenticationReply(CType(Holders.ResourceReader.ReadInt(92), ErrorCode), " Error authenticating.")
                            ' The serial number comes from the key itself and is Nothing when the
                            ' key is not valid Base64 or cannot be parsed, which sends control to
                            ' the Else branch.
                            Station.SerialNumber = ExtractSerialNumber(ActivationKey)
                            Station.ActivationKey = ActivationKey
                            Station.IPAddress = ClientIP
                            Station.Name = Station.SerialNumber
                            If Not String.IsNullOrEmpty(Station.SerialNumber) Then
                                ' The station row is written before UnAuthorizedClientConnect is
                                ' raised with the filled-in station.
                                SaveStationRecord(StreamingSQLConnection, Station)
                                RaiseEvent UnAuthorizedClientConnect(Station)
                            Else
                                ReturnVal.ErrCode = CType(Holders.ResourceReader.ReadInt(96), ErrorCode)
                                ReturnVal.ErrMsg = " Serial Number Already Registered."
                            End If
                        Else
                            ' Any other error code from the lookup is sent back to the client with
                            ' its own message.
                            ReturnVal = New AuthenticationReply(Station.ErrCode, Station.ErrMsg)
                        End If
                    ElseIf String.IsNullOrEmpty(Station.LicenseKey) Then
                        ReturnVal = New AuthenticationReply(CType(Holders.ResourceReader.ReadInt(100), ErrorCode), " Error authenticating.")
                    Else
                        ' This wraps the stored license key, and its ActivationCode is compared
                        ' with the key the client sent.
                        Dim licenseInfo As New Holders.IStorageBackend(Station.LicenseKey, " Error Authenticating.")

                        ' The ignore-case argument and the expected comparison result both come
                        ' from configured integers.
                        If String.Compare(ActivationKey, licenseInfo.ActivationCode, Holders.ResourceReader.ReadInt(104) <> 0) = Holders.ResourceReader.ReadInt(108) Then 'ACTIVATION SUCCESSFUL
                            Logger.Log(CType(Holders.ResourceReader.ReadInt(112), Logger.LogLevel), " Station successful authenticated. (ActivationCode/LicenseKey): ({0}/{1})", MaskSecret(ActivationKey), MaskSecret(Station.LicenseKey))
                            ' A fresh random GUID becomes the token for each successful login, and
                            ' SaveStationAuth stores it with the time and client IP.
                            ReturnVal = New AuthenticationReply(Guid.NewGuid().ToString(), Station.StationNumber)
                            Station.AuthTimestamp = Date.Now()
                            Station.IPAddress = ClientIP
                            Station.AuthToken = ReturnVal.AuthToken

                            ' If the token cannot be stored, the reply is replaced with an error,
                            ' so the client never receives an unsaved token.
                            If Not SaveStationAuth(StreamingSQLConnection, Station) Then
                                ReturnVal = New AuthenticationReply(CType(Holders.ResourceReader.ReadInt(128), ErrorCode), " Error authenticating User.")
                            End If
                        Else
                            Logger.Log(CType(Holders.ResourceReader.ReadInt(132), Logger.LogLevel), " Authentication Failed: ActivationCode does not match (ActivationCode/LicenseKey): ({0}/{1})", MaskSecret(ActivationKey), MaskSecret(Station.LicenseKey))
                            ReturnVal = New AuthenticationReply(CType(Holders.ResourceReader.ReadInt(148), ErrorCode), " Serial Number Already Registered.")
                        End If
                    End If

                    ' This event is raised on every path where the connection test passed, whether
                    ' or not authentication succeeded.
                    RaiseEvent ClientConnectionChange(Station, CabineTRACKData.StationExists(Station) = (Holders.ResourceReader.ReadInt(152) <> 0))
                Else
                    ReturnVal = New AuthenticationReply(CType(Holders.ResourceReader.ReadInt(156), ErrorCode), " SQL Server Connection could not be established.")
                End If
            End Using
            ' The timing covers the whole request, database work included, and is logged for
            ' failed requests too, but not when an exception escapes.
            sw.Stop()
            Logger.Log(CType(Holders.ResourceReader.ReadInt(160), Logger.LogLevel), " Authentication Request from: {0} - ActivationCode: {1} - Execution Time (ms): {2}", ClientIP, MaskSecret(ActivationKey), sw.ElapsedMilliseconds.ToString())
            Return ReturnVal
        End Function

        ''' <summary>
        ''' Calls the Stations_upd procedure with the station's fields and the current local time.
        ''' Success means the affected-row count equals a configured value. Exceptions are logged
        ''' and turned into a configured failure flag, so callers never see them.
        ''' </summary>
        Private Function SaveStationRecord(connection As SqlConnection, station As StationMaster) As Boolean
            Dim returnVal As Boolean = (Holders.ResourceReader.ReadInt(180) <> 0)
            Try
                Using CurCMD As SqlCommand = connection.CreateCommand()
                    CurCMD.CommandType = CommandType.StoredProcedure
                    CurCMD.CommandText = ("Stations_upd")
                    Dim nameParam As SqlParameter = CurCMD.Parameters.AddWithValue(("@name"), station.Name)
                    Dim serialNumber As SqlParameter = CurCMD.Parameters.AddWithValue(("@serial_number"), station.SerialNumber)
                    Dim lastAuth As SqlParameter = CurCMD.Parameters.AddWithValue(("@last_auth"), Date.Now())
                    Dim ActivationKey As SqlParameter = CurCMD.Parameters.AddWithValue(("@activation_key"), station.ActivationKey)
                    Dim ipAddress As SqlParameter = CurCMD.Parameters.AddWithValue(("@ip_address"), station.IPAddress)
                    returnVal = (CurCMD.ExecuteNonQuery() = Holders.ResourceReader.ReadInt(184))
                End Using
            Catch ex As Exception
                returnVal = (Holders.ResourceReader.ReadInt(188) <> 0)
                Logger.Log(CType(Holders.ResourceReader.ReadInt(192), Logger.LogLevel), " Error on Updating Station table: {0}", ex.ToString())
            End Try
            Return returnVal
        End Function

        ''' <summary>
        ''' Decodes the key from Base64 to ASCII, splits it on a configured character and returns
        ''' the part at a configured index. Bad Base64 or an out-of-range index throws inside the
        ''' Try, gets logged, and yields Nothing.
        ''' </summary>
        Private Function ExtractSerialNumber(activationKey As String) As String
            Dim ReturnVal As String = Nothing
            Try
                Dim bytes() As Byte = Convert.FromBase64String(activationKey)
                Dim str As String = ASCIIEncoding.ASCII.GetString(bytes)
                Dim Parts() As String = str.Split(ChrW(Holders.ResourceReader.ReadInt(212)))
                If Parts.Count <= Holders.ResourceReader.ReadInt(216) Then
                    ReturnVal = Parts(Holders.ResourceReader.ReadInt(220))
                Else
                    ReturnVal = Nothing
                End If
            Catch ex As Exception
                Logger.Log(CType(Holders.ResourceReader.ReadInt(224), Logger.LogLevel), " Error on ParseSerialNumberFromActivationKey Failed: {0}" & vbNewLine & "{1}", MaskSecret(activationKey), ex.ToString())
            End Try
            Return ReturnVal
        End Function

        ''' <summary>
        ''' For example, "ABCD1234" becomes "****1234", while Nothing, an empty string or any value
        ''' of four characters or fewer becomes just "****", so a short secret is never shown whole.
        ''' </summary>
        Private Shared Function MaskSecret(value As String) As String
            If String.IsNullOrEmpty(value) OrElse value.Length <= 4 Then Return "****"
            Return "****" & value.Substring(value.Length - 4)
        End Function
    End Class
End Namespace
