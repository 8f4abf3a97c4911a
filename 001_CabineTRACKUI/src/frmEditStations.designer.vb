<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditStations
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEditStations))
        Me.EditButton = New System.Windows.Forms.Button()
        Me.NewButton = New System.Windows.Forms.Button()
        Me.DeleteButton = New System.Windows.Forms.Button()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.HorizontalSplitLabel = New System.Windows.Forms.Label()
        Me.MoveDownButton = New System.Windows.Forms.Button()
        Me.StationGridMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.EditMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NewMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeleteMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Separator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.EnabledMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Separator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.MoveUpMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MoveDownMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DbErrorLabel = New System.Windows.Forms.Label()
        Me.StationsListView = New System.Windows.Forms.ListView()
        Me.NameColumn = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.SerialNumberColumn = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.IpAddressColumn = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.MoveUpButton = New System.Windows.Forms.Button()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.StationNumberColumn = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.StationGridMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'EditButton
        '
        Me.EditButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.EditButton.Location = New System.Drawing.Point(379, 20)
        Me.EditButton.Name = "btnEdit"
        Me.EditButton.Size = New System.Drawing.Size(80, 28)
        Me.EditButton.TabIndex = 3
        Me.EditButton.Text = "&Edit"
        Me.EditButton.UseVisualStyleBackColor = True
        '
        'NewButton
        '
        Me.NewButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NewButton.Location = New System.Drawing.Point(379, 86)
        Me.NewButton.Name = "btnNew"
        Me.NewButton.Size = New System.Drawing.Size(80, 28)
        Me.NewButton.TabIndex = 2
        Me.NewButton.Text = "&New"
        Me.NewButton.UseVisualStyleBackColor = True
        '
        'DeleteButton
        '
        Me.DeleteButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DeleteButton.Location = New System.Drawing.Point(379, 119)
        Me.DeleteButton.Name = "btnDelete"
        Me.DeleteButton.Size = New System.Drawing.Size(80, 28)
        Me.DeleteButton.TabIndex = 1
        Me.DeleteButton.Text = "&Delete"
        Me.DeleteButton.UseVisualStyleBackColor = True
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CloseButton.Location = New System.Drawing.Point(389, 172)
        Me.CloseButton.Name = "btnClose"
        Me.CloseButton.Size = New System.Drawing.Size(70, 28)
        Me.CloseButton.TabIndex = 4
        Me.CloseButton.Text = "&Close"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'HorizontalSplitLabel
        '
        Me.HorizontalSplitLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HorizontalSplitLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.HorizontalSplitLabel.Location = New System.Drawing.Point(0, 163)
        Me.HorizontalSplitLabel.Name = "lblHorizSplit"
        Me.HorizontalSplitLabel.Size = New System.Drawing.Size(470, 2)
        Me.HorizontalSplitLabel.TabIndex = 6
        '
        'MoveDownButton
        '
        Me.MoveDownButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MoveDownButton.Location = New System.Drawing.Point(379, 53)
        Me.MoveDownButton.Name = "btnMoveDown"
        Me.MoveDownButton.Size = New System.Drawing.Size(80, 28)
        Me.MoveDownButton.TabIndex = 12
        Me.MoveDownButton.Text = "Move &Down"
        Me.MoveDownButton.UseVisualStyleBackColor = True
        '
        'StationGridMenu
        '
        Me.StationGridMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EditMenuItem, Me.NewMenuItem, Me.DeleteMenuItem, Me.Separator1, Me.EnabledMenuItem, Me.Separator2, Me.MoveUpMenuItem, Me.MoveDownMenuItem})
        Me.StationGridMenu.Name = "mnuStationGrid"
        Me.StationGridMenu.ShowCheckMargin = True
        Me.StationGridMenu.ShowImageMargin = False
        Me.StationGridMenu.Size = New System.Drawing.Size(161, 148)
        '
        'EditMenuItem
        '
        Me.EditMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EditMenuItem.Name = "cmiEdit"
        Me.EditMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.EditMenuItem.Text = "&Edit"
        '
        'NewMenuItem
        '
        Me.NewMenuItem.Name = "cmiNew"
        Me.NewMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.NewMenuItem.Text = "&New"
        '
        'DeleteMenuItem
        '
        Me.DeleteMenuItem.Name = "cmiDelete"
        Me.DeleteMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.DeleteMenuItem.Text = "&Delete"
        '
        'Separator1
        '
        Me.Separator1.Name = "ToolStripSeparator1"
        Me.Separator1.Size = New System.Drawing.Size(157, 6)
        Me.Separator1.Visible = False
        '
        'EnabledMenuItem
        '
        Me.EnabledMenuItem.Checked = True
        Me.EnabledMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.EnabledMenuItem.Name = "cmiEnabled"
        Me.EnabledMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.EnabledMenuItem.Text = "&Enabled"
        Me.EnabledMenuItem.Visible = False
        '
        'Separator2
        '
        Me.Separator2.Name = "ToolStripSeparator2"
        Me.Separator2.Size = New System.Drawing.Size(157, 6)
        '
        'MoveUpMenuItem
        '
        Me.MoveUpMenuItem.Name = "cmiMoveUp"
        Me.MoveUpMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.MoveUpMenuItem.Text = "Move &Up"
        '
        'MoveDownMenuItem
        '
        Me.MoveDownMenuItem.Name = "cmiMoveDown"
        Me.MoveDownMenuItem.Size = New System.Drawing.Size(160, 22)
        Me.MoveDownMenuItem.Text = "Move &Down"
        '
        'DbErrorLabel
        '
        Me.DbErrorLabel.BackColor = System.Drawing.SystemColors.Info
        Me.DbErrorLabel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.DbErrorLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DbErrorLabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.DbErrorLabel.Location = New System.Drawing.Point(12, 173)
        Me.DbErrorLabel.Name = "lblDBError"
        Me.DbErrorLabel.Size = New System.Drawing.Size(225, 26)
        Me.DbErrorLabel.TabIndex = 5
        Me.DbErrorLabel.Text = "A database error message will be displayed here."
        Me.DbErrorLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.DbErrorLabel.Visible = False
        '
        'StationsListView
        '
        Me.StationsListView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StationsListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.NameColumn, Me.SerialNumberColumn, Me.IpAddressColumn, Me.StationNumberColumn})
        Me.StationsListView.ContextMenuStrip = Me.StationGridMenu
        Me.StationsListView.FullRowSelect = True
        Me.StationsListView.GridLines = True
        Me.StationsListView.HideSelection = False
        Me.StationsListView.Location = New System.Drawing.Point(12, 13)
        Me.StationsListView.MultiSelect = False
        Me.StationsListView.Name = "lvwStations"
        Me.StationsListView.ShowGroups = False
        Me.StationsListView.Size = New System.Drawing.Size(361, 140)
        Me.StationsListView.TabIndex = 0
        Me.StationsListView.UseCompatibleStateImageBehavior = False
        Me.StationsListView.View = System.Windows.Forms.View.Details
        '
        'NameColumn
        '
        Me.NameColumn.Text = "Name"
        Me.NameColumn.Width = 188
        '
        'SerialNumberColumn
        '
        Me.SerialNumberColumn.Text = "Serial Number"
        Me.SerialNumberColumn.Width = 101
        '
        'IpAddressColumn
        '
        Me.IpAddressColumn.Text = "IP Address"
        Me.IpAddressColumn.Width = 70
        '
        'MoveUpButton
        '
        Me.MoveUpButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MoveUpButton.Location = New System.Drawing.Point(293, 172)
        Me.MoveUpButton.Name = "btnMoveUp"
        Me.MoveUpButton.Size = New System.Drawing.Size(80, 28)
        Me.MoveUpButton.TabIndex = 11
        Me.MoveUpButton.Text = "Move &Up"
        Me.MoveUpButton.UseVisualStyleBackColor = True
        '
        'StationNumberColumn
        '
        Me.StationNumberColumn.Text = "Station #"
        '
        'frmEditStations
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(5.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.CloseButton
        Me.ClientSize = New System.Drawing.Size(470, 212)
        Me.ControlBox = False
        Me.Controls.Add(Me.DbErrorLabel)
        Me.Controls.Add(Me.StationsListView)
        Me.Controls.Add(Me.EditButton)
        Me.Controls.Add(Me.NewButton)
        Me.Controls.Add(Me.DeleteButton)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.HorizontalSplitLabel)
        Me.Controls.Add(Me.MoveUpButton)
        Me.Controls.Add(Me.MoveDownButton)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximumSize = New System.Drawing.Size(800, 246)
        Me.MinimumSize = New System.Drawing.Size(478, 246)
        Me.Name = "frmEditStations"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Edit Stations"
        Me.StationGridMenu.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents EditButton As System.Windows.Forms.Button
    Friend WithEvents NewButton As System.Windows.Forms.Button
    Friend WithEvents DeleteButton As System.Windows.Forms.Button
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents HorizontalSplitLabel As System.Windows.Forms.Label
    Friend WithEvents MoveDownButton As System.Windows.Forms.Button
    Friend WithEvents StationGridMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents EditMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DeleteMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NewMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Separator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents EnabledMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Separator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MoveUpMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MoveDownMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DbErrorLabel As System.Windows.Forms.Label
    Friend WithEvents StationsListView As System.Windows.Forms.ListView
    Friend WithEvents NameColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents SerialNumberColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents IpAddressColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents MoveUpButton As System.Windows.Forms.Button
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents StationNumberColumn As System.Windows.Forms.ColumnHeader
End Class
