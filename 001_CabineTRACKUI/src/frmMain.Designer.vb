<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.MenuBar = New System.Windows.Forms.MenuStrip()
        Me.MnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuFileExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuTools = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuToolsEditStations = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuToolsOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.ForceDatabaseUpdateMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuHelpContents = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuHelpIndex = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuHelpSearch = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuHelpSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.MnuHelpAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusBar = New System.Windows.Forms.StatusStrip()
        Me.HostServiceStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.SqlDatabaseStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.OdbcDatabaseStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.DatabaseStatus2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.StationStatusPanel = New System.Windows.Forms.Panel()
        Me.StationStatusGrid = New System.Windows.Forms.DataGridView()
        Me.NameColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SerialNumberColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.IpAddressColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.StationNumberColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.IpStatusColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.StateColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.StatusColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ReaderColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.MinimizeToSysTrayCheck = New System.Windows.Forms.CheckBox()
        Me.KeepWindowOnTopCheck = New System.Windows.Forms.CheckBox()
        Me.MenuBar.SuspendLayout()
        Me.StatusBar.SuspendLayout()
        Me.StationStatusPanel.SuspendLayout()
        CType(Me.StationStatusGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuBar
        '
        Me.MenuBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuFile, Me.MnuTools, Me.MnuHelp})
        Me.MenuBar.Location = New System.Drawing.Point(0, 0)
        Me.MenuBar.Name = "MenuBar"
        Me.MenuBar.Size = New System.Drawing.Size(456, 24)
        Me.MenuBar.TabIndex = 0
        Me.MenuBar.Text = "MenuStrip1"
        '
        'MnuFile
        '
        Me.MnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuFileExit})
        Me.MnuFile.Name = "mnuFile"
        Me.MnuFile.Size = New System.Drawing.Size(35, 20)
        Me.MnuFile.Text = "&File"
        '
        'MnuFileExit
        '
        Me.MnuFileExit.Name = "mnuFileExit"
        Me.MnuFileExit.Size = New System.Drawing.Size(105, 22)
        Me.MnuFileExit.Text = "E&xit"
        '
        'MnuTools
        '
        Me.MnuTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuToolsEditStations, Me.MnuToolsOptions, Me.ForceDatabaseUpdateMenuItem})
        Me.MnuTools.Name = "mnuTools"
        Me.MnuTools.Size = New System.Drawing.Size(44, 20)
        Me.MnuTools.Text = "&Tools"
        '
        'MnuToolsEditStations
        '
        Me.MnuToolsEditStations.Name = "mnuToolsEditStations"
        Me.MnuToolsEditStations.Size = New System.Drawing.Size(134, 22)
        Me.MnuToolsEditStations.Text = "&Edit Stations"
        '
        'MnuToolsOptions
        '
        Me.MnuToolsOptions.Name = "mnuToolsOptions"
        Me.MnuToolsOptions.Size = New System.Drawing.Size(134, 22)
        Me.MnuToolsOptions.Text = "&Options"
        '
        'ForceDatabaseUpdateMenuItem
        '
        Me.ForceDatabaseUpdateMenuItem.Name = "ForceDatabaseUpdateToolStripMenuItem"
        Me.ForceDatabaseUpdateMenuItem.Size = New System.Drawing.Size(32, 19)
        Me.ForceDatabaseUpdateMenuItem.Text = "&Force Database Update"
        '
        'MnuHelp
        '
        Me.MnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuHelpContents, Me.MnuHelpIndex, Me.MnuHelpSearch, Me.MnuHelpSeparator1, Me.MnuHelpAbout})
        Me.MnuHelp.Name = "mnuHelp"
        Me.MnuHelp.Size = New System.Drawing.Size(44, 20)
        Me.MnuHelp.Text = "&Help"
        '
        'MnuHelpContents
        '
        Me.MnuHelpContents.Name = "mnuHelpContents"
        Me.MnuHelpContents.Size = New System.Drawing.Size(140, 22)
        Me.MnuHelpContents.Text = "&Contents"
        '
        'MnuHelpIndex
        '
        Me.MnuHelpIndex.Name = "mnuHelpIndex"
        Me.MnuHelpIndex.Size = New System.Drawing.Size(140, 22)
        Me.MnuHelpIndex.Text = "&Index"
        '
        'MnuHelpSearch
        '
        Me.MnuHelpSearch.Name = "mnuHelpSearch"
        Me.MnuHelpSearch.Size = New System.Drawing.Size(140, 22)
        Me.MnuHelpSearch.Text = "&Search..."
        '
        'MnuHelpSeparator1
        '
        Me.MnuHelpSeparator1.Name = "mnuHelpSeparator1"
        Me.MnuHelpSeparator1.Size = New System.Drawing.Size(137, 6)
        '
        'MnuHelpAbout
        '
        Me.MnuHelpAbout.Name = "mnuHelpAbout"
        Me.MnuHelpAbout.Size = New System.Drawing.Size(140, 22)
        Me.MnuHelpAbout.Text = "&About..."
        '
        'StatusBar
        '
        Me.StatusBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HostServiceStatus, Me.SqlDatabaseStatus, Me.OdbcDatabaseStatus, Me.DatabaseStatus2})
        Me.StatusBar.Location = New System.Drawing.Point(0, 344)
        Me.StatusBar.Name = "StatusBar"
        Me.StatusBar.ShowItemToolTips = True
        Me.StatusBar.Size = New System.Drawing.Size(456, 22)
        Me.StatusBar.TabIndex = 1
        Me.StatusBar.Text = "StatusBar"
        '
        'HostServiceStatus
        '
        Me.HostServiceStatus.AutoSize = False
        Me.HostServiceStatus.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.HostServiceStatus.BorderStyle = System.Windows.Forms.Border3DStyle.Sunken
        Me.HostServiceStatus.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HostServiceStatus.Margin = New System.Windows.Forms.Padding(0)
        Me.HostServiceStatus.Name = "tsslHostServiceStatus"
        Me.HostServiceStatus.Size = New System.Drawing.Size(168, 22)
        '
        'SqlDatabaseStatus
        '
        Me.SqlDatabaseStatus.AutoSize = False
        Me.SqlDatabaseStatus.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.SqlDatabaseStatus.BorderStyle = System.Windows.Forms.Border3DStyle.Sunken
        Me.SqlDatabaseStatus.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SqlDatabaseStatus.Margin = New System.Windows.Forms.Padding(0)
        Me.SqlDatabaseStatus.Name = "tsslSqlDatabaseStatus"
        Me.SqlDatabaseStatus.Size = New System.Drawing.Size(140, 22)
        '
        'OdbcDatabaseStatus
        '
        Me.OdbcDatabaseStatus.AutoSize = False
        Me.OdbcDatabaseStatus.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.OdbcDatabaseStatus.BorderStyle = System.Windows.Forms.Border3DStyle.Sunken
        Me.OdbcDatabaseStatus.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OdbcDatabaseStatus.ForeColor = System.Drawing.SystemColors.ControlText
        Me.OdbcDatabaseStatus.Margin = New System.Windows.Forms.Padding(0)
        Me.OdbcDatabaseStatus.Name = "tsslODBCDatabaseStatus"
        Me.OdbcDatabaseStatus.Size = New System.Drawing.Size(140, 22)
        '
        'DatabaseStatus2
        '
        Me.DatabaseStatus2.AutoSize = False
        Me.DatabaseStatus2.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.DatabaseStatus2.BorderStyle = System.Windows.Forms.Border3DStyle.Sunken
        Me.DatabaseStatus2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DatabaseStatus2.Margin = New System.Windows.Forms.Padding(0)
        Me.DatabaseStatus2.Name = "tsslDatabaseStatus2"
        Me.DatabaseStatus2.Size = New System.Drawing.Size(132, 22)
        '
        'StationStatusPanel
        '
        Me.StationStatusPanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StationStatusPanel.Controls.Add(Me.StationStatusGrid)
        Me.StationStatusPanel.Controls.Add(Me.MinimizeToSysTrayCheck)
        Me.StationStatusPanel.Controls.Add(Me.KeepWindowOnTopCheck)
        Me.StationStatusPanel.Location = New System.Drawing.Point(0, 24)
        Me.StationStatusPanel.Name = "pnlStationStatus"
        Me.StationStatusPanel.Size = New System.Drawing.Size(456, 320)
        Me.StationStatusPanel.TabIndex = 2
        '
        'StationStatusGrid
        '
        Me.StationStatusGrid.AllowUserToAddRows = False
        Me.StationStatusGrid.AllowUserToDeleteRows = False
        Me.StationStatusGrid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StationStatusGrid.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.DisplayedCells
        Me.StationStatusGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.StationStatusGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.NameColumn, Me.SerialNumberColumn, Me.IpAddressColumn, Me.StationNumberColumn, Me.IpStatusColumn, Me.StateColumn, Me.StatusColumn, Me.ReaderColumn})
        Me.StationStatusGrid.Location = New System.Drawing.Point(0, 24)
        Me.StationStatusGrid.MultiSelect = False
        Me.StationStatusGrid.Name = "dgvStationStatus"
        Me.StationStatusGrid.ReadOnly = True
        Me.StationStatusGrid.RowHeadersVisible = False
        Me.StationStatusGrid.Size = New System.Drawing.Size(448, 296)
        Me.StationStatusGrid.TabIndex = 0
        '
        'NameColumn
        '
        Me.NameColumn.HeaderText = "Name"
        Me.NameColumn.Name = "colName"
        Me.NameColumn.ReadOnly = True
        '
        'SerialNumberColumn
        '
        Me.SerialNumberColumn.HeaderText = "SN"
        Me.SerialNumberColumn.Name = "colSerialNumber"
        Me.SerialNumberColumn.ReadOnly = True
        '
        'IpAddressColumn
        '
        Me.IpAddressColumn.HeaderText = "IP Address"
        Me.IpAddressColumn.Name = "colIPAddress"
        Me.IpAddressColumn.ReadOnly = True
        '
        'StationNumberColumn
        '
        Me.StationNumberColumn.HeaderText = "Stn#"
        Me.StationNumberColumn.Name = "colStationNumber"
        Me.StationNumberColumn.ReadOnly = True
        '
        'IpStatusColumn
        '
        Me.IpStatusColumn.HeaderText = "Comm"
        Me.IpStatusColumn.Name = "colIPStatus"
        Me.IpStatusColumn.ReadOnly = True
        '
        'StateColumn
        '
        Me.StateColumn.HeaderText = "State"
        Me.StateColumn.Name = "colState"
        Me.StateColumn.ReadOnly = True
        '
        'StatusColumn
        '
        Me.StatusColumn.HeaderText = "Status"
        Me.StatusColumn.Name = "colStatus"
        Me.StatusColumn.ReadOnly = True
        '
        'ReaderColumn
        '
        Me.ReaderColumn.HeaderText = "Reader"
        Me.ReaderColumn.Name = "colReader"
        Me.ReaderColumn.ReadOnly = True
        '
        'MinimizeToSysTrayCheck
        '
        Me.MinimizeToSysTrayCheck.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.MinimizeToSysTrayCheck.AutoSize = True
        Me.MinimizeToSysTrayCheck.Location = New System.Drawing.Point(128, 0)
        Me.MinimizeToSysTrayCheck.Name = "chkMinimizeToSysTray"
        Me.MinimizeToSysTrayCheck.Size = New System.Drawing.Size(176, 24)
        Me.MinimizeToSysTrayCheck.TabIndex = 2
        Me.MinimizeToSysTrayCheck.Text = "Mi&nimize to System Tray"
        Me.MinimizeToSysTrayCheck.UseVisualStyleBackColor = True
        '
        'KeepWindowOnTopCheck
        '
        Me.KeepWindowOnTopCheck.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.KeepWindowOnTopCheck.AutoSize = True
        Me.KeepWindowOnTopCheck.Location = New System.Drawing.Point(320, 0)
        Me.KeepWindowOnTopCheck.Name = "chkKeepWindowOnTop"
        Me.KeepWindowOnTopCheck.Size = New System.Drawing.Size(128, 24)
        Me.KeepWindowOnTopCheck.TabIndex = 1
        Me.KeepWindowOnTopCheck.Text = "&Keep Window On Top"
        Me.KeepWindowOnTopCheck.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(456, 366)
        Me.Controls.Add(Me.StationStatusPanel)
        Me.Controls.Add(Me.MenuBar)
        Me.Controls.Add(Me.StatusBar)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "CabineTRACK UI"
        Me.MenuBar.ResumeLayout(False)
        Me.MenuBar.PerformLayout()
        Me.StatusBar.ResumeLayout(False)
        Me.StatusBar.PerformLayout()
        Me.StationStatusPanel.ResumeLayout(False)
        Me.StationStatusPanel.PerformLayout()
        CType(Me.StationStatusGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuBar As System.Windows.Forms.MenuStrip
    Friend WithEvents MnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuFileExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuTools As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuToolsEditStations As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuToolsOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuHelpContents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuHelpIndex As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuHelpSearch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuHelpSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MnuHelpAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusBar As System.Windows.Forms.StatusStrip
    Friend WithEvents OdbcDatabaseStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents DatabaseStatus2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents StationStatusPanel As System.Windows.Forms.Panel
    Friend WithEvents MinimizeToSysTrayCheck As System.Windows.Forms.CheckBox
    Friend WithEvents KeepWindowOnTopCheck As System.Windows.Forms.CheckBox
    Friend WithEvents ForceDatabaseUpdateMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HostServiceStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents SqlDatabaseStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents StationStatusGrid As System.Windows.Forms.DataGridView
    Friend WithEvents NameColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SerialNumberColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents IpAddressColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents StationNumberColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents IpStatusColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents StateColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents StatusColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ReaderColumn As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
