Imports System.Runtime.CompilerServices
Imports CabineTRACKCoreLibrary
Imports NorthernApex
Imports NorthernApex.Data

''' <summary>
''' Represents the class Using which all DataBase Manipulations to the application Db can be done
''' </summary>
''' <remarks>Singleton design pattern</remarks>
Public Class DBManager
    Inherits SqlConnectionManager
 
    ''' <summary>
    ''' Stores current DB connection string
    ''' </summary>
    Private m_DbConnectionString As String
    ''' <summary>
    ''' Represents the singleton instance
    ''' </summary>
    Private Shared m_DBManager As DBManager = New DBManager

    ''' <summary>
    ''' Create DataBBase manager
    ''' </summary>
    Public Sub New()
        ' Populate DB connection string from settings
        m_DbConnectionString = GetDbConnectionString()
    End Sub

    ''' <summary>
    ''' Provides a reference to the only instance of the class
    ''' </summary>
    ''' <returns>Reference to singleton instance</returns>
    Public Shared Function GetInstance() As DBManager
        ' The shared instance is built when the class is first used, so its connection string
        ' reflects the settings at that moment. Later changes to My.Settings are seen once
        ' ConnectToDatabase has run.
        Return m_DBManager
    End Function

    ''' <summary>
    ''' Gets the DB connection string from settings
    ''' </summary>
    ''' <returns>The connection string</returns>
    Private Function GetDbConnectionString() As String
        ' Generate connection string
        Dim DbConnectionStringBuilder As New SqlClient.SqlConnectionStringBuilder
        DbConnectionStringBuilder.DataSource = My.Settings.DbServerAddress
        DbConnectionStringBuilder.InitialCatalog = My.Settings.ApplicationDb
        DbConnectionStringBuilder.IntegratedSecurity = False
        ' Mono's WCF client leaves an ambient transaction on the thread that created it, which
        ' SqlClient would otherwise try to enlist the connection in.
        DbConnectionStringBuilder.Enlist = False
        DbConnectionStringBuilder.UserID = My.Settings.DbLoginName
        DbConnectionStringBuilder.Password = My.Settings.DbLoginPassword
        ' In Visual Basic a Nothing string equals "", so a missing login name also takes the
        ' Windows authentication branch.
        If Not My.Settings.DbLoginName = "" Then
            DbConnectionStringBuilder.PersistSecurityInfo = (My.Settings.DbPersistSecurityInfo <> 0)
        Else
            DbConnectionStringBuilder.PersistSecurityInfo = (My.Settings.DbUseWindowsAuthentication <> 0)
            ' When IntegratedSecurity is True, SqlClient connects with the Windows account and
            ' does not use the UserID and Password set above. Any nonzero setting value counts as
            ' on.
            DbConnectionStringBuilder.IntegratedSecurity = (My.Settings.DbUseWindowsAuthentication <> 0)
        End If

        Return DbConnectionStringBuilder.ToString
    End Function 'GetDbConnectionString

    ''' <summary>
    ''' Reads the connection settings again (Options may have changed them) and tries a connection
    ''' </summary>
    ''' <returns>True when the database could be opened</returns>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Public Function ConnectToDatabase() As Boolean
        m_DbConnectionString = GetDbConnectionString()
        Try
            Using DbConnection As SqlClient.SqlConnection = GetDbConnection(m_DbConnectionString)
                OpenDbConnection(DbConnection)
            End Using
            Return True
        Catch ex As Exception
            Logger.Write(Logger.LogLevel.Error, My.Resources.Str_DBGeneralError, ex)
            Return False
        End Try
    End Function

#Region "Stations"

    ''' <summary>
    ''' Gets all StationMasters
    ''' </summary>
    ''' <returns>List of StationMaster</returns>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Public Function GetStationList() As List(Of StationMaster)
        ' An empty list is returned both when the table has no rows and when any error occurs. The
        ' error is only visible in the log.
        Dim StnLst As New List(Of StationMaster)
        Try
            ' Declare required variables
            Dim command As SqlClient.SqlCommand

            ' Insert command code here
            Dim commandText As String
            commandText = _
                "select * from tActiveStations"

            ' Open connection
            Using DbConnection As SqlClient.SqlConnection = GetDbConnection(m_DbConnectionString)

                ' Prepare DB command
                command = GetDbCommand(commandText, DbConnection)

                ' Execute command
                OpenDbConnection(DbConnection)

                ' The reader is read and closed inside the Using block, before the connection is
                ' disposed.
                StnLst = GetStationListFromCommand(command)
            End Using

        Catch ex As Exception
            ' Log error
            Logger.Write(Logger.LogLevel.Error, My.Resources.Str_DBGeneralError, ex)
        End Try

        Return StnLst
    End Function

    ''' <summary>
    ''' Modifies station data
    ''' </summary>
    ''' <param name="StnMaster"></param>
    ''' <returns></returns>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Public Function UpdateStation(ByVal StnMaster As StationMaster) As Boolean
        Dim success As Boolean = False
        ' Because every public method is synchronized on the same object, a slow query holds up
        ' all other database calls from this instance.
        Try
            ' Declare required variables
            Dim command As SqlClient.SqlCommand
            Dim Param As SqlClient.SqlParameter

            ' Insert command code here
            Dim commandText As String
            ' The row is matched by StationNumber. Name and SerialNumber are not changed by this
            ' statement. The two dates come from SqlDate as literal text rather than as bound
            ' parameters.
            commandText = _
           "Update tActiveStations set CreationDate = " & SqlDate(StnMaster.CreationDate) & _
           ",ActivationKey = @ActivationKey," & _
           "LicenseKey = @LicenseKey," & _
           "AuthToken = @AuthToken," & _
           "AuthTimeStamp = " & SqlDate(StnMaster.AuthTimestamp) & _
           "where StationNumber = @StationNumber" & _
           ";select * from tActiveStations where StationNumber = @StationNumber"

            ' Open connection
            Using DbConnection As SqlClient.SqlConnection = GetDbConnection(m_DbConnectionString)

                ' Prepare DB command
                command = GetDbCommand(commandText, DbConnection)

                ' Prepare command parameters
                Param = CreateSqlInputParameter(command, "@StationNumber", StnMaster.StationNumber)

                Param = CreateSqlInputParameter(command, "@LicenseKey", StnMaster.LicenseKey)

                Param = CreateSqlInputParameter(command, "@ActivationKey", StnMaster.ActivationKey)

                Param = CreateSqlInputParameter(command, "@AuthToken", StnMaster.AuthToken)

                Param = CreateSqlInputParameter(command, "@SerialNumber", StnMaster.SerialNumber)

                Param = CreateSqlInputParameter(command, "@Name", StnMaster.Name)

                ' Execute command
                OpenDbConnection(DbConnection)
                ' Success means the reported count is exactly one. Zero rows, or more than one,
                ' returns False.
                success = (ExecuteDbCommand(command) = 1)
            End Using

        Catch ex As Exception
            ' Log error
            Logger.Write(Logger.LogLevel.Error, My.Resources.Str_DBGeneralError, ex)
            success = False
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Adds StationMaster 
    ''' </summary>
    ''' <param name="StnMaster"></param>
    ''' <returns></returns>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Private Function AddMasterStation(ByVal StnMaster As StationMaster) As Boolean
        Dim success As Boolean = False
        Try
            ' Declare required variables
            Dim command As SqlClient.SqlCommand
            Dim Param As SqlClient.SqlParameter

            ' Insert command code here
            Dim commandText As String
            ' StationNumber is supplied by the caller. If the insert is rejected, the exception is
            ' logged and False is returned.
            commandText = _
           "Insert into tActiveStations (Name,SerialNumber,StationNumber,AuthToken,AuthTimestamp,ActivationKey,LicenseKey,CreationDate) " & _
           "Values (@Name,@SerialNumber,@StationNumber,@AuthToken," & SqlDate(StnMaster.AuthTimestamp) & _
           ",@ActivationKey,@LicenseKey," & SqlDate(StnMaster.CreationDate) & ")"

            ' Open connection
            Using DbConnection As SqlClient.SqlConnection = GetDbConnection(m_DbConnectionString)

                ' Prepare DB command
                command = GetDbCommand(commandText, DbConnection)

                ' Prepare command parameters
                Param = CreateSqlInputParameter(command, "@StationNumber", StnMaster.StationNumber)

                Param = CreateSqlInputParameter(command, "@Name", StnMaster.Name)

                Param = CreateSqlInputParameter(command, "@SerialNumber", StnMaster.SerialNumber)

                Param = CreateSqlInputParameter(command, "@AuthToken", StnMaster.AuthToken)

                Param = CreateSqlInputParameter(command, "@ActivationKey", StnMaster.ActivationKey)

                Param = CreateSqlInputParameter(command, "@LicenseKey", StnMaster.LicenseKey)

                ' Execute command
                OpenDbConnection(DbConnection)
                success = (ExecuteDbCommand(command) = 1)
            End Using

        Catch ex As Exception
            ' Log error
            Logger.Write(Logger.LogLevel.Error, My.Resources.Str_DBGeneralError, ex)
            success = False
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Removes a StationMaster
    ''' </summary>
    ''' <param name="Name"></param>
    ''' <returns></returns>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Public Function DeleteStation(ByVal Name As String) As Boolean
        Dim success As Boolean = False
        Try
            ' Declare required variables
            Dim command As SqlClient.SqlCommand
            Dim Param As SqlClient.SqlParameter

            ' Insert command code here
            Dim commandText As String
            ' Rows are matched by Name, not by StationNumber. If several stations share a name,
            ' all of them are removed and the reported count is not one, so False is returned.
            commandText = _
           "Delete tActiveStations where Name = @Name"

            ' Open connection
            Using DbConnection As SqlClient.SqlConnection = GetDbConnection(m_DbConnectionString)

                ' Prepare DB command
                command = GetDbCommand(commandText, DbConnection)

                ' Prepare command parameters
                Param = CreateSqlInputParameter(command, "@Name", Name)

                ' Execute command
                OpenDbConnection(DbConnection)
                success = (ExecuteDbCommand(command) = 1)
            End Using

        Catch ex As Exception
            ' Log error
            Logger.Write(Logger.LogLevel.Error, My.Resources.Str_DBGeneralError, ex)
            success = False
        End Try

        Return success
    End Function

