' Tracks the health of the core connection, an IO controller and three RFID readers by handling
' events raised by a system manager. Each handler stores its result in a private flag or state
' field. StartSystemManager has to run before any of this happens: it creates the manager and
' attaches every handler before calling Start. Reader status events also recompute one flag that
' says whether all three readers are idle. SetAppState turns the authentication flag into an
' application state, and ChangeMode records the current and previous run modes.
Imports System.ServiceModel.Discovery
Imports RenleTro.CabineTrack.Zenvilix.Core
Imports RenleTro.Logger
Imports RenleTro.RFID

Public Class MainActivity

    Private Enum ApplicationState
        Unknown = 0
        Initialize
        Idle
        PrintingLabel
        Shutdown
        Fault
    End Enum
    Protected Enum RunModes
        Initializing = 0
        Initialized
        GettingProducts
        Idle
        ProductSelected
        NewRecord
        EditRecord
        DisplayMessage
        Fault
    End Enum

    ''' <summary>
    ''' Created in StartSystemManager. Every flag and state field below is written by one of its
    ''' event handlers.
    ''' </summary>
    Private mSysMgr As clsSystemManager


    Private Core_IsAuthenticated As Boolean = False
    Private IO_Ctrl_IsConnected As Boolean = False
    Private RFID1_IsConnected As Boolean = False
    Private RFID2_IsConnected As Boolean = False
    Private RFID3_IsConnected As Boolean = False

    ''' <summary>
    ''' Readers start as Initializing, so RFID_AllReadersIdle stays False until each of the three
    ''' reports Idle.
    ''' </summary>
    Private RFID1_State As LLRPControl.CtrlState = LLRPControl.CtrlState.Initializing
    Private RFID2_State As LLRPControl.CtrlState = LLRPControl.CtrlState.Initializing
    Private RFID3_State As LLRPControl.CtrlState = LLRPControl.CtrlState.Initializing
    Private RFID_AllReadersIdle As Boolean = False

    Private mAppState As ApplicationState = ApplicationState.Initialize
    ''' <summary>
    ''' Both fields default to Initializing (0), so a first ChangeMode(Initializing) changes
    ''' nothing.
    ''' </summary>
    Private mRunMode, mPrevRunMode, mCurRunMode As RunModes
    Private mResetting As Boolean = False
    Private mResettingMessage As String = "Resetting Components.   Please Wait."

    Private Sub StartSystemManager()
        Try
            mSysMgr = New clsSystemManager()

            ' Handlers are attached before mSysMgr.Start so that no event raised while starting is
            ' lost.
            AddHandler mSysMgr.CoreAuthenticationChanged, AddressOf sysmgr_CoreAuthenticationChanged
            AddHandler mSysMgr.CoreConnectionStatusChanged, AddressOf sysmgr_CoreConnectionStatusChanged
            AddHandler mSysMgr.mG400_IOCtrlConnectionStatusChanged, AddressOf sysmgr_mG400_IOCtrlConnectionStatusChanged

            AddHandler mSysMgr.SysMgr_RFID1_ConnectionStatusChanged, AddressOf mSysMgr_RFID1_ConnectionStatusChanged
            AddHandler mSysMgr.SysMgr_RFID1_StatusChange, AddressOf mSysMgr_RFID1_StatusChange
            AddHandler mSysMgr.SysMgr_RFID2_ConnectionStatusChanged, AddressOf mSysMgr_RFID2_ConnectionStatusChanged
            AddHandler mSysMgr.SysMgr_RFID2_StatusChange, AddressOf mSysMgr_RFID2_StatusChange
            AddHandler mSysMgr.SysMgr_RFID3_ConnectionStatusChanged, AddressOf mSysMgr_RFID3_ConnectionStatusChanged
            AddHandler mSysMgr.SysMgr_RFID3_StatusChange, AddressOf mSysMgr_RFID3_StatusChange

            AddHandler mSysMgr.SysMgr_TagsObserved, AddressOf mSysMgr_TagsObserved
            mSysMgr.Start()
            ' mResetting is cleared only when Start returns without throwing.
            mResetting = False
        Catch ex As Exception
            ' The exception is logged and not rethrown, so mSysMgr may be left created with
            ' handlers attached but not started.
            AppLogger.LogMsg(LogLevel.Error3, "Exception in MainActivity.StartSystemManager:  Error={0}", ex.Message & vbCrLf & ex.ToString)
        End Try

    End Sub

    Private Sub sysmgr_CoreAuthenticationChanged(sender As Object, CoreIsAuthenticated As Boolean)
        Core_IsAuthenticated = CoreIsAuthenticated
    End Sub
    Private Sub sysmgr_CoreConnectionStatusChanged(IsConnected As Boolean)
        ' Connection changes write the same flag as authentication changes, so whichever event
        ' came last decides Core_IsAuthenticated.
        Core_IsAuthenticated = IsConnected
    End Sub
    Private Sub sysmgr_mG400_IOCtrlConnectionStatusChanged(sender As Object, IsConnected As Boolean)
        IO_Ctrl_IsConnected = IsConnected
    End Sub
    Private Sub mSysMgr_TagsObserved(sender As Object, LP As MELLELIO.CabineTrack.TagStructure.Zenvilix128)
    End Sub

    Private Sub mSysMgr_RFID1_ConnectionStatusChanged(ConnectionStatus As Boolean)
        RFID1_IsConnected = ConnectionStatus
        If RFID1_State = LLRPControl.CtrlState.Running Then
        Else
        End If
    End Sub

    Private Sub mSysMgr_RFID1_StatusChange(sender As Object, Status As LLRPControl.CtrlState)
        RFID1_State = Status
        ' Any status event means the reader is responding, so it is marked connected whatever the
        ' status is.
        RFID1_IsConnected = True
        ' Runs after the new state is stored, so the idle check sees this reader's latest state.
        Check_AllReadersIdle()
        Select Case Status
            Case LLRPControl.CtrlState.Initializing
            Case LLRPControl.CtrlState.Idle
            Case LLRPControl.CtrlState.Running
            Case LLRPControl.CtrlState.Stopped
            Case LLRPControl.CtrlState.Faulted

        End Select

    End Sub
    Private Sub mSysMgr_RFID2_ConnectionStatusChanged(ConnectionStatus As Boolean)
        RFID2_IsConnected = ConnectionStatus
        If RFID2_State = LLRPControl.CtrlState.Running Then
        Else
        End If
    End Sub
    Private Sub mSysMgr_RFID2_StatusChange(sender As Object, Status As LLRPControl.CtrlState)
        RFID2_State = Status
        RFID2_IsConnected = True
        Check_AllReadersIdle()
    End Sub
    Private Sub mSysMgr_RFID3_ConnectionStatusChanged(ConnectionStatus As Boolean)
        ' Reader 3 stores only its connection flag.
        RFID3_IsConnected = ConnectionStatus
    End Sub
    Private Sub mSysMgr_RFID3_StatusChange(sender As Object, Status As LLRPControl.CtrlState)
        RFID3_State = Status
        RFID3_IsConnected = True
        Check_AllReadersIdle()
    End Sub
    Private Sub Check_AllReadersIdle()
        ' All three must be Idle. For example, Idle, Idle and Running gives False.
        If RFID1_State = LLRPControl.CtrlState.Idle AndAlso RFID2_State = LLRPControl.CtrlState.Idle AndAlso RFID3_State = LLRPControl.CtrlState.Idle Then
            AppLogger.LogMsg(LogLevel.Info5, "Check_AllReadersIdle - true")
            RFID_AllReadersIdle = True
        Else
            RFID_AllReadersIdle = False
        End If
    End Sub

    Private Sub SetAppState()
        ' When not authenticated, only mAppState is reset and the run mode stays as it was. When
        ' authenticated, the state becomes Idle and the run mode becomes Initialized.
        If Core_IsAuthenticated = False Then
            mAppState = ApplicationState.Initialize

        Else
            If Core_IsAuthenticated Then
                mAppState = ApplicationState.Idle
                ChangeMode(RunModes.Initialized)

            Else
                mAppState = ApplicationState.Fault
                ChangeMode(RunModes.Fault)
            End If
        End If
    End Sub
    Protected Sub ChangeMode(ByVal newRunMode As RunModes)
        ' A repeated mode is ignored so that mPrevRunMode keeps the last different mode. For
        ' example, Idle, then Idle, then ProductSelected leaves mPrevRunMode as Idle.
        If newRunMode = mCurRunMode Then
            Return
        End If
        mPrevRunMode = mCurRunMode
        mCurRunMode = newRunMode


    End Sub
End Class
