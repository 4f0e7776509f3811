' Declares the shared state of a system manager that runs on a ThreadManager thread: the
' state-machine fields, the connection and authentication flags for the core client, the fields
' for five numbered LLRP reader slots and one G400 I/O unit, two blocking event queues, and the
' public events it raises. Each reader slot follows one pattern: a control object, current and
' previous connection flags, a control state, a startup timer with its callback, a tag manager, an
' error flag and a scan timer. Some of these fields are Shared, so every instance of the class
' uses one copy of them, while the rest belong to each instance.
Imports System.ServiceModel

Imports RenleTro
Imports RenleTro.CabineTrack.Zenvilix.Core
Imports RenleTro.Extensions
Imports RenleTro.Security


Partial Public Class clsSystemManager
    Inherits RenleTro.Threading.ThreadManager

#Region "Class Variable Declarations"

    Private Const WAKEUP_INTERVAL_MS As Integer = 100
    Private Const THE_STATE As String = "Warehouse"


    '-----------------------------------------------------------
    ' State Machine Variables
    '-----------------------------------------------------------

    Private mCurState As SysState = SysState.Fault              ' Current state
    ''' <summary>
    ''' Starts at Fault, the same as mCurState, so before any transition the current and previous
    ''' states match.
    ''' </summary>
    Private mPrevState As SysState = SysState.Fault             ' Prev state
    Private mStateChangeReq As StateChangeRequest = Nothing     ' Container for state change request and status
    Private mEventError As EventError = Nothing                 ' Container for errors during event processing
    Private mSystemWasReady As Boolean = False                  ' System was ready? (intended to indicate that we were recovering... may not be used)

    '-----------------------------------------------------------
    ' Misc 
    '-----------------------------------------------------------

    Public Shared ReadOnly Property AppDataPath As String
        Get
            ' A Static local in a Shared property holds a single value for the whole class, so the
            ' path is built on the first Get and returned from the cache after that. The Nothing
            ' check takes no lock, so two threads on the first call may both build the path, and
            ' both get the same result.
            Static _appDataPath As String = Nothing
            If _appDataPath Is Nothing Then
                ' For services, need to use common app data folder.
                _appDataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                ' The path becomes the common application data folder, then a company subfolder,
                ' then a product subfolder under it. Trim removes invalid path characters only
                ' from the start and end of each name, not from the middle.
                _appDataPath = IO.Path.Combine(_appDataPath, My.Application.Info.CompanyName.Trim(IO.Path.GetInvalidPathChars))
                _appDataPath = IO.Path.Combine(_appDataPath, My.Application.Info.ProductName.Trim(IO.Path.GetInvalidPathChars))
            End If
            Return _appDataPath
        End Get
    End Property

    ''' <summary>
    ''' Starts False, so the manager begins in the not-shutting-down state.
    ''' </summary>
    Private ShutdownRequested As Boolean = False                ' Flag indicating shutdown has been requested and system is in the process of shutting down


    Private mSystemReady As Boolean = False                     ' Flag indicating the system is ready (initialized) and can begin processing
    Private mSystemPaused As Boolean = False                    ' Flag indicating whether system events should be processed or ignored
    ''' <summary>
    ''' Defaults to Idle, so with no other value stored, leaving pause returns to Idle.
    ''' </summary>
    Private mPausedSysState As SysState = SysState.Idle         ' The state to return to when coming out of paused mode
    Private mSystemReset As Boolean = False                     ' Flag indicating the system is resetting

    ''' <summary>
    ''' 10000 ms is a ten-second timeout.
    ''' </summary>
    Private mProcessTimeout_ms As Integer = 10000               ' Process timeout value (ms)

    '-----------------------------------------------------------
    ' Other Class Level Variables 
    '-----------------------------------------------------------

    Private mCoreConnected As Boolean = False                           ' Flag indicating connection to the core is open
    ''' <summary>
    ''' Kept apart from mCoreConnected so that code can tell a reconnect after a good connection
    ''' from a first connect.
    ''' </summary>
    Private mCoreWasConnected As Boolean = False                        ' Front used when reconnecting tracking the fact that we came from a valid connection.
    Private mCoreAuthenticated As Boolean = False                       ' Flag indicating that the host application is authenticated
    Private mCoreDataReceived As Boolean = False                        ' Flag indicating that host configuration data has been received
    ''' <summary>
    ''' Stays Nothing until an authentication response is stored.
    ''' </summary>
    Private mCoreAuthResponse As CoreAuthResponse = Nothing             ' If authenticated, will hold latest auth response data

    Private mLicensedReaderNum As Integer = 0                           ' Number of licensed and unlicensed radio

    ''' <summary>
    ''' Shared, so every instance of this class uses one core client control.
    ''' </summary>
    Protected Shared mCoreCtrl As CoreClientControl
    Protected mAllReaderIdle As System.Threading.ManualResetEvent

    Protected mRFIDCtrl1 As LLRPControl
    Protected mRFIDCtrl1_isConnected As Boolean = False
    ''' <summary>
    ''' Each reader slot starts in Initializing, before any connection attempt.
    ''' </summary>
    Protected RFIDCtrlState1 As LLRPControl.CtrlState = LLRPControl.CtrlState.Initializing
    ''' <summary>
    ''' The startup timer and tag manager are Shared, but the control object and its flags belong to
    ''' each instance.
    ''' </summary>
    Protected Shared mReaderStartupTimer1 As System.Threading.Timer
    ''' <summary>
    ''' AddressOf on an instance method in a field initializer binds the delegate to this instance.
    ''' It is built when the object is constructed, before any timer uses it.
    ''' </summary>
    Protected cb_ReaderStartupExpire1 As System.Threading.TimerCallback = New System.Threading.TimerCallback(AddressOf Reader1_StartupExpire)
    Protected mRFIDCtrl1_wasConnected As Boolean
    Protected Shared mTagMgrReader1 As TagManager

    Protected mRFIDCtrl2 As LLRPControl
    Protected mRFIDCtrl2_isConnected As Boolean = False
    Protected RFIDCtrlState2 As LLRPControl.CtrlState = LLRPControl.CtrlState.Initializing
    Protected Shared mReaderStartupTimer2 As System.Threading.Timer
    Protected cb_ReaderStartupExpire2 As System.Threading.TimerCallback = New System.Threading.TimerCallback(AddressOf Reader2_StartupExpire)
    Protected mRFIDCtrl2_wasConnected As Boolean
    Protected Shared mTagMgrReader2 As TagManager

    Protected mRFIDCtrl3 As LLRPControl
    Protected mRFIDCtrl3_isConnected As Boolean = False
    Protected RFIDCtrlState3 As LLRPControl.CtrlState = LLRPControl.CtrlState.Initializing
    Protected Shared mReaderStartupTimer3 As System.Threading.Timer
    Protected cb_ReaderStartupExpire3 As System.Threading.TimerCallback = New System.Threading.TimerCallback(AddressOf Reader3_StartupExpire)
    Protected mRFIDCtrl3_wasConnected As Boolean
    Protected Shared mTagMgrReader3 As TagManager

    Protected mRFIDCtrl4 As LLRPControl
    Protected mRFIDCtrl4_isConnected As Boolean = False
    Protected RFIDCtrlState4 As LLRPControl.CtrlState = LLRPControl.CtrlState.Initializing
    Protected Shared mReaderStartupTimer4 As System.Threading.Timer
    Protected cb_ReaderStartupExpire4 As System.Threading.TimerCallback = New System.Threading.TimerCallback(AddressOf Reader4_StartupExpire)
    Protected mRFIDCtrl4_wasConnected As Boolean
    Protected Shared mTagMgrReader4 As TagManager

    Protected mRFIDCtrl5 As LLRPControl
    Protected mRFIDCtrl5_isConnected As Boolean = False
    Protected RFIDCtrlState5 As LLRPControl.CtrlState = LLRPControl.CtrlState.Initializing
    Protected Shared mReaderStartupTimer5 As System.Threading.Timer
    Protected cb_ReaderStartupExpire5 As System.Threading.TimerCallback = New System.Threading.TimerCallback(AddressOf Reader5_StartupExpire)
    Protected mRFIDCtrl5_wasConnected As Boolean
    Protected Shared mTagMgrReader5 As TagManager

    ''' <summary>
    ''' A System.Timers.Timer created this way starts disabled with the default 100 ms interval, so
    ''' it does nothing until it is set up and started.
    ''' </summary>
    Protected CheckReaderDisconnectedTimer As System.Timers.Timer = New System.Timers.Timer()
    Protected mPrevConnStat_IO As Boolean = False
    Protected mPrevConnStat_Host As Boolean = False

    Private mSysEventQueue As RenleTro.Utility.BlockingQueue(Of SysEvent)
    ''' <summary>
    ''' A second queue of the same SysEvent type, which keeps these events apart from
    ''' mSysEventQueue. Both queues start as Nothing.
    ''' </summary>
    Private mPltReadEventQueue As RenleTro.Utility.BlockingQueue(Of SysEvent)
    Private mSystemMessage As String = String.Empty

    Protected mG400_IOCtrl As G400_IO
    Protected mG400_IOCtrl_isConnected As Boolean = False
    Protected mG400_IOCtrl_wasConnected As Boolean = False
    ''' <summary>
    ''' Ten flags, one for each input from 0 to 9. All start False, meaning off.
    ''' </summary>
    Protected G400_Input0_isOn As Boolean = False
    Protected G400_Input1_isOn As Boolean = False
    Protected G400_Input2_isOn As Boolean = False
    Protected G400_Input3_isOn As Boolean = False
    Protected G400_Input4_isOn As Boolean = False
    Protected G400_Input5_isOn As Boolean = False
    Protected G400_Input6_isOn As Boolean = False
    Protected G400_Input7_isOn As Boolean = False
    Protected G400_Input8_isOn As Boolean = False
    Protected G400_Input9_isOn As Boolean = False

    ''' <summary>
    ''' Stays Nothing until a list is assigned. mCurrAntennaMstr also starts as Nothing, so code
    ''' that reads either one must handle the unset case.
    ''' </summary>
    Protected mAntennaList As List(Of AntennaMaster)
    Protected mCurrAntennaMstr As AntennaMaster = Nothing

    Protected Shared mReader1CanError As Boolean = False
    ''' <summary>
    ''' These scan timers are Shared and are created when the type is first set up, one for each
    ''' reader slot 1 to 5. Each starts disabled, like CheckReaderDisconnectedTimer.
    ''' </summary>
    Protected Shared mReaderScanTimer1 As System.Timers.Timer = New System.Timers.Timer()
    Protected Shared mReader2CanError As Boolean = False
    Protected Shared mReaderScanTimer2 As System.Timers.Timer = New System.Timers.Timer()
    Protected Shared mReader3CanError As Boolean = False
    Protected Shared mReaderScanTimer3 As System.Timers.Timer = New System.Timers.Timer()
    Protected Shared mReader4CanError As Boolean = False
    Protected Shared mReaderScanTimer4 As System.Timers.Timer = New System.Timers.Timer()
    Protected Shared mReader5CanError As Boolean = False
    Protected Shared mReaderScanTimer5 As System.Timers.Timer = New System.Timers.Timer()

#End Region

    '-----------------------------------------------------------
    ' Events
    '-----------------------------------------------------------

    Public Event VerboseLoggingEnabled As VerboseLoggingEnabledDelegate
    Public Event InputChanged As InputChangedDelegate
    Public Event StateChanged As StateChangedDelegate
    Public Event EventProcessed As EventProcessedDelegate
    Public Event EventFailed As EventFailedDelegate
    Public Event CoreAuthenticationChanged As CoreAuthenticationChangedDelegate
    Public Event CoreConnectionStatusChanged As CoreConnectionStatusChangedDelegate
    Public Event mG400_IOCtrlConnectionStatusChanged As mG400_IOCtrlConnectionStatusChangedDelegate
    ''' <summary>
    ''' Only reader slots 1 and 2 have connection-status events, and only slot 1 has a status-change
    ''' event. Slots 3 to 5 raise none of their own.
    ''' </summary>
    Public Event SysMgr_RFID1_ConnectionStatusChanged As SysMgr_RFID1_ConnectionStatusChangedDelegate
    Public Event SysMgr_RFID1_StatusChange As SysMgr_RFID1_StatusChangeDelegate
    Public Event SysMgr_RFID2_ConnectionStatusChanged As SysMgr_RFID2_ConnectionStatusChangedDelegate

End Class
