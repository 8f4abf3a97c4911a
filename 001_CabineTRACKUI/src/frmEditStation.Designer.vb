<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditStation
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEditStation))
        Me.NameLabel = New System.Windows.Forms.Label()
        Me.DescriptionLabel = New System.Windows.Forms.Label()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.SeparatorLabel = New System.Windows.Forms.Label()
        Me.LicenseKeyBox = New System.Windows.Forms.RichTextBox()
        Me.ActivationKeyBox = New System.Windows.Forms.RichTextBox()
        Me.StationNameLabel = New System.Windows.Forms.Label()
        Me.StationNameBox = New System.Windows.Forms.TextBox()
        Me.SerialNumberBox = New System.Windows.Forms.TextBox()
        Me.SerialNumberLabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'NameLabel
        '
        Me.NameLabel.AutoSize = True
        Me.NameLabel.Location = New System.Drawing.Point(11, 16)
        Me.NameLabel.Name = "lblName"
        Me.NameLabel.Size = New System.Drawing.Size(87, 13)
        Me.NameLabel.TabIndex = 0
        Me.NameLabel.Text = "&Station Name : "
        '
        'DescriptionLabel
        '
        Me.DescriptionLabel.AutoSize = True
        Me.DescriptionLabel.Location = New System.Drawing.Point(11, 45)
        Me.DescriptionLabel.Name = "lblDescription"
        Me.DescriptionLabel.Size = New System.Drawing.Size(103, 13)
        Me.DescriptionLabel.TabIndex = 2
        Me.DescriptionLabel.Text = "&Serial Number   : "
        '
        'OkButton
        '
        Me.OkButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.OkButton.Location = New System.Drawing.Point(13, 191)
        Me.OkButton.Name = "btnOK"
        Me.OkButton.Size = New System.Drawing.Size(121, 30)
        Me.OkButton.TabIndex = 8
        Me.OkButton.Text = "&OK"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'CancelButton
        '
        Me.CancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.Location = New System.Drawing.Point(260, 191)
        Me.CancelButton.Name = "btnCancel"
        Me.CancelButton.Size = New System.Drawing.Size(120, 30)
        Me.CancelButton.TabIndex = 9
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'SeparatorLabel
        '
        Me.SeparatorLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SeparatorLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.SeparatorLabel.Location = New System.Drawing.Point(0, 182)
        Me.SeparatorLabel.Name = "lblSeparator"
        Me.SeparatorLabel.Size = New System.Drawing.Size(447, 4)
        Me.SeparatorLabel.TabIndex = 6
        '
        'LicenseKeyBox
        '
        Me.LicenseKeyBox.Location = New System.Drawing.Point(118, 112)
        Me.LicenseKeyBox.MaxLength = 1250
        Me.LicenseKeyBox.Name = "rtxLicenseKey"
        Me.LicenseKeyBox.Size = New System.Drawing.Size(310, 60)
        Me.LicenseKeyBox.TabIndex = 5
        Me.LicenseKeyBox.Text = ""
        '
        'ActivationKeyBox
        '
        Me.ActivationKeyBox.Location = New System.Drawing.Point(118, 72)
        Me.ActivationKeyBox.MaxLength = 100
        Me.ActivationKeyBox.Name = "rtxActivationKey"
        Me.ActivationKeyBox.Size = New System.Drawing.Size(310, 33)
        Me.ActivationKeyBox.TabIndex = 4
        Me.ActivationKeyBox.Text = ""
        '
        'StationNameLabel
        '
        Me.StationNameLabel.AutoSize = True
        Me.StationNameLabel.Location = New System.Drawing.Point(11, 112)
        Me.StationNameLabel.Name = "Label1"
        Me.StationNameLabel.Size = New System.Drawing.Size(84, 13)
        Me.StationNameLabel.TabIndex = 6
        Me.StationNameLabel.Text = "License Key   : "
        '
        'StationNameBox
        '
        Me.StationNameBox.Location = New System.Drawing.Point(118, 13)
        Me.StationNameBox.Name = "txtStationName"
        Me.StationNameBox.Size = New System.Drawing.Size(310, 20)
        Me.StationNameBox.TabIndex = 0
        '
        'SerialNumberBox
        '
        Me.SerialNumberBox.Enabled = False
        Me.SerialNumberBox.Location = New System.Drawing.Point(118, 42)
        Me.SerialNumberBox.Name = "txtSerialNumber"
        Me.SerialNumberBox.Size = New System.Drawing.Size(310, 20)
        Me.SerialNumberBox.TabIndex = 7
        '
        'SerialNumberLabel
        '
        Me.SerialNumberLabel.AutoSize = True
        Me.SerialNumberLabel.Location = New System.Drawing.Point(11, 79)
        Me.SerialNumberLabel.Name = "Label2"
        Me.SerialNumberLabel.Size = New System.Drawing.Size(105, 13)
        Me.SerialNumberLabel.TabIndex = 10
        Me.SerialNumberLabel.Text = "ActivationKey : "
        '
        'frmEditStation
        '
        Me.AcceptButton = Me.OkButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        MyBase.CancelButton = Me.CancelButton
        Me.ClientSize = New System.Drawing.Size(447, 231)
        Me.ControlBox = False
        Me.Controls.Add(Me.SerialNumberBox)
        Me.Controls.Add(Me.SerialNumberLabel)
        Me.Controls.Add(Me.StationNameBox)
        Me.Controls.Add(Me.StationNameLabel)
        Me.Controls.Add(Me.ActivationKeyBox)
        Me.Controls.Add(Me.LicenseKeyBox)
        Me.Controls.Add(Me.NameLabel)
        Me.Controls.Add(Me.DescriptionLabel)
        Me.Controls.Add(Me.SeparatorLabel)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.CancelButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmEditStation"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Edit Station Details"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents NameLabel As System.Windows.Forms.Label
    Friend WithEvents DescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents SeparatorLabel As System.Windows.Forms.Label
    Friend WithEvents LicenseKeyBox As System.Windows.Forms.RichTextBox
    Friend WithEvents ActivationKeyBox As System.Windows.Forms.RichTextBox
    Friend WithEvents StationNameLabel As System.Windows.Forms.Label
    Friend WithEvents StationNameBox As System.Windows.Forms.TextBox
    Friend WithEvents SerialNumberBox As System.Windows.Forms.TextBox
    Friend WithEvents SerialNumberLabel As System.Windows.Forms.Label
End Class
