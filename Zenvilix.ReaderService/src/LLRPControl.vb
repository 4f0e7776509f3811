' Drives one networked RFID reader over LLRP from a dedicated worker thread. It connects,
' configures the reader, installs one ROSpec for inventory, and turns tag reports into TagActivity
' lists raised through TagsObserved. Public methods such as EnableRead, DisableRead and
' ChangeAntennaConfig only enqueue CtrlEvent items, which ThreadMain drains and hands to
' ProcessEvent, so reader commands are issued from the worker thread. Reader callbacks run on the
' communication layer's thread and only push tag lists into a second queue or raise InputEvent.
' When the link is down, ThreadMain calls InitEntry, which reconnects, runs InitDevice's chain of
' setup commands and, if reading was on before, rebuilds and enables the ROSpec; mCurState,
' changed through ChangeState, decides whether tag reports are forwarded.
Imports System.Threading
Imports RenleTro.Threading
Imports RenleTro.Utility
Imports RenleTro.Logger
Imports RenleTro.RFID.EPCglobal.LLRP
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.Impinj.LLRP

Public Class LLRPControl
    Inherits ThreadManager

#Region " LLRPControl"

    ''' <summary>
    ''' Runs once before any LLRPControl member is used, so the extension deserializers are
    ''' registered before Connect opens the first connection and the reader's vendor-specific
    ''' replies can be parsed.
    ''' </summary>
    Shared Sub New()
        ' A remote Impinj LLRP capable RFID reader will decline connections
        ' unless the Impinj extensions have been enabled
        '
        ' Registering the factories registers the Impinj custom
        ' parameter and message deserializers with the LLRP assembly
        ' internal LLRP deserializer.
        '
        RenleTro.RFID.Impinj.LLRP.ParameterFactory.Register()
        RenleTro.RFID.Impinj.LLRP.MessageFactory.Register()
    End Sub


    ''' <summary>
    ''' Raised with True after InitDevice succeeds in InitEntry, and with False from Disconnect only
    ''' if a True was raised before, so listeners always see the two values alternate.
    ''' </summary>
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    ''' <summary>
    ''' Raised on the worker thread from HandleProductTags, only while the state is Running and only
    ''' with a non-empty list of TagActivity objects.
    ''' </summary>
    Public Event TagsObserved As TagObservedDelegate
    ''' <summary>
    ''' Raised by ChangeState before OnStateExit runs and before mCurState is updated, so a handler
    ''' that reads IsIdle still sees the old state.
    ''' </summary>
    Public Event StatusChange As StatusChangeDelegate

    ''' <summary>
    ''' Raised directly on the communication layer's callback thread for each GPI event in a reader
    ''' notification, not on the worker thread, so handlers must not assume the worker thread
    ''' context.
    ''' </summary>
    Public Event InputEvent As InputEventDelegate

    ' ID of the ROSpec added to the reader
    Protected Const ROSPEC_ID As UInt32 = 14220

    ' Inital time in mSec for the QuickRead mode scan rate
    Protected Const DEFAULT_QuickScanInterval As Integer = 4000
    Protected Const DEFAULT_MusterScanInterval As Integer = 15000
    Protected Const DEFAULT_IdleInterval As Integer = 6000
    ''' <summary>
    ''' Named bounds for the wakeup interval below, kept next to its default value.
    ''' </summary>
    Protected Const MIN_WAKEUP_INTERVAL_MS As Integer = 250
    Protected Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000
    Protected Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 250
    ''' <summary>
    ''' Timeout for WaitHandle.WaitAny in ThreadMain. Each expiry with no queue activity sends a
    ''' GetSupportedVersion request, so this value sets how often an otherwise quiet link is probed,
    ''' e.g. 250 ms gives about four probes per second.
    ''' </summary>
    Protected mWakeupInterval As Integer = DEFAULT_WAKEUP_INTERVAL_MS
    ' Inital time in mSec for the QuickRead mode scan rate
    Protected mQuickScan_Interval_MS As Integer = DEFAULT_QuickScanInterval
    ' Inital idle time in mSec
    Protected mIdle_Interval_MS As Integer = DEFAULT_IdleInterval
    ' Counter for the number of tags seen in QuickRead mode
    Protected mQuickScan_TagCount As Integer = 0

    ''' <summary>
    ''' True between a successful InitDevice and the next Disconnect; it keeps
    ''' ConnectionStatusChanged(False) from being raised for a connection that was never announced
    ''' as up.
    ''' </summary>
    Protected mWasConnected As Boolean = False
    ' These values proably will not change, but address them anyway.
    Protected Const MAX_ANTENNAS As Integer = 18

    ''' <summary>
    ''' Nothing while no connection exists. Connect creates it and attaches the three callbacks,
    ''' Disconnect detaches them and sets it back to Nothing, so IsConnected reads False whenever it
    ''' is Nothing.
    ''' </summary>
    Protected mLLRPComm As LLRPComm

    Protected mIPAddress As String
    Protected mPortName As String
    Protected mBaudRate As Integer

    ''' <summary>
    ''' Holds the extended version parameter captured by GetReaderCapabilities; SerialNumber reads
    ''' it and returns an empty string until it has been filled.
    ''' </summary>
    Protected mRdrCap As ReaderCapabilities = New ReaderCapabilities()
    ' Reader name is set when connected to a reader
    Protected mId As String = Nothing
    ' Manufacturer code reported by the reader
    Protected mMfrNameCode As UInt32
    ' Model determines the Tx power settings allowed
    Protected mModelNameCode As UInt32
    ' Not clear on the format of the firmware version string. LLRP the reader capabilities form specifies a UTF-8 string
    Protected mFirmwareVersion As String
    ' Number of antennas on the current reader.  This is read from the reader at connect time
    ' and limited to MAX_ANTENNAS.
    Protected mNumAntennas As Integer
    ''' <summary>
    ''' Index-to-value tables filled from the capabilities reply. SetReaderConfiguration and
    ''' BuildAntennaConfiguration turn a requested dBm value into the reader's table index through
    ''' them, and InitDevice fails a reader whose transmit table came back empty.
    ''' </summary>
    Protected mTxPowerList As New TransmitPowerTable()
    Protected mRxSensitivityList As New ReceiveSensitivityTable()

    ''' <summary>
    ''' Last ROSpec built by HandleEnableRead or HandleChangeAntennaSettings; HandleDisableRead uses
    ''' its ID to disable it and skips the reader calls while it is Nothing.
    ''' </summary>
    Protected mROSpec As ROSpec

    ''' <summary>
    ''' Last GPI levels recorded by MonitorGPIO; -1 can never equal a real level, so the first
    ''' reading of each port is always stored.
    ''' </summary>
    Protected GPIPort1PreviousState As Integer = -1
    Protected GPIPort2PreviousState As Integer = -1
    ''' <summary>
    ''' MonitorGPIO keeps polling for as long as this stays True.
    ''' </summary>
    Protected CheckIO As Boolean = True

    ' Thread safe queue for incoming commands.
    Protected mCommandQueue As BlockingQueue(Of CtrlEvent)
    ' Thread safe queue for incoming tag events.
    Protected mTagEventQueue As BlockingQueue(Of List(Of TagReportData))

    ' Current and previous state.
    Protected mPrevState As CtrlState = CtrlState.Faulted
    ''' <summary>
    ''' Both state fields are written only in ChangeState, so mPrevState holds the state that was
    ''' just left when OnStateEntry runs.
    ''' </summary>
    Protected mCurState As CtrlState = CtrlState.Stopped

    'Tweaked during walkthroughs
    Protected mTxPower_dBm As Double = 21
    ''' <summary>
    ''' Defaults used by SetReaderConfiguration for antenna ID 0, which LLRP applies to all
    ''' antennas; per-antenna values from mAntennaConfig are placed in the ROSpec by BuildROSpec.
    ''' </summary>
    Protected mRxSensitivity_dBm As Integer = -70

    ''' <summary>
    ''' Keyed by the Integer antenna ID with AntennaControl values. Filled by
    ''' SetAntennaConfiguration and read by BuildROSpec to choose which antennas take part and at
    ''' what power and sensitivity.
    ''' </summary>
    Protected mAntennaConfig As Hashtable = New Hashtable

    ' Current RFIDMode
    Protected mConfig As RFIDMode
    ' Set if the filter for Inventory is not enabled.
    ' If the list is nothing, then no filtering is done.
    Protected mInventorySeenList As ArrayList

    ' Set when notification is received that read is disabled
    Private mReadDisabled As AutoResetEvent

    ''' <summary>
    ''' Whether reading has been asked for. It survives reconnects so InitEntry can restore Running,
    ''' and HandleChangeAntennaSettings enables the rebuilt ROSpec only while it is True.
    ''' </summary>
    Private mReadEnabled As Boolean = False
    ' Main thread sleep time in mSec
    Protected Const ThreadSleep As Integer = 250

    ' LLRP version of the current connection.
    Protected mCurVer As UInt16 = 0
    ''' <summary>
    ''' Filled by GetSupportedVersion on each idle wakeup in ThreadMain; a failed call there is
    ''' taken as a lost link.
    ''' </summary>
    Protected mSupVer As UInt16 = 0
    ''' <summary>
    ''' Only stores the address, builds the two queues with sizes 100 and 1000, the read-disabled
    ''' signal and a default mode; no connection is made here. ThreadMain connects on its first pass
    ''' through InitEntry.
    ''' </summary>
    Public Sub New(IPAddress As String)
        mIPAddress = IPAddress
        mCommandQueue = New BlockingQueue(Of CtrlEvent)(100)
        mTagEventQueue = New BlockingQueue(Of List(Of TagReportData))(1000)
        mReadDisabled = New AutoResetEvent(False)

        ' Setup a reasonable default Config
        mConfig = New RFIDMode(RFIDMode.RFIDModeIdentifier.HybridMode, RFIDMode.RFIDSearchMode.Single_Target, RFIDMode.RFIDSession.Session0, CUInt(mQuickScan_Interval_MS))
    End Sub

