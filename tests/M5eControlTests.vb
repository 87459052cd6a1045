Imports System.Collections.Concurrent
Imports Bobcat_Tag_Initialization
Imports RenleTro.FTDI
Imports RenleTro.RFID.ThingMagic

' The RFID wand (M5eControl) driven as frmMain drives it, against the simulated reader of stubs/.
Public Class M5eControlTests
    Implements IDisposable

    ''' <summary>
    ''' Field file of the simulated reader: one tag per line, as 28 hex digits.
    ''' </summary>
    Private ReadOnly mFieldFile As String = IO.Path.GetTempFileName()
    ''' <summary>
    ''' The reader raises its events off the test thread. They are queued here as text, so WaitFor
    ''' can block on them and match them by prefix.
    ''' </summary>
    Private ReadOnly mEvents As New BlockingCollection(Of String)
    Private mReader As M5eControl

    Public Sub New()
        ' Both settings must be in place before Start, when the simulated reader looks for the
        ' device and the field file.
        Environment.SetEnvironmentVariable(FTDI.DevicesSetting, "0403:A629:RG900TEST1")
        Environment.SetEnvironmentVariable(MercuryComm.FieldFileSetting, mFieldFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the reader before the settings it depends on are cleared and the field file is
        ' deleted.
        If mReader IsNot Nothing Then mReader.ShutdownWithWait(3000)
        Environment.SetEnvironmentVariable(FTDI.DevicesSetting, Nothing)
        Environment.SetEnvironmentVariable(MercuryComm.FieldFileSetting, Nothing)
        IO.File.Delete(mFieldFile)
    End Sub

    ' As frmMain.EnumerateFtdiDevices and ConfigureReader: the serial of the attached wand, power, antenna, Start.
    Private Sub StartReader()
        Dim Devices As List(Of FTDI.DeviceInfo) = Nothing
        Dim SerialNumber As String = String.Empty
        ' GetDeviceList returns False when it cannot list devices. The serial number then stays
        ' empty and is not set on the reader.
        If FTDIUSBPort.GetDeviceList(Devices, Nothing) Then
            For Each fd As FTDI.DeviceInfo In Devices
                If fd.ID = 67348009 Then SerialNumber = fd.SerialNumber
            Next
        End If
        mReader = New M5eControl()
        AddHandler mReader.ConnectionStatusChanged, Sub(IsConnected) mEvents.Add("Connected " & IsConnected)
        AddHandler mReader.StatusChange, Sub(s, State) mEvents.Add("State " & State.ToString())
        ' The message is recorded when present; otherwise the written words are recorded as hex.
        AddHandler mReader.WriteDataResponse, Sub(s, Ok, Data, Msg) mEvents.Add("Written " & Ok & " " & If(Msg, Hex(Data)))
        AddHandler mReader.RFIDTagsRead, Sub(s, Tags) mEvents.Add("Tags " & String.Join(",", Tags.Select(Function(t) t.FullEPCHexString)))
        AddHandler mReader.RFIDProcessTimeout, Sub(s) mEvents.Add("Timeout")
        If SerialNumber <> String.Empty Then mReader.SerialNumber = SerialNumber
        mReader.TxPower = 20
        mReader.Antenna = Antennas.Antenna1
        mReader.Start()
    End Sub

    ' The first event (as text) that starts with Prefix, skipping others; Nothing after Timeout_ms.
    Private Function WaitFor(ByVal Prefix As String, Optional ByVal Timeout_ms As Integer = 3000) As String
        Dim Deadline As DateTime = DateTime.Now.AddMilliseconds(Timeout_ms)
        Dim Ev As String = Nothing
        ' The wait is the time left until the deadline, clamped at 0, because TryTake refuses
        ' negative timeouts other than -1. Events that do not match are taken and dropped.
        While mEvents.TryTake(Ev, CInt(Math.Max(0, (Deadline - DateTime.Now).TotalMilliseconds)))
            If Ev.StartsWith(Prefix) Then Return Ev
        End While
        Return Nothing
    End Function

    Private Shared Function Hex(ByVal Words As UShort()) As String
        ' Four hex digits per word, so seven words give the same 28-character form as a field-file
        ' line.
        Return String.Concat(Words.Select(Function(w) w.ToString("X4")))
    End Function

    Private Sub ConnectWithField(ByVal ParamArray Tags As String())
        ' The field is set before Start, so the first inventory already sees these tags.
        IO.File.WriteAllLines(mFieldFile, Tags)
        StartReader()
        ' Connection is awaited before Idle. A State Idle event raised before the connection event
        ' is dropped while waiting and then fails the second wait.
        Assert.NotNull(WaitFor("Connected True"))
        Assert.NotNull(WaitFor("State Idle"))
        Assert.True(mReader.IsConnected)
    End Sub

    <Fact>
    Public Sub WritesTheTagInTheFieldAndReadsItBack()
        ConnectWithField("3000000000000000000000000000")
        Dim Data As UShort() = {&H3008US, &H0US, &H12US, &H3456US, &H789AUS, &HBCDEUS, &HF01US}

        mReader.StartWriteTag(2000, Data)
        Assert.Equal("Written True " & Hex(Data), WaitFor("Written"))
        ' A successful write replaces the single tag line in the field file with the written
        ' words.
        Assert.Equal({Hex(Data)}, IO.File.ReadAllLines(mFieldFile))

        mReader.StartReadTag(2000)
        Assert.Equal("Tags " & Hex(Data), WaitFor("Tags"))
        mReader.StopReadTag()
    End Sub

    <Fact>
    Public Sub WriteNeedsExactlyOneTagAndAnEmptyReadTimesOut()
        ConnectWithField()
        Dim Data As UShort() = {&H3008US, 0, 0, 0, 0, 0, 1}

        mReader.StartWriteTag(2000, Data)
        ' An empty field makes the write fail with a message, not a timeout.
        Assert.Equal("Written False Could not find a tag", WaitFor("Written"))

        IO.File.WriteAllLines(mFieldFile, {"3000000000000000000000000000", "3000000000000000000000000001"})
        mReader.StartWriteTag(2000, Data)
        Assert.Equal("Written False Multiple tags on the reader, not supported for programming", WaitFor("Written"))
        ' With two tags present nothing is written; the first line is unchanged.
        Assert.Equal("3000000000000000000000000000", IO.File.ReadAllLines(mFieldFile)(0))

        IO.File.WriteAllLines(mFieldFile, New String() {})
        ' A read over an empty field ends with the timeout event after 300 ms.
        mReader.StartReadTag(300)
        Assert.NotNull(WaitFor("Timeout"))
    End Sub

    <Fact>
    Public Sub NoDeviceAttachedNeverConnects()
        ' With the device setting cleared no wand is listed, so the reader faults and stays
        ' unconnected for the whole 1200 ms wait.
        Environment.SetEnvironmentVariable(FTDI.DevicesSetting, Nothing)
        StartReader()
        Assert.NotNull(WaitFor("State Faulted"))
        Assert.Null(WaitFor("Connected True", 1200))
        Assert.False(mReader.IsConnected)
    End Sub

End Class
