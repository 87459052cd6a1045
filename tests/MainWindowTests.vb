Imports System.Windows.Forms
Imports Bobcat_Tag_Initialization
Imports RenleTro.FTDI
Imports RenleTro.GalaxyTrack.Bobcat
Imports RenleTro.RFID.ThingMagic

' The main window as My.Application starts it, with its Load run but not shown, so that the licence
' check of Shown does not close it; the simulated wand has one blank tag in its field.
Public Class MainWindowTests
    Implements IDisposable

    Private Const BlankTag As String = "3000000000000000000000000000"
    Private ReadOnly mFieldFile As String = IO.Path.GetTempFileName()
    Private ReadOnly mBoxes As New List(Of String)
    Private ReadOnly mActions As New List(Of String)
    Private ReadOnly mBoxCloser As New Timer With {.Interval = 100}
    Private mForm As frmMain
    ' What the test types into the password prompt.
    Private mPassword As String = String.Empty

    Public Sub New()
        Environment.SetEnvironmentVariable(FTDI.DevicesSetting, "0403:A629:RG900MAIN1")
        Environment.SetEnvironmentVariable(MercuryComm.FieldFileSetting, mFieldFile)
        IO.File.WriteAllLines(mFieldFile, {BlankTag})
        ' Every dialog the window raises is answered here: the password prompt gets mPassword, message boxes are
        ' recorded (caption and text), other windows by their type, and closed.
        AddHandler mBoxCloser.Tick, AddressOf AnswerDialogs
        mBoxCloser.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mBoxCloser.Dispose()
        If mForm IsNot Nothing AndAlso Not mForm.IsDisposed Then mForm.Close() : mForm.Dispose()
        Environment.SetEnvironmentVariable(FTDI.DevicesSetting, Nothing)
        Environment.SetEnvironmentVariable(MercuryComm.FieldFileSetting, Nothing)
        IO.File.Delete(mFieldFile)
    End Sub

    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f Is mForm Then Continue For
            Dim prompt = TryCast(f, frmEnterPassword)
            If prompt IsNot Nothing Then
                prompt.txtPassword.Text = mPassword
                prompt.btnOK.PerformClick()
            Else
                Dim text = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                mBoxes.Add(If(text Is Nothing, f.GetType().Name, f.Text & ": " & CStr(text.GetValue(f))))
                f.Close()
            End If
        Next
    End Sub

    ' Pumps the window's messages until Condition holds or Timeout_ms pass.
    Private Shared Function WaitUntil(ByVal Condition As Func(Of Boolean), Optional ByVal Timeout_ms As Integer = 8000) As Boolean
        Dim Deadline As DateTime = DateTime.Now.AddMilliseconds(Timeout_ms)
        While Not Condition()
            If DateTime.Now > Deadline Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return True
    End Function

    ' Creates the window and runs its Load, then waits for the wand to connect.
    Private Sub LoadMainWindow()
        mForm = New frmMain()
        AddHandler mForm.lblAction.TextChanged, Sub() mActions.Add(mForm.lblAction.Text)
        Dim handle As IntPtr = mForm.Handle
        GetType(Form).GetMethod("OnLoad", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(mForm, {EventArgs.Empty})
        Assert.True(WaitUntil(Function() mForm.ssReaderStatus.Text = "Wand is Present" AndAlso mForm.btnWrite.Enabled))
    End Sub

    Private Sub EnterTagData(ByVal EXPNumber As String, ByVal RCLapMax As Integer)
        mForm.txtEXPNumber.Text = EXPNumber
        mForm.nudMglLoopCnt.Value = 3
        mForm.nudMogulLapMin.Value = 30
        mForm.nudMogulLapMax.Value = 90
        mForm.nudRCLapMin.Value = 40
        mForm.nudRCLapMax.Value = RCLapMax
    End Sub

    ' A button of a window that is not shown can't be clicked (PerformClick needs it visible): raise its Click.
    Private Shared Sub Click(ByVal Btn As Button)
        GetType(Button).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Btn, {EventArgs.Empty})
    End Sub

    Private Function Reader() As M5eControl
        Return CType(GetType(frmMain).GetField("m_M5eControl", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(mForm), M5eControl)
    End Function

    <Fact>
    Public Sub StartConnectsTheWandAndSuggestsTheNextEXPNumber()
        Dim Seed As New clsDBManager
        If Not clsDBManager.EXPNumbers.Exists("41") Then clsDBManager.EXPNumbers.Insert("41")
        clsDBManager.EXPNumbers.Update("41")
        LoadMainWindow()
        Assert.Equal("42", mForm.txtEXPNumber.Text)
        Assert.True(Reader().IsConnected)
    End Sub

    <Fact>
    Public Sub ContinueWritesVerifiesAndStoresTheTag()
        Dim Seed As New clsDBManager
        Dim EXPNumber As String = (DateTime.Now.Ticks Mod 900000 + 1000).ToString()
        LoadMainWindow()

        ' A maximum lap time not above its minimum writes nothing.
        EnterTagData(EXPNumber, 40)
        Click(mForm.btnWrite)
        Assert.True(WaitUntil(Function() mBoxes.Any(Function(b) b.StartsWith("Validation Error"))))
        Assert.Equal({BlankTag}, IO.File.ReadAllLines(mFieldFile))

        EnterTagData(EXPNumber, 80)
        Click(mForm.btnWrite)
        Assert.True(WaitUntil(Function() mActions.Any(Function(a) a.StartsWith("RFID Tag Verified"))))
        Dim Written As BCAT96 = BCAT96.TryConvertTagHexToBCAT96(IO.File.ReadAllLines(mFieldFile)(0))
        Assert.Equal({CULng(EXPNumber), 3UL, 30UL, 90UL, 40UL, 80UL}, {Written.EXPNumber, Written.MogulLoopCount, Written.MinMogulTime, Written.MaxMogulTime, Written.MinRCTime, Written.MaxRCTime})
        Assert.True(clsDBManager.EXPNumbers.Exists(EXPNumber))
        Assert.Equal((CInt(EXPNumber) + 1).ToString(), mForm.txtEXPNumber.Text)
    End Sub

    <Fact>
    Public Sub FailedWriteAndFailedVerifyAreShownAndReVerifyDoesNotRewrite()
        Dim Seed As New clsDBManager
        Dim EXPNumber As String = (DateTime.Now.Ticks Mod 900000 + 1000).ToString()
        LoadMainWindow()

        ' No tag in the field: the write fails.
        IO.File.WriteAllLines(mFieldFile, New String() {})
        EnterTagData(EXPNumber, 80)
        Click(mForm.btnWrite)
        Assert.True(WaitUntil(Function() mForm.lblAction.Text = "Write Of Tag Failed"))

        ' The tag is written, then leaves the field before the window asks for the read-back.
        IO.File.WriteAllLines(mFieldFile, {BlankTag})
        Click(mForm.btnWrite)
        Dim Deadline As DateTime = DateTime.Now.AddSeconds(5)
        While IO.File.ReadAllText(mFieldFile).Trim() = BlankTag AndAlso DateTime.Now < Deadline
            Threading.Thread.Sleep(20)
        End While
        Dim WrittenLine As String = IO.File.ReadAllText(mFieldFile).Trim()
        IO.File.WriteAllLines(mFieldFile, New String() {})
        Assert.True(WaitUntil(Function() mForm.lblAction.Text = "Failed To Verify RFID Tag Contents", 12000))
        Assert.Equal("Re-Verify Tag", mForm.btnWrite.Text)

        ' Back in the field: the button reads it again without writing.
        IO.File.WriteAllLines(mFieldFile, {WrittenLine})
        mActions.Clear()
        Click(mForm.btnWrite)
        Assert.True(WaitUntil(Function() mActions.Any(Function(a) a.StartsWith("RFID Tag Verified"))))
        Assert.DoesNotContain("Writing to RFID Tag", mActions)
        Assert.True(clsDBManager.EXPNumbers.Exists(EXPNumber))
    End Sub

    <Fact>
    Public Sub CheckTagShowsTheFieldsOrWrongTagType()
        Dim Tag As New BCAT96(BCAT96.FilterValues.Other, 4321UL) With {.MogulLoopCount = 2, .MinMogulTime = 10, .MaxMogulTime = 20, .MinRCTime = 30, .MaxRCTime = 50}
        IO.File.WriteAllLines(mFieldFile, {Tag.GetHexString()})
        LoadMainWindow()
        Click(mForm.btnReadTag)
        Assert.True(WaitUntil(Function() mBoxes.Count > 0))
        Assert.StartsWith("Check Tag: Tag Data:", mBoxes(0))
        Assert.Contains("EXP Number: 4321", mBoxes(0))

        ' Another tag type: the AFI of the PC word is not a BCAT-96 one.
        IO.File.WriteAllLines(mFieldFile, {"300B" & Tag.GetHexString().Substring(4)})
        Assert.True(WaitUntil(Function() mForm.btnReadTag.Enabled))
        Click(mForm.btnReadTag)
        Assert.True(WaitUntil(Function() mBoxes.Count > 1))
        Assert.Equal("Invalid Tag: Wrong Tag type", mBoxes(1))
    End Sub

    <Fact>
    Public Sub OptionsNeedTheirPasswordAndExitShutsTheReaderDown()
        ' First run: no configuration yet, so Load stores the default options password.
        IO.File.Delete(IO.Path.Combine(GetAppDataFolder(), "Bobcat_Tag_Initialization.config.json"))
        App.Configuration = New AppConfig()
        App.Configuration.Initialize()
        LoadMainWindow()
        mPassword = "<default-options-password>"
        mForm.mnuOptions.PerformClick()
        Assert.Equal({"frmOptions"}, mBoxes)
        Assert.True(WaitUntil(Function() Reader() IsNot Nothing AndAlso Reader().IsConnected))

        Dim Wand As M5eControl = Reader()
        mPassword = "not the password"
        mForm.mnuOptions.PerformClick()
        Assert.Equal({"frmOptions", "Permission Denied: Invalid Password"}, mBoxes)
        Assert.Same(Wand, Reader())
        Assert.True(Wand.IsRunning())

        mForm.mnuExit.PerformClick()
        Assert.True(mForm.IsDisposed OrElse Not mForm.Visible)
        Assert.False(Wand.IsRunning())
    End Sub

End Class
