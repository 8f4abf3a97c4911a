Imports ErrorCode = RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode

Namespace CabineTRACKCoreLibrary

    ''' <summary>
    ''' A station's row in the station table, or (error form) why it could not be found.
    ''' </summary>
    <Serializable()>
    Public Class StationMaster
        Public Name, SerialNumber, IPAddress, AuthToken, ActivationKey, LicenseKey As String
        Public StationNumber As Integer
        Public AuthTimestamp, CreationDate As Date
        Public ErrCode As ErrorCode
        Public ErrMsg As String

        Public Sub New()
        End Sub

        Public Sub New(code As ErrorCode, msg As String)
            ErrCode = code : ErrMsg = msg
        End Sub

        Public ReadOnly Property Failed As Boolean
            Get
                Return ErrCode <> ErrorCode.Success
            End Get
        End Property

        Public ReadOnly Property HasError As Boolean
            Get
                Return Failed
            End Get
        End Property

        ''' <summary>
        ''' True when the station may not be served: none was found, or it is the error form.
        ''' </summary>
        Public Shared Function CheckBadReader(stn As StationMaster) As Boolean
            Return stn Is Nothing OrElse stn.Failed
        End Function

        ''' <summary>
        ''' Two masters are equal when every stored value is equal (the station list is reloaded from the
        ''' database and compared with the one held).
        ''' </summary>
        Public Shared Operator =(a As StationMaster, b As StationMaster) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.Name = b.Name AndAlso a.SerialNumber = b.SerialNumber AndAlso a.IPAddress = b.IPAddress AndAlso
                a.AuthToken = b.AuthToken AndAlso a.ActivationKey = b.ActivationKey AndAlso a.LicenseKey = b.LicenseKey AndAlso
                a.StationNumber = b.StationNumber AndAlso a.AuthTimestamp = b.AuthTimestamp AndAlso
                a.CreationDate = b.CreationDate AndAlso a.ErrCode = b.ErrCode AndAlso a.ErrMsg = b.ErrMsg
        End Operator

        Public Shared Operator <>(a As StationMaster, b As StationMaster) As Boolean
            Return Not a = b
        End Operator
    End Class

    ''' <summary>
    ''' What a station last reported about itself.
    ''' </summary>
    <Serializable()>
    Public Class StationStatus
        Public UpTime As TimeSpan
        Public IsOnLine, IsEnabled, IsRunning, ReaderIsOnLine As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A status the station reported itself, so the station is on line.
        ''' </summary>
        Public Sub New(upTime As TimeSpan, isEnabled As Boolean, isRunning As Boolean, readerOnLine As Boolean)
            Me.UpTime = upTime : Me.IsEnabled = isEnabled : Me.IsRunning = isRunning : ReaderIsOnLine = readerOnLine
            IsOnLine = True
        End Sub

        Public Sub CopyValuesFrom(other As StationStatus)
            UpTime = other.UpTime : IsOnLine = other.IsOnLine : IsEnabled = other.IsEnabled
            IsRunning = other.IsRunning : ReaderIsOnLine = other.ReaderIsOnLine
        End Sub
    End Class

    ''' <summary>
    ''' A station as the Core tracks it and the UI shows it.
    ''' </summary>
    <Serializable()>
    Public Class StationInfo
        Public StnMaster As StationMaster
        Public StnStatus As New StationStatus
        ''' <summary>When the station was last heard from (UTC); the idle check compares it with Date.UtcNow.</summary>
        Public LastTxTime As Date

        Public Sub New(master As StationMaster)
            StnMaster = master
        End Sub

        Public ReadOnly Property IsOnLine As Boolean
            Get
                Return StnStatus.IsOnLine
            End Get
        End Property

        Public ReadOnly Property IPAddress As String
            Get
                Return StnMaster.IPAddress
            End Get
        End Property

        Public ReadOnly Property StationName As String
            Get
                Return StnMaster.Name
            End Get
        End Property

        ''' <summary>
        ''' The station was heard from (a status, a transaction or a station number change, named by msg).
        ''' </summary>
        Public Sub ClearMsg(msg As String)
            LastTxTime = Date.UtcNow
        End Sub

        ''' <summary>The station connected.</summary>
        Public Sub PurgeMsgs()
            LastTxTime = Date.UtcNow
        End Sub

        ''' <summary>The station disconnected.</summary>
        Public Sub ClearMsgs()
            LastTxTime = Date.UtcNow
        End Sub
    End Class

    ''' <summary>
    ''' The change between a station's held status and a new one.
    ''' </summary>
    Public Class StationStatusEvent
        Public StnMaster As StationMaster
        Public NewStatus As StationStatus
        Public IsOnLineChanged, IsEnabledChanged, IsRunningChanged, ReaderOnLineChanged As Boolean

        Public Shared Function CreateStatusEvent(master As StationMaster, oldStatus As StationStatus, newStatus As StationStatus) As StationStatusEvent
            Return New StationStatusEvent With {.StnMaster = master, .NewStatus = newStatus,
                .IsOnLineChanged = oldStatus.IsOnLine <> newStatus.IsOnLine,
                .IsEnabledChanged = oldStatus.IsEnabled <> newStatus.IsEnabled,
                .IsRunningChanged = oldStatus.IsRunning <> newStatus.IsRunning,
                .ReaderOnLineChanged = oldStatus.ReaderIsOnLine <> newStatus.ReaderIsOnLine}
        End Function

        Public ReadOnly Property HasStatusChanged As Boolean
            Get
                Return IsOnLineChanged OrElse IsEnabledChanged OrElse IsRunningChanged OrElse ReaderOnLineChanged
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Whether one of the Core's databases ("SQL", "ODBC") is open, and the last message about it.
    ''' </summary>
    <Serializable()>
    Public Class DatabaseStatus
        Public Database As String
        Public IsOpen As Boolean
        Public Message As String

        Public Sub New(name As String, isOpen As Boolean, msg As String)
            Database = name
            Update(isOpen, msg)
        End Sub

        Public Sub Update(isOpen As Boolean, msg As String)
            Me.IsOpen = isOpen : Message = msg
        End Sub
    End Class

End Namespace
