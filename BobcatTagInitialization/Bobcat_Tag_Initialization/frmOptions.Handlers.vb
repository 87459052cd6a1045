' Code-behind for an options dialog that edits the application's stored settings. On load it lists
' attached FTDI USB devices with one device ID, creates the form validator and fills the controls
' from App.Configuration. A column of menu buttons in tlpMenu is paired by name with the pages of
' tbcPanels. A click flows from HighlightMenuButton to SelectTabForButton to ActivateTab, and
' _lastSelectedTab keeps a page from being activated twice. OK runs the e-mail checks, saves to
' App.Configuration and My.Settings and closes the dialog. Other handlers change the hashed
' password, ping a reader address, pick files and step a spin editor.
Imports System.ComponentModel
Imports RenleTro.Windows.Forms
Imports RenleTro.Logger
Imports System.Security.Cryptography
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Math
Imports RenleTro.FTDI
Imports System.Net.Mail
Imports Westwind.Utilities.Configuration
Imports DevExpress.XtraEditors

Namespace Bobcat_Tag_Initialization


Partial Public Class frmOptions
    Inherits System.Windows.Forms.Form

#Region "Declarations"

#End Region

#Region "Form Events"

    Protected Overrides Sub OnLoad(e As System.EventArgs)
        ' Returning before MyBase.OnLoad means the Load event is not raised while the form is open
        ' in the designer.
        If MyBase.DesignMode Then Return
        MyBase.OnLoad(e)
        Try
            Dim ctrlTab As Control
            For Each ctrlTab In tbcPanels.TabPages
                ' Pages are disabled while _isViewOnly is True and enabled otherwise.
                ctrlTab.Enabled = Not _isViewOnly
            Next

            ' Clearing the last page first lets the first ActivateTab call below switch pages and
            ' set the header label.
            Me._lastSelectedTab = Nothing
            lblVersion.Text = "ver. " & My.Application.Info.Version.ToString
            Me.HighlightMenuButton(btnRG900RFID)
            ' HighlightMenuButton has already shown this page, so this call reaches ActivateTab
            ' with the same page and changes nothing.
            Me.SelectTabForButton(btnRG900RFID)

            ' Cleared before filling so the list holds only the devices found now.
            Me.cboRG900SerialNumber.Items.Clear()

            Dim deviceSerialList As New List(Of FTDI.DeviceInfo)
            Dim replyStatus As FTDI.StatusCode
            ' GetDeviceList fills the list and returns True on success; on failure the combo box
            ' stays empty.
            If FTDIUSBPort.GetDeviceList(deviceSerialList, replyStatus) Then
                ' Each matching device is added and selected in turn, so the last match stays
                ' selected until LoadSettings selects the stored serial number.
                For Each ftdiDevice In deviceSerialList
                    If ftdiDevice.ID = 67348009 Then
                        'VendorID  =	0403H
                        'ProductID = A629H
                        'DeviceID = 0403A629H = 67348009
                        Me.cboRG900SerialNumber.SelectedIndex = Me.cboRG900SerialNumber.Items.Add(ftdiDevice.SerialNumber)
                    End If
                Next
            End If

            ' The validator must exist before LoadSettings, which registers the power box with it;
            ' otherwise the call fails and is logged here.
            Me._formValidator = New FormValidator
            AddHandler Me._formValidator.MovingFocusToControl, AddressOf mValidator_MovingFocusToControl

            LoadSettings()

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "OnLoad", Me.Text, ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    Private Sub HandleChangePassword(sender As Object, e As EventArgs) Handles btnSetNewPassword.Click
        Try
            ' The typed current password is hashed and compared with the stored hash, so the plain
            ' password is never kept in the configuration.
            If EncryptStringSHA256(txtCurrentPassword.Text) = App.Configuration.InstalledResourceCode Then
                ' The user successfully entered the current password
                If txtNewPassword1.Text = txtNewPassword2.Text Then
                    ' Users typed the same new password the second time
                    App.Configuration.InstalledResourceCode = EncryptStringSHA256(txtNewPassword1.Text)
                    ' The new hash is written at once, independent of OK or Cancel on the dialog.
                    App.Configuration.Write()
                    ' On success the boxes are only cleared; no confirmation message is shown.
                    txtCurrentPassword.Text = Nothing
                    txtNewPassword1.Text = Nothing
                    txtNewPassword2.Text = Nothing
                Else
                    ' The new passwords entered by the user do not match
                    BigMessageBox.Show("New passwords do not match", "Change Password", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, 0)
                End If
            Else
                ' Not a valid password
                BigMessageBox.Show("Invalid password", "Change Password", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, 0)
            End If

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "HandleChangePassword", Me.Text, ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    Private Sub OnOkClicked(sender As Object, e As EventArgs) Handles btnOK.Click
        Try
            ' Failed validation leaves DialogResult unset, so the modal dialog stays open with the
            ' bad field focused.
            If Me.ValidateEmailSettings Then
                Me.SaveSettings()
                ' Setting DialogResult on a modal form closes it and returns OK to the caller.
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "OnOkClicked", Me.Text, ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    Private Sub OnCancelClicked(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Public Sub mValidator_MovingFocusToControl(Ctrl As Control)
        ' The control's direct parent must be a TabPage; for a control inside another container
        ' TryCast gives Nothing and no page is activated. Passing no button makes ActivateTab find
        ' it from the page name.
        Me.ActivateTab(TryCast(Ctrl.Parent, TabPage), Nothing)
    End Sub

#End Region '----------------------------------------------------------------------------------------------------

#Region "Implementation"
    Private Sub LoadSettings()
        Try
            ' FindString matches the first item that starts with the stored text, ignoring case;
            ' with no match it returns -1, which leaves nothing selected.
            Me.cboRG900SerialNumber.SelectedIndex = Me.cboRG900SerialNumber.FindString(App.Configuration.RG900_SerialNumber)

            ' Registers the power box with the validator and seeds it with the stored power value.
            Me._formValidator.AddDouble(Me.txtRG900Power, App.Configuration.RG900_TxPower_dBm, 10, 23, 5, False, False)

            cbVerboseLoggingEnabled2.Checked = App.Configuration.VerboseLoggingEnabled


        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "LoadSettings", Me.Text, ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub


    Private Function ValidateEmailSettings() As Boolean
        Try

            ' The e-mail fields are checked only while notifications are enabled, in a fixed
            ' order, and the first invalid one stops the check.
            If Me.chkEnableEmailNotifications.Checked Then
                If Not Me._formValidator.IsControlValid(Me.txtSMTPServerName) Then
                    BigMessageBox.Show("You have to enter a valid SMTP Server Name.",
                                       "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0)
                    ' The page is looked up by its key, so renaming tabEmailNotification makes
                    ' this return Nothing.
                    tbcPanels.SelectedTab = tbcPanels.TabPages("tabEmailNotification")
                    Me.txtSMTPServerName.Select()
                    Return False
                End If
                If Not Me._formValidator.IsControlValid(Me.txtSMTPort) Then
                    BigMessageBox.Show("You have to enter a valid SMTP Server Port Value.",
                                       "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0)
                    tbcPanels.SelectedTab = tbcPanels.TabPages("tabEmailNotification")
                    Me.txtSMTPort.Select()
                    Return False
                End If
                If Not Me._formValidator.IsControlValid(Me.txtEmailUserId) Then
                    BigMessageBox.Show("You have to enter a valid User Id.",
                                       "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0)
                    tbcPanels.SelectedTab = tbcPanels.TabPages("tabEmailNotification")
                    Me.txtEmailUserId.Select()
                    Return False
                End If
                If Not Me._formValidator.IsControlValid(Me.txtEmailPassword) Then
                    BigMessageBox.Show("You have to enter a valid Password.",
                                       "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0)
                    tbcPanels.SelectedTab = tbcPanels.TabPages("tabEmailNotification")
                    Me.txtEmailPassword.Select()
                    Return False
                End If
                If Not Me._formValidator.IsControlValid(Me.txtFromAddress) Then
                    BigMessageBox.Show("You have to enter a valid From Address.",
                                       "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0)
                    tbcPanels.SelectedTab = tbcPanels.TabPages("tabEmailNotification")
                    Me.txtFromAddress.Select()
                    Return False
                End If
                If Not Me._formValidator.IsControlValid(Me.txtToAddress) Then
                    BigMessageBox.Show("You have to enter a valid To Address.",
                                       "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0)
                    tbcPanels.SelectedTab = tbcPanels.TabPages("tabEmailNotification")
                    Me.txtToAddress.Select()
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            ' An error during the checks counts as invalid, so OK does nothing and nothing is
            ' logged.
            Return False
        End Try

    End Function

    Private Sub SaveSettings()
        Try
            ' The text is converted with the current culture. A non-numeric value throws here,
            ' before anything is written; the exception is logged and passed on, so OnOkClicked
            ' keeps the dialog open.
            App.Configuration.RG900_TxPower_dBm = CType(Me.txtRG900Power.Text, Double)
            App.Configuration.VerboseLoggingEnabled = Me.cbVerboseLoggingEnabled2.Checked
            ' The combo box text is stored, so a serial number typed by hand is saved as well as
            ' one picked from the list.
            App.Configuration.RG900_SerialNumber = Me.cboRG900SerialNumber.Text
            ' My.Settings is saved before App.Configuration is written; an error in either is
            ' logged and passed on to OnOkClicked.
            My.Settings.Save()
            App.Configuration.Write()
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "SaveSettings", Me.Text, ex.Message & vbCrLf & ex.ToString)
            Throw
        End Try
    End Sub

    Private Sub SelectTabForButton(ByVal btn As Button)
        Try
            ' A missing button leaves the current page shown.
            If btn Is Nothing Then Return
            ' Menu buttons and pages are paired by name: the three-letter "btn" prefix is swapped
            ' for "tab". For example, btnRG900RFID gives tabRG900RFID. A name shorter than three
            ' characters throws and is logged.
            Dim tabPage As TabPage = TryCast(Me.FindControlByName(tbcPanels, "tab" & btn.Name.Substring(3)), TabPage)
            Me.ActivateTab(tabPage, btn)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "SelectTab", Me.Text, ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    Private Sub ActivateTab(e As TabPage, ByVal ctrlButtonMenu As Button)
        Try
            ' A missing page, for example from a failed name lookup, is ignored.
            If e IsNot Nothing Then
                ' Re-selecting the current page is skipped, so repeated clicks do not reset the
                ' header label.
                If Not e.Equals(Me._lastSelectedTab) Then
                    tbcPanels.SelectedTab = e
                    Me._lastSelectedTab = e
                    ' When called from the validator no button is given, so it is found by name:
                    ' page tabSecurity gives button btnSecurity.
                    If ctrlButtonMenu Is Nothing Then
                        ctrlButtonMenu = Me.FindMenuButton(tlpMenu, Me.GetMenuButtonName(e))
                    End If
                    ' The header reads the button text plus " Options", or plain "Options" when no
                    ' button matches the page.
                    If ctrlButtonMenu IsNot Nothing Then
                        Me.lblOptionName.Text = ctrlButtonMenu.Text & " Options"
                    Else
                        Me.lblOptionName.Text = "Options"
                    End If
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "SelectTab", Me.Text, ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    Private Function FindMenuButton(ByVal tlpMenu As TableLayoutPanel, ByVal ControlName As String) As Button
        Try
            If tlpMenu Is Nothing Then Return Nothing
            Return TryCast(FindControlByName(tlpMenu, ControlName), Button)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "FindMenuButton", Me.Text, ex.Message & vbCrLf & ex.ToString)
            Return Nothing
        End Try
    End Function

    Private Function FindControlByName(ByVal Container As Control, ByVal ControlName As String) As Control
        Try
            Dim Ctrl As Control
            ' Direct children are checked first, so a match at this level wins over a deeper
            ' control with the same name.
            For Each Ctrl In Container.Controls
                If Ctrl.Name = ControlName Then
                    Return Ctrl
                End If
            Next
            ' Then each child is searched recursively in order, and the first match found is
            ' returned.
            For Each Ctrl In Container.Controls
                Dim Found As Control = Me.FindControlByName(Ctrl, ControlName)
                If Found IsNot Nothing Then Return Found
            Next
            Return Nothing
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "FindControlByName", Me.Text, ex.Message & vbCrLf & ex.ToString)
            Return Nothing
        End Try
    End Function

    Private Function GetMenuButtonName(ByVal e As TabPage) As String
        ' Inverse of the swap in SelectTabForButton: tabGeneral gives btnGeneral. A page name
        ' shorter than three characters throws, and ActivateTab logs it.
        Return "btn" & e.Name.Substring(3)
    End Function

    Private Sub OnMenuButtonClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnRG900RFID.Click, btnGeneral.Click, btnDatabase.Click, btnSecurity.Click, btnEmailNotification.Click
        Try
            ' TryCast gives Nothing for a sender that is not a Button; then all buttons are only
            ' reset to the normal colour.
            Dim btn As Button = TryCast(sender, Button)
            HighlightMenuButton(btn)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "OnMenuButtonClick", Me.Text, ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    Private Sub HighlightMenuButton(btn As Button)
        Try
            ' Every child of tlpMenu must be a Button; any other control makes CType throw, so the
            ' clicked button is neither highlighted nor its page shown.
            For Each ctrl As Control In tlpMenu.Controls
                CType(ctrl, Button).BackColor = SystemColors.Control
            Next
            If btn IsNot Nothing Then
                btn.BackColor = Color.LightGreen
                ' Highlighting and page selection are joined here, so each menu click also
                ' switches the page.
                SelectTabForButton(btn)
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "HighlightMenuButton", Me.Text, ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    Private Shared Function TrimToMinute(value As TimeSpan) As TimeSpan
        ' Keeps only the hours and minutes parts: 1 day 2:30:45 becomes 2:30:00, since Hours holds
        ' 0 to 23 and the days are dropped.
        Return New TimeSpan(value.Hours, value.Minutes, 0)
    End Function

    Private Sub OnScanTimeUp(sender As Object, e As EventArgs) Handles btnUpActivityTimeout.Click
        Try
            Dim NewValue As Decimal = Me.nudScanTime.Value + 1
            ' Stepping past the maximum wraps to the minimum; with a range of 1 to 10, pressing up
            ' at 10 gives 1.
            If NewValue > Me.nudScanTime.Properties.MaxValue Then
                Me.nudScanTime.Value = Me.nudScanTime.Properties.MinValue
            Else
                Me.nudScanTime.Value = NewValue
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "OnScanTimeUp", Me.Text, ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    Private Sub OnScanTimeDown(sender As Object, e As EventArgs) Handles btnDownActivityTimeout.Click
        Try
            Dim NewValue As Decimal = Me.nudScanTime.Value - 1
            ' Stepping below the minimum wraps to the maximum; with a range of 1 to 10, pressing
            ' down at 1 gives 10.
            If NewValue < Me.nudScanTime.Properties.MinValue Then
                Me.nudScanTime.Value = Me.nudScanTime.Properties.MaxValue
            Else
                Me.nudScanTime.Value = NewValue
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "OnScanTimeDown", Me.Text, ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    Private Sub OnPingClick(sender As Object, e As EventArgs) Handles btnRFIDPing.Click
        Try
            ' The ping runs on the UI thread and can block for up to five seconds, so the button
            ' is disabled to avoid repeated clicks.
            Me.btnRFIDPing.Enabled = False
            Me.PingSpeedwayHost(Me.txtSpeedwayIPAddressValue.Text)
            ' PingSpeedwayHost handles its own errors, so this line is reached and the button
            ' comes back even when the ping fails.
            Me.btnRFIDPing.Enabled = True
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "OnPingClick", Me.Text, ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub


    Private Sub PingSpeedwayHost(ByVal Address As String)
        Try
            Dim ping As New System.Net.NetworkInformation.Ping()
            ' The timeout is 5000 milliseconds; spaces around the typed address are removed first.
            Dim pingReply As System.Net.NetworkInformation.PingReply = ping.Send(Address.Trim, 5000)
            If pingReply.Status = System.Net.NetworkInformation.IPStatus.Success Then
                BigMessageBox.Show("Success", "Ping IP Address",
                                       MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, 0)
            Else
                ' Any status other than Success is shown by its enum name, for example TimedOut.
                BigMessageBox.Show("Ping failed with status " & pingReply.Status.ToString, "Ping IP Address",
                                       MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0)
            End If
        Catch ex As Exception
            ' An address that cannot be resolved or used makes Send throw; the message is shown to
            ' the user and also logged.
            BigMessageBox.Show(ex.Message, "Ping Ip Address",
                                       MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0)
            AppLogger.LogMsg(LogLevel.Errors, "PingSpeedwayHost", Me.Text, ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub



    Private Sub HandleNoOp(ByVal sender As Object, ByVal e As EventArgs) _
      Handles txtSQLConnectionString.GotFocus, txtStationName.GotFocus, txtNewPassword1.GotFocus, txtNewPassword2.GotFocus, txtCurrentPassword.GotFocus, txtRFIDPower.GotFocus, txtSpeedwayIPAddressValue.GotFocus
    End Sub

    Private Sub OnFolderBrowseClick(sender As Object, e As EventArgs) Handles btnFDB.Click
        Try
            ' A cancelled dialog leaves the location as it was.
            If Me.FBDItemFile.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                Me.txtFileLocation.Text = Me.FBDItemFile.SelectedPath
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "OnFolderBrowseClick", Me.Text, ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    Private Sub OnOpenFileClick(sender As Object, e As EventArgs) Handles btnOFD.Click
        Try
            ' A cancelled dialog leaves the location unchanged. Both this handler and the folder
            ' browser write to txtFileLocation, so it holds whichever path was picked last.
            If Me.ofdItemNumbers.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                Me.txtFileLocation.Text = Me.ofdItemNumbers.FileName
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "OnOpenFileClick", Me.Text, ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    Private Sub UpdateCheckBoxImage(ByVal sender As System.Object, ByVal e As System.EventArgs) _
      Handles cbRunInSAMode.CheckedChanged
        Try
            Dim checkBox As System.Windows.Forms.CheckBox = CType(sender, System.Windows.Forms.CheckBox)
            ' The image follows the checked state: a check mark when on, a delete mark when off.
            ' It changes only when the state changes.
            If checkBox.Checked Then
                checkBox.Image = My.Resources.CheckSmall
            Else
                checkBox.Image = My.Resources.DeleteSmall
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errors, "UpdateCheckBoxImage", Me.Text, ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

#End Region

End Class
End Namespace
