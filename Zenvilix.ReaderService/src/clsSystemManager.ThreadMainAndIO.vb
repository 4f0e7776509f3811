' Runs the system manager's worker thread and manages the G400 digital I/O controller. ThreadMain
' initialises the manager, then loops: it drains every queued system event, handles at most ten
' events from mPltReadEventQueue, and then either sees the shutdown signal or sleeps until
' shutdown, a new system event or WAKEUP_INTERVAL_MS passes. Startup_IO_Control creates and starts
' the controller only after a successful ping, and Shutdown_IO_Control reverses that. Input
' changes reported by the controller pass through HandleInputChange into G400_SetInputState, which
' stores one on/off flag per input. mCurState gates IsActive, IsReady and the input-change
' logging.
Option Strict On
Option Explicit On
Imports System.Threading
Imports Westwind.Utilities
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.Utility
Imports RenleTro.json
Imports RenleTro.AssetTag
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.MicroIO
Imports RenleTro.DateTimeUtils


Partial Public Class clsSystemManager
    Inherits RenleTro.Threading.ThreadManager

    ' New queue to receive ReadEvent notifications from RFID Readers...
    ' Separate event queues prevents Plt_Read events from blocking system event handling
    ' such as Startup, Shutdown, ConfigSave, Reset, ConfigApply

    'Interface to G400 ( 10 input and 4 output )

    'Delegates to expose RFID Reader events
    Public Event SysMgr_RFID2_StatusChange As SysMgr_RFID2_StatusChangeDelegate
    Public Event SysMgr_RFID3_ConnectionStatusChanged As SysMgr_RFID3_ConnectionStatusChangedDelegate
    Public Event SysMgr_RFID3_StatusChange As SysMgr_RFID3_StatusChangeDelegate
    Public Event SysMgr_RFID4_ConnectionStatusChanged As SysMgr_RFID4_ConnectionStatusChangedDelegate
    Public Event SysMgr_RFID4_StatusChange As SysMgr_RFID4_StatusChangeDelegate
    Public Event SysMgr_RFID5_ConnectionStatusChanged As SysMgr_RFID5_ConnectionStatusChangedDelegate
    Public Event SysMgr_RFID5_StatusChange As SysMgr_RFID5_StatusChangeDelegate
    Public Event SysMgr_AntConfigChanged As SysMgr_AntConfigChangedDelegate
    Public Event SysMgr_TagsObserved As SysMgr_TagObservedDelegate
    Public Event SysMgr_LocationChanged As SysMgr_LocationChangedDelegate
    Public Event SysMgr_Message As SysMgr_MessageDelegate


    Public Overrides ReadOnly Property Name As String
        Get
            Return "SystemManager"
        End Get
    End Property

    Public Property DigitalIOIPAddress As String
        Get
            ' The address is read only when Startup_IO_Control runs, so a new value takes effect
            ' the next time the controller is created.
            Return App.Configuration.G400IPAddress
        End Get
        Set(value As String)
            App.Configuration.G400IPAddress = value
        End Set
    End Property

    Public ReadOnly Property IsActive() As Boolean
        Get
            ' Returns true for every state except Idle, Fault and Startup.
            Return Not (mCurState = SysState.Idle Or mCurState = SysState.Fault Or mCurState = SysState.Startup)
        End Get

    End Property

    Public ReadOnly Property IsReady() As Boolean
        Get
            Return (mCurState = SysState.Idle)
        End Get

    End Property

    Public ReadOnly Property DigitalIOIsOnLine As Boolean
        Get
            ' Returns false both when no controller exists and when one exists but is
            ' disconnected.
            Return (mG400_IOCtrl IsNot Nothing) AndAlso (mG400_IOCtrl.IsConnected)
        End Get
    End Property

    Public Property PauseSystem() As Boolean
        Get
            Return mSystemPaused
        End Get
        Set(ByVal value As Boolean)
            ' Post A Pause Event (Handle Actual State Change In Event Handler)

            mSystemPaused = value
            ' The flag is written before the event is posted, so the handler reads the new value.
            ' The event is posted even when the value has not changed.
            SendEvent(SysEventCode.PauseChanged, Nothing)
        End Set
    End Property

    Public Property ResetSystem() As Boolean
        Get
            Return mSystemReset
        End Get
        Set(ByVal value As Boolean)
            ' Only the flag is stored. Unlike PauseSystem, no event is posted.
            mSystemReset = value

        End Set
    End Property

    Public ReadOnly Property SystemReady As Boolean
        Get
            Return mSystemReady
        End Get
    End Property

    Protected Overrides Sub ThreadMain()
        ' The counter is declared outside the loop, so it carries across passes. For example, if 4
        ' reads are handled and the queue empties, the next pass handles only 6 before the counter
        ' is reset and the loop exits.
        Dim ReadEventCount As Integer
        Dim WaitHandles(1) As System.Threading.WaitHandle
        ReadEventCount = 0

        InitManager()

        ' The array order sets the index WaitAny returns: 0 for shutdown, 1 for a system event.
        ' That index is not used here.
        WaitHandles(0) = ShutdownEvent()
        ' Only the system queue's handle is in the array. A new read event alone does not end the
        ' sleep; it is picked up on the next wake-up or timeout.
        WaitHandles(1) = mSysEventQueue.WaitDequeue   'New Event In Queue...

        Do
            Try
                ' Handle SysEvents From mSysEventQueue
                While mSysEventQueue.IsEmpty = False
                    Dim curEvent As SysEvent
                    curEvent = mSysEventQueue.Dequeue
                    ProcessEvent(curEvent)
                End While

                ' Handle SysEvents From mPltReadEventQueue
                While mPltReadEventQueue.IsEmpty = False
                    ' This cap stops a burst of read events from holding up system events, which
                    ' are drained in full at the start of every pass.
                    If (ReadEventCount < 10) Then
                        Dim curEvent As SysEvent
                        curEvent = mPltReadEventQueue.Dequeue
                        ProcessEvent(curEvent)
                        ReadEventCount += 1
                    Else
                        ReadEventCount = 0
                        Exit While
                    End If
                End While

                ' Handle Shutdown
                If ShutdownEvent.WaitOne(0, False) = True Then
                    ' Setting the flag ends the loop after this pass. Events still waiting in
                    ' either queue are left unprocessed.
                    ShutdownRequested = True

                Else
                    ' No Event to Process ... Sleep until Event/Timeout
                    System.Threading.WaitHandle.WaitAny(WaitHandles, WAKEUP_INTERVAL_MS, False)
                End If

            Catch ex As Exception
                ' An exception is logged and the loop goes on. The event being processed has
                ' already been dequeued, so it is not retried.
                AppLogger.LogMsg(LogLevel.Error, "SystemManager: Exception in ThreadMain: {0}", ex)
            End Try

        Loop Until ShutdownRequested = True

        ' Manager cleanup runs first. The base thread shutdown then waits up to 2000 ms.
        ShutdownManager()

        ShutdownWithWait(2000)
        AppLogger.LogMsg(LogLevel.Info, "SysMgr.ThreadMain - Completed Shutdown ")

    End Sub

    Private Sub Startup_IO_Control()
        Try


            Dim ping As New System.Net.NetworkInformation.Ping
            ' A 5000 ms ping screens the device before the controller is built. If the ping fails,
            ' mG400_IOCtrl is not assigned, and a bad address throws into the Catch below.
            Dim reply As System.Net.NetworkInformation.PingReply = ping.Send(App.Configuration.G400IPAddress.Trim, 5000)
            ping.Dispose()

            If (reply.Status = System.Net.NetworkInformation.IPStatus.Success) Then
                'New IO Control Class ... G400 Input Card ... 
                mG400_IOCtrl = New G400_IO(App.Configuration.G400IPAddress, App.Configuration.G400IPPort)
                ' Both handlers are attached before Start, so status and input events raised once
                ' the controller starts reach this class.
                AddHandler mG400_IOCtrl.ConnectionStatusChanged, AddressOf mIOCtrl_ConnectionStatusChanged
                AddHandler mG400_IOCtrl.InputChanged, AddressOf mIOCtrl_InputChanged

                AppLogger.LogMsg(LogLevel.Warning, "Good Connection To IO. Starting IO Control")
                mG400_IOCtrl.Start()
            Else
                AppLogger.LogMsg(LogLevel.Warning, "Exception in FrmMain.Startup_IO_Control: Unable To Ping G400")
            End If


        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in FrmMain.Startup_IO_Control: {0}", ex)
        End Try

    End Sub

    Private Sub Shutdown_IO_Control()
        'Disconnect I/O Control if Connected...

        If mG400_IOCtrl IsNot Nothing Then

            ' Every output is driven off while the handlers are still attached and the controller
            ' is still running. This leaves the stack lights and audible off after shutdown.
            AppLogger.LogMsg(LogLevel.Info, "Shutting Down IO Control")
            If (mG400_IOCtrl IsNot Nothing) Then
                mG400_IOCtrl.SetSystemReadyState(False)
                mG400_IOCtrl.SetSLGreen(False)
                mG400_IOCtrl.SetSLAmber(False)
                mG400_IOCtrl.SetSLRed(False)
                mG400_IOCtrl.SetAudibleState(False)
            End If
            If (mG400_IOCtrl IsNot Nothing) Then
                RemoveHandler mG400_IOCtrl.ConnectionStatusChanged, AddressOf mIOCtrl_ConnectionStatusChanged
                RemoveHandler mG400_IOCtrl.InputChanged, AddressOf mIOCtrl_InputChanged
            End If

            If (mG400_IOCtrl IsNot Nothing) Then
                ' The controller is stopped and then set to Nothing, so DigitalIOIsOnLine and
                ' later checks treat I/O as absent.
                mG400_IOCtrl.ShutdownWithWait(500)
                mG400_IOCtrl.Shutdown()
                mG400_IOCtrl = Nothing
            End If

        End If

    End Sub

    Private Sub mIOCtrl_ConnectionStatusChanged(sender As Object, IsConnected As Boolean)

        ' The raw status is stored on every call. mG400_IOCtrl_wasConnected is set true only when
        ' a controller object exists.
        mG400_IOCtrl_isConnected = IsConnected

        If (IsConnected = True) Then
            AppLogger.LogMsg(LogLevel.Info, "IO Control Connected")
            If (mG400_IOCtrl IsNot Nothing) Then

                ' On each connect the stack light is reset to red only, with amber and green off.
                mG400_IOCtrl.SetSLAmber(False)
                mG400_IOCtrl.SetSLGreen(False)
                mG400_IOCtrl.SetSLRed(True)

                mG400_IOCtrl_wasConnected = True
            End If

            AreAllReadersConnected()
        Else

            mG400_IOCtrl_wasConnected = False

        End If
        AppLogger.LogMsg(LogLevel.Info, "mIOCtrl_ConnectionStatusChanged:  Exit")
    End Sub

    Private Sub mIOCtrl_InputChanged(sender As Object, IChg As InputChange)

        HandleInputChange(IChg)

    End Sub

    ''' <summary>
    ''' G400_SetInputState
    ''' </summary>
    ''' <param name="Input">   0 - 9 (Zero Based)</param>
    ''' <param name="State">   0 - Input On, any other value - Input Off</param>
    Private Sub G400_SetInputState(ByVal Input As Byte, ByVal State As Byte)
        Try

            ' The state is inverted: 0 sets the input's flag on, and any other value sets it off.
            ' An index outside 0 to 9 matches no case and changes nothing.
            Select Case Input

                Case 0
                    If (State = 0) Then
                        G400_Input0_isOn = True
                    Else
                        G400_Input0_isOn = False
                    End If
                Case 1
                    If (State = 0) Then
                        G400_Input1_isOn = True
                    Else
                        G400_Input1_isOn = False
                    End If

                Case 2
                    If (State = 0) Then
                        G400_Input2_isOn = True
                    Else
                        G400_Input2_isOn = False
                    End If


                Case 3
                    If (State = 0) Then
                        G400_Input3_isOn = True
                    Else
                        G400_Input3_isOn = False
                    End If

                Case 4
                    If (State = 0) Then
                        G400_Input4_isOn = True
                    Else
                        G400_Input4_isOn = False
                    End If


                Case 5
                    If (State = 0) Then
                        G400_Input5_isOn = True
                    Else
                        G400_Input5_isOn = False
                    End If

                Case 6
                    If (State = 0) Then
                        G400_Input6_isOn = True
                    Else
                        G400_Input6_isOn = False
                    End If

                Case 7
                    If (State = 0) Then
                        G400_Input7_isOn = True
                    Else
                        G400_Input7_isOn = False
                    End If


                Case 8
                    If (State = 0) Then
                        G400_Input8_isOn = True
                    Else
                        G400_Input8_isOn = False
                    End If

                Case 9
                    If (State = 0) Then
                        G400_Input9_isOn = True
                    Else
                        G400_Input9_isOn = False
                    End If

            End Select

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Warning, "Exception in {0}.G400_SetInputState:  Error={01}", "clsSystemManager", ex.Message & vbCrLf & ex.ToString)
        End Try

    End Sub

    Private Sub HandleInputChange(Ichg As InputChange)
        Dim State As Byte
        AppLogger.LogMsg(LogLevel.Info, "SysMgr.HandleInputChange - Index: {0}; State: {1}", Ichg.Index, Ichg.State)
        ' Index 255 with State 255 marks a full register snapshot. Bit i of InputRegister is
        ' applied to input i. For example, InputRegister = 5 (binary 101) gives State 1 for inputs
        ' 0 and 2, which turns them off, and State 0 for the rest, which turns them on.
        If Ichg.Index = 255 And Ichg.State = 255 Then
            State = 0
            For i As Integer = 0 To 9
                State = CByte((Ichg.InputRegister >> i) And 1)
                G400_SetInputState(CByte(i), State)
            Next
        Else
            G400_SetInputState(Ichg.Index, Ichg.State)
        End If
        ' The input flags have already been updated by this point. In Idle nothing further
        ' happens, and in any other state the change is only logged as ignored.
        Select Case mCurState
            Case SysState.Idle
            Case Else
                AppLogger.LogMsg(LogLevel.Info, "InputChange Ignored - SysState: {0}; Index: {1}; State: {2}", mCurState, Ichg.Index, Ichg.State)
        End Select

    End Sub

End Class
