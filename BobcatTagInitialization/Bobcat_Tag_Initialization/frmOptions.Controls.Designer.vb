Namespace Bobcat_Tag_Initialization
Partial Class frmOptions
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblOptionName As Label
    Friend WithEvents lblSeparator As Label
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents chkEnableEmailNotifications As CheckBox
    Friend WithEvents lblSMTPServerName As Label
    Friend WithEvents txtSMTPServerName As TextBox
    Friend WithEvents lblFromAdrs As Label
    Friend WithEvents txtFromAddress As TextBox
    Friend WithEvents lblToAddress As Label
    Friend WithEvents txtToAddress As TextBox
    Friend WithEvents lblSubject As Label
    Friend WithEvents txtSubject As TextBox
    Friend WithEvents btnSendTestEmail As Button
    Friend WithEvents lblSQLConnectionString As Label
    Friend WithEvents txtSQLConnectionString As TextBox
    Friend WithEvents btnSQLTest As Button
    Friend WithEvents btnTestConnection As Button
    Friend WithEvents lblSpeedwayIPAddress As Label
    Friend WithEvents lblStationName As Label
    Friend WithEvents txtStationName As TextBox
    Friend WithEvents lblRG900Info As Label
    Friend WithEvents lblRG900Status As Label
    Friend WithEvents lblNewPassword1 As Label
    Friend WithEvents txtNewPassword1 As TextBox
    Friend WithEvents lblNewPassword2 As Label
    Friend WithEvents txtNewPassword2 As TextBox
    Friend WithEvents btnSetNewPassword As Button
    Friend WithEvents lblCurrentPassword As Label
    Friend WithEvents txtCurrentPassword As TextBox
    Friend WithEvents lblRG900Power As Label
    Friend WithEvents txtRFIDPower As TextBox
    Friend WithEvents lblRG900PowerUoM As Label
    Friend WithEvents tbcPanels As TabControl
    Friend WithEvents tabGeneral As TabPage
    Friend WithEvents tabXPortal As TabPage
    Friend WithEvents tabSecurity As TabPage
    Friend WithEvents tabDatabase As TabPage
    Friend WithEvents tabEmailNotification As TabPage
    Friend WithEvents btnDownActivityTimeout As Button
    Friend WithEvents btnUpActivityTimeout As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents tlpMenu As TableLayoutPanel
    Friend WithEvents btnRG900RFID As Button
    Friend WithEvents btnGeneral As Button
    Friend WithEvents txtSpeedwayIPAddressValue As TextBox
    Friend WithEvents btnDatabase As Button
    Friend WithEvents btnRFIDPing As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents txtPassword2Current As TextBox
    Friend WithEvents txtPassword2New1 As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents txtPassword2New2 As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents btnSetNewPassword2 As Button
    Friend WithEvents Label4 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents txtRxSensitivity As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents nudScanTime As DevExpress.XtraEditors.SpinEdit
    Friend WithEvents tabZebra As TabPage
End Class
End Namespace