#Region " Public Properties "


    Public Property IPAddress As String
        Get
            Return mIPAddress
        End Get
        Set(value As String)
            ' Changing the address does not drop an open connection; the new value is used by the
            ' next InitEntry, which runs only after the current link is lost.
            mIPAddress = value
        End Set
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            ' Checks for Nothing first because Disconnect clears mLLRPComm; ThreadMain calls
            ' InitEntry on every pass where this is False.
            Return (mLLRPComm IsNot Nothing) AndAlso mLLRPComm.IsConnected
        End Get
    End Property

    Public ReadOnly Property Id As String
        Get
            ' Nothing until GetReaderIdentification succeeds on the first connection; after a
            ' disconnect it keeps the last reader's value.
            Return mId
        End Get
    End Property

    Public ReadOnly Property MfrName As String
        Get
            ' Translates the code read in GetReaderCapabilities; 0 means none has been read yet,
            ' and codes not listed come back as their decimal text, e.g. 42 gives "42".
            Select Case mMfrNameCode
                Case 0
                    Return "UNKNOWN"
                Case 25882
                    Return "Impinj"
                Case 161
                    Return "Motorola"
                Case Else
                    Return mMfrNameCode.ToString
            End Select
        End Get
    End Property

    Public ReadOnly Property ModelName As String
        Get
            ' Same scheme as MfrName for the model code: 0 before the first capabilities read,
            ' listed codes by name, anything else as decimal text.
            Select Case mModelNameCode
                Case 0
                    Return "UNKNOWN"
                Case 1000000
                    Return "Speedway R1000"
                Case 1005000
                    Return "Speedway R1005"
                Case 2001001
                    Return "Speedway R220"
                Case 2001002
                    Return "Speedway R420"
                Case 2001003
                    Return "Speedway R640"
                Case Else
                    Return mModelNameCode.ToString
            End Select
        End Get
    End Property

    Public ReadOnly Property FirmwareVersion As String
        Get
            ' Both Nothing and an empty string give "UNKNOWN", so callers never receive Nothing.
            If Not String.IsNullOrEmpty(mFirmwareVersion) Then
                Return mFirmwareVersion
            Else
                Return "UNKNOWN"
            End If
        End Get
    End Property

    Public ReadOnly Property NumAntennas As Integer
        Get
            Return mNumAntennas
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            ' Fixed name handed to the ThreadManager base; it does not include the reader address,
            ' so several instances share it.
            Return "ReaderManager"
        End Get
    End Property

    Public ReadOnly Property IsIdle As Boolean
        Get
            ' True only for Idle; Running, Faulted, Initializing and Stopped all give False.
            Return mCurState = CtrlState.Idle
        End Get
    End Property

    Public ReadOnly Property SerialNumber As String
        Get
            ' Returns an empty string until GetReaderCapabilities has stored the detailed version,
            ' so callers need not check for Nothing.
            If mRdrCap Is Nothing OrElse mRdrCap.DetailedVersion Is Nothing Then
                Return ""
            End If
            Return mRdrCap.DetailedVersion.SerialNumber
        End Get
    End Property

    Public ReadOnly Property ActivationKey As String
        Get
            ' Joins serial number and reader ID with a pipe, e.g. serial "1234" and ID "0A-0B"
            ' give "1234|0A-0B". Before the first connection the serial part is empty and Id is
            ' Nothing, which VB's & treats as empty, giving "|".
            Return SerialNumber & "|" & Id
        End Get
    End Property

    Public Property IdleInterval As Integer
        Get
            Return mIdle_Interval_MS
        End Get
        Set(value As Integer)
            mIdle_Interval_MS = value
        End Set
    End Property

    Public Property QuickScanInterval As Integer
        Get
            Return mQuickScan_Interval_MS
        End Get
        Set(value As Integer)
            mQuickScan_Interval_MS = value
        End Set
    End Property

#End Region

#Region " Public Methods "

    Public Sub ChangeAntennaConfig()
        ' Queues the request instead of talking to the reader so the ROSpec is rebuilt on the
        ' worker thread; call it after SetAntennaConfiguration or SetRFIDConfig for those changes
        ' to reach the reader.
        mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.ChangeConfigSettings))
    End Sub

    Public Sub ClearAntennaConfiguration()
        ' Affects the reader only when the ROSpec is next built; an empty table then gives an
        ' AISpec with no antenna IDs.
        mAntennaConfig.Clear()
    End Sub

    Public Function IsValidAntennaId(AntennaId As Integer) As Boolean
        ' Antenna IDs are 1-based: with mNumAntennas = 4, IDs 1 to 4 pass and 0 or 5 fail. Before
        ' the first successful connection mNumAntennas is 0, so every ID fails.
        Return (1 <= AntennaId) AndAlso (AntennaId <= mNumAntennas)
    End Function

    ''' <summary>
    ''' An existing entry is updated in place, which also changes the AntennaControl object
    ''' GetAntennaConfig may already have handed out; an unknown ID is passed on to the other
    ''' overload, which creates the entry.
    ''' </summary>
    Public Sub SetAntennaConfiguration(Config As AntennaConfig)
        If mAntennaConfig.Contains(Config.AntennaId) Then
            ' Change case:
            Dim AStat As AntennaControl = DirectCast(mAntennaConfig(Config.AntennaId), AntennaControl)
            AStat.TxPower_dBm = Config.TxPower_dBm
            AStat.RxSensitivity_dBm = Config.RxSens_dBm
            AStat.Enabled = Config.Enabled
        Else
            ' New Antenna:
            SetAntennaConfiguration(Config.AntennaId, Config.Enabled, Config.TxPower_dBm, Config.RxSens_dBm)
        End If
    End Sub

    ''' <summary>
    ''' The ID is not checked with IsValidAntennaId. CUShort is a checked conversion, so a negative
    ''' ID or one above 65535 throws OverflowException before the table is touched. AntId and
    ''' RFIDAntenna always receive the same value.
    ''' </summary>
    Public Sub SetAntennaConfiguration(AntennaId As Integer, Enabled As Boolean, TxPower_dBm As Double, RxSensitivity_dBm As Integer)
        If mAntennaConfig.Contains(AntennaId) Then
            ' Change case:
            Dim AStat As AntennaControl = DirectCast(mAntennaConfig(AntennaId), AntennaControl)
            AStat.AntId = CUShort(AntennaId)
            AStat.RFIDAntenna = CUShort(AntennaId)
            AStat.Enabled = Enabled
            AStat.TxPower_dBm = TxPower_dBm
            AStat.RxSensitivity_dBm = RxSensitivity_dBm
        Else
            ' New Antenna:
            Dim AStat As New AntennaControl()
            AStat.AntId = CUShort(AntennaId)
            AStat.RFIDAntenna = CUShort(AntennaId)
            AStat.Enabled = Enabled
            ' New entries start with Active False; only Enabled decides whether BuildROSpec
            ' includes the antenna.
            AStat.Active = False
            AStat.TxPower_dBm = TxPower_dBm
            AStat.RxSensitivity_dBm = RxSensitivity_dBm

            ' Add throws on a duplicate key, which cannot happen here because Contains was checked
            ' first for the same Integer key.
            mAntennaConfig.Add(AntennaId, AStat)
        End If
    End Sub

    ''' <summary>
    ''' An unknown ID returns 0, which callers cannot tell apart from an entry configured at 0 dBm.
    ''' </summary>
    Public Function GetAntennaTxPower(AntennaId As Integer) As Double
        If mAntennaConfig.Contains(AntennaId) Then
            Return DirectCast(mAntennaConfig(AntennaId), AntennaControl).TxPower_dBm
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' An unknown ID returns 0, just like GetAntennaTxPower.
    ''' </summary>
    Public Function GetAntennaRxSensitivity(AntennaId As Integer) As Integer
        If mAntennaConfig.Contains(AntennaId) Then
            Return DirectCast(mAntennaConfig(AntennaId), AntennaControl).RxSensitivity_dBm
        Else
            Return 0
        End If
    End Function

    Public Function GetAntennaConfig(AntennaId As Integer) As AntennaControl
        If mAntennaConfig.Contains(AntennaId) Then
            ' Returns the live entry, so a caller changing its fields alters what the next
            ' BuildROSpec will send.
            Return DirectCast(mAntennaConfig(AntennaId), AntennaControl)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetAntennaList() As Hashtable
        If (mAntennaConfig IsNot Nothing) OrElse (mAntennaConfig.Count > 0) Then
            ' Returns the live table itself, so callers see and can change the entries BuildROSpec
            ' will read.
            Return mAntennaConfig
        Else
            Return Nothing
        End If
    End Function

    Public Sub SetRFIDConfig(ReaderMode As RFIDMode.RFIDModeIdentifier, Session As RFIDMode.RFIDSession, SearchMode As RFIDMode.RFIDSearchMode)
        ' Changes the shared RFIDMode in place; the reader sees it only when HandleEnableRead or
        ' HandleChangeAntennaSettings next calls BuildROSpec.
        mConfig.ReaderMode = ReaderMode
        mConfig.Session = Session
        mConfig.SearchMode = SearchMode
    End Sub

    Public Function GetRFIDConfig() As RFIDMode
        ' Hands out a copy so callers cannot change mConfig behind SetRFIDConfig.
        Return New RFIDMode(mConfig)
    End Function

    Public Sub EnableRead(Optional ReadType As CtrlEventId = CtrlEventId.EnableRead)
        ' No Data is attached, so ProcessEvent leaves the inventory filter as it is. The optional
        ' argument lets another event ID travel the same path; ProcessEvent handles only
        ' EnableRead, DisableRead, ReaderFault and ChangeConfigSettings, so most other IDs change
        ' nothing.
        mCommandQueue.Enqueue(New CtrlEvent(ReadType))
    End Sub

    Public Sub DisableRead()
        mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.DisableRead))
    End Sub

    ''' <summary>
    ''' Blocks the calling thread for up to Timeout_ms until ProcessEvent sets mReadDisabled after a
    ''' successful HandleDisableRead. It returns False on timeout and also when the disable fails,
    ''' because the event is then never set. Called on the worker thread itself it always times out,
    ''' since the queue is not drained while this waits.
    ''' </summary>
    Public Function DisableReadWithWait(Optional Timeout_ms As Integer = 1500) As Boolean
        Dim Result As Boolean = False

        ' Only the disable asked for here may end the wait, not an earlier one.
        mReadDisabled.Reset()
        DisableRead()
        If mReadDisabled.WaitOne(Timeout_ms) Then
            Result = True
        Else
            AppLogger.LogMsgUncond(LogLevel.Error, "Disable Read Timeout")
        End If

        Return Result
    End Function

    Public Sub ClearInventoryFilter()
        ' Replaces the list rather than clearing it; this also turns filtering on if it was off
        ' (Nothing), so from now on each TID is reported once.
        mInventorySeenList = New ArrayList
    End Sub


#End Region

