' Shows the stations from the database in a list, ordered by a comma-separated list of station
' names kept in the user settings, and lets the user edit, add and reorder them through buttons, a
' context menu and keys. Edits and additions go through the frmEditStation dialog and modStation,
' which write to the database, and then set mStnConfigChanged. Reordering only moves list rows;
' the row order is written back to the settings when the form closes, which sets
' mStnViewOrderChanged. Deleting only shows a message. After each change,
' ConfigureKeyFunctionButtons re-enables the buttons to match the selection.
Imports CabineTRACKCoreLibrary

Public Class frmEditStations

    ''' <summary>
    ''' Database access, set in OnLoad; it is Nothing until the form has loaded.
    ''' </summary>
    Private mDBManager As DBManager
    ''' <summary>
    ''' Set after a successful edit or addition and cleared on load.
    ''' </summary>
    Private mStnConfigChanged As Boolean
    ''' <summary>
    ''' Set only by SaveViewOrder. That runs in OnFormClosed, so this flag can only be True after
    ''' the form has closed.
    ''' </summary>
    Private mStnViewOrderChanged As Boolean

    ''' <summary>
    ''' Mouse position from MouseDown, kept because the Click event carries no coordinates for the
    ''' hit test.
    ''' </summary>
    Private mSelectedItemX As Integer
    Private mSelectedItemY As Integer

    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#Region " Properties "

    Public ReadOnly Property StnConfigChanged() As Boolean
        Get
            Return mStnConfigChanged
        End Get
    End Property

    Public ReadOnly Property StnViewOrderChanged() As Boolean
        Get
            Return mStnViewOrderChanged
        End Get
    End Property

    Public ReadOnly Property IsDirty() As Boolean
        Get
            ' True when either the station data or the saved row order changed.
            Return mStnConfigChanged Or mStnViewOrderChanged
        End Get
    End Property

#End Region
#Region " Event Overrides "

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' The flags are reset before the list is filled, so each load starts clean.
        Me.mDBManager = DBManager.GetInstance()
        Me.mStnConfigChanged = False
        Me.mStnViewOrderChanged = False
        Me.PopulateStations()
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As System.Windows.Forms.FormClosedEventArgs)
        ' The order is saved after the base handler runs, whatever closed the form: the Close
        ' button or the window's own close box.
        MyBase.OnFormClosed(e)
        Dim SaveOK As Boolean = Me.SaveViewOrder
    End Sub

