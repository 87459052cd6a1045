' A Windows Forms options dialog: this part of the partial class declares its controls and
' releases designer components when the form is disposed. The controls group into tabs for tag
' data, shift start times and the RG900 RFID reader, plus fields for printer port, item file
' location, email and host connection details, logging flags and overage limits. The partial class
' also holds a reader-control reference, the last selected tab and a form validator, shared with
' its other parts.
Namespace Bobcat_Tag_Initialization
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmOptions
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private _components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Because these fields are WithEvents, handlers in other parts of the class can use Handles
    ''' clauses, and assigning a new control to a field moves those handlers from the old object to
    ''' the new one.
    ''' </summary>
    Friend WithEvents btnZebra As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    ''' <summary>
    ''' The context menu's items are split into groups by the separators declared between them.
    ''' </summary>
    Friend WithEvents cmsMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents WhiteWoodToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents StainedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents FinishedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents GlazedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cboZebraPrinterPort As System.Windows.Forms.ComboBox
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents InsertPanelToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Three tab pages are declared here: tag data, shifts and RG900 RFID, each with its own group
    ''' of controls.
    ''' </summary>
    Friend WithEvents tabTagData As System.Windows.Forms.TabPage
    Friend WithEvents txtMfrCode As System.Windows.Forms.TextBox
    Friend WithEvents txtStationId As System.Windows.Forms.TextBox
    Friend WithEvents txtPlantCode As System.Windows.Forms.TextBox
    Friend WithEvents lblStationId As System.Windows.Forms.Label
    Friend WithEvents lblPlantCode As System.Windows.Forms.Label
    Friend WithEvents lblMfrCode As System.Windows.Forms.Label
    Friend WithEvents cboFilterValue As System.Windows.Forms.ComboBox
    Friend WithEvents lblFilterValue As System.Windows.Forms.Label
    Friend WithEvents btnSecurity As System.Windows.Forms.Button
    Friend WithEvents btnTagData As System.Windows.Forms.Button
    Friend WithEvents btnShifts As System.Windows.Forms.Button
    Friend WithEvents tabShifts As System.Windows.Forms.TabPage
    Friend WithEvents lblShift1StartTime As System.Windows.Forms.Label
    ''' <summary>
    ''' The three shift pickers are independent controls, so nothing in this part checks that the
    ''' start times are in order.
    ''' </summary>
    Friend WithEvents dtpShift1StartTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblShift2StartTime As System.Windows.Forms.Label
    Friend WithEvents dtpShift2StartTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblShift3StartTime As System.Windows.Forms.Label
    Friend WithEvents dtpShift3StartTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents cbRunInSAMode As System.Windows.Forms.CheckBox
    Friend WithEvents txtFileLocation As System.Windows.Forms.TextBox
    Friend WithEvents btnOFD As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents ofdItemNumbers As System.Windows.Forms.OpenFileDialog
    Friend WithEvents cbVerboseLoggingEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents btnEmailNotification As System.Windows.Forms.Button
    Friend WithEvents txtEmailPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtEmailUserId As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents gbxMaxOverage As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' NumericUpDown values are Decimal and are limited by each control's Minimum and Maximum.
    ''' </summary>
    Friend WithEvents nudMaxItemOvr As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents nudMaxPalletOvr As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label12 As System.Windows.Forms.Label
    ''' <summary>
    ''' Port numbers and the host address are held as free text in TextBoxes, so the control itself
    ''' does no numeric or range checking.
    ''' </summary>
    Friend WithEvents txtSMTPort As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents txtHostPort As System.Windows.Forms.TextBox
    Friend WithEvents txtHostIPAddress As System.Windows.Forms.TextBox
    Friend WithEvents btnFDB As System.Windows.Forms.Button
    ''' <summary>
    ''' A folder browser sits alongside the open-file dialog, so a location can be chosen either as
    ''' a folder or as a file.
    ''' </summary>
    Friend WithEvents FBDItemFile As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents tabRG900RFID As System.Windows.Forms.TabPage
    Friend WithEvents lblRG900SerialNumber As System.Windows.Forms.Label
    Friend WithEvents cboRG900SerialNumber As System.Windows.Forms.ComboBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents txtRG900Power As System.Windows.Forms.TextBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents cbVerboseLoggingEnabled2 As System.Windows.Forms.CheckBox
    Friend WithEvents lblVersion As System.Windows.Forms.Label

    ''' <summary>
    ''' Protected, so forms that inherit from this one can reach the reader control.
    ''' </summary>
    Protected mReaderCtrl As M5eControl

    ''' <summary>
    ''' Stays Nothing until some code assigns a tab to it.
    ''' </summary>
    Private _lastSelectedTab As System.Windows.Forms.TabPage

    Private _formValidator As RenleTro.Windows.Forms.FormValidator

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' disposing is True only on an explicit Dispose call, not during finalization, and the
        ' container can be Nothing when no designer components exist, so the guard prevents a
        ' NullReferenceException.
        If disposing AndAlso _components IsNot Nothing Then
            _components.Dispose()
        End If
        ' The base call must still run on both paths, so that the form's handle and child controls
        ' are released.
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
