Imports RC = RenleTro.ReturnCodes
Imports AppLogger = RenleTro.Logger.AppLogger
Imports LogLevel = RenleTro.Logger.LogLevel
Imports RenleTro.RFID
Imports RenleTro.RFID.ThingMagic
Imports TM = RenleTro.RFID.ThingMagic
Imports Utility = RenleTro.Utility
Imports FTDI = RenleTro.FTDI

Namespace Bobcat_Tag_Initialization
Public Class M5eControl : Inherits RenleTro.Threading.ThreadManager

    Protected Const MIN_WAKEUP_INTERVAL_MS As Integer = 10000     ' the amount of time in milliseconds to wake up if no events to process
    Protected Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000     ' the amount of time in milliseconds to wake up if no events to process
    Protected Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 20    ' the amount of time in milliseconds to wake up if no events to process
    Protected mWakeupInterval As Integer                   ' if no events to process, wake up after this amount of time - in milliseconds
    Protected mMercuryComm As TM.MercuryComm               ' native mercury comm object handle 
    Protected mComPort As String                           ' the com port for communicating into
    Protected mSerialNumber As String                      ' the serial number to connect on
    Protected mAntenna As Antennas                         ' the antenna used to locate tags
    Protected mTempDegreesC As Byte                        ' the current temperature of the reader
    Private _LastTagBinary As String                       ' the tag data that was read [BINARY - GENERALLY REPRESENTED AS 8 DIGIT HEXADECIMAL STRING]
    Private _LastTagCharacter As String                    ' the tag data that was read [CHARACTER]
    Protected mTxPower_dBm As Double                       ' the current transmit power for the LR2000
    Protected mGen2StartingQ As Byte                       ' Most tags work best starting with Q=4
    Protected mGen2Session As TM.C1G2.Session              ' C1G2 Session Parameter
    Protected mGen2Target As TM.C1G2.Target                ' C1G2 Target Parameter
    Protected mTagDataToWrite() As UShort                    ' the data to write to the tag
    Protected mTagRewrite As Boolean                       ' determines if a tag write shall be interpreted as a re-write operation
    Protected mEventQueue As Utility.BlockingQueue(Of CtrlEvent)     ' queue of events
    Protected mIsIdle As Boolean                             ' indicates whether the control is in an idle state
    Protected mProcessTimeOutTimer As Threading.Timer        ' the timer used to control the maximum amount of time allowed for a process before failing (e.g. reading a tag)
    Protected mProcessTimeOut_ms As Integer                  ' the maximum time to allow a process
    Protected mWriteTagEvent As Threading.ManualResetEvent = New Threading.ManualResetEvent(False)  ' used to indicate if we are writing a tag
    Protected mPollReaderEvent As Threading.ManualResetEvent = New Threading.ManualResetEvent(False)           ' used to indicate if we are reading a tag
    Protected mReadTagStopped As New Threading.AutoResetEvent(False)                      ' Notification that StopReadTag has occurred
    Protected mWriteTagStopped As New Threading.AutoResetEvent(False)                     ' Notification that StopWriteTag has occurred
    Protected Const ThreadSleep As Integer = 250     ' number of ms to sleep between checking to see if the reader has read a tag
    Protected BaudRateList As List(Of UInteger)      ' the ordered (from highest to lowest) list of baud-rates to try per reader (serial number or com port) until a reader connection is established

    ' thrown when we have a successful license validation
    Public Event LicenseValidation As LicenseValidationDelegate

    ' Thrown when the connection status has changed
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

    ' Thrown when a tag is read
    Public Event RFIDTagsRead As RFIDTagsReadDelegate

    ' thrown when the status has changed
    Public Event StatusChange As StatusChangeDelegate

    ' thrown when we have a response to a read/write request
    Public Event WriteDataResponse As WriteDataResponseDelegate

    ' thrown when we time out while trying to perform an RFID gun process
    Public Event RFIDProcessTimeout As RFIDProcessTimeoutDelegate

    ' thrown when information about the source changes 
    Public Event ReaderInformationChange As ReaderInformationChangeDelegate

    ' thrown when information about the source changes 
    Public Event ReaderChipIdChange As ReaderChipIdChangeDelegate

    ' control event class
    Public Class CtrlEvent
        Public EventId As CtrlEventId
        Public Data As Object
        Public Sub New(ByVal EventId As CtrlEventId)
            Me.New(EventId, Nothing)
        End Sub
        Public Sub New(ByVal EventId As CtrlEventId, ByVal Data As Object)
            Me.EventId = EventId
            Me.Data = Data
        End Sub
        Public Overrides Function ToString() As String
            ' Used for logging. Data is appended only when present.
            Dim SB = Me.EventId.ToString()
            If (Me.Data Is Nothing) = False Then
                SB &= ", " & Me.Data.ToString()
            End If
            Return SB
        End Function
    End Class

    ' the events recognized by the control
    Public Enum CtrlEventId
        ReadTagStart
        ReadTagStop
        ReadTag
        ReadTagWithTID
        TagRead
        WriteTagStart
        WriteTagStop
        ReWriteTagStart
        ReWriteTagStop
        TagWritten
        TagWriteFailed
        ProcessTimeout
        GetReaderStatus
    End Enum

    ' The states that the control can be in
    Public Enum CtrlState

        Idle
        Initializing
        ReadingTag
        WritingTag
        Gen2Inventory
        Gen2AutoInventory
        GetReaderStatus
        Gen2WriteEPC
        Stopped
        Faulted

    End Enum

    ' delegates
    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal IsConnected As Boolean)
    Public Delegate Sub RFIDTagsReadDelegate(ByVal sender As M5eControl, ByVal TagList As List(Of TM.C1G2.RFIDTag))
    Public Delegate Sub LicenseValidationDelegate(ByVal IsValid As Boolean, ByVal ErrorMsg As String)
    Public Delegate Sub ReaderInformationChangeDelegate(ByVal sender As M5eControl, ByVal ReaderInfo As TM.ReaderInformation)
    Public Delegate Sub ReaderChipIdChangeDelegate(ByVal sender As M5eControl, ByVal ChipID As UInteger)
    Public Delegate Sub RFIDProcessTimeoutDelegate(ByVal sender As M5eControl)
    Public Delegate Sub StatusChangeDelegate(ByVal sender As M5eControl, ByVal Status As CtrlState)
    Public Delegate Sub WriteDataResponseDelegate(ByVal sender As M5eControl, ByVal Status As Boolean, ByVal DataWritten As UShort(), ByVal FailedMsg As String)

    Public Sub New()
        mWakeupInterval = DEFAULT_WAKEUP_INTERVAL_MS
        mEventQueue = New Utility.BlockingQueue(Of CtrlEvent)
        mProcessTimeOutTimer = New Threading.Timer(AddressOf ProcessTimeOutElapsed, Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        BaudRateList = New List(Of UInteger)({115200UI, 57600UI, 38400UI, 19200UI, 9600UI})
    End Sub

    ''' <summary>
    ''' Returns the m5e's name
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "M5e Control"
        End Get
    End Property

    ' Property - the serial port that is connected
    Public Property ComPort() As String
        Get
            ComPort = mComPort
        End Get
        Set(ByVal value As String)
            ' Clearing the serial number makes RunInit use the serial-port path.
            mComPort = value
            mSerialNumber = Nothing
        End Set
    End Property

    ' Property - the serial number that is being connected to
    Public Property SerialNumber() As String
        Get
            SerialNumber = mSerialNumber
        End Get
        Set(ByVal value As String)
            mSerialNumber = value
            mComPort = Nothing
        End Set
    End Property

    ' Function - Determines if connected to a reader
    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' mMercuryComm stays Nothing until the first baud detection, so the Nothing check must
            ' come first.
            Return (Not mMercuryComm Is Nothing AndAlso mMercuryComm.IsConnected)
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether the object is idle or not
    ''' </summary>
    ''' <remarks>
    ''' This condition is only true if it is not trying to read or write a tag.
    ''' If this is true, it does not necessarily mean the object is connected.
    ''' With respect to the integration of the m5e, this attribute simply overrides idle functionality
    ''' with respect to the way the lock software interacts with the LR2000 reader object.
    ''' </remarks>
    Public ReadOnly Property IsIdle() As Boolean
        Get
            Return mIsIdle
        End Get
    End Property

    ' Indicates the minimum allowable transmit power [dBm]
    Public Const MinTxPower_dBm As Double = 10

    ' Indicates the maximum allowable transmit power [dBm]
    Public Const MaxTxPower_dBm As Double = 23

    ' Property - the transmit power of the m5e reader
    Public Property TxPower() As Double
        Get
            Return mTxPower_dBm
        End Get
        Set(ByVal value As Double)
            ' Out-of-range values are clamped, not rejected: 30 becomes 23. Use TxPowerIsValid to
            ' detect them first.
            If value < MinTxPower_dBm Then
                value = MinTxPower_dBm
            ElseIf value > MaxTxPower_dBm Then
                value = MaxTxPower_dBm
            End If
            mTxPower_dBm = value
        End Set
    End Property

    ' Property - the antenna that the rfid reader will use to read and write tags
    Public Property Antenna() As TM.Antennas
        Get
            Return mAntenna
        End Get
        Set(ByVal value As TM.Antennas)
            mAntenna = value
        End Set
    End Property

    ' Property - the m5e gen2 session to use
    Public Property Gen2Session() As TM.C1G2.Session
        Get
            Return mGen2Session
        End Get
        Set(ByVal value As TM.C1G2.Session)
            mGen2Session = value
        End Set
    End Property

    ' Property - the m5e gen2 target to use
    Public Property Gen2Target() As TM.C1G2.Target
        Get
            Return mGen2Target
        End Get
        Set(ByVal value As TM.C1G2.Target)
            mGen2Target = value
        End Set
    End Property

    ' Property - the m5e starting Q of the protocol to use when reading a tag (0 to 15)
    Public Property Gen2StartingQ() As Byte
        Get
            Return mGen2StartingQ
        End Get
        Set(ByVal value As Byte)
            ' A Byte is never negative, so only values above 15 are filtered. Those are silently
            ' ignored and the previous Q stays.
            If value >= 0 AndAlso value <= 15 Then mGen2StartingQ = value
        End Set
    End Property

    ' Function - Starts a tag read process
    ' Will throw the following events
    '   RFIDTagRead
    ' Will timeout if a read is not performed within the timeout period
    Public Sub StartReadWithTID(ByVal Timeout_ms As Integer)
        ' mProcessTimeOut_ms is read when the start event is handled. A second Start call queued
        ' before that overwrites the timeout used by both.
        mProcessTimeOut_ms = Timeout_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagWithTID))
    End Sub

    ' Function - Starts a tag read process
    ' Will throw the following events
    '   RFIDTagRead
    ' Will timeout if a read is not performed within the timeout period
    Public Sub StartReadTag(ByVal TimeOut_ms As Integer)
        ' Same shared timeout field as StartReadWithTID: the last caller's value is used by
        ' whichever start is handled next.
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStart))
    End Sub

    ''' <summary>
    ''' Stop reading tags
    ''' Waits Timeout_ms for the read to actually be stopped.
    ''' </summary>
    ''' <param name="Timeout_ms"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StopReadTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean

        ' mReadTagStopped is auto-reset. A stop done through StopReadTag with nobody waiting
        ' leaves it set, so it is cleared before asking for this stop. On timeout
        ' this returns False, but the queued stop still runs later. All events are raised from the
        ' ThreadMain thread, so a handler that calls this blocks the thread that would process the
        ' stop, and the wait always times out.
        Dim StopDone As Boolean = False

        ' Ask for stop
        mReadTagStopped.Reset()
        StopReadTag()

        ' Wait until stopping is completed
        If mReadTagStopped.WaitOne(Timeout_ms, False) = True Then
            StopDone = True
        Else
            AppLogger.LogMsgUncond(LogLevel.Warning, "StopReadTagWithWait: Timeout waiting for stop to complete")
        End If

        Return StopDone

    End Function

    ' Function - STOPS THE CONTROL FROM TRYING TO READ A TAG
    Public Sub StopReadTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStop), 0)
    End Sub

    ' Function - Starts a tag write process
    Public Sub StartWriteTag(ByVal TimeOut_ms As Integer, ByVal TagData As UShort())
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStart, TagData))
    End Sub

    ' Function - Starts a tag re-write process
    Public Sub StartReWriteTag(ByVal TimeOut_ms As Integer, ByVal TagData As UShort())
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReWriteTagStart, TagData))
    End Sub

    ''' <summary>
    ''' Stop writing tags
    ''' Waits Timeout_ms for the writing to actually be stopped.
    ''' </summary>
    ''' <param name="Timeout_ms"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function StopWriteTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean

        ' Same rules as StopReadTagWithWait: mWriteTagStopped is auto-reset, and calling this from
        ' an event handler blocks the thread that handles WriteTagStop.
        Dim StopDone As Boolean = False

        ' Ask for stop
        mWriteTagStopped.Reset()
        StopWriteTag()

        ' Wait until stopping is completed
        If mWriteTagStopped.WaitOne(Timeout_ms, False) = True Then
            StopDone = True
        Else
            AppLogger.LogMsgUncond(LogLevel.Warning, "StopWriteTagWithWait: Timeout waiting for stop to complete")
        End If

        Return StopDone

    End Function

    ' Function - STOP THE CONTROL FROM TRYING TO WRITE A TAG
    Public Sub StopWriteTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStop))
    End Sub

    ' overriden thread main class
    Protected Overrides Sub ThreadMain()
        ' The order of these handles fixes the WaitAny indices handled below: 0 shutdown, 1 queue,
        ' 2 write, 3 poll. When several are signalled WaitAny returns the lowest index, so a
        ' pending write runs before another poll read.
        Dim evWaitHndls() As Threading.WaitHandle = New Threading.WaitHandle() {ShutdownEvent, mEventQueue.WaitDequeue, mWriteTagEvent, mPollReaderEvent}
        Dim Quitting As Boolean = False
        Dim WaitInd As Integer = -1

        Do
            Try
                ' This 100 ms wait runs on every pass, also while polling, and adds to the gap
                ' between successive tag reads.
                If ShutdownEvent.WaitOne(100, False) = True Then
                    Quitting = True
                    mWriteTagEvent.Reset()
                    mPollReaderEvent.Reset()
                Else
                    ' allow for retry of reader connection, if required
                    If Not IsConnected Then
                        ' On failure RunInit sleeps one second, so reconnection is retried about
                        ' every 1.1 s until a reader answers or shutdown is signalled.
                        Call RunInit()
                    Else
                        ' if an event is on the queue, process it now
                        While Not mEventQueue.IsEmpty
                            ' read the next event out of the queue and process it now!
                            Call HandleEvent(mEventQueue.Dequeue)
                        End While

                        ' The queue was drained just above, so index 1 only means an event arrived
                        ' during this wait. It is handled at the top of the next pass.
                        WaitInd = Threading.WaitHandle.WaitAny(evWaitHndls, mWakeupInterval, False)

                        Select Case WaitInd
                            Case 0
                                ' ShutdownEvent has been signalled - on to do loop exit
                            Case 1
                                ' Q has been signalled - Event was read there
                            Case 2
                                ' Write complete for tag
                                Dim WriteBackData As UShort() = Nothing
                                Dim Msg As String = Nothing
                                ' HandleEvent stores mTagDataToWrite before setting
                                ' mWriteTagEvent, so this sees the data of the latest
                                ' WriteTagStart.
                                If TagWriteWorker(mTagDataToWrite, WriteBackData, Msg) = True Then
                                    Call mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWritten, WriteBackData))
                                Else
                                    Call mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, Msg))
                                End If

                                ' The event is reset after one attempt, so a write is tried once
                                ' per WriteTagStart. The queued TagWritten or TagWriteFailed then
                                ' ends the write through StopWriteTag.
                                mWriteTagEvent.Reset()

                            ' mPollReaderEvent is manual-reset, so it stays signalled. Every pass
                            ' runs another 500 ms read until ReadTagStop or a process timeout
                            ' resets it.
                            Case 3
                                ' Reading tags
                                TagReadWorker(500)
                            ' Nothing was signalled within mWakeupInterval, so the idle time is
                            ' used to poll the reader temperature. A failed poll disconnects, and
                            ' the next pass goes back through RunInit to reconnect.
                            Case Threading.WaitHandle.WaitTimeout
                                ' Temperature poll
                                If (mMercuryComm.GetCurrentTemperature(mTempDegreesC) = False) Then
                                    RaiseEvent StatusChange(Me, CtrlState.Faulted)
                                    DisConnect()
                                End If

                        End Select
                    End If
                End If

            Catch ex As Exception
                ' An exception faults the state but does not end the loop. The next pass carries
                ' on with the same connection.
                RaiseEvent StatusChange(Me, CtrlState.Faulted)
                AppLogger.LogMsg(LogLevel.Error, "Exception trying to execute the RFID gun main thread loop. [Msg = {0}][Trace = {1}]", ex.Message, ex.ToString)
            End Try
        Loop While Not Quitting

        ' always disconnect gracefully just to make sure that we do not leave the com port in an undefined state
        Call DisConnect()
        RaiseEvent StatusChange(Me, CtrlState.Stopped)
    End Sub

    ''' <summary>
    ''' Handles event ev
    ''' </summary>
    ''' <param name="ev"></param>
    ''' <remarks></remarks>
    Private Sub HandleEvent(ByVal ev As CtrlEvent)

        ' Runs only on the ThreadMain thread, so every event raised from here reaches handlers on
        ' that thread, not on the UI thread. Handlers that touch Windows Forms controls must
        ' marshal.
        Select Case ev.EventId
            Case CtrlEventId.ReadTagWithTID
                ' do nothing right now - placeholder for future functionality

            Case CtrlEventId.ReadTagStart
                ' Power, antenna and Gen2 options are pushed before polling begins, so the first
                ' read uses the current TxPower, Antenna, Gen2Session and Gen2Target.
                Call SetSingleTagPowerSensitivityOptions()
                mPollReaderEvent.Set()
                mIsIdle = False
                RaiseEvent StatusChange(Me, CtrlState.ReadingTag)
                ' The period is Infinite, so a single ProcessTimeout is queued if no stop arrives
                ' within mProcessTimeOut_ms.
                mProcessTimeOutTimer.Change(mProcessTimeOut_ms, Threading.Timeout.Infinite)

            Case CtrlEventId.ReadTag
                TagReadWorker(500)

            Case CtrlEventId.ReadTagStop
                ' Disarming here keeps a timeout from being queued after the read has stopped.
                mProcessTimeOutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                mPollReaderEvent.Reset()
                RaiseEvent StatusChange(Me, CtrlState.Idle)
                mIsIdle = True
                ' Set last, so StopReadTagWithWait returns only after the state is already Idle.
                mReadTagStopped.Set()      ' StopReadTag has been completed

            Case CtrlEventId.WriteTagStart, CtrlEventId.ReWriteTagStart
                ' Stored before mWriteTagEvent is set below, because the write in ThreadMain reads
                ' mTagDataToWrite.
                mTagDataToWrite = CType(ev.Data, UShort())
                mTagRewrite = (ev.EventId = CtrlEventId.ReWriteTagStart)
                mIsIdle = False
                RaiseEvent StatusChange(Me, CtrlState.WritingTag)
                Call SetSingleTagPowerSensitivityOptions()
                mWriteTagEvent.Set()
                mProcessTimeOutTimer.Change(mProcessTimeOut_ms, Threading.Timeout.Infinite)

            Case CtrlEventId.TagWritten
                ' StopWriteTag only queues WriteTagStop, so WriteDataResponse is raised before the
                ' state returns to Idle or ReadingTag.
                Call StopWriteTag()
                RaiseEvent WriteDataResponse(Me, True, TryCast(ev.Data, UInt16()), Nothing)

            Case CtrlEventId.TagWriteFailed
                Call StopWriteTag()
                RaiseEvent WriteDataResponse(Me, False, Nothing, TryCast(ev.Data, String))

            Case CtrlEventId.WriteTagStop, CtrlEventId.ReWriteTagStop
                mProcessTimeOutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                mWriteTagEvent.Reset()
                ' WaitOne(0) only tests the poll event. If a read is still running, the control
                ' reports ReadingTag and mIsIdle stays False.
                If Not mPollReaderEvent.WaitOne(0, False) Then
                    mIsIdle = True
                    RaiseEvent StatusChange(Me, CtrlState.Idle)
                Else
                    RaiseEvent StatusChange(Me, CtrlState.ReadingTag)
                End If
                mWriteTagStopped.Set()     ' StopWriteTag as been completed

            ' Both activities are reset at once. Neither stop notification is set here, so a
            ' StopReadTagWithWait or StopWriteTagWithWait waiting at this moment still waits for
            ' its own stop event.
            Case CtrlEventId.ProcessTimeout
                mIsIdle = True
                mPollReaderEvent.Reset()
                mWriteTagEvent.Reset()
                RaiseEvent StatusChange(Me, CtrlState.Idle)
                RaiseEvent RFIDProcessTimeout(Me)

        End Select
    End Sub

    ''' <summary>
    ''' Processes an INIT request which will initialize the control, power on the lock head, setting initial values, etc.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RunInit()

        Dim ConnectError As String = Nothing
        ' This value is only replaced when detection succeeds, and any failure exits below before
        ' it is used.
        Dim BaudRate As UInteger = 9600

        ' change the status
        RaiseEvent StatusChange(Me, CtrlState.Initializing)

        ' communicate
        If String.IsNullOrEmpty(mSerialNumber) = False Then
            ' The setters clear each other, so at most one of mSerialNumber and mComPort is set.
            ' The USB path by serial number is checked first.
            ConnectError = BaudDetectAndConnect(mSerialNumber, BaudRate)
        ElseIf String.IsNullOrEmpty(mComPort) = False Then
            ConnectError = LegacyBaudDetectAndConnect(mComPort, BaudRate)
        Else
            ConnectError = "ERROR: Serial number or COM port required for connection"
        End If

        ' failed to properly connect
        If String.IsNullOrEmpty(ConnectError) = False Then
            ' set the control in a faulted state
            RaiseEvent StatusChange(Me, CtrlState.Faulted)

            ' ERROR: Could not connect to the m5e for some odd reason - state an error has occured
            ' set to re-init the reader
            System.Threading.Thread.Sleep(1000)

            Exit Sub
        End If

        ' try and set the 115200 baud rate
        Dim SetupDone As Boolean = False
        If mMercuryComm.IsConnected Then

            ' After a successful switch to 115200 the link at the old rate is dropped. The next
            ' ThreadMain pass redetects the baud rate through BaudRateList. If SetBaudRate fails,
            ' setup continues at the detected rate.
            If BaudRate <> 115200 AndAlso mMercuryComm.SetBaudRate(115200) Then
                mMercuryComm.Disconnect()
                Exit Sub
            End If

            ' SetupDone holds the result of the whole setup chain. Each step runs only if
            ' the previous ones succeeded, and the region is always set to NA.
            SetupDone = mMercuryComm.SetCurrentTagProtocol(CUShort(ProtocolValue.GEN2))

            If SetupDone = True Then
                SetupDone = mMercuryComm.SetCurrentRegion(TM.RegionCodes.NA)
            End If

            If SetupDone = True Then
                SetupDone = mMercuryComm.SetReaderConfiguration(TM.ReaderConfigCode.RF_FAST_SEARCH_MODE, 1)
            End If

            If SetupDone = True Then
                SetupDone = mMercuryComm.SetReaderConfiguration(TM.ReaderConfigCode.ENABLEPOWERSAVE, 1)
            End If

            If SetupDone = True Then
                RaiseEvent StatusChange(Me, CtrlState.Idle)
                RaiseEvent ConnectionStatusChanged(True)
                RaiseEvent ReaderInformationChange(Me, mMercuryComm.ReaderInfo)
                mIsIdle = True
                Exit Sub
            End If

            ' Any failed setup step disconnects, so the next pass restarts from baud detection
            ' rather than leaving a half-configured reader connected.
            If mMercuryComm.IsConnected Then
                mMercuryComm.Disconnect()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Try and BAUD DETECT the reader on com port: ComPort.
    ''' The detected BAUD rate is returned via Baud.
    ''' </summary>
    ''' <param name="ComPort"></param>
    ''' <param name="Baud"></param>
    ''' <remarks></remarks>
    ''' <returns>vbNullString or error message</returns>
    Private Function LegacyBaudDetectAndConnect(ByVal ComPort As String, ByRef Baud As UInteger) As String

        ' The reader object is created once and reused. An existing link is closed first, so every
        ' rate in BaudRateList is tried from a closed state.
        If mMercuryComm Is Nothing Then
            mMercuryComm = New TM.MercuryComm
        Else
            mMercuryComm.Disconnect()
        End If

        ' BAUD detect
        If String.IsNullOrEmpty(ComPort) = False Then
            ' Rates are tried in list order and the first that connects wins. An empty list or
            ' empty ComPort leaves the reader disconnected and returns the error text.
            For Each baudrate As Integer In BaudRateList
                mMercuryComm.Connect(ComPort, baudrate)
                If mMercuryComm.IsConnected Then
                    Baud = CType(baudrate, UInteger)
                    Exit For
                End If
            Next baudrate
        End If

        ' Indicate whether we are connected
        RaiseEvent ConnectionStatusChanged(mMercuryComm.IsConnected)

        ' DONE
        If (mMercuryComm.IsConnected = False) Then
            Return "Failed to detect reader on "
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Try and BAUD DETECT the reader with the USB serial number: ComPort.
    ''' The detected BAUD rate is returned via Baud.
    ''' </summary>
    ''' <param name="ComPort"></param>
    ''' <param name="Baud"></param>
    ''' <remarks></remarks>
    ''' <returns>vbNullString or error message</returns>
    Private Function BaudDetectAndConnect(ByVal ComPort As String, ByRef Baud As UInteger) As String

        If mMercuryComm Is Nothing Then
            mMercuryComm = New TM.MercuryComm
        Else
            mMercuryComm.Disconnect()
        End If

        ' BAUD detect
        If String.IsNullOrEmpty(ComPort) = False Then
            For Each baudrate As Integer In BaudRateList
                Dim UsbConnection As RenleTro.FTDI.FTDIUSBConnection
                ' A new FTDI connection with 8 data bits, no parity and one stop bit is built for
                ' each rate tried.
                UsbConnection = New RenleTro.FTDI.FTDIUSBConnection(ComPort, baudrate, RenleTro.FTDI.FTDI.Data_Bits.DATA_BITS_8, RenleTro.FTDI.FTDI.Parity.PARITY_NONE, RenleTro.FTDI.FTDI.Stop_Bits.STOP_BITS_1)
                mMercuryComm.Connect(UsbConnection)
                If mMercuryComm.IsConnected Then
                    ' ReaderChipIdChange is raised only when the chip ID can be read. A failed
                    ' chip ID read still counts as connected.
                    Dim ChipID As UInteger = 0UI
                    ' We need the chipID to issue a SetBaudRate to the Main Processor
                    If UsbConnection.FTDIStream.GetChipID(ChipID) = True Then
                        RaiseEvent ReaderChipIdChange(Me, ChipID)
                    End If
                    Baud = CType(baudrate, UInteger)
                    Exit For
                End If
            Next baudrate
        End If

        ' Indicate whether we are connected
        RaiseEvent ConnectionStatusChanged(mMercuryComm.IsConnected)

        ' DONE
        If (mMercuryComm.IsConnected = False) Then
            Return "Failed to detect reader on "
        End If
        Return Nothing

    End Function

    ' process the disconnection of the lr2000
    Private Function DisConnect() As Integer

        ' disconnect serial comm object
        If (mMercuryComm Is Nothing = False) Then
            If (mMercuryComm.IsConnected = True) Then
                mMercuryComm.Disconnect()
            End If
        End If
        ' Raised even when there was no connection, so listeners can receive False more than once.
        RaiseEvent ConnectionStatusChanged(False)

        Return 0

    End Function


    Private Sub SetSingleTagPowerSensitivityOptions()

        ' Power is sent in hundredths of a dBm: 17.5 dBm becomes 1750. TxPower clamps to 10–23
        ' dBm, so the value stays between 1000 and 2300 and fits a UShort.
        mMercuryComm.SetWriteTxPower(CType(mTxPower_dBm * 100.0, UShort))
        mMercuryComm.SetReadTxPower(CType(mTxPower_dBm * 100.0, UShort))

        ' BROADCAST THE ANTENNA WE WILL USE FOR READING AND WRITING
        ' NOTE THAT RF POWER SHOULD BE TURNED ON PRIOR TO EXECUTING THE REST OF THE COMMANDS
        mMercuryComm.SetSingleTagAntennaPort(mAntenna, mAntenna)


        ' SET THE SESSION (CONFIGURATION KEY 0)
        mMercuryComm.SetProtocolConfiguration(ProtocolValue.GEN2, CType(0, Byte), Nothing, CType(mGen2Session, Byte))

        ' SET THE Q ALGORITHM (CONFIGURATION KEY 18, OPTION 0)
        mMercuryComm.SetProtocolConfiguration(ProtocolValue.GEN2, CType(18, Byte), CType(0, Byte), Nothing)

        ' SET THE TARGET RESPONSE (CONFIGURATION KEY 1)
        mMercuryComm.SetProtocolConfiguration(ProtocolValue.GEN2, CType(1, Byte), CType(1, Byte), CType(mGen2Target, Byte))

        ' SET CONFIGURATION KEY 2 TO 1
        mMercuryComm.SetProtocolConfiguration(ProtocolValue.GEN2, CType(2, Byte), Nothing, CType(1, Byte))

    End Sub

    ''' <summary>
    '''   HANDLES A TAG READ COMMAND
    ''' </summary>
    ''' <param name = "Time">THE TIME TO WAIT BEFORE TIMEOUT [ms]</param>
    ''' <remarks></remarks>
    Private Sub TagReadWorker(Optional ByVal Time As UShort = 500)
        ' typical reads for single tag
        ' NOTE THAT THE FOLLOWING CODE HAS NO LOOPING
        ' THIS IS TO BE POLLED BY A TIMER OR SOME WHOLE LOOPED MECHANISM 

        Dim TagCount As Byte
        Dim tagList As New List(Of TM.C1G2.RFIDTag)
        Dim returnList As New List(Of TM.C1G2.RFIDTag)
        ' tagList, Upon request, to be filled with tags
        ' returnList, to be filled with and sent containing tags that have passed the filter test
        Dim bSuccess As Boolean = False

        ' This is a single pass. ThreadMain's poll loop provides the repetition.
        Try
            ' The result of the clear is overwritten by the next line, so a failed clear is not
            ' reported.
            bSuccess = mMercuryComm.ClearTagBuffer()                            ' clear the tag buffer of previously read tags
            bSuccess = mMercuryComm.ReadTagMultiple(Time, TagCount)             ' read for a maximum of Time ms


            ' GET THE CURRENT TAGS READ INTO A LIST
            If bSuccess = True AndAlso TagCount > 0 Then
                ' With zero tags nothing is fetched, and an empty list is still raised below.
                bSuccess = mMercuryComm.GetTagsInBuffer(TM.MetaDataFlags.ALL, tagList)
            End If

            ' A False result while LastStatusCode is OK is not treated as a fault.
            If (bSuccess = False) Then
                If (mMercuryComm.LastStatusCode <> RC.OK) Then
                    ' THE ERROR IS AN INDICATION OF FAULTY TAG BEHAVIOR
                    RaiseEvent StatusChange(Me, CtrlState.Faulted)
                End If
            End If

            ' ASSIGN ALL TAGS TO BE SUBMITTED - NO FILTERING
            returnList.AddRange(tagList)

        Catch ex As Exception
            ' RFIDTagsRead is still raised below. returnList is only filled by the last statement
            ' of the Try, so after an exception it is empty.
            AppLogger.LogMsg(LogLevel.Error, "Failed attempt to read a tag. [Send Msg = {0}]", ex.Message)
            RaiseEvent StatusChange(Me, CtrlState.Faulted)
        End Try


        ' raise the event
        RaiseEvent RFIDTagsRead(Me, returnList)

    End Sub

    ''' <summary>
    '''   Get all tags regardless of address
    '''   (use frequent starts and stops to poll the RFID reader)
    ''' </summary>
    ''' <param name = "Time">THE TIME TO WAIT BEFORE TIMEOUT [ms]</param>
    ''' <remarks></remarks>
    Private Sub TagReadWorkerMulti(ByVal MemBank As Byte, Optional ByVal Time As UShort = 500)
        ' NOTE THAT THE FOLLOWING CODE HAS NO LOOPING
        ' THIS IS TO BE POLLED BY A TIMER OR SOME WHOLE LOOPED MECHANISM 

        Dim Count As Byte
        Dim tagList As New List(Of TM.C1G2.RFIDTag)
        ' tagList, Upon request, to be filled with tags
        Dim b_Success As Boolean = False

        Try
            b_Success = mMercuryComm.ClearTagBuffer()                            ' clear the tag buffer of previously read tags

            b_Success = mMercuryComm.ReadTagMultipleWithData(TM.AntennaSelection.AUTOSELECT,     ' read with the previously sent antenna list
                                                             TM.C1G2.MemoryBank.TID,
                                                             0,
                                                             MemBank,
                                                             Count,
                                                             Time)

            If b_Success = True AndAlso Count > 0 Then
                b_Success = mMercuryComm.GetTagsInBuffer(TM.MetaDataFlags.READ_PROTOCOL_AND_TIMESTAMP, tagList)
            End If

            If (b_Success = False) Then
                If (mMercuryComm.LastStatusCode <> RC.OK) Then
                    ' THE ERROR IS AN INDICATION OF FAULTY TAG BEHAVIOR
                    RaiseEvent StatusChange(Me, CtrlState.Faulted)
                End If
            End If

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Failed attempt to read a tag. [Send Msg = {0}]", ex.Message)
            RaiseEvent StatusChange(Me, CtrlState.Faulted)
        End Try

        ' raise the event
        RaiseEvent RFIDTagsRead(Me, tagList)

    End Sub

    ''' <summary>
    ''' Handles a tag write worker command.
    ''' </summary>
    ''' <param name="TagData">The actual data to write ( 16 bits)</param>
    ''' <remarks></remarks>
    Private Function TagWriteWorker(ByVal TagData As UShort(), ByRef WriteBackData As UShort(), ByRef Msg As String) As Boolean

        Dim TagCount As Byte

        Try

            ' Init OUT values
            WriteBackData = New UShort((TagData.Length - 1)) {}
            Msg = Nothing

            mMercuryComm.ClearTagBuffer()                            ' clear the tag buffer of previously read tags
            If (mMercuryComm.ReadTagMultiple(500, TagCount) = False) Then
                ' The read has failed
                Msg = "No valid connection to controller"
                Return False
            End If

            ' Now check for number of tags
            If (TagCount = 0) Then
                ' Programming requires exactly one tag in the field.
                Msg = "Could not find a tag"
                Return False
            ElseIf (TagCount > 1) Then
                Msg = "Multiple tags on the reader, not supported for programming"
                Return False
            End If

            ' GET THE CURRENT TAG READ INTO A LIST
            Dim tagListOut As List(Of TM.C1G2.RFIDTag) = Nothing
            If (mMercuryComm.GetTagsInBuffer(TM.MetaDataFlags.NONE, tagListOut) = False) Then
                Msg = "Could not get tags for processing"
                Return False
            End If

            ' Check tag support
            If (tagListOut Is Nothing = True OrElse tagListOut.Count = 0) Then
                ' The fetched list is checked again on its own, independently of the count from
                ' the read.
                Msg = "Could not find a tag"
                Return False
            ElseIf (tagListOut.Count > 1) Then
                ' This should not happen - tests has already taken place
                Msg = "Multiple tags on the reader, not supported for programming"
                Return False
            End If

            ' Write data to Tag's EPC Memory Bank
            For i As Integer = 0 To TagData.Length - 1
                ' WriteBackData is a copy of TagData, so the caller's array is never passed to the
                ' reader. On success ThreadMain sends this copy with TagWritten.
                WriteBackData(i) = TagData(i)
            Next i

            ' Writing starts at the beginning of the EPC bank, and only one attempt is made.
            If (mMercuryComm.C1G2WriteMemoryBank(CType(1, UInteger),
                                                 TM.C1G2.MemoryBank.EPC,
                                                 CType(0, UInteger),          ' offset 0
                                                 WriteBackData) = False) Then
                Msg = "Could not write to TID memory"
                Return False
            End If

            Return True

        Catch ex As Exception

            Msg = "Failed attempt to write a tag"
            Return False

        End Try


    End Function

    ''' <summary>
    ''' Requests the boot loader version and broadcasts the reader information
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GetBootLoaderVersion()
        If (mMercuryComm.GetBootLoaderVersion = False) Then
            ' the error is an indication of faulty tag behavior
            RaiseEvent StatusChange(Me, CtrlState.Faulted)
        Else
            RaiseEvent ReaderInformationChange(Me, mMercuryComm.ReaderInfo)
        End If
    End Sub

    ' called when the process timeout timer expires
    Private Sub ProcessTimeOutElapsed(ByVal state As Object)
        ' This only enqueues, so the state changes for a timeout are made on the thread that
        ' handles events, in queue order.
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ProcessTimeout))
    End Sub