#Region " Worker Thread "

    ''' <summary>
    ''' Runs until ShutdownEvent is set. Each pass polls ShutdownEvent for 100 ms, reconnects if
    ''' needed, then drains all commands and up to 51 tag lists, and finally blocks in WaitAny until
    ''' a handle fires or mWakeupInterval passes. Commands come before tags, so a DisableRead clears
    ''' the tag queue before stale reports could be forwarded.
    ''' </summary>
    Protected Overrides Sub ThreadMain()
        ' Use three wait handles. One is from the base class, ShutdownEvent,
        ' indicating that the thread should exit.  The others are
        ' from the incoming queues and indicate
        ' that something has arrived that should be
        ' handled.
        '
        Dim [handles]() As WaitHandle = {ShutdownEvent,
                                       mCommandQueue.WaitDequeue,
                                       mTagEventQueue.WaitDequeue}
        Dim RequestExit As Boolean = False
        Dim ReturnCode As Integer = -1

        Dim NumTagEvts As Integer = 0
        Do
            ' Catch any unhandled exceptions so the application can continue running
            ' when there are timing related issues with the RFID reader and/or LLRP.dll.
            '
            Try
                ' The 100 ms wait sets how quickly shutdown is noticed and, with InitEntry's own
                ' one-second sleep, paces reconnect attempts.
                If ShutdownEvent.WaitOne(100) Then
                    RequestExit = True
                Else
                    ' Check connection status with the reader.  If NOT connected then
                    ' initialize the entry state and immediately start over.
                    If IsConnected = False Then
                        ' InitEntry runs on this thread and may block in ConnectAndWait; commands
                        ' queued meanwhile wait until the link is up.
                        InitEntry()
                    Else
                        NumTagEvts = 0
                        ' Every queued command is processed each pass, with no cap, unlike the tag
                        ' reports below.
                        While Not mCommandQueue.IsEmpty
                            ProcessEvent(mCommandQueue.Dequeue())
                        End While
                        ' Capped so a flood of tag reports cannot starve command handling. The
                        ' test runs before the increment, so counts 0 through 50 pass and up to 51
                        ' lists are taken per pass; the rest wait for the next pass.
                        While Not mTagEventQueue.IsEmpty() AndAlso NumTagEvts <= 50
                            HandleTagReport(mTagEventQueue.Dequeue())
                            NumTagEvts += 1
                        End While

                        ' Results 0 to 2 are indexes into handles; nothing needs doing for them
                        ' here because the loop comes round and the next pass handles the work.
                        ReturnCode = WaitHandle.WaitAny([handles], mWakeupInterval)

                        Select Case ReturnCode
                            Case 0 ' ShutdownEvent
                            Case 1 ' mCommandQueue.WaitDequeue
                            Case 2 ' mTagEventQueue.WaitDequeue
                            Case Else
                                ' Only a quiet period triggers the link check, so a busy reader is
                                ' not probed. A failed version query counts as a dead link:
                                ' Faulted, then Disconnect, and the next pass reconnects through
                                ' InitEntry.
                                If ReturnCode = WaitHandle.WaitTimeout Then
                                    If mLLRPComm IsNot Nothing Then
                                        ' LLRP check
                                        If mLLRPComm.GetSupportedVersion(mCurVer, mSupVer) = False Then
                                            ChangeState(CtrlState.Faulted)
                                            Disconnect()
                                        End If
                                    End If
                                End If
                        End Select
                    End If
                End If
            Catch ex As Exception
                ' Any exception drops the connection, so the next pass starts over through
                ' InitEntry instead of carrying on with a reader in an unknown setup.
                ChangeState(CtrlState.Faulted)
                Disconnect()
                AppLogger.LogMsg(LogLevel.Critical, "LLRPControl: Exception in ThreadMain: {0}", ex.Message)
            End Try
        Loop Until RequestExit

        ' After the loop the reader is reset and disconnected, then the state becomes Stopped,
        ' which raises StatusChange one last time.
        Disconnect()
        ChangeState(CtrlState.Stopped)
    End Sub

#End Region

#Region " State Machine / AppEvents processing "

    ''' <summary>
    ''' Runs only on the worker thread, so each handler may talk to the reader without locking.
    ''' Several event IDs are accepted but lead to no action.
    ''' </summary>
    Private Sub ProcessEvent(Ev As CtrlEvent)
        Select Case Ev.EventId
            Case CtrlEventId.ChangeConfigSettings
                ' HandleChangeAntennaSettings may already have entered Faulted itself; the second
                ' Faulted request is then ignored by ChangeState as redundant.
                If HandleChangeAntennaSettings() = False Then
                    ChangeState(CtrlState.Faulted)
                End If

            Case CtrlEventId.EnableRead
                AppLogger.LogMsg(LogLevel.Notice, "in LLRPControl.ProcessEvent: Read Enabled")
                ' Data carries an InventoryFilterType only when a caller builds the CtrlEvent
                ' itself; EnableRead leaves it Nothing and the current filter stays. None turns
                ' filtering off, ClearFilter starts an empty list, FilterNoClear keeps the tags
                ' already seen.
                If Ev.Data IsNot Nothing Then
                    Select Case DirectCast(Ev.Data, InventoryFilterType)
                        Case InventoryFilterType.None
                            mInventorySeenList = Nothing
                        Case InventoryFilterType.ClearFilter
                            mInventorySeenList = New ArrayList
                        Case InventoryFilterType.FilterNoClear
                            ' Keep the existing list, create one only if there is none
                            If mInventorySeenList Is Nothing Then
                                mInventorySeenList = New ArrayList
                            End If
                    End Select
                End If
                ' A repeat EnableRead while Running changes only the filter; the ROSpec is not
                ' rebuilt, so antenna or mode changes need ChangeAntennaConfig.
                If mCurState = CtrlState.Running Then
                    ' We are already running, so don't restart.
                ElseIf HandleEnableRead() = True Then
                    mReadEnabled = True
                    ChangeState(CtrlState.Running)
                Else
                    ' On a failed enable mReadEnabled keeps its old value and Faulted disconnects
                    ' the reader; ThreadMain then reconnects on its next pass.
                    ChangeState(CtrlState.Faulted)
                End If

            Case CtrlEventId.DisableRead
                ' mReadEnabled is cleared before the waiter is released, so a later reconnect ends
                ' in Idle. On failure the waiter is not signalled and Faulted disconnects;
                ' mReadEnabled stays as it was, so a reconnect resumes reading if it was on.
                If HandleDisableRead() = True Then
                    mReadEnabled = False
                    mReadDisabled.Set()
                    ' Setting the state to CtrlState.Idle here is ok,
                    ' but it will be picked up by OnStateEntry.  Since
                    ' OnStateEntry will be triggered because the state
                    ' is changing.
                    ChangeState(CtrlState.Idle)
                Else
                    ChangeState(CtrlState.Faulted)
                End If

            Case CtrlEventId.ReaderFault
                ' Lets any code that can queue events force a disconnect; the next ThreadMain pass
                ' then reconnects and reconfigures the reader.
                ChangeState(CtrlState.Faulted)

            Case CtrlEventId.CheckIOStatus
                ' no-op

            Case CtrlEventId.QuickRead
                ' no-op
            Case CtrlEventId.MusterRead
                ' no-op
            Case CtrlEventId.IdleTimeExpired
                ' no-op

            Case CtrlEventId.ROSpecStopped
                'no-op at this time

        End Select
    End Sub

    ''' <summary>
    ''' A request for the current state does nothing and raises no StatusChange, which makes the
    ''' repeated Faulted requests in this class harmless. Otherwise the order is: raise
    ''' StatusChange, OnStateExit on the old state, record mPrevState, switch, OnStateEntry. An
    ''' exception from a StatusChange handler is raised outside the Try and reaches the caller.
    ''' </summary>
    Protected Sub ChangeState(NewState As CtrlState)
        If mCurState = NewState Then
            ' Ignore redundant state changes
        Else
            RaiseEvent StatusChange(Me, NewState)

            Try
                ' This may generate new events, but don't enter the new state
                ' until we are finished executing the current state OnExit
                OnStateExit(mCurState)

                ' Saving the current state is important in case a subroutine
                ' needs to know what the previous state was when the application
                ' enters its the new state
                mPrevState = mCurState

                mCurState = NewState

                ' Enter the new state
                OnStateEntry(mCurState)

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Critical, "Exception in LLRPControl.ChangeState: {0}", ex)
            End Try
        End If
    End Sub

    ' Enter new state
    Protected Sub OnStateEntry(EnteringState As CtrlState)
        ' Only Faulted has an entry action: it disconnects, so IsConnected turns False and
        ' ThreadMain's next pass calls InitEntry. Disconnect may raise
        ' ConnectionStatusChanged(False) from inside this call.
        Try

            Select Case EnteringState
                Case CtrlState.Faulted
                    Disconnect()  'make sure the device is disconnected

                Case CtrlState.Initializing
                    ' No-Op
                    '
                    ' The ThreadMain loop is observing the state and will do what is needed.

                Case CtrlState.Idle
                    ' Nothing to do.

                Case CtrlState.Running
                    ' Nothing to do.

                Case CtrlState.Stopped
                    ' Nothing to do.

            End Select

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "Exception in LLRPControl.OnStateEntry: {0}", ex)
        End Try
    End Sub


    ' Exit in the old state
    '
    ' Note: When upgrading, merge any behavior here into the ProcessEvent
    '       routine and then get rid of OnStateExit and the Current/Old state
    '       variables, replacing them with a single State variable maintained
    '       within the threaded procedure loop.
    Protected Sub OnStateExit(ExitingState As CtrlState)
        ' Called by ChangeState before mCurState changes, so an exit action added here still sees
        ' the old state in mCurState. Every state currently has no exit action.
        Try
            Select Case ExitingState
                Case CtrlState.Initializing
                    ' No-Op

                Case CtrlState.Idle
                    ' Nothing to do.

                Case CtrlState.Running
                    ' Nothing to do.

                Case CtrlState.Stopped
                    ' No-op

                Case CtrlState.Faulted
                    ' No-op

            End Select

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "Exception in LLRPControl.OnStateExit: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called by ThreadMain on every pass while not connected. A failed connect goes to Faulted,
    ''' whose entry discards the LLRPComm object, then sleeps one second, so an absent reader is
    ''' retried about every 1.1 s and listeners get an Initializing and Faulted StatusChange pair
    ''' each time. An empty address skips the connect and takes the same path.
    ''' </summary>
    Private Sub InitEntry()
        ChangeState(CtrlState.Initializing)

        Dim Connected As Boolean = False
        If Not String.IsNullOrEmpty(mIPAddress) Then
            Connected = Connect(mIPAddress)
        End If
        ' Either Connect's result or a fresh IsConnected read being True lets setup go ahead.
        If Connected = False AndAlso IsConnected = False Then
            ChangeState(CtrlState.Faulted)
            ' Will try reconnect on next loop iteration
            System.Threading.Thread.Sleep(1000)
        ElseIf InitDevice() = True Then

            ' Set only after InitDevice fully succeeds, so Disconnect reports a drop only for
            ' connections that were announced.
            mWasConnected = True
            RaiseEvent ConnectionStatusChanged(True)

            ' mReadEnabled survives reconnects, so a reader that was reading before the drop goes
            ' back to Running. InitDevice deleted its ROSpecs, so HandleEnableRead adds it again.
            If mReadEnabled = True Then
                ' A failed re-enable goes to Faulted, which disconnects, and the whole InitEntry
                ' is retried on the next pass.
                If HandleEnableRead() = True Then ChangeState(CtrlState.Running) Else ChangeState(CtrlState.Faulted)

            Else
                ' Reading was not requested, so the freshly set up reader waits in Idle for an
                ' EnableRead command.
                ChangeState(CtrlState.Idle)

            End If
        Else
            ' Setup failed on a live link: Disconnect resets and closes the reader but raises no
            ' event because mWasConnected is still False. The state stays Initializing, so the
            ' next InitEntry's ChangeState(Initializing) is ignored as redundant.
            Disconnect()
        End If
    End Sub

