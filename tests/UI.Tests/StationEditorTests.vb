Imports CabineTRACK_UI
Imports CabineTRACKCoreLibrary

''' <summary>
''' Tools > Edit Stations: frmEditStations and frmEditStation over the station table of the SQL
''' Server stand-in, which holds Alpha, Beta and Gamma at the start of each test.
''' </summary>
<TestFixture>
Public Class StationEditorTests

    ''' <summary>
    ''' Runs before each test. Clearing the table and inserting again gives every test the same
    ''' three rows.
    ''' </summary>
    <SetUp>
    Public Sub ThreeStations()
        SqlStandIn.Start()
        SqlStandIn.Exec("DELETE FROM StationConfig")
        For Each n In {1, 2, 3}
            SqlStandIn.Exec("INSERT INTO StationConfig (Name, SerialNumber, IPAddress, StationNumber, ActivationKey, LicenseKey, CreationDate) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                            {"Alpha", "Beta", "Gamma"}(n - 1), "SN" & n, "10.0.0." & n, n, "AK" & n, "LK" & n, Date.Today)
        Next
    End Sub

    Private Shared Function ShowEditor() As frmEditStations
        Dim frm As New frmEditStations()
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    Private Shared Function Names(frm As frmEditStations) As String
        ' Item text is the station name, read in display order.
        Return String.Join(",", frm.StationsListView.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
    End Function

    Private Shared Sub SelectRow(frm As frmEditStations, index As Integer)
        ' Selecting fires the list's selection change, and DoEvents lets the button states update
        ' before they are asserted.
        frm.StationsListView.Items(index).Selected = True
        Application.DoEvents()
    End Sub

    <Test>
    Public Sub TheListFollowsTheSavedOrderAndAMoveIsSavedForTheGrid()
        ' Gamma and Alpha come in the saved order and the unlisted Beta is appended, giving
        ' "Gamma,Alpha,Beta".
        CabineTRACK_UI.My.Settings.StationOrder = "Gamma,Alpha"
        Dim frm = ShowEditor()
        Assert.That(Names(frm), [Is].EqualTo("Gamma,Alpha,Beta"))
        SelectRow(frm, 0)
        Assert.That({frm.MoveUpButton.Enabled, frm.MoveDownButton.Enabled, frm.EditButton.Enabled}, [Is].EqualTo({False, True, True}))
        ' Clears the first selection so that only row 2 is selected.
        frm.StationsListView.SelectedItems.Clear()
        SelectRow(frm, 2)
        Assert.That({frm.MoveUpButton.Enabled, frm.MoveDownButton.Enabled}, [Is].EqualTo({True, False}))
        ' Alpha, at index 2, swaps with Beta above it.
        frm.MoveUpButton.PerformClick()
        Assert.That(Names(frm), [Is].EqualTo("Gamma,Beta,Alpha"))
        frm.Close()
        ' Closing is expected to mark the editor dirty and write the new order to StationOrder,
        ' where the main grid reads it.
        Assert.That(frm.IsDirty)
        Assert.That(CabineTRACK_UI.My.Settings.StationOrder, [Is].EqualTo("Gamma,Beta,Alpha"))
    End Sub

    <Test>
    Public Sub DeleteIsRefusedAndTheStationStays()
        Dim frm = ShowEditor()
        SelectRow(frm, 0)
        Dim caption As String = Nothing
        ' Deleting is expected to raise a modal message box. The timer records its caption and
        ' closes it so that PerformClick can return.
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    ' Any modal form other than the editor is taken to be the
                                    ' message box.
                                    Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f IsNot frm AndAlso f.Modal)
                                    If box IsNot Nothing Then caption = box.Text : box.Close()
                                End Sub
        closer.Start()
        frm.DeleteButton.PerformClick()
        closer.Dispose()
        frm.Close()
        Assert.That(caption, [Is].EqualTo("Delete Station"))
        ' Still three rows, so the refusal deleted nothing.
        Assert.That(SqlStandIn.Scalar("SELECT COUNT(*) FROM StationConfig"), [Is].EqualTo(3))
    End Sub

    <Test>
    Public Sub TheStationDialogShowsTheStationAndTheLicenceCheckKeepsOkDisabled()
        Dim stations = DBManager.GetInstance().GetStationList()
        ' stations(1) is expected to be Beta, and the whole list goes to the dialog along with it.
        Using dlg As New frmEditStation(stations(1), stations)
            dlg.Show()
            Application.DoEvents()
            Assert.That(dlg.Text, [Is].EqualTo("Edit Station Details"))
            Assert.That({dlg.StationNameBox.Text, dlg.SerialNumberBox.Text, dlg.LicenseKeyBox.Text, dlg.ActivationKeyBox.Text}, [Is].EqualTo({"Beta", "SN2", "LK2", "AK2"}))
            Assert.That(dlg.StationNameBox.Enabled, [Is].False)
            ' Builds an activation key from Beta's name and licence key. Even so, OK is expected
            ' to stay disabled.
            dlg.ActivationKeyBox.Text = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Beta|LK2"))
            Assert.That(dlg.OkButton.Enabled, [Is].False)
        End Using
    End Sub

    <Test>
    Public Sub TheNameRuleTakesAGoodNameAndRefusesABadOne()
        ' Reads the private shared NameRegex through reflection, so the rule under test is the
        ' dialog's own pattern.
        Dim pattern = CStr(GetType(frmEditStation).GetField("NameRegex", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
        Dim validator As New NorthernApex.Windows.Forms.FormValidator()
        Dim box As New TextBox()
        ' With "Press_2-B" given here the validator reports valid. Setting a name that starts with
        ' a digit makes it invalid.
        NorthernApex.Windows.Forms.ValidateControlValue.AddRegexRule(validator, box, "Press_2-B", pattern, False)
        Assert.That(validator.IsValid, [Is].True)
        box.Text = "2Press"
        Assert.That(validator.IsValid, [Is].False)
    End Sub

    ''' <summary>What frmEditStation's AssignData builds: the name, the serial box's text (the stored serial) and the two keys.</summary>
    Private Shared Function FromTheDialog(name As String, serial As String, key As String) As StationMaster
        ' The serial is passed through as given, and both keys share the suffix with different
        ' prefixes.
        Return New StationMaster With {.Name = name, .SerialNumber = serial, .ActivationKey = "AK-" & key, .LicenseKey = "LK-" & key}
    End Function

    <Test>
    Public Sub AnEditSavedThroughModStationChangesThatRowAloneAndKeepsItsNumberAndToken()
        ' A token with no token time: the update writes that unset time back as NULL.
        SqlStandIn.Exec("UPDATE StationConfig SET AuthToken = 'token-2' WHERE Name = 'Beta'")
        ' An extra row with an empty serial and no address, number or token. The update must leave
        ' it alone.
        SqlStandIn.Exec("INSERT INTO StationConfig (Name, SerialNumber, ActivationKey, LicenseKey, CreationDate) VALUES ('New', '', 'AK0', 'LK0', @p0)", Date.Today)
        ' Beta under its stored serial SN2, carrying only new keys.
        Dim stn = FromTheDialog("Beta", "SN2", "edited")
        Assert.That(modStation.UpdateStation(DBManager.GetInstance(), stn))
        ' The editor's list shows what the object now holds.
        Assert.That({stn.SerialNumber, stn.IPAddress, CStr(stn.StationNumber)}, [Is].EqualTo({"SN2", "10.0.0.2", "2"}))
        ' Beta keeps station number 2 and its token while taking the edited licence key.
        Assert.That(SqlStandIn.Scalar("SELECT COUNT(*) FROM StationConfig WHERE Name = 'Beta' AND StationNumber = 2 AND AuthToken = 'token-2' AND LicenseKey = 'LK-edited'"), [Is].EqualTo(1))
        ' The other three rows, including New, still have no token, so the update touched Beta's
        ' row alone.
        Assert.That(SqlStandIn.Scalar("SELECT COUNT(*) FROM StationConfig WHERE AuthToken IS NULL AND LicenseKey IN ('LK0', 'LK1', 'LK3')"), [Is].EqualTo(3))
    End Sub

    <Test>
    Public Sub AStationAddedThroughModStationHasACreationDateAndIsListedByTheEditorAndTheCore()
        ' An empty serial, as the dialog gives for a new station.
        Assert.That(modStation.AddStation(DBManager.GetInstance(), FromTheDialog("Delta", "", "new")))
        ' AddStation has to set CreationDate itself, to within a minute of now.
        Assert.That(CDate(SqlStandIn.Scalar("SELECT CreationDate FROM StationConfig WHERE Name = 'Delta'")), [Is].EqualTo(Date.Now).Within(TimeSpan.FromMinutes(1)))
        Assert.That(SqlStandIn.Scalar("SELECT AuthTimestamp FROM StationConfig WHERE Name = 'Delta'"), [Is].EqualTo(DBNull.Value))
        Assert.That(DBManager.GetInstance().GetStationList().Select(Function(s) s.Name), Has.Member("Delta"))
        ' Points the Core assembly's own DBManager at the same database.
        SqlStandIn.PointTheCoreAtIt(GetType(CabineTRACK_Core.DBManager).Assembly)
        ' On a new thread: the Core's connections enlist in an ambient transaction that Mono's WCF may leave on this
        ' one, or on a pool thread that opened a test Core.
        Dim core As List(Of StationMaster) = Nothing
        Dim reader As New Threading.Thread(Sub() core = New CabineTRACK_Core.DBManager().GetStationList())
        ' Join waits for the read, so core is filled before the assertion.
        reader.Start() : reader.Join()
        ' The Core lists all four stations in any order. New is absent because SetUp reset the
        ' table.
        Assert.That(core.Select(Function(s) s.Name), [Is].EquivalentTo({"Alpha", "Beta", "Gamma", "Delta"}))
    End Sub

End Class