#Region " Check The M5E Driver Exists "

    ''' <summary>
    ''' Detects if a USB M5E is currently plugged into the computer.
    ''' Pass in a string to be filled with that reader's serial number
    ''' </summary>
    ''' <param name="SerialNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DetectUSBReader(ByRef SerialNumber As String) As Boolean
        Dim Device As FTDI.FTDI.DeviceInfo = Nothing
        ' The constant packs 0x0403 in the high 16 bits and 0xA629 in the low 16 bits.
        ' SerialNumber is left unchanged when no device is found.
        FTDI.FTDIUSBPort.FindByID(&H403A629UI, Device)     ' USB VID 0x0403, PID 0xA629
        If Device IsNot Nothing Then
            SerialNumber = Device.SerialNumber
        End If
        Return Device IsNot Nothing
    End Function


    ''' <summary>
    ''' Determines if the M5E is connected on COM<X>
    ''' </summary>
    ''' <param name="ComPort"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DetectReader(ByVal ComPort As String) As Boolean

        ' check for standard connection
        Dim bConResult As Boolean = False
        ' A separate reader object is used, so testing a port never touches this control's own
        ' connection. Any exception counts as no reader.
        Dim NewBaseConnIface As TM.MercuryComm = New TM.MercuryComm

        ' TEST FOR AN M5E CONNECTION
        Try
            NewBaseConnIface.Connect(ComPort)
            bConResult = NewBaseConnIface.IsConnected
            NewBaseConnIface.Disconnect()
            NewBaseConnIface = Nothing
        Catch ex As Exception
            bConResult = False
        End Try

        Return bConResult

    End Function

    ''' <summary>
    ''' Determines if the TxPower is valid
    ''' </summary>
    ''' <param name="TxPower">TxPower to check for validity</param>
    ''' <returns>True if valid or False if not</returns>
    Public Shared Function TxPowerIsValid(ByVal TxPower As Double) As Boolean
        ' The bounds are inclusive, the same range the TxPower setter clamps to.
        Return MinTxPower_dBm <= TxPower And TxPower <= MaxTxPower_dBm
    End Function

#End Region

End Class
End Namespace
