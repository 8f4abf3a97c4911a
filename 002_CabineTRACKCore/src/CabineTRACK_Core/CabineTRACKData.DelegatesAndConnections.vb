' Declares the delegate signatures, enums and plain field-only record classes used around station
' and database events, plus helpers that test SQL and ODBC connections and write one transaction
' row. Each connection check opens a fresh connection and passes it to TestConnection, which
' reports the open/closed result through shared flags so a state-change event fires only when the
' result differs from the last recorded one. TryExecuteTransaction follows the same route for ODBC
' and then binds a PageRecord's fields as command parameters. GetClientIpAddress reads the
' caller's endpoint from the current WCF operation context.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports RenleTro.CabineTRACK.Omega
Imports RenleTro
Imports System.Data.Odbc
Imports System.ServiceModel
Imports System.ServiceModel.Channels

Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData

    Implements RenleTro.CabineTRACK.Omega.ICabineTRACKData

    Public Delegate Sub ClientConnectionChangeDelegate(ByVal StnMaster As CabineTRACKCoreLibrary.StationMaster, ByVal IsLoggedOn As Boolean)

    Public Delegate Sub ClientStationNumberChangeDelegate(ByVal StnMaster As CabineTRACKCoreLibrary.StationMaster)

    Public Delegate Sub ClientStatusUpdatedDelegate(ByVal StnMaster As CabineTRACKCoreLibrary.StationMaster, ByVal StnStatus As CabineTRACKCoreLibrary.StationStatus)

    Public Delegate Sub ClientTransactionReceivedDelegate(ByVal StnMaster As CabineTRACKCoreLibrary.StationMaster, ByVal TransactionType As String)

    ''' <summary>
    ''' Handlers of this and the SQL variant are reached only through the Raise helpers below, which
    ''' call them only on a transition between open and closed.
    ''' </summary>
    Public Delegate Sub OdbcConnectionStateChangeDelegate(ByVal IsOpen As Boolean, ByVal ErrMsg As String)

    Public Delegate Sub R4SyncTransactionLoggedDelegate(ByVal sender As Object)

    Public Delegate Sub SqlConnectionStateChangeDelegate(ByVal IsOpen As Boolean, ByVal ErrMsg As String)

    Public Delegate Sub UnAuthorizedClientConnectDelegate(ByVal StnMaster As CabineTRACKCoreLibrary.StationMaster)

    ''' <summary>
    ''' Members carry explicit integers starting at 1, so 0 matches no member of this enum; the same
    ''' holds for ScanStatus.
    ''' </summary>
    Public Enum InvalidTagReason As Integer
        BarcodeDoesNotExist = 1
        TIDDoesNotMatch = 2
        OutsideTimeWindow = 3
        ReturnWithoutUsingTagReader = 4
    End Enum

    Friend Enum ScanStatus As Integer
        Idle = 1
        Active = 2
        Suspended = 3
        Closed = 4
        Pending = 5
        Failed = 6
        InvalidTagOnDBInsert = 7
    End Enum

    Friend NotInheritable Class LookupCriteria
        Public _clientName As String
        Public _connectedAt As Date
        Public _state As CabineTRACKData.ScanStatus
        ''' <summary>
        ''' A new instance always starts with no retries counted, while the other fields take their
        ''' type defaults (Nothing, False, Date.MinValue).
        ''' </summary>
        Public _retryCount As Integer = 0
        Public _lastActivityAt As Date
        Public _clientAddress As String
        Public _isLoggedOn As Boolean
    End Class

    Friend NotInheritable Class AuditRecord
        Public _stationId As String
        Public _eventCode As Integer
        Public _operatorName As String
        Public _message As String
        Public _loggedAt As Date
        Public _severity As Integer
        Public _source As String
        Public _details As String
    End Class

    Friend NotInheritable Class CabinetRecord
        Public _stationId As String
        Public _textValue1 As String
        Public _textValue2 As String
        Public _numberValue1 As Integer
        Public _textValue3 As String
        Public _textValue4 As String
        Public _textValue5 As String
        Public _textValue6 As String
        Public _textValue7 As String
        Public _textValue8 As String
        Public _numberValue2 As Integer
        Public _latitude As Double
        Public _longitude As Double
        Public _altitude As Double
        Public _textValue9 As String
        Public _numberValue3 As Integer
        Public _textValue10 As String
        Public _textValue11 As String
        Public _textValue12 As String
        Public _decimalValue1 As Double
        Public _decimalValue2 As Double
        Public _decimalValue3 As Double
        Public _decimalValue4 As Double
        Public _textValue13 As String
        Public _textValue14 As String
        Public _eventCode As Integer
        Public _transactionTime As Date
        Public _cardNumber As String
        Public _statusCode As Integer
        Public _textValue15 As String
        Public _operatorName As String
        Public _message As String
        Public _serialNumber As Long
        Public _textValue16 As String
        Public _textValue17 As String
    End Class

    Friend NotInheritable Class PageRecord
        Public _stationId As String
        Public _transactionTime As Date
        Public _cardNumber As String
        Public _tagCode As String
        Public _amountCents As Integer
        Public _quantity As Integer
        Public _operatorName As String
        Public _remarks As String
    End Class

    ''' <summary>
    ''' Both ByRef outputs are reset first, so stale caller values never survive. If the connection
    ''' cannot open, connectionFailed is True, ErrMsg holds the open error from TestConnection and
    ''' no command runs. If the command itself throws, the exception is logged, ErrMsg gets its
    ''' message and connectionFailed stays False. Either failure returns False.
    ''' </summary>
    Friend Function TryExecuteTransaction(ByVal record As PageRecord, ByRef ErrMsg As String, ByRef connectionFailed As Boolean) As Boolean
        Dim ret As Boolean = False
        ErrMsg = ""
        connectionFailed = False
        Using cn As New OdbcConnection(Holders.ConnectionStrings.BuildOdbcConnectionString())
            If TestConnection(cn, ErrMsg) Then
                Try
                    Using cmd As OdbcCommand = cn.CreateCommand()
                        cmd.CommandText = ""
                        Dim stationIdParam As OdbcParameter = cmd.Parameters.Add(CreateParameter("", record._stationId, 50, False))
                        ' Date.ToString() with no arguments formats with the current culture, so
                        ' the text sent here depends on the machine's regional settings.
                        Dim transactionTimeParam As OdbcParameter = cmd.Parameters.Add(CreateParameter("", record._transactionTime.ToString(), False))
                        Dim cardNumberParam As OdbcParameter = cmd.Parameters.Add(CreateParameter("", record._cardNumber, 50, False))
                        Dim tagCodeParam As OdbcParameter = cmd.Parameters.Add(CreateParameter("", record._tagCode, 50, False))
                        ' The amount and quantity go through the overload without a size argument,
                        ' unlike the string fields, which are capped at 50.
                        Dim amountParam As OdbcParameter = cmd.Parameters.Add(CreateParameter("", record._amountCents))
                        cmd.Parameters.Add(CreateParameter("", record._quantity))
                        Dim operatorParam As OdbcParameter = cmd.Parameters.Add(CreateParameter("", record._operatorName, 50, False))
                        Dim remarksParam As OdbcParameter = cmd.Parameters.Add(CreateParameter("", record._remarks, 50, False))
                        ' Success means exactly one affected row; for example 0 rows, or 2 rows
                        ' from a statement touching more than one, both give False.
                        ret = cmd.ExecuteNonQuery() = 1
                    End Using
                Catch odbcEx As OdbcException
                    ErrMsg = odbcEx.Message
                    Logger.Log(Logger.LogLevel.Error, "", odbcEx)
                Catch ex As Exception
                    ErrMsg = ex.Message
                    Logger.Log(Logger.LogLevel.Error, "", ex)
                End Try
            Else
                connectionFailed = True
            End If
        End Using
        Return ret
    End Function

    ''' <summary>
    ''' The connection is opened only as a probe and closed by Using at once; the Boolean result
    ''' comes back boxed as Object, and the call may raise SqlConnectionStateChange as a side
    ''' effect.
    ''' </summary>
    Friend Function CheckSqlConnection() As Object
        Dim ret As Boolean = False
        Using cn As New SqlConnection(Holders.ConnectionStrings.BuildSqlConnectionString())
            ret = Me.TestConnection(cn)
        End Using
        Return ret
    End Function

    ''' <summary>
    ''' Same probe for ODBC; a change in the result raises OdbcConnectionStateChange through
    ''' TestConnection.
    ''' </summary>
    Friend Function CheckOdbcConnection() As Boolean
        Dim ret As Boolean = False
        Using cn As New OdbcConnection(Holders.ConnectionStrings.BuildOdbcConnectionString())
            ret = Me.TestConnection(cn)
        End Using
        Return ret
    End Function

    ''' <summary>
    ''' Edge-triggered: with _isSqlConnected False, two successful checks in a row raise the event
    ''' once with True. The flag is updated after RaiseEvent, so handlers still see the previous
    ''' value.
    ''' </summary>
    Private Shared Sub RaiseSqlConnectionStateChanged(ByVal IsOpen As Boolean, ByVal ErrMsg As String)
        If _isSqlConnected <> IsOpen Then
            RaiseEvent SqlConnectionStateChange(IsOpen, ErrMsg)
            _isSqlConnected = IsOpen
        End If
    End Sub

    Private Shared Sub RaiseOdbcConnectionStateChanged(ByVal IsOpen As Boolean, ByVal ErrMsg As String)
        If _isOdbcConnected <> IsOpen Then
            RaiseEvent OdbcConnectionStateChange(IsOpen, ErrMsg)
            _isOdbcConnected = IsOpen
        End If
    End Sub

    ''' <summary>
    ''' On success the connection is left open for the caller, whose Using block closes it. The
    ''' event is chosen by runtime type, so any IDbConnection other than SqlConnection or
    ''' OdbcConnection raises nothing.
    ''' </summary>
    Private Function TestConnection(ByVal cn As IDbConnection, Optional ByRef ErrMsg As String = "") As Boolean
        Dim ret As Boolean = False
        Try
            cn.Open()
            ret = cn.State = ConnectionState.Open
        Catch IOEX As Exception
            ret = False
            ErrMsg = IOEX.Message
            ' Only the message text is logged here, not the exception with its stack trace as in
            ' TryExecuteTransaction.
            Logger.Log(Logger.LogLevel.Error, "", IOEX.Message)
        End Try
        ' This runs after both success and failure, so a failed open also updates the shared state
        ' and can raise the closed event.
        If TypeOf cn Is SqlConnection Then
            RaiseSqlConnectionStateChanged(ret, ErrMsg)
        ElseIf TypeOf cn Is OdbcConnection Then
            RaiseOdbcConnectionStateChanged(ret, ErrMsg)
        End If
        Return ret
    End Function


    ''' <summary>
    ''' Depends on OperationContext.Current, so it is meaningful only while a WCF service operation
    ''' is running; it returns the remote address without the port.
    ''' </summary>
    Private Function GetClientIpAddress() As String
        Dim currentContext As OperationContext = OperationContext.Current
        Dim endpointProperty As RemoteEndpointMessageProperty
        Dim endpoint As String
        Dim messageProperties As MessageProperties = currentContext.IncomingMessageProperties
        endpointProperty = TryCast(messageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
        endpoint = endpointProperty.Address
        Return endpoint
    End Function

End Class
End Namespace
