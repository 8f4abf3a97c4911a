Imports System.Data.SqlClient
Imports CabineTRACKCoreLibrary
Imports System.IO
Imports System.Reflection
Imports NorthernApex
Imports NorthernApex.Logger
Imports NorthernApex.CabineTRACK

Namespace CabineTRACK_Core
Public Class DBManager
    Inherits NorthernApex.Data.SqlConnectionManager
    ''' <summary>
    ''' Resolved once per instance: a "Logs" folder beside the first module of the executing
    ''' assembly.
    ''' </summary>
    Private ReadOnly LogDirectory As String = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetModules()(0).FullyQualifiedName), "Logs")



    Public Sub New()
        ConnectionString = Holders.ConnectionStrings.BuildSqlConnectionString()
    End Sub

    ''' <summary>
    ''' Asks the station at this address to read its site master again. Stations call the Core, not the other
    ''' way round, so no request can be sent: always False.
    ''' </summary>
    Public Function SendReadSiteMaster(ByVal IPAddress As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' get station list from the system
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetStationList() As List(Of CabineTRACKCoreLibrary.StationMaster)
        ' Always returned, never Nothing. AuthToken and AuthTimestamp are NULL for a station not signed
        ' in; any other read error, such as a DBNull in another column, ends the loop, and the rows
        ' already read are returned.
        Dim StationList As New List(Of CabineTRACKCoreLibrary.StationMaster)
        Try
            Using cn As SqlConnection = OpenConnection()
                Dim s As SqlCommand = New SqlCommand("select * from StationConfig", cn)
                Using r As SqlDataReader = s.ExecuteReader()
                    While r.Read()
                        Dim _StationMaster As New CabineTRACKCoreLibrary.StationMaster
                        With _StationMaster
                            .Name = r.GetString(r.GetOrdinal("Name"))
                            .SerialNumber = r.GetString(r.GetOrdinal("SerialNumber"))
                            .IPAddress = r.GetString(r.GetOrdinal("IPAddress"))
                            .StationNumber = r.GetInt32(r.GetOrdinal("StationNumber"))
                            .AuthToken = ToString(r("AuthToken"))
                            .AuthTimestamp = ToDateTime(r("AuthTimestamp"))
                            .ActivationKey = r.GetString(r.GetOrdinal("ActivationKey"))
                            .LicenseKey = r.GetString(r.GetOrdinal("LicenseKey"))
                            .CreationDate = r.GetDateTime(r.GetOrdinal("CreationDate"))
                        End With
                        StationList.Add(_StationMaster)
                    End While
                End Using
            End Using
        Catch ex As Exception
            CabineTRACK.Omega.LogMessage(LogLevel.Error, "Error Getting Station List {0}", ex)
        End Try
        Return StationList
    End Function

    Public Function ClearAllAuthTokens() As Boolean
        Dim ReturnValue As Boolean = False
        Try
            Using cn As SqlConnection = OpenConnection()
                ' Clears every row with no filter, and returns True even when the table is empty.
                Dim s As SqlCommand = New SqlCommand("Update StationConfig set AuthToken=null", cn)
                s.ExecuteNonQuery()
                ReturnValue = True
            End Using
        Catch ex As Exception
            CabineTRACK.Omega.LogMessage(LogLevel.Error, "Error Updating ClearAllAuthTokens {0}", ex)
            ReturnValue = False
        End Try
        Return ReturnValue
    End Function
    ''' <summary>
    ''' update the auth token to null for that station
    ''' </summary>
    ''' <param name="SerialNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ClearAuthToken(ByVal SerialNumber As String) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            Using cn As SqlConnection = OpenConnection()
                Dim s As SqlCommand = CreateCommand(cn, "dbo.ClearAuthToken")
                AddParameterWithValue(s, "@SerialNumber", SerialNumber)
                ' True only when exactly one row is affected. An unknown serial number (zero rows)
                ' or several matching rows give False.
                ReturnValue = s.ExecuteNonQuery() = 1
            End Using
        Catch ex As Exception
            CabineTRACK.Omega.LogMessage(LogLevel.Error, "Error Updating ClearAuthToken {0}", ex)
            ReturnValue = False
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' update a station
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateStation(ByVal StnInfo As CabineTRACKCoreLibrary.StationMaster) As Boolean

        Dim ReturnValue As Boolean = False
        Try
            Using cn As SqlConnection = OpenConnection()
                Dim t As SqlCommand = CreateCommand(cn, "dbo.UpdateStationByActivationKey")
                AddInputParameter(t, "@LicenseKey", StnInfo.LicenseKey, False)
                AddInputParameter(t, "@ActivationKey", StnInfo.ActivationKey, False)
                ' The station is found by activation key and only its licence key changes. False
                ' unless exactly one row matched.
                ReturnValue = t.ExecuteNonQuery() = 1
            End Using
        Catch ex As Exception
            CabineTRACK.Omega.LogMessage(LogLevel.Error, "Error Updating Station {0}", ex)
            ReturnValue = False
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' add a new station
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddStation(ByVal StnMaster As CabineTRACKCoreLibrary.StationMaster) As Boolean
        Return AddStationInternal(StnMaster)
    End Function

    ''' <summary>
    ''' delete a station
    ''' </summary>
    ''' <param name="ActivationKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DeleteStation(ByVal ActivationKey As String) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            Using cn As SqlConnection = OpenConnection()
                Dim t As SqlCommand = CreateCommand(cn, "dbo.DeleteStation")
                AddInputParameter(t, "@ActivationKey", ActivationKey, False)
                ' False when no station has this activation key, as well as on error.
                ReturnValue = t.ExecuteNonQuery() = 1
            End Using
        Catch ex As Exception
            CabineTRACK.Omega.LogMessage(LogLevel.Error, "Error Deleting Station {0}", ex)
            ReturnValue = False
        End Try
        Return ReturnValue
    End Function


    ''' <summary>
    ''' add a new station
    ''' </summary>
    ''' <param name="Station"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AddStationInternal(ByVal Station As CabineTRACKCoreLibrary.StationMaster) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            Using cn As SqlConnection = OpenConnection()
                Dim s As SqlCommand = CreateCommand(cn, "dbo.AddStation")
                AddInputParameter(s, "@Name", Station.Name, False)
                AddInputParameter(s, "@SerialNumber", Station.SerialNumber, False)
                AddInputParameter(s, "@ActivationKey", Station.ActivationKey, False)
                AddInputParameter(s, "@LicenseKey", Station.LicenseKey, False)
                ' Stamped with local time on the caller's object before the insert, so the caller
                ' sees this date even when the insert fails.
                Station.CreationDate = Date.Now()
                AddInputParameter(s, "@CreationDate", Station.CreationDate, False)
                ReturnValue = s.ExecuteNonQuery() = 1
            End Using
        Catch ex As Exception
            CabineTRACK.Omega.LogMessage(LogLevel.Error, "Error Adding Station {0}", ex)
            ReturnValue = False
        End Try
        Return ReturnValue
    End Function
    Private Sub LogTagObservationToFile(ByVal TagObservation As RenleTro.CabineTRACK.Omega.TagObservation)
        ' Calls the two-string overload, with ToString() as the logged text.
        LogTagObservationToFile("TagObservation", TagObservation.ToString())
    End Sub

    Private Sub LogTagObservationRawToFile(ByVal TagObservationRaw As String)
        LogTagObservationToFile("TagObservationRaw", TagObservationRaw)
    End Sub

    Private Sub LogTagObservationToFile(ByVal Prefix As String, ByVal TagObservation As String)
        Try
            ' Created on first write, so logging works without a prepared folder.
            If Not Directory.Exists(LogDirectory) Then
                Directory.CreateDirectory(LogDirectory)
            End If

            ' Hour uses "HH", a 24-hour clock, so entries at 02:25 and 14:25 on the same day land in
            ' "<Prefix>_<date>_02_00_00_00.log" and "<Prefix>_<date>_14_00_00_00.log". Minutes and
            ' seconds are fixed at 00_00 and a literal "00" is appended, giving one file per hour.
            Dim LogFileName As String = Path.Combine(LogDirectory, String.Format("{0}_{1}_{2}.log", Prefix, Now.ToString("yyyy_MM_dd_HH_00_00"), "00"))
            ' Append mode. The file is opened and closed for every line, so each write is flushed
            ' and a later line never depends on an earlier handle.
            Using sw As StreamWriter = New StreamWriter(LogFileName, True, System.Text.Encoding.UTF8)
                sw.WriteLine(TagObservation)
            End Using
        Catch ex As Exception
            ' Write failures are only logged. Observation logging never throws to the caller.
            CabineTRACK.Omega.LogMessage(LogLevel.Error, "Error Writing LogFile {0}", ex)
        End Try
    End Sub
End Class
End Namespace
