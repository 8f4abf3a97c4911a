Imports System.ServiceModel

Namespace RenleTro.CabineTRACK.Omega

    ''' <summary>
    ''' The service that the reader stations call (hosted by the Core's CabineTRACKData on basicHttp).
    ''' </summary>
    <ServiceContract()>
    Public Interface ICabineTRACKData
        <OperationContract()> Function GetVersion() As String
        ''' <summary>
        ''' Of these operations, only GetVersion and AuthenticateStation take no AuthToken, the
        ''' value that AuthenticationReply carries.
        ''' </summary>
        <OperationContract()> Function AuthenticateStation(ActivationKey As String) As AuthenticationReply
        <OperationContract()> Function SetStationStatus(AuthToken As String, UpTime As TimeSpan, IsEnabled As Boolean, IsRunning As Boolean, ReaderOnLine As Boolean) As AuthenticationReply
        <OperationContract()> Function GetDailyTable(AuthToken As String, BarCode As String, TagTID As String) As DailyTable
        <OperationContract()> Function GetDailyRecord(AuthToken As String, Barcode As String, TagTID As String) As DailyRecord
        <OperationContract()> Function LogTagObservation(AuthToken As String, TagObs As TagObservation) As AuthenticationReply
        <OperationContract()> Function GetInspectorRecord(AuthToken As String, InspectorCode As String) As InspectdrRecord
        ''' <summary>
        ''' A failed log-on comes back as a Station built by Station.Create with the code and text,
        ''' which its Failed property shows.
        ''' </summary>
        <OperationContract()> Function StationLogOn(AuthToken As String, StationNumber As Integer) As Station
        <OperationContract()> Function StationLogOff(AuthToken As String) As AuthenticationReply
        <OperationContract()> Function StationDisconnect(AuthToken As String) As AuthenticationReply
        <OperationContract()> Function GetWhyReasonCodeTable(AuthToken As String) As WhyReworkResult
    End Interface

    ''' <summary>
    ''' The error codes the station service replies with, and their texts.
    ''' </summary>
    Public Class CabineTRACKData

        Public Const M_ModuleName As String = "CabineTRACKData"

        ''' <summary>
        ''' Success is 0, so a reply that sets no code reports success.
        ''' </summary>
        Public Enum ErrorCode
            ''' <summary>
            ''' The later members number on from 0 in order, e.g. INVALIDAUTHTOKEN is 15 and
            ''' AuthenticationFailure is 26, so inserting a member anywhere but the end renumbers
            ''' every code after it.
            ''' </summary>
            Success = 0
            Unknown
            VerifyStationAuthentication
            NoStationAuthentication
            GetStationStatus
            HomeAuthentication
            NoTireRecordReceived
            NoResultReceived
            NoDailyDataReceived
            GDO_ORDER_NOT_FOUND
            GDO_ORDER_EXCEPTION
            TagScannedInvalidTime
            InTunnelTagExists
            DBIsNothing
            DltError
            INVALIDAUTHTOKEN
            INSPECTORCODENOTFOUND
            CODENOTFOUND
            INVALIDAUTHUSER
            ex_DatabaseData
            ex_Unreported
            ex_DatabaseTransaction
            ex_DatabaseConnection
            ex_DatabaseCommand
            No_Record_Found
            InfrastructureFault
            AuthenticationFailure
        End Enum

        ''' <summary>
        ''' The code's name in words, e.g. "GDO ORDER NOT FOUND", "No Tire Record Received".
        ''' </summary>
        Public Shared Function ErrorDescription(code As ErrorCode) As String
            ' Underscores become spaces first, then a space goes where a lower-case letter meets
            ' an upper-case one: ex_DatabaseConnection gives "ex Database Connection", DBIsNothing
            ' gives "DBIs Nothing", and INVALIDAUTHTOKEN stays as it is.
            Return Text.RegularExpressions.Regex.Replace(code.ToString().Replace("_", " "), "(?<=[a-z])(?=[A-Z])", " ")
        End Function

    End Class

    <Serializable()>
    Public Class AuthenticationReply
        Public ErrCode As CabineTRACKData.ErrorCode
        Public ErrMsg As String
        Public AuthToken As String
        Public StationNumber As Integer
        Public CurrentTime As Date

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The error form leaves AuthToken Nothing and StationNumber 0; no constructor sets
        ''' CurrentTime, so it stays Date.MinValue until it is assigned.
        ''' </summary>
        Public Sub New(code As CabineTRACKData.ErrorCode, msg As String)
            ErrCode = code : ErrMsg = msg
        End Sub

        ''' <summary>
        ''' The success reply: the station's token and number.
        ''' </summary>
        Public Sub New(token As String, number As Integer)
            ' The success form leaves ErrCode at Success.
            AuthToken = token : StationNumber = number
        End Sub

        Public Shared Function Create(code As CabineTRACKData.ErrorCode, msg As String) As AuthenticationReply
            Return New AuthenticationReply(code, msg)
        End Function

        Public Shared Function Create(token As String, number As Integer) As AuthenticationReply
            Return New AuthenticationReply(token, number)
        End Function

        ''' <summary>
        ''' Returns the enum as its number, e.g. 15 for INVALIDAUTHTOKEN.
        ''' </summary>
        Public ReadOnly Property StatusCode As Integer
            Get
                Return ErrCode
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A daily table reply. DailyRec holds whatever the Core loads into it (its column schema), so it
    ''' is typed Object.
    ''' </summary>
    <Serializable()>
    Public Class DailyTable
        Public ErrCode As CabineTRACKData.ErrorCode
        Public ErrMsg As String
        Public DailyRec As Object

        Public Sub New()
        End Sub

        Public Sub New(code As CabineTRACKData.ErrorCode, msg As String)
            ErrCode = code : ErrMsg = msg
        End Sub
    End Class

    Public Enum TagObservationType
        Enter
        ''' <summary>
        ''' Brackets are needed because Exit is a Visual Basic keyword.
        ''' </summary>
        [Exit]
        EnterNewTag
        LotException
        SweepEntered
    End Enum

    ''' <summary>
    ''' One tag read reported by a station. StationNumber -1 means "the station that reports it".
    ''' </summary>
    <Serializable()>
    Public Class TagObservation
        Public StationNumber, ReasonCode As Integer
        Public TagID, SerializedTID, ReaderID, visualind As String
        Public ObsType As TagObservationType
        Public Timestamp As Date
    End Class

    ''' <summary>
    ''' A station's configuration row, or an error reply.
    ''' </summary>
    <Serializable()>
    Public Class Station
        Public ErrCode As CabineTRACKData.ErrorCode
        Public ErrMsg As String
        Public CurrentTime As Date
        Public StationNum, misc_int1, misc_int2, CreateTime, ModifyTime As Integer
        Public Name, misc_char1, misc_char2, warehouse, Location, WaitMsg, CreateBy, ModifyBy, BarCode, stn_prt As String
        ''' <summary>
        ''' Twenty display-list fields, the same count as FN_Station's listItem01 to listItem20, and
        ''' the twelve lbl fields match its lbl_01 to lbl_12 by name.
        ''' </summary>
        Public DisplayList_01, DisplayList_02, DisplayList_03, DisplayList_04, DisplayList_05, DisplayList_06 As String
        Public DisplayList_07, DisplayList_08, DisplayList_09, DisplayList_10, DisplayList_11, DisplayList_12 As String
        Public DisplayList_13, DisplayList_14, DisplayList_15, DisplayList_16, DisplayList_17, DisplayList_18 As String
        Public DisplayList_19, DisplayList_20 As String
        Public lbl_01, lbl_02, lbl_03, lbl_04, lbl_05, lbl_06, lbl_07, lbl_08, lbl_09, lbl_10, lbl_11, lbl_12 As String
        Public active, toHistory, misc_log1, misc_log2, misc_log3, remake, rework, Associate, char900, reject As Boolean
        Public CreateDate, ModifyDate As Date

        Public Shared Function Create(code As CabineTRACKData.ErrorCode, msg As String) As Station
            ' All fields other than the code and message keep their defaults; a call with Success
            ' yields a reply that is not Failed yet carries a message.
            Return New Station With {.ErrCode = code, .ErrMsg = msg}
        End Function

        Public ReadOnly Property Failed As Boolean
            Get
                Return ErrCode <> CabineTRACKData.ErrorCode.Success
            End Get
        End Property
    End Class

    <Serializable()>
    Public Class WhyReworkRecord
        Public Why, Description As String
    End Class

    <Serializable()>
    Public Class WhyReworkResult
        Public ErrCode As CabineTRACKData.ErrorCode
        Public ErrMsg As String
        Public Records As WhyReworkRecord()

        Public Shared Function Create() As WhyReworkResult
            ' ErrCode is Success and Records is Nothing until the caller fills them, so a reader
            ' must allow for Records being Nothing.
            Return New WhyReworkResult
        End Function

        Public Shared Function Create(code As CabineTRACKData.ErrorCode, msg As String) As WhyReworkResult
            Return New WhyReworkResult With {.ErrCode = code, .ErrMsg = msg}
        End Function
    End Class

    <Serializable()>
    Public Class InspectdrRecord
        Public ErrCode As CabineTRACKData.ErrorCode
        Public ErrMsg As String
        Public insp_code, shop_user, valid_stn As String

        Public Shared Function Create(code As CabineTRACKData.ErrorCode, msg As String) As InspectdrRecord
            ' In the error form, insp_code, shop_user and valid_stn stay Nothing.
            Return New InspectdrRecord With {.ErrCode = code, .ErrMsg = msg}
        End Function
    End Class

End Namespace
