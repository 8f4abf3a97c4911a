Imports System.ServiceModel
Imports CabineTRACKCoreLibrary
Imports RenleTro.CabineTRACK.Omega
Imports CoreData = CabineTRACK_Core.CabineTRACKData
Imports ErrorCode = RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode

''' <summary>The station calls of CabineTRACKData, through the real service over basicHttp on localhost, against the SQL Server stand-in.</summary>
<TestFixture>
Public Class StationCallsTests
    ''' <summary>
    ''' This is the Core's own data address. When another fixture's Core already serves it, Open
    ''' fails below and the tests use that service instead.
    ''' </summary>
    Private Const Address As String = "http://localhost:18732/CabineTRACKData"
    Private Const Token As String = "token-st1"
    ''' <summary>
    ''' The fixed scan time of the daily record. Observation tests add or subtract an hour to put an
    ''' observation after or before it.
    ''' </summary>
    Private Const Scanned As Date = #2026-01-01 08:00:00#
    Private Host As ServiceHost
    Private Svc As ICabineTRACKData

    <OneTimeSetUp>
    Public Sub StartService()
        SqlStandIn.Start()
        ' The data service's database logins take their server, user and password from these
        ' settings.
        SqlStandIn.PointTheCoreAtIt(GetType(CoreData).Assembly)
        Host = New ServiceHost(GetType(CoreData))
        ' An endpoint is added only when the configuration gave the host none.
        If Host.Description.Endpoints.Count = 0 Then Host.AddServiceEndpoint(GetType(ICabineTRACKData), New BasicHttpBinding(), Address)
        Try
            Host.Open()
        Catch ex As Net.HttpListenerException
            Host = Nothing ' the Core started by another fixture already serves this address
        End Try
        Svc = New ChannelFactory(Of ICabineTRACKData)(New BasicHttpBinding(), Address).CreateChannel()
    End Sub

    <OneTimeTearDown>
    Public Sub StopService()
        ' Abort is used rather than Close, so a faulted channel cannot throw during teardown.
        CType(Svc, ICommunicationObject).Abort()
        If Host IsNot Nothing Then Host.Close()
    End Sub

    <SetUp>
    Public Sub PutRows()
        ' Clears first, so rows left behind by an interrupted run do not double up.
        ClearRows()
        For Each n In {1, 2}
            ' Adds Test1 and Test2 with serials SN-T1 and SN-T2, station numbers 1 and 2, and
            ' tokens token-st1 and token-st2. Token refers to station 1.
            SqlStandIn.Exec("INSERT INTO StationConfig (Name, SerialNumber, IPAddress, StationNumber, AuthToken, AuthTimestamp, ActivationKey, LicenseKey, CreationDate) VALUES (@p0, @p1, '127.0.0.1', @p2, @p3, @p4, 'key', 'licence', @p4)",
                            "Test" & n, "SN-T" & n, n, "token-st" & n, Date.Now)
        Next
        ' Station 7 is read back by StationLogOn as StationNum 7, misc_int1 1 and CreateTime 3.
        ' The act and char900 text fields come back as booleans.
        SqlStandIn.Exec("INSERT INTO tStation (Num, Name, Mint1, Mint2, createtime, modifytime, act, char900) VALUES (7, 'Press', 1, 2, 3, 4, 'True', 'False')")
        ' One daily record at cart 1, section 2, slot 3. This matches the tSpaceAvailable row,
        ' which an accepted Exit fills with tag TID1.
        SqlStandIn.Exec("INSERT INTO tDailyRecord (bar_code, tag_id, visualind, raised_panel_drawers, comp_type, char900, scan_date, cartno, sectionno, slotno) VALUES ('BC1', 'TID1', '', 'False', 'False', 'False', @p0, 1, 2, 3)", Scanned)
        SqlStandIn.Exec("INSERT INTO tSpaceAvailable (cartno, sectionno, slotno) VALUES (1, 2, 3)")
        ' The codes are stored in lower case, and the reason-table test expects them back in upper
        ' case.
        SqlStandIn.Exec("INSERT INTO tWhyReason (Why, Description) VALUES ('ab', 'Scratched'), ('cd', 'Wrong size')")
    End Sub

    <TearDown>
    Public Sub ClearRows()
        ' Deletes only SN-T rows, so the stations the other fixture relies on stay.
        SqlStandIn.Exec("DELETE FROM StationConfig WHERE SerialNumber LIKE 'SN-T%'")
        ' Also empties the tables the service writes to, so each test's counts start from 0.
        For Each table In {"tStation", "tDailyRecord", "tSpaceAvailable", "tWhyReason", "tPostCount", "tInterfaceBarcode", "tInterfaceReason"}
            SqlStandIn.Exec("DELETE FROM " & table)
        Next
    End Sub

    Private Shared Function Count(table As String) As Integer
        Return CInt(SqlStandIn.Scalar("SELECT COUNT(*) FROM " & table))
    End Function

    Private Shared Function Observation(tid As String, type As TagObservationType, time As Date) As TagObservation
        ' Fixes StationNumber at -1 and ReasonCode at 4. The tid value goes into SerializedTID,
        ' and the tests pass either a tag or a bar code there.
        Return New TagObservation With {.StationNumber = -1, .SerializedTID = tid, .ObsType = type, .Timestamp = time, .visualind = "", .ReasonCode = 4}
    End Function

    <Test>
    Public Sub GetVersion_IsTheCoresAssemblyVersion()
        Assert.That(Svc.GetVersion(), [Is].EqualTo(GetType(CoreData).Assembly.GetName().Version.ToString()))
    End Sub

    <Test>
    Public Sub SetStationStatus_RepliesAndRaisesTheStatus_UnknownTokenIsRefused()
        Dim heard As StationStatus = Nothing
        ' The event is shared, so the handler is removed in Finally to keep it from seeing other
        ' tests' calls.
        Dim handler As CoreData.ClientStatusUpdatedDelegate = Sub(m, s) heard = s
        AddHandler CoreData.ClientStatusUpdated, handler
        Try
            ' Passes an uptime of 5 minutes and the flags True, False, True. The raised status
            ' must come back enabled, not running, with its reader online.
            Dim reply = Svc.SetStationStatus(Token, TimeSpan.FromMinutes(5), True, False, True)
            Assert.That(reply.ErrCode, [Is].EqualTo(ErrorCode.Success))
            Assert.That(reply.AuthToken, [Is].EqualTo(Token))
            Assert.That(reply.StationNumber, [Is].EqualTo(1))
            ' CurrentTime is compared with UTC now, within one minute.
            Assert.That(reply.CurrentTime, [Is].EqualTo(Date.UtcNow).Within(TimeSpan.FromMinutes(1)))
            Assert.That(heard.IsEnabled AndAlso Not heard.IsRunning AndAlso heard.ReaderIsOnLine)
        Finally
            RemoveHandler CoreData.ClientStatusUpdated, handler
        End Try
        Assert.That(Svc.SetStationStatus("no-such-token", TimeSpan.Zero, True, True, True).ErrCode, [Is].EqualTo(ErrorCode.NoStationAuthentication))
    End Sub

    <Test>
    Public Sub StationLogOn_ReturnsTheStationAndSetsTheNumber_UnknownNumberGivesAnErrorStation()
        Dim changed As StationMaster = Nothing
        Dim handler As CoreData.ClientStationNumberChangeDelegate = Sub(m) changed = m
        AddHandler CoreData.ClientStationNumberChange, handler
        Try
            ' Logs station 1 on as station number 7. That is the tStation row, and the new number
            ' is written back to its StationConfig row.
            Dim stn = Svc.StationLogOn(Token, 7)
            Assert.That(stn.ErrCode, [Is].EqualTo(ErrorCode.Success))
            Assert.That({stn.StationNum, stn.misc_int1, stn.CreateTime}, [Is].EqualTo({7, 1, 3}))
            Assert.That(stn.Name = "Press" AndAlso stn.active AndAlso Not stn.char900)
            Assert.That(changed.StationNumber, [Is].EqualTo(7))
            Assert.That(SqlStandIn.Scalar("SELECT StationNumber FROM StationConfig WHERE AuthToken = @p0", Token), [Is].EqualTo(7))
        Finally
            RemoveHandler CoreData.ClientStationNumberChange, handler
        End Try
        ' There is no tStation row 99, so the reply is a station object that carries only an error
        ' code.
        Dim unknown = Svc.StationLogOn(Token, 99)
        Assert.That(unknown.ErrCode, [Is].EqualTo(ErrorCode.No_Record_Found))
    End Sub

    <Test>
    Public Sub StationLogOff_RepliesWithTheTokenAndClearsTheNumber()
        Dim changed As StationMaster = Nothing
        Dim handler As CoreData.ClientStationNumberChangeDelegate = Sub(m) changed = m
        AddHandler CoreData.ClientStationNumberChange, handler
        Try
            Dim reply = Svc.StationLogOff(Token)
            Assert.That(reply.ErrCode, [Is].EqualTo(ErrorCode.Success))
            Assert.That(reply.AuthToken, [Is].EqualTo(Token))
            ' The reply and the station that the Core takes from the event carry the cleared number.
            Assert.That({reply.StationNumber, changed.StationNumber}, [Is].EqualTo({0, 0}))
        Finally
            RemoveHandler CoreData.ClientStationNumberChange, handler
        End Try
        Assert.That(SqlStandIn.Scalar("SELECT StationNumber FROM StationConfig WHERE SerialNumber = 'SN-T1'"), [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub AuthenticateStation_AKnownKeyReachesTheLicenceCheckAndGetsNoToken_AnUnknownKeyFails()
        ' The licence reader yields no activation code, so the known station's key fails the comparison.
        Dim known = Svc.AuthenticateStation("key")
        ' The leading space is part of the expected message.
        Assert.That(known.ErrMsg, [Is].EqualTo(" Serial Number Already Registered."))
        Assert.That(known.AuthToken, [Is].Null.Or.Empty)
        ' A failed authentication leaves the stored token as it was.
        Assert.That(SqlStandIn.Scalar("SELECT AuthToken FROM StationConfig WHERE SerialNumber = 'SN-T1'"), [Is].EqualTo(Token))
        Assert.That(Svc.AuthenticateStation("no-such-key").ErrCode, [Is].EqualTo(ErrorCode.AuthenticationFailure))
    End Sub

    <Test>
    Public Sub StationDisconnect_ClearsTheTokenAndReportsTheStationOffline()
        Dim online As Boolean? = Nothing
        Dim handler As CoreData.ClientConnectionChangeDelegate = Sub(m, isOn) online = isOn
        AddHandler CoreData.ClientConnectionChange, handler
        Try
            ' Disconnecting empties the token in the reply, sets the column to NULL, and raises
            ' the connection event with False.
            Dim reply = Svc.StationDisconnect(Token)
            Assert.That(reply.ErrCode, [Is].EqualTo(ErrorCode.Success))
            Assert.That(reply.AuthToken, [Is].Empty)
            Assert.That(online, [Is].False)
        Finally
            RemoveHandler CoreData.ClientConnectionChange, handler
        End Try
        Assert.That(SqlStandIn.Scalar("SELECT AuthToken FROM StationConfig WHERE SerialNumber = 'SN-T1'"), [Is].EqualTo(DBNull.Value))
    End Sub

    <Test>
    Public Sub GetWhyReasonCodeTable_ReturnsEveryReasonUpperCased()
        Dim result = Svc.GetWhyReasonCodeTable(Token)
        ' The records come back in the order the rows were inserted, with Why upper-cased.
        Assert.That(result.Records.Select(Function(r) r.Why & "=" & r.Description), [Is].EqualTo({"AB=Scratched", "CD=Wrong size"}))
    End Sub

    <Test>
    Public Sub GetDailyRecord_ReadsTheRecord_UnknownBarcodeIsNotFound()
        Dim rec = Svc.GetDailyRecord(Token, "BC1", "")
        Assert.That(rec.ErrCode, [Is].EqualTo(ErrorCode.Success))
        ' slotno is turned into a string so that both values in the array compare as strings.
        Assert.That({rec.tag_id, CStr(rec.slotno)}, [Is].EqualTo({"TID1", "3"}))
        Assert.That(rec.Scan_Date, [Is].EqualTo(Scanned))
        Assert.That(Svc.GetDailyRecord(Token, "NOPE", "").ErrCode, [Is].EqualTo(ErrorCode.GDO_ORDER_NOT_FOUND))
    End Sub

    <Test>
    Public Sub LogTagObservation_ErrorReplies()
        ' An unknown token is refused before the observation itself is looked at.
        Assert.That(Svc.LogTagObservation("no-such-token", Observation("TID1", TagObservationType.Exit, Scanned)).ErrCode, [Is].EqualTo(ErrorCode.NoStationAuthentication))
        ' The bar code finds the record, whose tag is another one.
        Assert.That(Svc.LogTagObservation(Token, Observation("BC1", TagObservationType.Enter, Scanned)).ErrCode, [Is].EqualTo(ErrorCode.TagScannedInvalidTime))
        ' A tag with no daily record is refused with the same code. Neither refusal writes an
        ' interface bar-code row.
        Assert.That(Svc.LogTagObservation(Token, Observation("NO-TAG", TagObservationType.Exit, Scanned)).ErrCode, [Is].EqualTo(ErrorCode.TagScannedInvalidTime))
        Assert.That(Count("tInterfaceBarcode"), [Is].EqualTo(0))
    End Sub

    ' An accepted observation commits its SQL phase; the legacy ODBC phase after it cannot connect.
    Private Sub LogAccepted(type As TagObservationType, time As Date)
        Try
            ' A FaultException is swallowed here. The tests check only the tables the committed
            ' SQL phase wrote.
            Svc.LogTagObservation(Token, Observation("TID1", type, time))
        Catch ex As FaultException
        End Try
    End Sub

    <Test>
    Public Sub LogTagObservation_FlippedWritesThePostCount_NotFlippedDoesNot()
        ' An Exit one hour after the scan writes one post count and one interface bar code, but no
        ' reason. It also fills slot 3 with the tag.
        LogAccepted(TagObservationType.Exit, Scanned.AddHours(1))
        Assert.That({Count("tPostCount"), Count("tInterfaceBarcode"), Count("tInterfaceReason")}, [Is].EqualTo({1, 1, 0}))
        Assert.That(SqlStandIn.Scalar("SELECT tag_id FROM tSpaceAvailable WHERE slotno = 3"), [Is].EqualTo("TID1"))
        ' An Exit one hour before the scan leaves the post count at 1.
        LogAccepted(TagObservationType.Exit, Scanned.AddHours(-1))
        Assert.That(Count("tPostCount"), [Is].EqualTo(1))
    End Sub

    <Test>
    Public Sub LogTagObservation_LotSweepAndEnterAlsoWriteTheReason()
        For Each type In {TagObservationType.LotException, TagObservationType.SweepEntered, TagObservationType.Enter}
            ' The reason table is cleared on each pass, so each type has to write exactly one row
            ' of its own.
            SqlStandIn.Exec("DELETE FROM tInterfaceReason")
            LogAccepted(type, Scanned)
            Assert.That(Count("tInterfaceReason"), [Is].EqualTo(1), type.ToString())
        Next
    End Sub

    <Test>
    Public Sub LogTagObservation_AFailedStepRollsBackTheTransaction()
        ' Without the space row a step fails with DltError. Neither a post count nor an interface
        ' bar code is left behind, which shows the earlier writes were rolled back.
        SqlStandIn.Exec("DELETE FROM tSpaceAvailable")
        Dim reply = Svc.LogTagObservation(Token, Observation("TID1", TagObservationType.Exit, Scanned.AddHours(1)))
        Assert.That(reply.ErrCode, [Is].EqualTo(ErrorCode.DltError))
        Assert.That(Count("tPostCount") + Count("tInterfaceBarcode"), [Is].EqualTo(0))
    End Sub

    <Test>
    Public Sub LogTagObservation_ADatabaseLostBeforeTheWritePhaseGivesItsErrorReply()
        ' The observation is read and accepted, then the database refuses the write phase's login.
        Dim handler As CoreData.ClientTransactionReceivedDelegate = Sub(m, t) SqlStandIn.PointTheCoreAtIt(GetType(CoreData).Assembly, "wrong")
        AddHandler CoreData.ClientTransactionReceived, handler
        Try
            For Each type In {TagObservationType.Exit, TagObservationType.Enter}
                Assert.That(Svc.LogTagObservation(Token, Observation("TID1", type, Scanned.AddHours(1))).ErrCode, [Is].EqualTo(ErrorCode.DBIsNothing), type.ToString())
            Next
        Finally
            RemoveHandler CoreData.ClientTransactionReceived, handler
            ' Restores the right password for the tests that follow.
            SqlStandIn.PointTheCoreAtIt(GetType(CoreData).Assembly)
        End Try
        ' Neither refused write left a post count.
        Assert.That(Count("tPostCount"), [Is].EqualTo(0))
    End Sub
End Class
