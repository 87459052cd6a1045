Imports System.Windows.Forms
Imports Bobcat_Tag_Initialization
Imports RenleTro.FTDI

' The Options dialog (frmOptions) opened as frmMain opens it: New frmOptions(False), ShowDialog.
Public Class OptionsTests
    Implements IDisposable

    ' Two wands attached (the RG900's FTDI ID, 0403:A629).
    Public Sub New()
        ' xUnit builds a new instance of this class for each test, so every test starts with these
        ' two simulated RG900 devices listed under FTDI.DevicesSetting.
        Environment.SetEnvironmentVariable(FTDI.DevicesSetting, "0403:A629:RG900OPT1;0403:A629:RG900OPT2")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Setting the variable to Nothing removes it from the process environment, so the device
        ' list does not carry over into tests outside this class.
        Environment.SetEnvironmentVariable(FTDI.DevicesSetting, Nothing)
    End Sub

    ' Runs the dialog modally; Work runs once it is shown and any message box it raises is closed and counted.
    Private Shared Function RunDialog(ByVal Work As Action(Of frmOptions), Optional ByRef BoxesClosed As Integer = 0) As DialogResult
        ' Work runs inside the dialog's message loop, so an exception there cannot reach the test
        ' directly; it is kept here and rethrown after ShowDialog returns.
        Dim failure As Exception = Nothing
        Dim closed As Integer = 0
        Dim result As DialogResult
        ' This Timer is the Windows Forms one, so its Tick runs on the UI thread every 100 ms
        ' while the modal loop is running; the form and timer are both disposed at End Using.
        Using frm As New frmOptions(False), boxCloser As New Timer With {.Interval = 100}
            AddHandler boxCloser.Tick, Sub()
                                           ' ToList takes a snapshot first, because closing a form
                                           ' changes Application.OpenForms during the loop.
                                           For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                               ' On a single-line If, both statements after Then
                                               ' are conditional, so only forms that were actually
                                               ' closed are counted, across every tick.
                                               If f IsNot frm Then f.Close() : closed += 1
                                           Next
                                       End Sub
            ' Work is posted with BeginInvoke instead of run inside Shown, so it starts from the
            ' message loop once the dialog is fully displayed.
            AddHandler frm.Shown, Sub()
                                      frm.BeginInvoke(New MethodInvoker(Sub()
                                                                            Try
                                                                                Work(frm)
                                                                            Catch ex As Exception
                                                                                failure = ex
                                                                            End Try
                                                                            ' If Work already ended the dialog, for example
                                                                            ' through OK or Cancel, it is no longer visible and
                                                                            ' this is skipped; otherwise closing it ends
                                                                            ' ShowDialog with Cancel, so the test cannot hang.
                                                                            If frm.Visible Then frm.Close()
                                                                        End Sub))
                                  End Sub
            ' The timer must be running before ShowDialog blocks, so that forms opened by Work are
            ' closed within the modal loop.
            boxCloser.Start()
            result = frm.ShowDialog()
        End Using
        ' The dialog is already disposed at this point; the original exception is kept as the
        ' inner exception.
        If failure IsNot Nothing Then Throw New Exception("In the dialog: " & failure.Message, failure)
        ' BoxesClosed is assigned only when Work did not fail.
        BoxesClosed = closed
        Return result
    End Function

    Private Shared Function Ctrl(Of T As Control)(ByVal frm As Form, ByVal Name As String) As T
        ' Searching all children reaches controls nested in tab pages; a missing name throws on
        ' index 0, and a wrong type throws in CType.
        Return CType(frm.Controls.Find(Name, True)(0), T)
    End Function

    Private Shared Function StoredConfig() As AppConfig
        ' This AppConfig is separate from App.Configuration; the tests read it after the dialog
        ' closes to see what was written.
        Dim cfg As New AppConfig()
        cfg.Initialize()
        Return cfg
    End Function

    ' The options password is stored as the SHA-256 of its UTF-8 text in hex.
    Private Shared Function Sha256Hex(ByVal Text As String) As String
        Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            ' "x2" gives two lowercase hex digits per byte, so the 32-byte hash becomes 64
            ' characters.
            Return String.Concat(sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Text)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    <Fact>
    Public Sub OpensOnReaderPageWithStoredSettingsAndOkSavesThem()
        ' These values are written before the dialog opens, so it has known stored settings to
        ' load.
        App.Configuration.RG900_SerialNumber = "RG900OPT1"
        App.Configuration.RG900_TxPower_dBm = 17
        App.Configuration.VerboseLoggingEnabled = True
        App.Configuration.Write()
        Dim page As String = Nothing, caption As String = Nothing, serial As String = Nothing, power As String = Nothing, verbose As Boolean
        Dim result As DialogResult = RunDialog(Sub(frm)
                                                   ' These reads come before any edits, so they show
                                                   ' what the dialog loaded.
                                                   page = Ctrl(Of TabControl)(frm, "tbcPanels").SelectedTab.Name
                                                   caption = Ctrl(Of Label)(frm, "lblOptionName").Text
                                                   serial = Ctrl(Of ComboBox)(frm, "cboRG900SerialNumber").Text
                                                   power = Ctrl(Of TextBox)(frm, "txtRG900Power").Text
                                                   verbose = Ctrl(Of CheckBox)(frm, "cbVerboseLoggingEnabled2").Checked
                                                   Ctrl(Of TextBox)(frm, "txtRG900Power").Text = "21"
                                                   Ctrl(Of CheckBox)(frm, "cbVerboseLoggingEnabled2").Checked = False
                                                   ' "RG900OPT2" is the second device in the list set
                                                   ' by the constructor.
                                                   Ctrl(Of ComboBox)(frm, "cboRG900SerialNumber").SelectedItem = "RG900OPT2"
                                                   ' OK closes the dialog itself, so RunDialog does not
                                                   ' close it again and the result stays OK.
                                                   Ctrl(Of Button)(frm, "btnOK").PerformClick()
                                               End Sub)
        Assert.Equal("tabRG900RFID", page)
        Assert.Equal("RG900 RFID Options", caption)
        Assert.Equal("RG900OPT1", serial)
        Assert.Equal("17", power)
        Assert.True(verbose)
        Assert.Equal(DialogResult.OK, result)
        Dim saved As AppConfig = StoredConfig()
        ' The power is entered as the text "21" but stored as the number 21.0.
        Assert.Equal(21.0, saved.RG900_TxPower_dBm)
        Assert.False(saved.VerboseLoggingEnabled)
        Assert.Equal("RG900OPT2", saved.RG900_SerialNumber)
    End Sub

    <Fact>
    Public Sub PowerOutsideRangeIsRefusedAndCancelKeepsSettings()
        App.Configuration.RG900_TxPower_dBm = 12
        App.Configuration.Write()
        Dim refused As Boolean, accepted As Boolean
        Dim result As DialogResult = RunDialog(Sub(frm)
                                                   Dim power As TextBox = Ctrl(Of TextBox)(frm, "txtRG900Power")
                                                   power.Text = "30"
                                                   ' ValidateChildren returns False when a control's
                                                   ' validation refuses its value; 30 is refused here
                                                   ' and 23 is accepted.
                                                   refused = Not frm.ValidateChildren()
                                                   power.Text = "23"
                                                   accepted = frm.ValidateChildren()
                                                   Ctrl(Of Button)(frm, "btnCancel").PerformClick()
                                               End Sub)
        Assert.True(refused)
        Assert.True(accepted)
        Assert.Equal(DialogResult.Cancel, result)
        ' Cancel discards the accepted 23, so the stored value is still 12.
        Assert.Equal(12.0, StoredConfig().RG900_TxPower_dBm)
    End Sub

    <Fact>
    Public Sub SecurityPageChangesPasswordOnlyWhenCurrentIsRightAndNewOnesMatch()
        ' The current password is stored only as its hash, here the hash of "old".
        App.Configuration.InstalledResourceCode = Sha256Hex("old")
        App.Configuration.Write()
        Dim page As String = Nothing, boxes As Integer
        RunDialog(Sub(frm)
                      Ctrl(Of Button)(frm, "btnSecurity").PerformClick()
                      page = Ctrl(Of TabControl)(frm, "tbcPanels").SelectedTab.Name
                      Ctrl(Of TextBox)(frm, "txtCurrentPassword").Text = "old"
                      Ctrl(Of TextBox)(frm, "txtNewPassword1").Text = "new1"
                      Ctrl(Of TextBox)(frm, "txtNewPassword2").Text = "new2"
                      ' "new1" and "new2" differ, so one message box is expected, and the stored
                      ' hash must remain that of "old".
                      Ctrl(Of Button)(frm, "btnSetNewPassword").PerformClick()
                  End Sub, boxes)
        Assert.Equal("tabSecurity", page)
        Assert.Equal(1, boxes)
        Assert.Equal(Sha256Hex("old"), StoredConfig().InstalledResourceCode)

        RunDialog(Sub(frm)
                      Ctrl(Of Button)(frm, "btnSecurity").PerformClick()
                      Ctrl(Of TextBox)(frm, "txtCurrentPassword").Text = "old"
                      Ctrl(Of TextBox)(frm, "txtNewPassword1").Text = "new"
                      Ctrl(Of TextBox)(frm, "txtNewPassword2").Text = "new"
                      Ctrl(Of Button)(frm, "btnSetNewPassword").PerformClick()
                  End Sub, boxes)
        Assert.Equal(0, boxes)
        Assert.Equal(Sha256Hex("new"), StoredConfig().InstalledResourceCode)
    End Sub

    <Fact>
    Public Sub ActivityTimeoutWrapsAtItsEnds()
        Dim afterUp As Decimal, afterDown As Decimal
        RunDialog(Sub(frm)
                      Dim spin As DevExpress.XtraEditors.SpinEdit = Ctrl(Of DevExpress.XtraEditors.SpinEdit)(frm, "nudScanTime")
                      ' The General page has no visible menu button: bring it forward directly.
                      Ctrl(Of TabControl)(frm, "tbcPanels").SelectedTab = Ctrl(Of TabPage)(frm, "tabGeneral")
                      ' 3000 is the top value here: Up from 3000 wraps to 10, and Down from 10
                      ' wraps back to 3000, as the asserts check.
                      spin.Value = 3000
                      Ctrl(Of Button)(frm, "btnUpActivityTimeout").PerformClick()
                      afterUp = spin.Value
                      Ctrl(Of Button)(frm, "btnDownActivityTimeout").PerformClick()
                      afterDown = spin.Value
                  End Sub)
        Assert.Equal(10D, afterUp)
        Assert.Equal(3000D, afterDown)
    End Sub

End Class
