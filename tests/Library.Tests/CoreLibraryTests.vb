Imports CabineTRACKCoreLibrary
Imports RenleTro.CabineTRACK.Omega

Public Class CoreLibraryTests

    <Test>
    Public Sub StatusEventFlagsOnlyWhatChanged()
        ' The held status has IsOnLine, IsEnabled and IsRunning set and its reader flag left as
        ' built.
        Dim held As New StationStatus With {.IsOnLine = True, .IsEnabled = True, .IsRunning = True}
        ' A station's own report: it is on line, and here only its reader changed.
        Dim reported As New StationStatus(TimeSpan.FromMinutes(5), True, True, True)
        Dim e = StationStatusEvent.CreateStatusEvent(New StationMaster, held, reported)
        ' The report differs only in its reader flag, so only ReaderOnLineChanged is set.
        Assert.That({e.IsOnLineChanged, e.IsEnabledChanged, e.IsRunningChanged, e.ReaderOnLineChanged}, [Is].EqualTo({False, False, False, True}))
        Assert.That(e.HasStatusChanged, [Is].True)
        ' Comparing a status with itself flags no change.
        Assert.That(StationStatusEvent.CreateStatusEvent(New StationMaster, reported, reported).HasStatusChanged, [Is].False)
    End Sub

    <Test>
    Public Sub IdleCheckCopyReportsOnlyTheLostConnection()
        Dim held As New StationStatus(TimeSpan.FromHours(1), True, False, True)
        Dim idle As New StationStatus
        ' Copies every value, then clears only IsOnLine.
        idle.CopyValuesFrom(held)
        idle.IsOnLine = False
        Dim e = StationStatusEvent.CreateStatusEvent(New StationMaster, held, idle)
        ' Only the connection change is flagged, and the uptime is copied unchanged.
        Assert.That({e.IsOnLineChanged, e.IsEnabledChanged, e.IsRunningChanged, e.ReaderOnLineChanged}, [Is].EqualTo({True, False, False, False}))
        Assert.That(idle.UpTime, [Is].EqualTo(TimeSpan.FromHours(1)))
    End Sub

    <Test>
    Public Sub StationMastersCompareByValue()
        Dim a As New StationMaster With {.Name = "S1", .SerialNumber = "X1", .IPAddress = "10.0.0.1", .StationNumber = 3}
        Dim b As New StationMaster With {.Name = "S1", .SerialNumber = "X1", .IPAddress = "10.0.0.1", .StationNumber = 3}
        ' Masters with equal fields are equal under both = and <>, even though they are separate
        ' objects.
        Assert.That(a = b AndAlso Not a <> b, [Is].True)
        b.StationNumber = 4
        Assert.That(a <> b, [Is].True)
        ' A master compared with Nothing is unequal.
        Assert.That(a <> Nothing, [Is].True)
    End Sub

    <Test>
    Public Sub ErrorFormIsABadReader()
        Dim err As New StationMaster(CabineTRACKData.ErrorCode.NoStationAuthentication, "none")
        ' Both the error-code form and Nothing count as bad readers, but a default master does
        ' not.
        Assert.That({StationMaster.CheckBadReader(err), StationMaster.CheckBadReader(Nothing), StationMaster.CheckBadReader(New StationMaster)}, [Is].EqualTo({True, True, False}))
    End Sub

    <Test>
    Public Sub ErrorDescriptionSpellsOutTheCode()
        ' Underscores become spaces, and mixed-case names are split into separate words.
        Assert.That(CabineTRACKData.ErrorDescription(CabineTRACKData.ErrorCode.GDO_ORDER_NOT_FOUND), [Is].EqualTo("GDO ORDER NOT FOUND"))
        Assert.That(CabineTRACKData.ErrorDescription(CabineTRACKData.ErrorCode.NoTireRecordReceived), [Is].EqualTo("No Tire Record Received"))
    End Sub

End Class