#End Region

#Region " Reader Communications  "

    ''' <summary>
    ''' Reuses an existing LLRPComm, dropping its connection first, so the callbacks are attached
    ''' only once per object. ConnectAndWait blocks the worker thread, and the result is read back
    ''' from IsConnected afterwards.
    ''' </summary>
    Private Function Connect(IPAddress As String) As Boolean
        If mLLRPComm Is Nothing Then
            mLLRPComm = New LLRPComm
            AddHandler mLLRPComm.OnRoAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
            AddHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
            AddHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive
        Else
            mLLRPComm.Disconnect()
        End If

        mLLRPComm.ConnectAndWait(IPAddress)
        Return mLLRPComm.IsConnected
    End Function

    ''' <summary>
    ''' Can be called repeatedly: a second call finds mLLRPComm Nothing and mWasConnected False and
    ''' does nothing. Callbacks are detached before the reset, so no reports or notifications from
    ''' the closing link reach this object, and the reader is reset and its ROSpecs deleted before
    ''' the socket closes.
    ''' </summary>
    Private Sub Disconnect()
        Try
            If mWasConnected = True Then
                mWasConnected = False
                RaiseEvent ConnectionStatusChanged(False)
            End If
            If mLLRPComm IsNot Nothing Then
                RemoveHandler mLLRPComm.OnRoAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
                RemoveHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
                RemoveHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive

                If mLLRPComm.IsConnected Then
                    ResetDevice()
                    mLLRPComm.Disconnect()
                End If
                mLLRPComm = Nothing
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Critical, "Exception in LLRPControl.Disconnect: {0}", ex)
        End Try
    End Sub

    ' This delegate handles the case where main thread has gone to sleep because
    ' there is no activity and the idle time has expired.  Wake up the main thread
    ' and have it complete the shut down
    Private Sub IdleTimedOut(state As Object)
        ' Queues IdleTimeExpired, which ProcessEvent accepts without action; the (state As Object)
        ' signature matches a timer callback.
        mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.IdleTimeExpired))
    End Sub

    ' This handles the QuickScan mode being run.
    '
    Private Sub QuickScanTimer(state As Object)
    End Sub

    ''' <summary>
    ''' Each step runs only if all earlier ones succeeded, and the first failure ends it with False.
    ''' The reset clears old ROSpecs and settings, the vendor extensions are enabled before any
    ''' extension parameter is sent, and capabilities are read before SetReaderConfiguration looks
    ''' up power indexes. A reader reporting no antennas or an empty transmit table fails the count
    ''' check.
    ''' </summary>
    Protected Function InitDevice() As Boolean
        Dim OpOK As Boolean = False

        ' Cleared first so the antenna check below reflects this reader and not the previous
        ' connection.
        mNumAntennas = 0

        OpOK = ResetDevice()
        If OpOK Then OpOK = EnableImpinjExtensions()
        If OpOK Then OpOK = GetReaderCapabilities()
        If OpOK Then OpOK = GetReaderIdentification()
        If OpOK Then OpOK = (mNumAntennas > 0) AndAlso (mTxPowerList.Count > 0)
        If OpOK Then OpOK = SetReaderConfiguration()
        If OpOK Then OpOK = mLLRPComm.EnableEventsAndReports()

        Return OpOK
    End Function


    ''' <summary>
    ''' Factory reset followed by DeleteROSpec(0); in LLRP a ROSpec ID of 0 addresses all ROSpecs.
    ''' Used both at setup and in Disconnect, and it stops at the first failed step.
    ''' </summary>
    Protected Function ResetDevice() As Boolean
        Dim OpOK As Boolean = False
        OpOK = mLLRPComm.ResetToFactoryDefaults
        If OpOK Then OpOK = mLLRPComm.DeleteROSpec(0)

        Return OpOK
    End Function

    ''' <summary>
    ''' Succeeds only on a typed response with success status. With no response, ErrMsg tells a
    ''' reader error from a timeout. A response of another message type makes DirectCast throw,
    ''' which ThreadMain's handler turns into a disconnect.
    ''' </summary>
    Protected Function EnableImpinjExtensions() As Boolean

        Dim Cmd As New IMPINJ_ENABLE_EXTENSIONS(0)
        Dim Response As RenleTro.RFID.EPCglobal.LLRP.Message = Nothing
        Dim ErrMsg As ERROR_MESSAGE = Nothing

        mLLRPComm.SendMessage(Of Message)(Cmd, Response, ErrMsg)

        Dim Result As Boolean = False
        If Response IsNot Nothing Then
            Dim Ack As IMPINJ_ENABLE_EXTENSIONS_RESPONSE = Nothing
            Ack = DirectCast(Response, IMPINJ_ENABLE_EXTENSIONS_RESPONSE)
            If Ack IsNot Nothing Then
                If Ack.LLRPStatus.StatusCode = StatusCode.M_Success Then
                    Result = True

                Else
                    AppLogger.LogMsg(LogLevel.Error, "ReaderManager.EnableImpinjExtensions Error: {0}", Ack.LLRPStatus.ToString)
                End If
            End If
        Else
            If ErrMsg IsNot Nothing Then
                AppLogger.LogMsg(LogLevel.Error, "ReaderManager.EnableImpinjExtensions - ERROR_MSG: {0}:{1} - {2}",
                                 CUShort(ErrMsg.LLRPStatus.StatusCode),
                                 ErrMsg.LLRPStatus.StatusCode.ToString,
                                 ErrMsg.LLRPStatus.ErrorDescription)
            Else
                ' Read timed out.
                AppLogger.LogMsg(LogLevel.Critical, "Command Time Out: Set Reader Config: EnableImpinjExtensions")
            End If
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Builds mId from the reader's ID bytes with the X2 hex format: MAC IDs use "-" as separator,
    ''' EPC IDs get a "raw:" prefix with the bit length, e.g. 12 bytes give "raw:96.x" followed by
    ''' the hex digits, and other types use a space. A reply without an Identification parameter
    ''' leaves mId unchanged but still returns True.
    ''' </summary>
    Protected Function GetReaderIdentification() As Boolean
        Dim Success As Boolean = False

        Dim CaptureData As List(Of Parameter) = Nothing
        If mLLRPComm.GetReaderConfig(GetReaderConfigRequestedData.Identification, CaptureData, 0, 0, 0) Then

            For Each Rec As Parameter In CaptureData
                Dim PT As ParameterType = CType(Rec.Type, ParameterType)
                Select Case PT
                    Case ParameterType.Identification
                        Dim Config As Identification = DirectCast(Rec, Identification)

                        Select Case Config.IDType
                            Case IdentificationType.MAC_EUI48
                                mId = ArrayEx.AsString(Config.ReaderID.ToArray(), "X2", "-")
                            Case IdentificationType.EPC
                                mId = String.Format("raw:{0}.x{1}", Config.ReaderID.Count * 8, ArrayEx.AsString(Config.ReaderID.ToArray(), "X2", ""))

                            Case Else
                                mId = ArrayEx.AsString(Config.ReaderID.ToArray(), "X2", " ")
                        End Select
                End Select
            Next

            Success = True

        Else
            ' Read timed out.
            AppLogger.LogMsg(LogLevel.Critical, "Command Time Out: GetReaderConfig")
            Success = False
        End If

        Return Success

    End Function

    ''' <summary>
    ''' Clears both tables first so a reconnect to a different reader does not mix entries.
    ''' Manufacturer, model, firmware, antenna count and sensitivity entries come from the general
    ''' capabilities; transmit power entries are found by walking regulatory capabilities down to
    ''' the UHF band. The detailed version goes into mRdrCap for SerialNumber, and unknown parameter
    ''' types are ignored.
    ''' </summary>
    Protected Function GetReaderCapabilities() As Boolean
        Dim Success As Boolean = False

        mTxPowerList.Clear()
        mRxSensitivityList.Clear()

        Dim CaptureData As List(Of Parameter) = Nothing
        If mLLRPComm.GetReaderCapabilities(GetReaderCapabilitiesRequestedData.All, CaptureData) Then

            For Each Rec As Parameter In CaptureData
                Dim PT As UInt16 = Rec.Type
                Select Case PT
                    Case ParameterType.General_Device_Capabilities
                        Dim Config As GeneralDeviceCapabilities = DirectCast(Rec, GeneralDeviceCapabilities)
                        mMfrNameCode = Config.DeviceManufacturerName
                        mModelNameCode = Config.ModelName
                        mFirmwareVersion = Config.ReaderFirmwareVersion
                        ' Caps the count at MAX_ANTENNAS, e.g. a reader reporting 32 antennas is
                        ' treated as having 18, which also bounds IsValidAntennaId.
                        mNumAntennas = Math.Min(CInt(Config.MaxNumberOfAntennaSupported), MAX_ANTENNAS)
                        For Each rx As Parameter In Config.SubParameters
                            If rx.Type = ParameterType.ReceiveSensitivityTableEntry Then
                                Dim rxValues As ReceiveSensitivityTableEntry = DirectCast(rx, ReceiveSensitivityTableEntry)
                                mRxSensitivityList.Add(rxValues.Index, rxValues.ReceiveSensitivityValue)
                            End If
                        Next

                    Case ParameterType.Regulatory_Capabilities
                        Dim Config As RegulatoryCapabilities = DirectCast(Rec, RegulatoryCapabilities)
                        For Each sp As Parameter In Config.SubParameters
                            If sp.Type = ParameterType.UHF_Band_Capabilities Then
                                Dim uhfbc As UHFBandCapabilities = DirectCast(sp, UHFBandCapabilities)
                                For Each sp2 As Parameter In uhfbc.SubParameters
                                    If sp2.Type = ParameterType.Transmit_Power_Level_Table_Entry Then
                                        Dim tx As TransmitPowerLevelTableEntry = DirectCast(sp2, TransmitPowerLevelTableEntry)
                                        mTxPowerList.Add(tx.Index, tx.TransmitPowerValue)
                                    End If
                                Next
                            End If
                        Next

                    Case ParameterType.Custom
                        Dim CustPrm As CustomParameter = DirectCast(Rec, CustomParameter)
                        Select Case CustPrm.ParameterSubtype
                            Case ImpinjReaderCapabilitiesParameterSubtype.ImpinjDetailedVersion
                                mRdrCap.DetailedVersion = DirectCast(Rec, ImpinjDetailedVersion)
                        End Select


                    Case ParameterType.LLRP_Capabilities

                    Case ParameterType.C1G2_LLRP_Capabilities

                End Select
            Next

            Success = True

        Else
            ' Read timed out.
            AppLogger.LogMsg(LogLevel.Critical, "Command Time Out: GetReaderCapabilities")
            Success = False
        End If

        Return Success

    End Function

    ''' <summary>
    ''' Sends one SET_READER_CONFIG carrying the notification choices, a default antenna setup for
    ''' antenna ID 0, the two GPI port states and the two GPO modes. ROSpec and AISpec events are
    ''' switched off, while GPI, antenna, buffer-fill warning and reader exception events are
    ''' switched on.
    ''' </summary>
    Protected Function SetReaderConfiguration() As Boolean

        Dim re As New ReaderEventNotificationSpec
        re.EventNotificationState.Add(New EventNotificationState(NotificationEventType.ROSpecEvent, False))
        re.EventNotificationState.Add(New EventNotificationState(NotificationEventType.GPIEvent, True))
        re.EventNotificationState.Add(New EventNotificationState(NotificationEventType.ReportBufferFillWarningEvent, True))
        re.EventNotificationState.Add(New EventNotificationState(NotificationEventType.ReaderExceptionEvent, True))
        re.EventNotificationState.Add(New EventNotificationState(NotificationEventType.AISpecEvent, False))
        re.EventNotificationState.Add(New EventNotificationState(NotificationEventType.AntennaEvent, True))

        ' The dBm defaults become table indexes here, so GetReaderCapabilities must have filled
        ' both tables first.
        Dim tx_PowerIndex As UInt16 = mTxPowerList.GetTxPowerIndex(mTxPower_dBm)
        Dim rx_SensitivityIndex As UInt16 = mRxSensitivityList.GetRxSensitivityIndex(mRxSensitivity_dBm)

        Dim AntennaConfig As AntennaConfiguration = New AntennaConfiguration(0)
        AntennaConfig.RFReceiver.Add(New RFReceiver(rx_SensitivityIndex))
        AntennaConfig.RFTransmitter.Add(New RFTransmitter(1, 0, tx_PowerIndex))

        Dim FastC1G2IC As New C1G2InventoryCommand(False)
        ' Uses the AutoSet_Statid mode value, singulation values 1, 10, 0 and dual-target search;
        ' BuildROSpec supplies its own inventory command per antenna when reading starts.
        FastC1G2IC.SubParameters.Add(New C1G2RFControl(CUShort(RFIDMode.RFIDModeIdentifier.AutoSet_Statid), 0))
        FastC1G2IC.SubParameters.Add(New C1G2SingulationControl(1, 10, 0))
        FastC1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.DualTarget))
        AntennaConfig.AirProtocolInventoryCommandSettings.Add(FastC1G2IC)

        'Not sure if we need to do this, the extensions do something similar
        Dim GPI1 As New GPIPortCurrentState(1, True, GPIPortState.Low)
        Dim GPI2 As New GPIPortCurrentState(2, True, GPIPortState.Low)
        Dim GPO1 As New ImpinjAdvancedGPOConfiguration(1, ImpinjGPOMode.LLRPConnectionStatus)
        Dim GPO2 As New ImpinjAdvancedGPOConfiguration(2, ImpinjGPOMode.ReaderInventoryStatus)

        Dim Cmd As New SET_READER_CONFIG(0, False)
        Cmd.SubParameters.Add(re)
        Cmd.SubParameters.Add(AntennaConfig)
        Cmd.SubParameters.Add(GPI1)
        Cmd.SubParameters.Add(GPI2)
        Cmd.SubParameters.Add(GPO1)
        Cmd.SubParameters.Add(GPO2)

        Dim Response As RenleTro.RFID.EPCglobal.LLRP.Message = Nothing
        Dim ErrMsg As ERROR_MESSAGE = Nothing

        ' No ERROR_MESSAGE is passed in, so ErrMsg stays Nothing and a missing response is always
        ' logged as a timeout.
        mLLRPComm.SendMessage(Cmd, Response)

        Dim Result As Boolean = False
        If Response IsNot Nothing Then
            Dim Ack As SET_READER_CONFIG_RESPONSE = Nothing
            Ack = DirectCast(Response, SET_READER_CONFIG_RESPONSE)
            If Ack IsNot Nothing Then
                If Ack.LLRPStatus.StatusCode = StatusCode.M_Success Then
                    Result = True

                Else
                    AppLogger.LogMsg(LogLevel.Error, "ReaderManager.SetReaderConfiguration Error: {0}", Ack.LLRPStatus.ToString)
                End If
            End If
        Else
            ErrMsg = DirectCast(Response, ERROR_MESSAGE)
            If ErrMsg IsNot Nothing Then
                AppLogger.LogMsg(LogLevel.Error, "ReaderManager.SetReaderConfiguration - ERROR_MSG: {0}:{1} - {2}",
                                 CUShort(ErrMsg.LLRPStatus.StatusCode),
                                 ErrMsg.LLRPStatus.StatusCode.ToString,
                                 ErrMsg.LLRPStatus.ErrorDescription)
            Else
                ' Read timed out.
                AppLogger.LogMsg(LogLevel.Critical, "Command Time Out: SetReaderConfiguration")
            End If
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Sets one output port to the given level through its own SET_READER_CONFIG. TryCast gives
    ''' False for an unexpected response type instead of throwing, and as in SetReaderConfiguration
    ''' a missing response is logged as a timeout.
    ''' </summary>
    Protected Function SetGPOWriteData(PortNum As UInt16, State As Boolean) As Boolean

        Dim sgp As New GPOWriteData(PortNum, State)
        Dim SrcCmd As New SET_READER_CONFIG(0, False)

        SrcCmd.SubParameters.Add(sgp)

        Dim Response As RenleTro.RFID.EPCglobal.LLRP.Message = Nothing
        Dim ErrMsg As ERROR_MESSAGE = Nothing

        mLLRPComm.SendMessage(SrcCmd, Response)

        Dim Result As Boolean = False
        If Response IsNot Nothing Then
            Dim Ack As SET_READER_CONFIG_RESPONSE = TryCast(Response, SET_READER_CONFIG_RESPONSE)
            If Ack IsNot Nothing Then
                If Ack.LLRPStatus.StatusCode = StatusCode.M_Success Then
                    Result = True

                Else
                    AppLogger.LogMsg(LogLevel.Error, "ReaderManager.SetGPOWriteData Error: {0}", Ack.LLRPStatus.ToString)
                End If
            End If
        Else
            If ErrMsg IsNot Nothing Then
                AppLogger.LogMsg(LogLevel.Error, "ReaderManager.SetGPOWriteData - ERROR_MSG: {0}:{1} - {2}",
                                 CUShort(ErrMsg.LLRPStatus.StatusCode),
                                 ErrMsg.LLRPStatus.StatusCode.ToString,
                                 ErrMsg.LLRPStatus.ErrorDescription)
            Else
                ' Read timed out.
                AppLogger.LogMsg(LogLevel.Critical, "Command Time Out: SetGPOWriteData")
            End If
        End If

        Return Result
    End Function

    ' Delete all the ROSpecs from the list on the unit.  Should
    ' only execute this when the system is initialized and additional
    ' ROSpecs are not going to be added to the unit.
    '
    Protected Function DeleteAllSpecs() As Boolean
        ' Deletes all access specs and then all ROSpecs (ID 0). The value returned is the ROSpec
        ' deletion's result, and with no connection object it is True.
        Dim Success As Boolean = True

        If mLLRPComm IsNot Nothing Then
            Success = mLLRPComm.DeleteAccessSpec(0)
            Success = mLLRPComm.DeleteROSpec(0)
        End If

        Return Success
    End Function

    ' This is called when a tag report arrives from the reader.
    '
    ' Because this is a seperate thread, the tag data is handed over to the
    ' worker thread through the tag event queue.
    Protected Sub mLLRPComm_OnROAccessReportReceived(sender As LLRPComm, ROAccessReport As RO_ACCESS_REPORT)
        ' Runs on the communication layer's thread and only hands the report to the worker.
        ' Enqueue waits up to 250 ms for room; if the queue stays full the report is dropped and
        ' logged rather than holding that thread longer. Any exception, including one from a
        ' Nothing report, is logged and the report is lost.
        Try
            If ROAccessReport IsNot Nothing Then
                Dim TagEvtSize = ROAccessReport.TagReportData.Count
            End If
            If Not mTagEventQueue.Enqueue(ROAccessReport.TagReportData, 250) Then
                AppLogger.LogMsg(LogLevel.Error, "LLRPControl: Tag report lost, the tag event queue is full")
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "LLRPControl: Tag report lost in OnROAccessReportReceived: {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the communication layer's thread. Each sub-parameter is turned into a message
    ''' string, but only GPI events lead to any action: InputEvent is raised with the port number
    ''' and the reported level.
    ''' </summary>
    Protected Sub mLLRPComm_OnReaderEventNotification(sender As LLRPComm, ReaderEventNtfData As ReaderEventNotificationData)
        For Each Rec As Parameter In ReaderEventNtfData.SubParameters
            Dim msg As String = Nothing
            Select Case Rec.Type
                Case ParameterType.ROSpecEvent
                    Dim ROSpecEvt As ROSpecEvent = DirectCast(Rec, ROSpecEvent)
                    msg = String.Format("RO Spec Event: #{0}: {1} ({2})", ROSpecEvt.ROSpecID, ROSpecEvt.EventType, ROSpecEvt.PreemptingROSpecID)
                    If ROSpecEvt.ROSpecID = mROSpec.ROSpecID Then
                        If ROSpecEvt.EventType = ROSpecEventType.End_Of_ROSpec Then

                        End If
                    End If

                Case ParameterType.AntennaEvent
                    Dim AntEvt As AntennaEvent = DirectCast(Rec, AntennaEvent)
                    msg = String.Format("Antenna Event: #{0}: {1}", AntEvt.AntennaID, AntEvt.EventType)

                Case ParameterType.ConnectionAttemptEvent
                    Dim ConnAttemptEvt As ConnectionAttemptEvent = DirectCast(Rec, ConnectionAttemptEvent)
                    msg = String.Format("ConnectionAttemptEvent: {0}", ConnAttemptEvt.Status)

                Case ParameterType.ConnectionCloseEvent
                    Dim ConnCloseEvt As ConnectionCloseEvent = DirectCast(Rec, ConnectionCloseEvent)
                    msg = "ConnectionCloseEvent"

                Case ParameterType.GPI_Event
                    Dim GpiEvt As GPIEvent = DirectCast(Rec, GPIEvent)
                    RaiseEvent InputEvent(GpiEvt.GPIPortNumber, GpiEvt.GPIEvent)
                    msg = String.Format("GPI Event: Port#: {0}; Value: {1}", GpiEvt.GPIPortNumber, GpiEvt.GPIEvent)

                Case ParameterType.AISpecEvent
                    ' Do nothing

                Case Else
                    msg = Rec.ToString
            End Select
        Next
    End Sub


    ''' <summary>
    ''' Keepalives are accepted and ignored; a dead link is detected by the version check in
    ''' ThreadMain instead.
    ''' </summary>
    Protected Sub mLLRPComm_OnKeepAlive(sender As LLRPComm)
    End Sub