#End Region
#Region " Station Grid Events "

    Private Sub StationsListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StationsListView.SelectedIndexChanged
        Me.ConfigureKeyFunctionButtons()
    End Sub

    Private Sub StationsListView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles StationsListView.MouseDown
        Me.mSelectedItemX = e.X
        Me.mSelectedItemY = e.Y
    End Sub

    Private Sub StationsListView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles StationsListView.Click
        ' The click starts an edit; EditItem returns False on its own when no row is selected.
        Dim Hti As ListViewHitTestInfo = Me.StationsListView.HitTest(Me.mSelectedItemX, Me.mSelectedItemY)
        If Not (Hti Is Nothing) Then
            Dim OK As Boolean = Me.EditItem
        End If
    End Sub

    Private Sub StationsListView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles StationsListView.KeyDown
        Dim SelKey As Keys = e.KeyCode
        ' Enter edits, Insert adds, Delete deletes, Backspace moves up, Tab moves down. With Ctrl
        ' held, Backspace and Tab are left to the default handling.
        Select Case SelKey
            Case Keys.Enter
                Me.EditItem()
                e.SuppressKeyPress = True
            Case Keys.Insert
                Dim OK As Boolean = Me.NewItem
            Case Keys.Delete
                Dim OK As Boolean = Me.DeleteItem
            Case Keys.Back
                If (e.Modifiers And Keys.Control) <> Keys.Control Then
                    Dim OK As Boolean = Me.MoveItemUp
                    e.SuppressKeyPress = True
                End If
            Case Keys.Tab
                If (e.Modifiers And Keys.Control) <> Keys.Control Then
                    Dim OK As Boolean = Me.MoveItemDown
                    e.SuppressKeyPress = True
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Tab is a dialog key: the list asks for it as input, or it would move the focus instead.
    ''' </summary>
    Private Sub StationsListView_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles StationsListView.PreviewKeyDown
        ' Ctrl+Tab stays a dialog key, matching the KeyDown branch that ignores it.
        If e.KeyCode = Keys.Tab AndAlso Not e.Control Then e.IsInputKey = True
    End Sub

#End Region
#Region " Button Events "

    Private Sub EditButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditButton.Click
        Dim OK As Boolean = Me.EditItem
    End Sub

    Private Sub NewButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NewButton.Click
        Dim OK As Boolean = Me.NewItem
    End Sub

    Private Sub DeleteButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DeleteButton.Click
        Me.DeleteItem()
    End Sub

    Private Sub MoveUpButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MoveUpButton.Click
        Me.MoveItemUp()
    End Sub

    Private Sub MoveDownButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MoveDownButton.Click
        Dim OK As Boolean = Me.MoveItemDown
    End Sub

    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CloseButton.Click
        Me.Close()
    End Sub

#End Region
#Region " Context Menu Events "

    Private Sub StationGridMenu_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles StationGridMenu.Opening
        ' Mirrors ConfigureKeyFunctionButtons, but the move states are worked out here from the
        ' selection, and Edit copies the button's state.
        Dim SelectedItemExists As Boolean = (Me.StationsListView.SelectedItems.Count > 0)
        Me.EditMenuItem.Enabled = Me.EditButton.Enabled
        Me.NewMenuItem.Enabled = True
        Me.DeleteMenuItem.Enabled = SelectedItemExists
        Me.EnabledMenuItem.Enabled = SelectedItemExists
        Me.EnabledMenuItem.Visible = False
        If SelectedItemExists Then
            Dim currIndex As Integer = Me.StationsListView.SelectedItems(0).Index
            ' With three rows: at index 0 only Down is enabled; at index 2 only Up is.
            Me.MoveUpMenuItem.Enabled = (currIndex > 0)
            Me.MoveDownMenuItem.Enabled = (currIndex < Me.StationsListView.Items.Count - 1)
        Else
            Me.MoveUpMenuItem.Enabled = False
            Me.MoveDownMenuItem.Enabled = False
        End If
    End Sub

    Private Sub EditMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditMenuItem.Click
        Dim OK As Boolean = Me.EditItem
    End Sub

    Private Sub NewMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NewMenuItem.Click
        Dim OK As Boolean = Me.NewItem
    End Sub

    Private Sub DeleteMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles DeleteMenuItem.Click
        Dim OK As Boolean = Me.DeleteItem
    End Sub

    Private Sub MoveUpMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MoveUpMenuItem.Click
        Dim OK As Boolean = Me.MoveItemUp
    End Sub

    Private Sub MoveDownMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MoveDownMenuItem.Click
        Dim OK As Boolean = Me.MoveItemDown
    End Sub

#End Region
#Region " Private Methods "

    ''' <summary>
    ''' Puts the named stations first, then the rest. Example: setting "B,A" and database order
    ''' A,B,C gives rows B, A, C. A saved name with no matching station is skipped. A repeated name
    ''' matches nothing the second time because the station was already removed.
    ''' </summary>
    Private Sub PopulateStations()

        Dim Stations As List(Of StationMaster) = mDBManager.GetStationList()

        Dim stnViewOrder As String = My.Settings.StationOrder
        Dim stnViewOrderLst As List(Of String)
        stnViewOrderLst = New List(Of String)(stnViewOrder.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))
        For Each si As String In stnViewOrderLst
            For Each station As StationMaster In Stations
                If station.Name = si Then
                    ' Removing from the list being enumerated is only valid because Exit For
                    ' leaves that loop at once; it also stops the station from being added again
                    ' below.
                    Dim Removed As Boolean = Stations.Remove(station)
                    Me.StationsListView.Items.Add(CreateStationItem(station))
                    Exit For
                End If
            Next
        Next

        ' Stations that are not in the saved order go after the ordered ones, in the order
        ' GetStationList returns them.
        For Each station As StationMaster In Stations
            Dim stnItem As ListViewItem = Me.StationsListView.Items.Add(CreateStationItem(station))
        Next

        Me.ConfigureKeyFunctionButtons()

    End Sub

    ''' <summary>
    ''' The columns are Name, Serial number, IP address and Station number. The Tag holds the
    ''' station object, which DeleteItem and SaveViewOrder read back.
    ''' </summary>
    Private Function CreateStationItem(ByVal stn As StationMaster) As ListViewItem

        Dim subItems() As String = {stn.Name, stn.SerialNumber, stn.IPAddress, CStr(stn.StationNumber)}

        Dim stnItem As New ListViewItem(subItems)

        stnItem.Tag = stn

        Return stnItem

    End Function

    ''' <summary>
    ''' New is always enabled. Edit and Delete need a selection. Up needs the selected row not to be
    ''' the first, and Down needs it not to be the last.
    ''' </summary>
    Private Sub ConfigureKeyFunctionButtons()
        Dim ItemSelected As Boolean = (Me.StationsListView.SelectedItems.Count > 0)
        Me.EditButton.Enabled = ItemSelected
        Me.NewButton.Enabled = True
        Me.DeleteButton.Enabled = ItemSelected
        If ItemSelected Then
            Me.MoveUpButton.Enabled = (Me.StationsListView.SelectedItems(0).Index > 0)
            Me.MoveDownButton.Enabled = (Me.StationsListView.SelectedItems(0).Index < Me.StationsListView.Items.Count - 1)
        Else
            Me.MoveUpButton.Enabled = False
            Me.MoveDownButton.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The station is fetched from the database by the name in column 0, not taken from the Tag.
    ''' The row's text and Tag change only when the dialog returns OK and UpdateStation succeeds;
    ''' otherwise the result is False and the row is unchanged.
    ''' </summary>
    Private Function EditItem() As Boolean

        If Me.StationsListView.SelectedItems.Count = 0 Then
            Return False
        End If

        Dim itm As ListViewItem = Me.StationsListView.SelectedItems(0)
        Dim Success As Boolean
        Dim stn As StationMaster
        Dim StationName As String = itm.SubItems(0).Text
        stn = Me.GetStationByName(StationName)

        If stn Is Nothing Then
            Return False
        End If

        Success = False

        Using dialog As New frmEditStation(stn, Me.mDBManager.GetStationList())
            If dialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                stn = dialog.StnMaster
                If modStation.UpdateStation(Me.mDBManager, stn) Then
                    itm.SubItems(0).Text = stn.Name
                    itm.Tag = stn
                    itm.ForeColor = SystemColors.WindowText
                    itm.BackColor = SystemColors.Window
                    ' Nothing makes the row use the list's own font again, and the two lines above
                    ' restore the default colours.
                    itm.Font = Nothing
                    itm.SubItems(1).Text = stn.SerialNumber
                    itm.SubItems(2).Text = stn.IPAddress
                    itm.SubItems(3).Text = stn.StationNumber.ToString
                    Me.mStnConfigChanged = True
                    Me.ConfigureKeyFunctionButtons()
                    Success = True
                End If
            End If
        End Using

        Return Success

    End Function

    ''' <summary>
    ''' Nothing tells the dialog there is no existing station. On success the new row goes at the
    ''' end, since inserting at Count appends, and is then selected. Its name joins the saved order
    ''' when the form closes.
    ''' </summary>
    Private Function NewItem() As Boolean

        Dim Success As Boolean = False

        Using dialog As New frmEditStation(Nothing, Me.mDBManager.GetStationList())

            dialog.ShowDialog()

            If dialog.DialogResult = Windows.Forms.DialogResult.OK Then

                Dim stn As StationMaster = dialog.StnMaster

                If modStation.AddStation(Me.mDBManager, stn) Then
                    Dim station As ListViewItem = CreateStationItem(stn)
                    Dim NewIndex As Integer = Me.StationsListView.Items.Count
                    Me.StationsListView.Items.Insert(NewIndex, station)
                    Me.EnsureVisible(NewIndex)
                    Me.mStnConfigChanged = True
                    Me.ConfigureKeyFunctionButtons()
                    Success = True
                End If

            End If

        End Using

        Return Success

    End Function

    ''' <summary>
    ''' Only reports that the station cannot be deleted. It returns False in every case, and neither
    ''' the list nor the database is changed.
    ''' </summary>
    Private Function DeleteItem() As Boolean

        If Me.StationsListView.SelectedItems.Count = 0 Then
            Return False
        End If

        Dim MsgText As String
        Dim IndexToDelete As Integer = Me.StationsListView.SelectedItems(0).Index
        Dim Success As Boolean
        Dim stn As StationMaster = TryCast(Me.StationsListView.Items(IndexToDelete).Tag, StationMaster)

        If stn Is Nothing Then
            Return False
        End If

        Success = False

        'Deleting a station is not allowed
        MsgText = String.Format("Station '{0}' cannot be deleted.", stn.Name)
        If MessageBox.Show(MsgText, "Delete Station", MessageBoxButtons.OK, MessageBoxIcon.Information) = Windows.Forms.DialogResult.OK Then
        End If

        Return Success

    End Function

    ''' <summary>
    ''' Clamps the index to the last row. Example: 5 with three rows becomes 2. An empty list gives
    ''' -1 and returns early. Selecting the row raises SelectedIndexChanged, which refreshes the
    ''' buttons.
    ''' </summary>
    Private Sub EnsureVisible(ByVal IndexToCheck As Integer)

        If IndexToCheck >= Me.StationsListView.Items.Count - 1 Then
            IndexToCheck = Me.StationsListView.Items.Count - 1
        End If

        If IndexToCheck < 0 Then
            Return
        End If

        Me.StationsListView.Items(IndexToCheck).EnsureVisible()
        Me.StationsListView.Items(IndexToCheck).Selected = True
        Me.StationsListView.Items(IndexToCheck).Focused = True

    End Sub

    ''' <summary>
    ''' Returns True whenever a swap was attempted. There is no selection, or the first row is
    ''' selected, gives False.
    ''' </summary>
    Private Function MoveItemUp() As Boolean

        If Me.StationsListView.SelectedItems.Count = 0 Then
            Return False
        End If

        Dim CurrIndex As Integer = Me.StationsListView.SelectedItems(0).Index

        If CurrIndex <= 0 Then
            Return False
        End If

        Dim MoveOK As Boolean = Me.SwapItems(CurrIndex, CurrIndex - 1)
        Me.ConfigureKeyFunctionButtons()

        Return True
    End Function

    ''' <summary>
    ''' Same as MoveItemUp, but the last row cannot move down.
    ''' </summary>
    Private Function MoveItemDown() As Boolean

        If Me.StationsListView.SelectedItems.Count = 0 Then
            Return False
        End If

        Dim CurrIndex As Integer = Me.StationsListView.SelectedItems(0).Index

        If CurrIndex >= Me.StationsListView.Items.Count - 1 Then
            Return False
        End If

        Me.SwapItems(CurrIndex, CurrIndex + 1)
        Me.ConfigureKeyFunctionButtons()

        Return True
    End Function

    ''' <summary>
    ''' Negative indices are not checked here; both callers keep the indices at 0 or above.
    ''' </summary>
    Private Function SwapItems(ByVal SourceIndex As Integer, ByVal TargetIndex As Integer) As Boolean

        If SourceIndex >= Me.StationsListView.Items.Count Then
            Return False
        End If

        If TargetIndex >= Me.StationsListView.Items.Count Then
            Return False
        End If

        ' The target index is kept before the indices are sorted, so the view scrolls to where the
        ' moved row now sits.
        Dim VisibleIndex As Integer = TargetIndex
        Dim FirstItem As ListViewItem
        Dim SecondItem As ListViewItem
        Dim Swapped As Boolean

        If TargetIndex < SourceIndex Then
            Dim tmp As Integer = SourceIndex
            SourceIndex = TargetIndex
            TargetIndex = tmp
        End If

        FirstItem = Me.StationsListView.Items(SourceIndex)
        SecondItem = Me.StationsListView.Items(TargetIndex)

        Me.SuspendLayout()
        ' The higher index is removed first so the lower one still points at the right row, and
        ' the lower slot is filled first for the same reason. Example: swapping 1 and 2 removes 2,
        ' then 1, then inserts the old row 2 at 1 and the old row 1 at 2.
        Me.StationsListView.Items.RemoveAt(TargetIndex)
        Me.StationsListView.Items.RemoveAt(SourceIndex)
        Me.StationsListView.Items.Insert(SourceIndex, SecondItem)
        Me.StationsListView.Items.Insert(TargetIndex, FirstItem)
        Me.StationsListView.Items(VisibleIndex).EnsureVisible()
        Me.ResumeLayout()

        Return Swapped
    End Function

    ''' <summary>
    ''' Joins the Tag names in the current row order, for example "B,A,C". The settings are written
    ''' and saved only when this differs from the stored value, so closing without a reorder leaves
    ''' mStnViewOrderChanged False.
    ''' </summary>
    Private Function SaveViewOrder() As Boolean
        Dim SaveChanges As Boolean = False

        Dim StationNames As New List(Of String)

        Dim stnItm As ListViewItem
        Dim stn As StationMaster

        For Each stnItm In Me.StationsListView.Items
            stn = TryCast(stnItm.Tag, StationMaster)
            If Not (stn Is Nothing) Then
                StationNames.Add(stn.Name)
            End If
        Next

        Dim StnViewOrderList As String = String.Join(",", StationNames.ToArray)

        If StnViewOrderList <> My.Settings.StationOrder Then
            My.Settings.StationOrder = StnViewOrderList
            My.Settings.Save()
            Me.mStnViewOrderChanged = True
        End If

        Return SaveChanges
    End Function

    ''' <summary>
    ''' Queries the database on every call and returns the first station whose name matches. It
    ''' returns Nothing when none matches, which makes EditItem give up.
    ''' </summary>
    Private Function GetStationByName(ByVal StationName As String) As StationMaster

        Dim Stations As List(Of StationMaster) = Me.mDBManager.GetStationList()

        For Each station As StationMaster In Stations
            If station.Name = StationName Then
                Return station
            End If
        Next

        Return Nothing

    End Function

#End Region
End Class