#End Region

    ''' <summary>
    ''' Logs application events to DB
    ''' </summary>
    ''' <param name="Timestamp"></param>
    ''' <param name="Level"></param>
    ''' <param name="Message"></param>
    ''' <returns></returns>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Public Function LogEvent(ByVal Timestamp As Date, ByVal Level As String, ByVal Message As String) As Boolean
        ' A failure here is reported through Logger.Write, not through tLog, and the method
        ' returns False.
        Try
            ' Declare required variables
            Dim command As SqlClient.SqlCommand
            Dim Param As SqlClient.SqlParameter

            ' Insert command code here
            Dim commandText As String
            commandText = _
            "Insert into tLog (Timestamp,Level,Message) Values (@Timestamp,@Level,@Message)"

            ' Open connection
            Using DbConnection As SqlClient.SqlConnection = GetDbConnection(m_DbConnectionString)

                ' Prepare DB command
                command = GetDbCommand(commandText, DbConnection)

                ' Prepare command parameters
                Param = command.Parameters.Add(New SqlClient.SqlParameter("@Timestamp", Timestamp))

                Param = command.Parameters.Add(New SqlClient.SqlParameter("@Level", Level))

                Param = command.Parameters.Add(New SqlClient.SqlParameter("@Message", Message))

                ' Execute command
                OpenDbConnection(DbConnection)
                ' Returning from inside Using still disposes the connection before the caller gets
                ' the result.
                Return (ExecuteDbCommand(command) = 1)
            End Using
        Catch ex As Exception
            ' Log error
            Logger.Write(Logger.LogLevel.Error, My.Resources.Str_DBGeneralError, ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Executes the query specified in @command and composes a list of StationMaster from the result
    ''' </summary>
    ''' <param name="command">The DB command to be executed</param>
    ''' <returns>List of StationMaster</returns>
    Private Function GetStationListFromCommand(ByVal command As SqlClient.SqlCommand) As List(Of StationMaster)
        ' The command's connection must already be open. The caller does this before calling.
        Dim StnList As New List(Of StationMaster)

        ' Execute the command and populate data
        Dim reader As SqlClient.SqlDataReader = GetDbDataReader(command)
        ' The reader is closed even when a row fails to convert. The exception then reaches the
        ' caller's Catch, and any rows read before the failure are dropped.
        Try
            ' Loop through record set
            While reader.Read
                ' Create new member from record data
                Dim NewStation As StationMaster
                NewStation = New StationMaster
                With NewStation
                    ' Columns are looked up by name. If a column is missing from the result set,
                    ' the reader throws and the whole list is lost.
                    .Name = ToString(reader("Name"))
                    .SerialNumber = ToString(reader("SerialNumber"))
                    ' IpAddress is read here, but neither AddStation nor UpdateStation writes it.
                    .IPAddress = ToString(reader("IpAddress"))
                    .StationNumber = ToInt32(reader("StationNumber"))
                    .AuthToken = ToString(reader("AuthToken"))
                    .AuthTimestamp = ToDateTime(reader("AuthTimeStamp"))
                    .ActivationKey = ToString(reader("ActivationKey"))
                    .LicenseKey = ToString(reader("LicenseKey"))
                    .CreationDate = ToDateTime(reader("CreationDate"))

                End With

                ' Add member to list
                StnList.Add(NewStation)
            End While
        Finally
            ' Close data reader
            If Not reader Is Nothing Then
                ' Close data reader
                CloseDbReader(reader)
            End If
        End Try

        ' return
        Return StnList
    End Function

#Region "Implement"

    ''' <summary>
    ''' Synchronized on an instance method locks the instance itself, so calls on the shared
    ''' DBManager run one at a time. Calling AddMasterStation, which takes the same lock, does not
    ''' deadlock because the monitor is re-entrant.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Public Function AddStation(ByVal StnMaster As StationMaster) As Boolean
        Return AddMasterStation(StnMaster)
    End Function

#End Region

End Class