#End Region

#Region " Reader Functionality "

    ' This command could be greatly simplified by exposing the setting within the AntennaControl object
    Protected Function BuildAntennaConfiguration(AntennaId As UInt16, TxPower_dBm As Double, RxSensitivity_dBm As Integer, C1G2IC As C1G2InventoryCommand) As AntennaConfiguration
        ' Both requested values are passed through the tables' closest-value lookups before the
        ' index lookups, so the index lookups receive values taken from the reader's own tables.
        TxPower_dBm = mTxPowerList.FindClosestTxPower(TxPower_dBm)
        RxSensitivity_dBm = mRxSensitivityList.FindClosestRxSensitivity(RxSensitivity_dBm)

        Dim ac As New AntennaConfiguration(AntennaId)
        ac.RFReceiver.Add(New RFReceiver(mRxSensitivityList.GetRxSensitivityIndex(RxSensitivity_dBm)))
        ac.RFTransmitter.Add(New RFTransmitter(1, 0, mTxPowerList.GetTxPowerIndex(TxPower_dBm)))
        ' The same C1G2InventoryCommand object is added to every antenna's configuration built by
        ' BuildROSpec.
        ac.AirProtocolInventoryCommandSettings.Add(C1G2IC)

        Return ac
    End Function

    ''' <summary>
    ''' Builds but does not send the ROSpec, with ID ROSPEC_ID and in Disabled state. Its start
    ''' trigger is Immediate and it has no stop trigger, so once enabled it runs until disabled or
    ''' deleted. One AISpec covers every enabled antenna with its own power and sensitivity, and a
    ''' report is sent after every tag (N = 1).
    ''' </summary>
    Protected Function BuildROSpec(Config As RFIDMode) As ROSpec
        Dim Boundary As New ROBoundarySpec

        ' Start and Stop Trigger parameters for entire ROSpec
        Boundary.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate)
        Boundary.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.None, 0)

        ' temporary
        Dim ais As New AISpecStopTrigger(AISpecStopTriggerType.None, 0)

        ' Configure the C1G2 Inventory commands for the mode
        Dim FastC1G2IC As New C1G2InventoryCommand(False)
        ' The enum's numeric value is sent as the mode index, e.g. HybridMode sends 1 and
        ' AutoSet_Statid sends 1002.
        FastC1G2IC.SubParameters.Add(New C1G2RFControl(CUShort(Config.ReaderMode), 0))
        ' Session0 to Session3 map to 0 to 3; the second value is 100 here, against 10 in
        ' SetReaderConfiguration.
        FastC1G2IC.SubParameters.Add(New C1G2SingulationControl(CByte(Config.Session), 100, 0))
        Select Case Config.SearchMode
            Case RFIDMode.RFIDSearchMode.Dual_Target
                FastC1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.DualTarget))

            Case RFIDMode.RFIDSearchMode.Reader_Selected
                FastC1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.ReaderSelected))

            Case RFIDMode.RFIDSearchMode.Single_Target
                FastC1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.SingleTarget))

            Case RFIDMode.RFIDSearchMode.Single_Target_With_Suppression
                FastC1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.SingleTargetWithSuppression))

            Case Else
                ' All four declared search modes have their own case, so this branch is reached
                ' only by a value cast into the enum from outside its range.
                FastC1G2IC.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.ReaderSelected))

        End Select

        Dim AISp As New AISpec
        Dim Inventory_Param_Spec As New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2)

        ' build a new group of antenna ids from the enabled antenna list.

        For Each Entry As DictionaryEntry In mAntennaConfig
            Dim ac As AntennaControl = DirectCast(Entry.Value, AntennaControl)
            If ac.Enabled = True Then
                AISp.AntennaIDs.Add(ac.AntId)
                Inventory_Param_Spec.SubParameters.Add(BuildAntennaConfiguration(ac.AntId, ac.TxPower_dBm, ac.RxSensitivity_dBm, FastC1G2IC))
            End If
        Next

        AISp.SubParameters.Add(ais)
        AISp.SubParameters.Add(Inventory_Param_Spec)

        ' Report Spec.
        Dim TrsContentSelector As New TagReportContentSelector
        TrsContentSelector.EnableAccessSpecID = True
        TrsContentSelector.EnableAntennaID = True
        TrsContentSelector.EnableChannelIndex = False
        TrsContentSelector.EnableFirstSeenTimestamp = False
        TrsContentSelector.EnableInventoryParameterSpecID = False
        TrsContentSelector.EnableLastSeenTimestamp = False
        TrsContentSelector.EnablePeakRSSI = True
        TrsContentSelector.EnableROSpecID = False
        TrsContentSelector.EnableSpecIndex = False
        TrsContentSelector.EnableTagSeenCount = False
        Dim C1G2EPCMem As New C1G2EPCMemorySelector(False, True)
        TrsContentSelector.SubParameters.Add(C1G2EPCMem)


        ' Tag report definition
        Dim tirc As New ImpinjTagReportContentSelector
        tirc.SubParameters.Add(New ImpinjEnableSerializedTID(ImpinjSerializedTIDMode.Enabled))

        ' Each report carries antenna ID, peak RSSI and access spec ID from the selector above,
        ' plus EPC and the serialized TID from the extension selector; timestamps and seen counts
        ' are off.
        Dim rors As New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1)
        rors.SubParameters.Add(TrsContentSelector)
        rors.SubParameters.Add(tirc)

        ' Created Disabled so that AddROSpec only installs it; HandleEnableRead and
        ' HandleChangeAntennaSettings enable it with a separate call.
        Dim Spec As New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        Spec.SubParameters.Add(Boundary)
        Spec.SubParameters.Add(AISp)
        Spec.SubParameters.Add(rors)

        Return Spec
    End Function

    ''' <summary>
    ''' Called on the worker thread for each queued report list. Per entry it collects antenna,
    ''' RSSI, PC bits, EPC and serialized TID, decodes the EPC, and while Running wraps them in a
    ''' TagActivity. With a filter list set, only tags whose TID string is new are kept and
    ''' remembered; everything kept goes out in one TagsObserved call.
    ''' </summary>
    Protected Sub HandleTagReport(TRDList As List(Of TagReportData))
        If TRDList Is Nothing Then
            AppLogger.LogMsg(LogLevel.Critical, "ReaderManager.HandleTagReport: TRDList is Nothing")
            Exit Sub
        End If
        Try
            Dim TagAntennaId As UInt16
            Dim PCBits As UInt16 = 0
            Dim EPC As UInt16() = Nothing
            Dim SerializedTID As ArrayList = Nothing
            Dim tid As List(Of UInt16) = Nothing
            Dim TagPeakRSSI As SByte = 0
            Dim CustomParamSubtype As UInt32

            Dim TagActivityList As ArrayList = New ArrayList

            For Each Trd As TagReportData In TRDList

                ' Per-entry values are reset so one tag's antenna, RSSI, EPC or TID cannot carry
                ' over to the next entry that lacks that parameter.
                TagAntennaId = 0
                PCBits = 0
                EPC = Nothing
                SerializedTID = Nothing
                TagPeakRSSI = 0

                For Each rc As Parameter In Trd.SubParameters
                    Select Case rc.Type
                        Case ParameterType.AntennaID
                            TagAntennaId = DirectCast(rc, AntennaID).AntennaID
                        Case ParameterType.PeakRSSI
                            TagPeakRSSI = DirectCast(rc, PeakRSSI).PeakRSSI
                        Case ParameterType.C1G2PC
                            PCBits = DirectCast(rc, C1G2PC).PCBits

                        Case ParameterType.Custom
                            CustomParamSubtype = DirectCast(rc, CustomParameter).ParameterSubtype
                            Select Case CustomParamSubtype
                                Case ImpinjReaderCapabilitiesParameterSubtype.ImpinjSerializedTID
                                    tid = DirectCast(rc, ImpinjSerializedTID).TID
                                    ' An empty TID leaves SerializedTID as Nothing, which
                                    ' TagActivity then keeps as Nothing.
                                    If tid.Count > 0 Then
                                        SerializedTID = New ArrayList
                                        For Each Word As UInt16 In tid
                                            SerializedTID.Add(Word)
                                        Next
                                    End If
                            End Select

                        Case ParameterType.EPC_96
                            EPC = DirectCast(rc, EPC96).EPCAsWords
                        Case ParameterType.EPCData
                            EPC = DirectCast(rc, EPCData).EPCAsWords

                        Case ParameterType.AccessSpecID
                            Dim DataPrm As AccessSpecID = TryCast(rc, AccessSpecID)
                            If DataPrm IsNot Nothing Then
                                Dim SpecId As UInt32 = DataPrm.AccessSpecID
                            End If
                    End Select
                Next

                Dim tagEnc As EPCEncoding = Nothing
                If EPC IsNot Nothing Then
                    ' Without an EPC parameter tagEnc stays Nothing and the TagActivity is built
                    ' with Nothing for its tag.
                    tagEnc = EPCEncodingFactory.Create(PCBits, EPC)
                End If

                ' In Idle the method returns at once, so nothing from this list is reported and
                ' the list is not cleared; states other than Idle and Running skip only the
                ' current entry.
                Select Case mCurState
                    Case CtrlState.Idle
                        Exit Sub
                    Case CtrlState.Running
                        Dim aTag As New TagActivity(tagEnc, TagAntennaId, TagPeakRSSI, SerializedTID)
                        If mInventorySeenList IsNot Nothing Then
                            ' If the tag is not in the list, then add it to FIFO so stale tags always age off 
                            ' the list.  No time optimization, but there should only be 200 in the list at
                            ' worst case
                            If Not mInventorySeenList.Contains(aTag.SerializedTIDString) Then
                                mInventorySeenList.Add(aTag.SerializedTIDString)
                                TagActivityList.Add(aTag)
                            End If

                        Else
                            ' No filtering, report every tag.
                            TagActivityList.Add(aTag)
                        End If
                End Select
            Next

            ' Running is checked again here, and nothing is raised when every tag was filtered
            ' out.
            If mCurState = CtrlState.Running AndAlso (TagActivityList.Count > 0) Then
                HandleProductTags(TagActivityList)
            End If
            ' Clears the caller's list after use, so the queued report object is emptied once
            ' handled.
            TRDList.Clear()

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in ReaderManager.HandleTagReport: {0}", ex)

        End Try
    End Sub

    ' Pass the list of observed tags on to the listeners
    Protected Sub HandleProductTags(TagList As ArrayList)
        RaiseEvent TagsObserved(Me, TagList)
    End Sub

    ''' <summary>
    ''' Rebuilds the ROSpec from the current antenna table and mConfig and adds it; it is enabled
    ''' only if reading was on, so a change made while Idle leaves the reader idle. A failed delete
    ''' goes to Faulted here, which disconnects, and False is returned.
    ''' </summary>
    Protected Function HandleChangeAntennaSettings() As Boolean
        Dim Result As Boolean = False

        If DeleteAllSpecs() Then
            mROSpec = BuildROSpec(mConfig)

            ' We always do this to initialize to the Idle state
            Result = mLLRPComm.AddROSpec(mROSpec)
            If mReadEnabled Then
                If Result Then Result = mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
            End If
        Else
            ChangeState(CtrlState.Faulted)
        End If

        Return Result
    End Function

    ' Create an ROSpec based on the antennas that are configured to be active when
    ' Read is enabled
    Protected Function HandleEnableRead() As Boolean
        Dim Result As Boolean = False

        ' We always do this to initialize to the Idle state
        If DeleteAllSpecs() Then
            mROSpec = BuildROSpec(mConfig)

            AppLogger.LogMsg(LogLevel.Notice, "LLRPControl.HandleEnableRead: {0}", mIPAddress)
            Try
                Result = mLLRPComm.AddROSpec(mROSpec)
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "LLRPControl.HandleEnableRead: {0};  Error = {1}", mIPAddress, ex.Message + vbCrLf + ex.ToString)
            End Try
            If Result = True Then
                Result = mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
            End If
        End If
        AppLogger.LogMsg(LogLevel.Notice, "LLRPControl.HandleEnableRead: {0}", mIPAddress)
        Return Result
    End Function

    ' Disable the ROSpec to end the sending of data to the application.  This allows the
    ' radio to concentrate on other tasks.
    Protected Function HandleDisableRead() As Boolean
        ' With a ROSpec and a connection it disables the ROSpec and then deletes every spec, and
        ' the result is the deletion's. With no ROSpec built yet there is nothing on the reader to
        ' stop, so it counts as success; any exception gives False.
        Dim Result As Boolean = False
        Try
            AppLogger.LogMsg(LogLevel.Notice, "LLRPControl.HandleDisableRead:  Start: {0}", mIPAddress)
            ' Remove any queued tag events so that enabling the "Running" state again
            ' does not pre-process old tags.
            mTagEventQueue.Clear()

            If (mROSpec IsNot Nothing) AndAlso (mLLRPComm IsNot Nothing) Then
                Result = mLLRPComm.DisableROSpec(mROSpec.ROSpecID)
                Result = DeleteAllSpecs()
            Else
                Result = True
            End If
        Catch ex As Exception
            Result = False
            AppLogger.LogMsg(LogLevel.Error, "LLRPControl.HandleDisableRead: {0};  Error = {1}", mIPAddress, ex.Message + vbCrLf + ex.ToString)
        End Try
        AppLogger.LogMsg(LogLevel.Notice, "LLRPControl.HandleDisableRead:  End {0}", mIPAddress)
        Return Result
    End Function

#End Region

#Region " Events & Delegates "

    Public Delegate Sub ConnectionStatusChangedDelegate(IsConnected As Boolean)
    Public Delegate Sub TagObservedDelegate(sender As Object, TagActivity As ArrayList)
    Public Delegate Sub StatusChangeDelegate(sender As LLRPControl, Status As CtrlState)
    ''' <summary>
    ''' Status is the level carried in the GPI notification, passed on as a Boolean with the port
    ''' number widened to Integer.
    ''' </summary>
    Public Delegate Sub InputEventDelegate(GPIPort As Integer, Status As Boolean)

    ''' <summary>
    ''' Stopped is the state before the first pass and after shutdown; Faulted is entered on any
    ''' failure and left only through Initializing in InitEntry.
    ''' </summary>
    Public Enum CtrlState
        Initializing
        Idle
        Running
        Stopped
        Faulted
    End Enum

    Public Enum CtrlEventId
        ChangeConfigSettings
        CheckIOStatus
        EnableRead
        QuickRead
        MusterRead
        IdleTimeExpired
        DisableRead
        ROSpecStopped
        ReaderFault

        ' Signals generated internal from within the RM from setup, other ReaderMng components
        GetReaderStatus
    End Enum

    ''' <summary>
    ''' Carried in CtrlEvent.Data with an EnableRead event and applied by ProcessEvent before
    ''' reading starts.
    ''' </summary>
    Public Enum InventoryFilterType
        ' Don't filter anything.
        None

        ' Place the first tag in the list and turn the filter on.
        ' Do not add duplicates
        ClearFilter

        ' Keep the list intact between successive Inventory operations
        FilterNoClear

    End Enum

    ''' <summary>
    ''' Data is untyped. For EnableRead, ProcessEvent casts it with DirectCast to
    ''' InventoryFilterType, so any other non-Nothing type throws InvalidCastException inside the
    ''' worker loop, whose handler then disconnects the reader.
    ''' </summary>
    Public Class CtrlEvent
        Public EventId As CtrlEventId
        Public Data As Object

        Public Sub New(EventId As CtrlEventId, Data As Object)
            Me.EventId = EventId
            Me.Data = Data
        End Sub

        Public Sub New(EventId As CtrlEventId)
            Me.New(EventId, Nothing)
        End Sub

        ''' <summary>
        ''' Gives the event name alone, or the name and data joined by ": ", e.g. "EnableRead:
        ''' ClearFilter".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim Result As String = EventId.ToString

            If Data IsNot Nothing Then
                Result &= ": " & Data.ToString
            End If

            Return Result
        End Function

    End Class

#End Region

    ''' <summary>
    ''' Mode and session travel to the reader as their numeric enum values in BuildROSpec, so
    ''' reordering these members changes what is sent.
    ''' </summary>
    Public Class RFIDMode
        Public Enum RFIDModeIdentifier
            MaxThroughput
            HybridMode
            DenseReader_M4
            DenseReader_M8
            MaxMiller

            ''' <summary>
            ''' Members after this one take 1003 and 1004.
            ''' </summary>
            AutoSet_Statid = 1002
            AutoSet_Static_Fast
            AutoSet_Static_DRM
        End Enum

        Public Enum RFIDSearchMode
            Reader_Selected
            Single_Target
            Dual_Target
            Single_Target_With_Suppression
        End Enum

        Public Enum RFIDSession
            Session0
            Session1
            Session2
            Session3
        End Enum

        Public ReaderMode As RFIDModeIdentifier
        Public SearchMode As RFIDSearchMode
        Public Session As RFIDSession

        Public Sub New()
            ' Default values
            ReaderMode = RFIDModeIdentifier.HybridMode
            SearchMode = RFIDSearchMode.Single_Target
            Session = RFIDSession.Session0
        End Sub

        Public Sub New(ReaderMode As RFIDModeIdentifier, SearchMode As RFIDSearchMode, Session As RFIDSession, ROSpec_TriggerDuration As UInt32)
            Me.ReaderMode = ReaderMode
            Me.SearchMode = SearchMode
            Me.Session = Session
        End Sub

        ''' <summary>
        ''' Copy constructor used by GetRFIDConfig; a Nothing argument throws
        ''' NullReferenceException.
        ''' </summary>
        Public Sub New(NewValue As RFIDMode)
            Me.ReaderMode = NewValue.ReaderMode
            Me.SearchMode = NewValue.SearchMode
            Me.Session = NewValue.Session
        End Sub

        Public Overrides Function ToString() As String
            Return ReaderMode.ToString() + " - " + SearchMode.ToString + " - " + Session.ToString
        End Function
    End Class

    Public Class AntennaStatus

        Public Active As Boolean
        Public TxPower_dBm As Double
        Public RxSensitivity_dBm As Integer

        Public Sub New(Active As Boolean, TxPower_dBm As Double, RxSens_dBm As Integer)
            Me.Active = Active
            Me.TxPower_dBm = TxPower_dBm
            RxSensitivity_dBm = RxSens_dBm
        End Sub
    End Class

    ''' <summary>
    ''' Value type of mAntennaConfig; BuildROSpec reads AntId, Enabled, TxPower_dBm and
    ''' RxSensitivity_dBm, and SetAntennaConfiguration sets AntId and RFIDAntenna to the same ID.
    ''' </summary>
    Public Class AntennaControl
        Public AntId As UInt16 ' Silly reduncency - remove
        Public RFIDAntenna As UInt16
        Public Enabled As Boolean
        Public Active As Boolean
        Public TxPower_dBm As Double
        Public RxSensitivity_dBm As Integer
        Public TagQueue As BlockingQueue(Of TagActivity)
    End Class

    ''' <summary>
    ''' Input for SetAntennaConfiguration; its RxSens_dBm lands in AntennaControl.RxSensitivity_dBm.
    ''' </summary>
    Public Class AntennaConfig
        Public AntennaId As Integer
        Public TxPower_dBm As Double
        Public RxSens_dBm As Integer
        Public Enabled As Boolean

        Public Sub New(AntennaId As Integer, TxPower_dBm As Double, RxSens_dBm As Integer, Enabled As Boolean)
            Me.AntennaId = AntennaId
            Me.TxPower_dBm = TxPower_dBm
            Me.RxSens_dBm = RxSens_dBm
            Me.Enabled = Enabled
        End Sub
    End Class

    ''' <summary>
    ''' One observed tag as raised in TagsObserved. The constructor copies the TID and user memory
    ''' lists into new ArrayLists, so later changes to the caller's lists do not affect it.
    ''' </summary>
    Public Class TagActivity
#Region " Properties "

        Public EPCTag As EPCEncoding
        Public Antenna As Integer
        Public RSSI As SByte

        Public SerializedTID As ArrayList
        Public UserMem As ArrayList

#End Region

#Region " Constructors "

        Public Sub New(Tag As EPCMemory, Ant As Integer, RSSI As SByte)
            Me.New(Tag, Ant, RSSI, Nothing, Nothing)
        End Sub

        Public Sub New(Tag As EPCMemory, Ant As Integer, RSSI As SByte, SerializedTID As ArrayList)
            Me.New(Tag, Ant, RSSI, SerializedTID, Nothing)
        End Sub

        Public Sub New(Tag As EPCMemory, Ant As Integer, RSSI As SByte, SerializedTID As ArrayList, UserMem As ArrayList)
            EPCTag = EPCEncodingFactory.Create(Tag)
            Antenna = Ant
            Me.RSSI = RSSI

            If SerializedTID IsNot Nothing Then
                Me.SerializedTID = New ArrayList
                For Each recv In SerializedTID
                    Me.SerializedTID.Add(recv)
                Next
            End If
            ' Copy user memory list
            If UserMem IsNot Nothing Then
                Me.UserMem = New ArrayList
                For Each recv In UserMem
                    Me.UserMem.Add(recv)
                Next
            End If
        End Sub

#End Region

        ''' <summary>
        ''' SerializedTID must be set: Nothing throws NullReferenceException, and
        ''' ToArray(GetType(UInt16)) throws InvalidCastException if any element is not a UInt16.
        ''' </summary>
        Public Function SerializedTIDAsBytes() As Byte()
            Dim Result As New ByteWriter


            Dim t As UShort() = SerializedTID.ToArray(GetType(UInt16))
            Result.Write(t)

            Return Result.Data
        End Function

        ''' <summary>
        ''' Key used by the inventory filter in HandleTagReport. Each 16-bit word is formatted with
        ''' X4 and no separator, e.g. words 0x1234 and 0x00AB give "123400AB"; with no TID the
        ''' result is Nothing.
        ''' </summary>
        Public Function SerializedTIDString() As String
            Dim Result As String = Nothing

            If (SerializedTID Is Nothing) OrElse (SerializedTID.Count = 0) Then
                Result = Nothing
            Else
                Dim t2 As UShort() = SerializedTID.ToArray(GetType(UInt16))
                Result = ArrayEx.AsString(t2, "X4", "")
            End If

            Return Result
        End Function

        ''' <summary>
        ''' Returns an empty string when there is no EPC, and Nothing if building the text throws;
        ''' TID and user memory parts are added only when present.
        ''' </summary>
        Overrides Function ToString() As String
            Dim Result As String = ""
            Dim e2 As UShort()
            Dim s As String

            Try
                If Me.EPCTag IsNot Nothing Then

                    Result = "EPC: " & Me.EPCTag.ToString & "; " &
                        "Ant: " & Me.Antenna.ToString & "; " &
                            "RSSI: " & Me.RSSI.ToString & "; "
                    If SerializedTID IsNot Nothing Then
                        s = SerializedTIDString()
                        Result &= "TID: " & s & "; "
                    End If
                    If Me.UserMem IsNot Nothing Then
                        e2 = Me.UserMem.ToArray(GetType(UInt16))
                        s = ArrayEx.AsString(e2, "X4", "")
                        Result &= "UM: " & s & "; "
                    End If
                End If

            Catch ex As Exception
                Result = Nothing
            End Try
            Return Result
        End Function

    End Class

    ''' <summary>
    ''' GetReaderCapabilities stores DetailedVersion here, while manufacturer, model and firmware go
    ''' to LLRPControl's own fields.
    ''' </summary>
    Public Class ReaderCapabilities
        Public MaxSupportedAntennas As Integer
        Public DeviceManufacturer As UInt32
        ' Model determines the Tx power settings allowed
        Public ModelName As UInt32
        ' Not clear on the format of the firmware version string. LLRP the reader capabilities form specifies a UTF-8 string
        Public FirmwareVersion As String

        Public DetailedVersion As ImpinjDetailedVersion

    End Class

    ''' <summary>
    ''' Same copying scheme as TagActivity, plus UserMemoryWordCount, which is the length of the
    ''' user memory list given and 0 when none is given.
    ''' </summary>
    Public Class TagData
        Public EPCTag As EPCEncoding
        Public Antenna As Integer
        Public RSSI As SByte
        Public SerializedTID As ArrayList
        Public UserMemoryWordCount As Integer
        Public UserMemory As ArrayList

        Public Sub New()
        End Sub

        Public Sub New(Tag As EPCMemory, Ant As Integer, RSSI As SByte)
            Me.New(Tag, Ant, RSSI, Nothing, Nothing)
        End Sub

        Public Sub New(Tag As EPCEncoding, Ant As Integer, RSSI As SByte)
            Me.New(Tag, Ant, RSSI, Nothing, Nothing)
        End Sub

        Public Sub New(Tag As EPCMemory, Ant As Integer, RSSI As SByte, SerializedTID As ArrayList)
            Me.New(Tag, Ant, RSSI, SerializedTID, Nothing)
        End Sub

        Public Sub New(Tag As EPCMemory, Ant As Integer, RSSI As SByte, SerializedTID As ArrayList, UserMemory As ArrayList)
            EPCTag = EPCEncodingFactory.Create(Tag)
            Antenna = Ant
            Me.RSSI = RSSI
            UserMemoryWordCount = 0
            If SerializedTID IsNot Nothing Then
                Me.SerializedTID = New ArrayList
                For Each recv In SerializedTID
                    Me.SerializedTID.Add(recv)
                Next
            End If

            If UserMemory IsNot Nothing Then
                UserMemoryWordCount = UserMemory.Count
                Me.UserMemory = New ArrayList
                For Each recv In UserMemory
                    Me.UserMemory.Add(recv)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Same X4 hex key as TagActivity.SerializedTIDString, Nothing when there is no TID.
        ''' </summary>
        Public ReadOnly Property SerializedTIDString As String
            Get
                Dim Result As String = Nothing

                If (SerializedTID Is Nothing) OrElse (SerializedTID.Count = 0) Then
                    Result = Nothing
                Else
                    Dim t2 As UShort() = SerializedTID.ToArray(GetType(UInt16))
                    Result = ArrayEx.AsString(t2, "X4", "")
                End If

                Return Result
            End Get
        End Property

        ''' <summary>
        ''' User memory words in X4 hex with no separator, Nothing when the list is missing or
        ''' empty.
        ''' </summary>
        Public ReadOnly Property UserMemoryHexString As String
            Get
                Dim Result As String = Nothing

                If (UserMemory Is Nothing) OrElse (UserMemory.Count = 0) Then
                    Result = Nothing
                Else
                    Dim t2 As UShort() = UserMemory.ToArray(GetType(UInt16))
                    Result = ArrayEx.AsString(t2, "X4", "")
                End If

                Return Result
            End Get
        End Property
    End Class

    Public Class InventoryRequest
        Public TagTimeout_ms As Integer ' maybe 10 seconds max read time

        Public Sub New(ByVal TagTimeout_ms As Integer)
            Me.TagTimeout_ms = TagTimeout_ms
        End Sub
    End Class

    ' Request to read the tag data from the reader, wait for complete before reading
    Public Class ReadTagRequest
        Public AntennaId As Integer
        Public TagDataList As ArrayList
        Public DurationTime_ms As UInt32

        ''' <summary>
        ''' A ManualResetEvent that this class never resets, so once SetComplete runs every waiter
        ''' and every later IsComplete check sees completion.
        ''' </summary>
        Protected mReadCompleteEvent As ManualResetEvent
        Public Sub New(ByVal DurationTime_ms As UInt32)
            Me.DurationTime_ms = DurationTime_ms
            TagDataList = New ArrayList()
            mReadCompleteEvent = New System.Threading.ManualResetEvent(False)
        End Sub

        Public ReadOnly Property IsComplete As Boolean
            Get
                ' WaitOne(0) tests the signal without blocking.
                Return mReadCompleteEvent.WaitOne(0)
            End Get
        End Property

        Public ReadOnly Property WaitHandle As WaitHandle
            Get
                Return mReadCompleteEvent
            End Get
        End Property

        Public Function WaitForComplete(ByVal Timeout_ms As Integer) As Boolean
            Return mReadCompleteEvent.WaitOne(Timeout_ms)
        End Function

        Public Sub SetComplete()
            mReadCompleteEvent.Set()
        End Sub
    End Class
    ''' <summary>
    ''' Loops while CheckIO is True, asking the reader for its status and storing the current level
    ''' of GPI ports 1 and 2 whenever it differs from the last stored one. Any exception ends the
    ''' loop after logging.
    ''' </summary>
    Private Async Function MonitorGPIO() As Task

        Try
            Do Until Not CheckIO
                Dim CaptureGPIO As List(Of Parameter) = Nothing
                If mLLRPComm IsNot Nothing Then
                    If mLLRPComm.GetReaderConfig(GetReaderConfigRequestedData.Status, CaptureGPIO, 0, 0, 1) Then

                        For Each Rec As Parameter In CaptureGPIO
                            Select Case CType(Rec.Type, ParameterType)
                                Case ParameterType.GPI_Port_Current_State
                                    Dim Config As GPIPortCurrentState = DirectCast(Rec, GPIPortCurrentState)
                                    If Config.GPIPortNum = 1 Then
                                        ' The -1 start value can never match a real level, so the
                                        ' first reading of port 1 is always stored.
                                        If CInt(Config.GPIState) <> GPIPort1PreviousState Then
                                            GPIPort1PreviousState = CInt(Config.GPIState)
                                        End If
                                    End If
                                    If Config.GPIPortNum = 2 Then
                                        If CInt(Config.GPIState) <> GPIPort2PreviousState Then
                                            GPIPort2PreviousState = CInt(Config.GPIState)
                                        End If
                                    End If
                            End Select

                        Next
                    End If
                End If
            Loop
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "An error occurred in MonitorGPIO: " + ex.Message)
        End Try

    End Function

#End Region


End Class
