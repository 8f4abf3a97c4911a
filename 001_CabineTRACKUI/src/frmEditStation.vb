' Lets a user create a new station or edit an existing one in a modal dialog, and hands the result
' back through the StnMaster property. On load, InitValidator attaches a FormValidator whose
' ControlValidated event enables or disables OK, fills the boxes from the given station or a blank
' one, and registers the field rules. Pressing OK first asks the validator, then
' CompleteValidation checks the entered values against the other stations in the supplied list.
' Only after both pass does AssignData build the result and the dialog close with OK.
Imports NorthernApex
Imports NorthernApex.Windows.Forms
Imports CabineTRACKCoreLibrary
''' <summary>
''' dialog window that allows a user to edit or create station details.
''' </summary>
Public Class frmEditStation
    Inherits System.Windows.Forms.Form

    ' starting with a letter, allow letters, digits, underscore, hyphen, max length 50
    Private Const NameRegex As String = "^[A-Za-z][A-Za-z0-9_-]{0,49}$"

    ''' <summary>
    ''' One to fifty letters, digits, underscores or hyphens; unlike NameRegex, the first character
    ''' may be a digit.
    ''' </summary>
    Private Const SerialNumberRegex As String = "^[A-Za-z0-9_-]{1,50}$"

    ''' <summary>
    ''' One to 100 characters from letters, digits, slash and plus.
    ''' </summary>
    Private Const ActivationKeyRegex As String = "^[A-Za-z0-9/+]{1,100}$"
    ''' <summary>
    ''' Same alphabet as the activation key plus the equals sign, and up to 1250 characters.
    ''' </summary>
    Private Const LicenseKeyRegex As String = "^[A-Za-z0-9+/=]{1,1250}$"

    Private c_StnMaster As StationMaster
    ''' <summary>
    ''' Read only for the duplicate checks in CompleteValidation; ReadOnly fixes only the reference,
    ''' not the list contents.
    ''' </summary>
    Private ReadOnly c_StationMasterList As List(Of StationMaster)

    Dim c_Validator As FormValidator

    ''' <summary>
    ''' StnMaster is Nothing when creating a station; StnList holds the existing stations to check
    ''' against.
    ''' </summary>
    Public Sub New(ByVal StnMaster As StationMaster, ByVal StnList As List(Of StationMaster))
        InitializeComponent()
        c_StnMaster = StnMaster
        c_StationMasterList = StnList
    End Sub
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' The title prefix depends on whether a station was passed in, so it tells edit mode from
        ' create mode.
        Me.Text = If(c_StnMaster IsNot Nothing, FrmDataDialogues.FrmTextEditStationToken, FrmDataDialogues.FrmTextNewStationToken) & FrmDataDialogues.CommonFormDetailToken

        InitValidator()
    End Sub


    Private Sub OnOKBtnClick(ByVal sender As System.Object, _
                             ByVal e As System.EventArgs) _
                             Handles OkButton.Click

        ' If the validator reports an invalid field, the click does nothing and the dialog stays
        ' open.
        If c_Validator.IsValid Then

            'perform final validation
            Dim bIsValidStation As Boolean = CompleteValidation()

            ' The failing check has already shown its message, so the dialog stays open for the
            ' user to correct the entry.
            If Not bIsValidStation Then
                Return
            End If

            'assign values to the station master object.
            AssignData()

            ' Setting DialogResult before Close lets the ShowDialog caller tell OK apart from
            ' Cancel.
            Me.DialogResult = DialogResult.OK
            Me.Close()

        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

    Private Sub FormValidator_Validated(ByVal Ctrl As System.Windows.Forms.Control, ByVal Valid As Boolean)
        ' Each validation result sets OK directly, so the button follows the most recently
        ' validated control.
        OkButton.Enabled = Valid
    End Sub

    Private Sub InitValidator()
        c_Validator = New FormValidator

        AddHandler c_Validator.ControlValidated, AddressOf FormValidator_Validated

        StationNameBox.Enabled = c_StnMaster Is Nothing 'don't allow the name to be changed if modifying the station

        ' A blank StationMaster supplies the starting values for a new station, so both modes
        ' share the seeding code below.
        Dim TmpStn As StationMaster = New StationMaster
        If c_StnMaster IsNot Nothing Then
            TmpStn = c_StnMaster
        End If

        ' The serial number is only copied into its box; no validation rule is registered for it
        ' here.
        SerialNumberBox.Text = TmpStn.SerialNumber
        ValidateControlValue.AddRegexRule(c_Validator, StationNameBox, TmpStn.Name, NameRegex, False)
        ' The activation key is checked by ValidateActivationKey, not by a regex constant.
        ValidateControlValue.AddRegexWithCustomRule(c_Validator, ActivationKeyBox, TmpStn.ActivationKey, AddressOf ValidateActivationKey, False)
        ValidateControlValue.AddRegexRule(c_Validator, LicenseKeyBox, TmpStn.LicenseKey, LicenseKeyRegex, False)

    End Sub


    ''' <summary>
    ''' Clears the Tag first so that a failed check leaves no license from an earlier attempt. Trims
    ''' the text and writes it back before decoding, and returns True only when a license can be
    ''' extracted.
    ''' </summary>
    Protected Function ValidateActivationKey(ByVal Ctrl As System.Windows.Forms.Control) As Boolean
        'reset the license
        SerialNumberBox.Tag = Nothing

        If String.IsNullOrEmpty(Ctrl.Text) Then
            Return False
        End If

        Dim ActivationKey As String = Ctrl.Text.Trim()

        Ctrl.Text = ActivationKey

        Dim license As String = GetLicensekeyFromActivationKey(ActivationKey)

        If Not String.IsNullOrEmpty(license) Then
            SerialNumberBox.Tag = license
            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' extract the license key from the activation key string 
    ''' </summary>
    ''' <param name="KeyString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetLicensekeyFromActivationKey(ByVal KeyString As String) As String

        Dim LicenseKey As String = Nothing

        Try
            ' Text that is not valid Base64 throws here. The catch below logs it and returns
            ' Nothing.
            Dim rawData As Byte() = Convert.FromBase64String(KeyString)
            ' Decryption is keyed on this machine's id.
            Dim decryptedString As String = Wrapper.Decrypt(Wrapper.GetMachineId, rawData)

            Dim delimiter As Char() = New Char(0) {}
            delimiter(0) = ChrW(124)
            ' The decrypted text is split on a single delimiter character, and the second field
            ' becomes the license.
            Dim KeyData() As String = decryptedString.Split(delimiter)

            If (KeyData.Count <= 2) Then
                LicenseKey = KeyData(1)
            Else
                LicenseKey = Nothing
            End If

        Catch ex As Exception
            ' Any failure while decoding or splitting is logged as a warning with the key and the
            ' error message.
            logger.WriteLine(logger.LogLevel.WARNING, LanguageTokens.c_ExceptionCheckValidity, KeyString, ex.Message)
            Return Nothing
        End Try


        Return LicenseKey

    End Function


    ''' <summary>
    ''' checks the objects in the form and compares the properties of those objects
    ''' </summary>
    ''' <returns name="Valid">Returns true if all the properties are valid. returns false if any of
    ''' the values is wrong</returns>
    ''' <remarks></remarks>
    Private Function CompleteValidation() As Boolean
        ' Trimmed values are compared, matching what AssignData stores.
        Dim StationName As String = StationNameBox.Text.Trim()

        Dim serialNumber As String = SerialNumberBox.Text.Trim()

        ' The name box is enabled only when creating a station, so only a new name is checked
        ' against existing names.
        If StationNameBox.Enabled Then
            For Each station In c_StationMasterList
                If StationName = station.Name Then
                    Dim msgError As String = String.Format(FrmDataDialogues.StationAlreadyExistsToken, StationName)
                    MessageBox.Show(msgError, FrmDataDialogues.ErrorToken, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
            Next
        End If

        ' Example: when editing "A" with serial "S1", the list entry "A" is skipped, and an entry
        ' "B" with serial "S1" rejects the save.
        For Each station In c_StationMasterList
            'skip the station itself
            If StationName = station.Name Then
                Continue For
            End If
            ' As with the key checks below, an empty serial (a new station's) matches no other.
            If Not String.IsNullOrEmpty(serialNumber) AndAlso serialNumber = station.SerialNumber Then

                Dim msgError As String = String.Format(FrmDataDialogues.StationSerialNumberAlreadyExistsToken, StationName)
                MessageBox.Show(msgError, FrmDataDialogues.ErrorToken, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
        Next

        Dim ActivationKeyString As String = ActivationKeyBox.Text.Trim()
        If Not String.IsNullOrEmpty(ActivationKeyString) Then
            ' The activation key gets the same check as the serial: an empty key is not compared,
            ' and the station's own entry is skipped by name.
            For Each station In c_StationMasterList
                If StationName = station.Name Then
                    Continue For
                End If
                If ActivationKeyString = station.ActivationKey Then
                    Dim msgError As String = String.Format(FrmDataDialogues.StationActivationKeyAlreadyExistsToken, StationName)
                    MessageBox.Show(msgError, FrmDataDialogues.ErrorToken, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
            Next
        End If

        Dim LicenseKey As String = LicenseKeyBox.Text.Trim()
        If Not String.IsNullOrEmpty(LicenseKey) Then
            For Each station In c_StationMasterList
                If StationName = station.Name Then
                    Continue For
                End If
                If LicenseKey = station.LicenseKey Then
                    Dim msgError As String = String.Format(FrmDataDialogues.StationLicenseKeyAlreadyExistsToken, StationName)
                    MessageBox.Show(msgError, FrmDataDialogues.ErrorToken, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
            Next
        End If

        Return True

    End Function

    ''' <summary>
    ''' Builds a new StationMaster instead of changing the instance passed in, so the caller must
    ''' read the result from StnMaster.
    ''' </summary>
    Private Sub AssignData()
        If c_Validator.IsValid Then
            c_StnMaster = New StationMaster()
            c_StnMaster.Name = StationNameBox.Text.Trim()
            c_StnMaster.SerialNumber = SerialNumberBox.Text.Trim()
            c_StnMaster.ActivationKey = ActivationKeyBox.Text.Trim()
            c_StnMaster.LicenseKey = LicenseKeyBox.Text.Trim()

        End If
    End Sub

    ''' <summary>
    ''' Returns the passed-in station until OK succeeds, and the newly built one after that. The
    ''' setter replaces it without refilling the boxes.
    ''' </summary>
    Public Property StnMaster() As StationMaster
        Get
            Return c_StnMaster
        End Get
        Set(ByVal value As StationMaster)
            c_StnMaster = value
        End Set
    End Property

End Class
