Namespace Bobcat_Tag_Initialization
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
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ssRFID = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ssReaderStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tssFillerLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblVersion = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.btnWrite = New System.Windows.Forms.Button()
        Me.btnReadTag = New System.Windows.Forms.Button()
        Me.btnMenu = New System.Windows.Forms.Button()
        Me.cmsMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.ilIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.gbxMogulLapTime = New System.Windows.Forms.GroupBox()
        Me.nudMogulLapMax = New System.Windows.Forms.NumericUpDown()
        Me.nudMogulLapMin = New System.Windows.Forms.NumericUpDown()
        Me.gbxRC = New System.Windows.Forms.GroupBox()
        Me.nudRCLapMax = New System.Windows.Forms.NumericUpDown()
        Me.nudRCLapMin = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtEXPNumber = New System.Windows.Forms.TextBox()
        Me.nudMglLoopCnt = New System.Windows.Forms.NumericUpDown()
        Me.tmrFlash = New System.Windows.Forms.Timer(Me.components)
        Me.tmrAppReady = New System.Windows.Forms.Timer(Me.components)
        Me.lblAction = New System.Windows.Forms.Label()
        Me.StatusStrip1.SuspendLayout()
        Me.cmsMenu.SuspendLayout()
        Me.gbxMogulLapTime.SuspendLayout()
        CType(Me.nudMogulLapMax, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMogulLapMin, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbxRC.SuspendLayout()
        CType(Me.nudRCLapMax, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudRCLapMin, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMglLoopCnt, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.AutoSize = False
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ssRFID, Me.ssReaderStatus, Me.tssFillerLabel, Me.lblVersion})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 673)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(985, 60)
        Me.StatusStrip1.TabIndex = 9
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ssRFID
        '
        Me.ssRFID.Font = New System.Drawing.Font("Segoe UI", 24.0!)
        Me.ssRFID.Name = "ssRFID"
        Me.ssRFID.Size = New System.Drawing.Size(93, 55)
        Me.ssRFID.Text = "RFID:"
        '
        'ssReaderStatus
        '
        Me.ssReaderStatus.BackColor = System.Drawing.Color.Red
        Me.ssReaderStatus.Font = New System.Drawing.Font("Segoe UI", 24.0!, System.Drawing.FontStyle.Bold)
        Me.ssReaderStatus.Name = "ssReaderStatus"
        Me.ssReaderStatus.Size = New System.Drawing.Size(221, 55)
        Me.ssReaderStatus.Text = "Wand is NOT Present"
        '
        'tssFillerLabel
        '
        Me.tssFillerLabel.AutoSize = False
        Me.tssFillerLabel.Name = "tssFillerLabel"
        Me.tssFillerLabel.Size = New System.Drawing.Size(37, 55)
        Me.tssFillerLabel.Text = "    "
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = False
        Me.lblVersion.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All
        Me.lblVersion.BorderStyle = System.Windows.Forms.Border3DStyle.Sunken
        Me.lblVersion.Font = New System.Drawing.Font("Segoe UI", 12.0!)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(175, 55)
        Me.lblVersion.Text = "Version:"
        '
        'lblMessage
        '
        Me.lblMessage.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblMessage.Font = New System.Drawing.Font("Microsoft Sans Serif", 28.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessage.Location = New System.Drawing.Point(0, 629)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(985, 44)
        Me.lblMessage.TabIndex = 29
        Me.lblMessage.Text = "Information Message"
        Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnWrite
        '
        Me.btnWrite.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnWrite.Location = New System.Drawing.Point(83, 434)
        Me.btnWrite.Name = "btnWrite"
        Me.btnWrite.Size = New System.Drawing.Size(186, 105)
        Me.btnWrite.TabIndex = 38
        Me.btnWrite.Text = "CONTINUE"
        Me.btnWrite.UseVisualStyleBackColor = True
        '
        'btnReadTag
        '
        Me.btnReadTag.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnReadTag.Location = New System.Drawing.Point(654, 434)
        Me.btnReadTag.Name = "btnReadTag"
        Me.btnReadTag.Size = New System.Drawing.Size(186, 105)
        Me.btnReadTag.TabIndex = 39
        Me.btnReadTag.Text = "Check Tag"
        Me.btnReadTag.UseVisualStyleBackColor = True
        '
        'btnMenu
        '
        Me.btnMenu.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnMenu.BackColor = System.Drawing.Color.LightSteelBlue
        Me.btnMenu.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMenu.Image = My.Resources.Resources.navigate_down
        Me.btnMenu.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnMenu.Location = New System.Drawing.Point(821, 39)
        Me.btnMenu.Name = "btnMenu"
        Me.btnMenu.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.btnMenu.Size = New System.Drawing.Size(164, 52)
        Me.btnMenu.TabIndex = 40
        Me.btnMenu.Text = "&Menu"
        Me.btnMenu.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnMenu.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnMenu.UseVisualStyleBackColor = False
        '
        'cmsMenu
        '
        Me.cmsMenu.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmsMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOptions, Me.mnuSep1, Me.mnuExit})
        Me.cmsMenu.Name = "cmsMenu"
        Me.cmsMenu.Size = New System.Drawing.Size(167, 78)
        '
        'mnuOptions
        '
        Me.mnuOptions.Name = "mnuOptions"
        Me.mnuOptions.Size = New System.Drawing.Size(166, 34)
        Me.mnuOptions.Text = "&Options"
        '
        'mnuSep1
        '
        Me.mnuSep1.Name = "mnuSep1"
        Me.mnuSep1.Size = New System.Drawing.Size(163, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(166, 34)
        Me.mnuExit.Text = "E&xit"
        '
        'ilIcons
        '
        Me.ilIcons.ImageStream = CType(resources.GetObject("ilIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ilIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.ilIcons.Images.SetKeyName(0, "Wand_Disconnected_Night_100x100.png")
        Me.ilIcons.Images.SetKeyName(1, "Wand_Connected_Green_100x100.png")
        Me.ilIcons.Images.SetKeyName(2, "Wand_Connected_Yellow_100x100.png")
        Me.ilIcons.Images.SetKeyName(3, "Wand_Connected_Red_100x100.png")
        Me.ilIcons.Images.SetKeyName(4, "Wand_Connection_Error_100x100.png")
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 36.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(266, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(493, 55)
        Me.Label1.TabIndex = 42
        Me.Label1.Text = "Bobcat Tag Initialization"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(36, 101)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(147, 26)
        Me.Label2.TabIndex = 43
        Me.Label2.Text = "EXP Number:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(36, 152)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(195, 26)
        Me.Label3.TabIndex = 44
        Me.Label3.Text = "Mogul Loop Count:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(37, 46)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(108, 26)
        Me.Label4.TabIndex = 45
        Me.Label4.Text = "Minimum:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(419, 46)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(114, 26)
        Me.Label5.TabIndex = 46
        Me.Label5.Text = "Maximum:"
        '
        'gbxMogulLapTime
        '
        Me.gbxMogulLapTime.Controls.Add(Me.nudMogulLapMax)
        Me.gbxMogulLapTime.Controls.Add(Me.nudMogulLapMin)
        Me.gbxMogulLapTime.Controls.Add(Me.Label4)
        Me.gbxMogulLapTime.Controls.Add(Me.Label5)
        Me.gbxMogulLapTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbxMogulLapTime.Location = New System.Drawing.Point(41, 202)
        Me.gbxMogulLapTime.Name = "gbxMogulLapTime"
        Me.gbxMogulLapTime.Size = New System.Drawing.Size(892, 100)
        Me.gbxMogulLapTime.TabIndex = 47
        Me.gbxMogulLapTime.TabStop = False
        Me.gbxMogulLapTime.Text = "Lap Time In Seconds For Mogul Course:"
        '
        'nudMogulLapMax
        '
        Me.nudMogulLapMax.Location = New System.Drawing.Point(552, 44)
        Me.nudMogulLapMax.Maximum = New Decimal(New Integer() {4095, 0, 0, 0})
        Me.nudMogulLapMax.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudMogulLapMax.Name = "nudMogulLapMax"
        Me.nudMogulLapMax.Size = New System.Drawing.Size(120, 32)
        Me.nudMogulLapMax.TabIndex = 48
        Me.nudMogulLapMax.Value = New Decimal(New Integer() {60, 0, 0, 0})
        '
        'nudMogulLapMin
        '
        Me.nudMogulLapMin.Location = New System.Drawing.Point(174, 44)
        Me.nudMogulLapMin.Maximum = New Decimal(New Integer() {4095, 0, 0, 0})
        Me.nudMogulLapMin.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudMogulLapMin.Name = "nudMogulLapMin"
        Me.nudMogulLapMin.Size = New System.Drawing.Size(120, 32)
        Me.nudMogulLapMin.TabIndex = 47
        Me.nudMogulLapMin.Value = New Decimal(New Integer() {60, 0, 0, 0})
        '
        'gbxRC
        '
        Me.gbxRC.Controls.Add(Me.nudRCLapMax)
        Me.gbxRC.Controls.Add(Me.nudRCLapMin)
        Me.gbxRC.Controls.Add(Me.Label6)
        Me.gbxRC.Controls.Add(Me.Label7)
        Me.gbxRC.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbxRC.Location = New System.Drawing.Point(41, 318)
        Me.gbxRC.Name = "gbxRC"
        Me.gbxRC.Size = New System.Drawing.Size(892, 100)
        Me.gbxRC.TabIndex = 48
        Me.gbxRC.TabStop = False
        Me.gbxRC.Text = "Lap Time In Seconds For Rollercross Course:"
        '
        'nudRCLapMax
        '
        Me.nudRCLapMax.Location = New System.Drawing.Point(552, 44)
        Me.nudRCLapMax.Maximum = New Decimal(New Integer() {4095, 0, 0, 0})
        Me.nudRCLapMax.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudRCLapMax.Name = "nudRCLapMax"
        Me.nudRCLapMax.Size = New System.Drawing.Size(120, 32)
        Me.nudRCLapMax.TabIndex = 49
        Me.nudRCLapMax.Value = New Decimal(New Integer() {60, 0, 0, 0})
        '
        'nudRCLapMin
        '
        Me.nudRCLapMin.Location = New System.Drawing.Point(174, 44)
        Me.nudRCLapMin.Maximum = New Decimal(New Integer() {4095, 0, 0, 0})
        Me.nudRCLapMin.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudRCLapMin.Name = "nudRCLapMin"
        Me.nudRCLapMin.Size = New System.Drawing.Size(120, 32)
        Me.nudRCLapMin.TabIndex = 48
        Me.nudRCLapMin.Value = New Decimal(New Integer() {60, 0, 0, 0})
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(37, 46)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(108, 26)
        Me.Label6.TabIndex = 45
        Me.Label6.Text = "Minimum:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(419, 46)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(114, 26)
        Me.Label7.TabIndex = 46
        Me.Label7.Text = "Maximum:"
        '
        'txtEXPNumber
        '
        Me.txtEXPNumber.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEXPNumber.Location = New System.Drawing.Point(201, 98)
        Me.txtEXPNumber.MaxLength = 6
        Me.txtEXPNumber.Name = "txtEXPNumber"
        Me.txtEXPNumber.Size = New System.Drawing.Size(171, 32)
        Me.txtEXPNumber.TabIndex = 49
        '
        'nudMglLoopCnt
        '
        Me.nudMglLoopCnt.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.nudMglLoopCnt.Location = New System.Drawing.Point(252, 150)
        Me.nudMglLoopCnt.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.nudMglLoopCnt.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudMglLoopCnt.Name = "nudMglLoopCnt"
        Me.nudMglLoopCnt.Size = New System.Drawing.Size(120, 32)
        Me.nudMglLoopCnt.TabIndex = 50
        Me.nudMglLoopCnt.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'tmrFlash
        '
        Me.tmrFlash.Interval = 500
        '
        'tmrAppReady
        '
        Me.tmrAppReady.Interval = 1000
        '
        'lblAction
        '
        Me.lblAction.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblAction.Font = New System.Drawing.Font("Microsoft Sans Serif", 28.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAction.Location = New System.Drawing.Point(0, 585)
        Me.lblAction.Name = "lblAction"
        Me.lblAction.Size = New System.Drawing.Size(985, 44)
        Me.lblAction.TabIndex = 51
        Me.lblAction.Text = "Action Taking Place"
        Me.lblAction.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(985, 733)
        Me.Controls.Add(Me.lblAction)
        Me.Controls.Add(Me.nudMglLoopCnt)
        Me.Controls.Add(Me.txtEXPNumber)
        Me.Controls.Add(Me.gbxRC)
        Me.Controls.Add(Me.gbxMogulLapTime)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnMenu)
        Me.Controls.Add(Me.btnReadTag)
        Me.Controls.Add(Me.btnWrite)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "Bobcat Tag Initialization"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.cmsMenu.ResumeLayout(False)
        Me.gbxMogulLapTime.ResumeLayout(False)
        Me.gbxMogulLapTime.PerformLayout()
        CType(Me.nudMogulLapMax, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMogulLapMin, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbxRC.ResumeLayout(False)
        Me.gbxRC.PerformLayout()
        CType(Me.nudRCLapMax, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudRCLapMin, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMglLoopCnt, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ssRFID As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ssReaderStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents btnWrite As System.Windows.Forms.Button
    Friend WithEvents btnReadTag As System.Windows.Forms.Button
    Friend WithEvents btnMenu As System.Windows.Forms.Button
    Friend WithEvents cmsMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ilIcons As System.Windows.Forms.ImageList
    Friend WithEvents lblVersion As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents gbxMogulLapTime As System.Windows.Forms.GroupBox
    Friend WithEvents gbxRC As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents nudMogulLapMax As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudMogulLapMin As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudRCLapMax As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudRCLapMin As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtEXPNumber As System.Windows.Forms.TextBox
    Friend WithEvents nudMglLoopCnt As System.Windows.Forms.NumericUpDown
    Friend WithEvents tssFillerLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tmrFlash As System.Windows.Forms.Timer
    Friend WithEvents tmrAppReady As Timer
    Friend WithEvents lblAction As Label
End Class
End Namespace
