' Brings up, configures, watches and shuts down the fourth RFID reader, and turns its tag reads
' into observations for the core controller. StartupRFIDReader4 builds the LLRP control from
' configured text, attaches its event handlers, starts it and arms a one-shot 45-second startup
' timer. The raw connection and status callbacks only store state and post codes through
' SendEvent, and the Handle_ methods react: on connect they cancel that timer and reapply antenna
' settings once the core is authenticated, and on a connected Idle status with no core yet they
' start the core. When reader IO is enabled, a sensor on input port 1 turns reading on and a
' one-shot scan timer turns it off again. Connection state is shared through
' mRFIDCtrl4_isConnected and mRFIDCtrl4_wasConnected, and ShutdownRFIDReader4 detaches the same
' handlers before dropping the control.
#Region "Imports"

Imports System.ServiceProcess
Imports System.Configuration
Imports System.Threading
Imports System.ServiceModel
Imports RenleTro
Imports RenleTro.CabineTrack.Zenvilix.Core
Imports RenleTro.Logger
Imports RenleTro.RFID.EPCglobal

#End Region
Partial Public Class clsSystemManager
    Inherits RenleTro.Threading.ThreadManager

    'Reader Startup Expire Timers


#Region "RFID Interface Configuration Stage 4"
    ''' <summary>
    ''' Any exception here is logged and swallowed, so a failure part way through can leave
    ''' mRFIDCtrl4 created but with only some handlers attached, the reader not started, or the
    ''' startup timer not armed.
    ''' </summary>
    Private Sub StartupRFIDReader4()
        Try
            'create the RFID control object
            mRFIDCtrl4 = New LLRPControl(App.Configuration.Impinj_Reader_Address4)

            'Set the Configuration ReaderMode_Selected and ReaderMode_Selected Session
            Dim rdrModCfg As New LLRPControl.RFIDMode
            ' Each Select Case maps configured text to an enum value. Text matching no case falls
            ' to Case Else: HybridMode for reader mode, Single_Target for search mode and Session1
            ' for session. For example, "Session 2" with a space gives Session1.
            With rdrModCfg
                ''READER MODE Overrides
                Select Case App.Configuration.Reader4_RFID_ReaderMode
                    Case "MaxThroughput"
                        .ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.MaxThroughput

                    Case "HybridMode"
                        .ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.HybridMode

                    Case "DenseReader_M4"
                        .ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.DenseReader_M4

                    Case "DenseReader_M8"
                        .ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.DenseReader_M8

                    Case "MaxMiller"
                        .ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.MaxMiller

                    Case "AutoSet_Statid"
                        .ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.AutoSet_Statid

                    Case "AutoSet_Static_Fast"
                        .ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.AutoSet_Static_Fast

                    Case "AutoSet_Static_DRM"
                        .ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.AutoSet_Static_DRM

                    Case Else
                        .ReaderMode = LLRPControl.RFIDMode.RFIDModeIdentifier.HybridMode
                End Select

                ''SEARCH MODE Overrides
                Select Case App.Configuration.Reader4_RFID_SearchMode
                    Case "Reader_Selected"
                        .SearchMode = LLRPControl.RFIDMode.RFIDSearchMode.Reader_Selected

                    Case "Single_Target"
                        .SearchMode = LLRPControl.RFIDMode.RFIDSearchMode.Single_Target

                    Case "Dual_Target"
                        .SearchMode = LLRPControl.RFIDMode.RFIDSearchMode.Dual_Target

                    Case "Single_Target_With_Suppression"
                        .SearchMode = LLRPControl.RFIDMode.RFIDSearchMode.Single_Target_With_Suppression

                    Case Else
                        .SearchMode = LLRPControl.RFIDMode.RFIDSearchMode.Single_Target
                End Select

                ''SESSION Overrides
                Select Case App.Configuration.Reader4_RFID_Session
                    Case "Session0"
                        .Session = LLRPControl.RFIDMode.RFIDSession.Session0

                    Case "Session1"
                        .Session = LLRPControl.RFIDMode.RFIDSession.Session1

                    Case "Session2"
                        .Session = LLRPControl.RFIDMode.RFIDSession.Session2

                    Case "Session3"
                        .Session = LLRPControl.RFIDMode.RFIDSession.Session3

                    Case Else
                        .Session = LLRPControl.RFIDMode.RFIDSession.Session1
                End Select
            End With
            ' The three settings are applied together in one call after all three selections, and
            ' before Start below, so the reader starts with the full mode already set.
            mRFIDCtrl4.SetRFIDConfig(rdrModCfg.ReaderMode, rdrModCfg.Session, rdrModCfg.SearchMode)

            ' Handlers are attached before Start, so events the control raises once it starts
            ' reach these methods.
            AddHandler mRFIDCtrl4.ConnectionStatusChanged, AddressOf mRFIDCtrl4_ConnectionStatusChanged

            'Get Status Change Events
            AddHandler mRFIDCtrl4.StatusChange, AddressOf mRFIDCtrl4_StatusChange

            ' Get Tags reported to SystemManager
            AddHandler mRFIDCtrl4.TagsObserved, AddressOf mRFIDCtrl4_RFIDTagsObserved

            ' With IO enabled, reading is driven by the sensor. The scan timer is created stopped
            ' and one-shot (AutoReset False), and only mRFIDCtrl4_InputChanged starts it.
            If App.Configuration.Reader4_IO_Enabled Then
                LogMsg(LogLevel.Debug, "Enabling IO For Reader 4")
                AddHandler mRFIDCtrl4.InputEvent, AddressOf mRFIDCtrl4_InputChanged

                ' The configured value is in seconds and the timer takes milliseconds, so a
                ' ScanTime of 5 gives 5000 ms.
                mReaderScanTimer4 = New System.Timers.Timer(App.Configuration.RFID_Reader4_ScanTime_Sec * 1000)
                AddHandler mReaderScanTimer4.Elapsed, AddressOf mReaderScanTimer4Tick
                mReaderScanTimer4.AutoReset = False
                mReaderScanTimer4.Enabled = False
            End If
            mRFIDCtrl4.Start()

            ' Fires once, 45000 ms from now, because the period is Infinite. The connection
            ' handler cancels it by changing both values to Infinite.
            mReaderStartupTimer4 = New System.Threading.Timer(cb_ReaderStartupExpire4, Nothing, 45000, Timeout.Infinite)

        Catch ex As Exception
            LogMsg(LogLevel.Error, "Exception in SysMgr.StartupRFIDReader4:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a timer thread. InputChanged stops and restarts this timer on every trigger, so
    ''' reading is turned off ScanTime seconds after the most recent trigger, not after the first
    ''' one.
    ''' </summary>
    Private Sub mReaderScanTimer4Tick(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        'When the timer expires, Stop RF Power to each Antennas.
        Call mRFIDCtrl4.DisableRead()
        mReaderScanTimer4.Stop()
    End Sub

    ''' <summary>
    ''' Reader 4 serves antenna IDs 13 to 16 of its portal and maps them to its own ports 1 to 4, so
    ''' 13 goes to 1 and 16 goes to 4. An antenna of this portal with any other ID gets no setting
    ''' but still costs the pause below.
    ''' </summary>
    Private Sub SetReader4_AntennaConfiguration()
        Try
            LogMsg(LogLevel.Debug, "Setting Antenna Config For Reader 4")
            ' Reading is paused before antennas are changed. And binds with AndAlso left to right
            ' here, so IsRunning is read only when the reader is enabled and the control exists.
            If (App.Configuration.Reader4_Enabled And Not mRFIDCtrl4 Is Nothing AndAlso mRFIDCtrl4.IsRunning) Then
                mRFIDCtrl4.DisableRead()
            End If
            If (mAntennaList IsNot Nothing AndAlso mAntennaList.Count > 0) Then
                For Each iAnt As AntennaMaster In mAntennaList
                    ' Antennas of other portals, and every antenna when Reader4_Enabled is false,
                    ' are passed over without a pause.
                    If (iAnt.PortalName = App.Configuration.Reader4_PortalName And App.Configuration.Reader4_Enabled) Then
                        Select Case iAnt.AntennaID
                            Case 13
                                'Enable/Disable - Some reader issue where it doesn't stop...
                                mRFIDCtrl4.SetAntennaConfiguration(1, iAnt.Enabled, iAnt.TxPower, iAnt.RxSensitivity)
                                LogMsg(LogLevel.Debug, "SysMgr.SetReader_AntennaConfiguration: Reader 4 Ant 1  Enabled: {0};  Pwr: {1};  Sens: {2}", iAnt.Enabled.ToString, iAnt.TxPower.ToString, iAnt.RxSensitivity.ToString)

                            Case 14
                                mRFIDCtrl4.SetAntennaConfiguration(2, iAnt.Enabled, iAnt.TxPower, iAnt.RxSensitivity)
                                LogMsg(LogLevel.Debug, "SysMgr.SetReader_AntennaConfiguration: Reader 4 Ant 2  Enabled: {0};  Pwr: {1};  Sens: {2}", iAnt.Enabled.ToString, iAnt.TxPower.ToString, iAnt.RxSensitivity.ToString)

                            Case 15
                                mRFIDCtrl4.SetAntennaConfiguration(3, iAnt.Enabled, iAnt.TxPower, iAnt.RxSensitivity)
                                LogMsg(LogLevel.Debug, "SysMgr.SetReader_AntennaConfiguration: Reader 4 Ant 3  Enabled: {0};  Pwr: {1};  Sens: {2}", iAnt.Enabled.ToString, iAnt.TxPower.ToString, iAnt.RxSensitivity.ToString)

                            Case 16
                                mRFIDCtrl4.SetAntennaConfiguration(4, iAnt.Enabled, iAnt.TxPower, iAnt.RxSensitivity)
                                LogMsg(LogLevel.Debug, "SysMgr.SetReader_AntennaConfiguration: Reader 4 Ant 4  Enabled: {0};  Pwr: {1};  Sens: {2}", iAnt.Enabled.ToString, iAnt.TxPower.ToString, iAnt.RxSensitivity.ToString)
                        End Select
                        ' Pauses this thread once after each matching antenna, so a portal with
                        ' four antennas adds four pauses to the caller.
                        Thread.Sleep(WAKEUP_INTERVAL_MS)
                    End If
                Next
                If (Not App.Configuration.Reader4_IO_Enabled And Not mRFIDCtrl4 Is Nothing) Then
                    mRFIDCtrl4.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                End If
            End If

        Catch ex As Exception
            LogMsg(LogLevel.Error, "Exception in SysMgr.SetReader4_AntennaConfiguration:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Teardown order is: stop reading, detach the four handlers, dispose the scan timer, then stop
    ''' the control. Detaching first keeps callbacks from arriving while the control is shutting
    ''' down.
    ''' </summary>
    Private Sub ShutdownRFIDReader4()
        LogMsg(LogLevel.Debug, "SysMgr.ShutdownManager: Shutdown mRFIDCtrl4")

        'remove event handlers
        If Not mRFIDCtrl4 Is Nothing Then
            If mRFIDCtrl4.IsRunning Then
                mRFIDCtrl4.DisableRead()
            End If
            RemoveHandler mRFIDCtrl4.ConnectionStatusChanged, AddressOf mRFIDCtrl4_ConnectionStatusChanged
            RemoveHandler mRFIDCtrl4.StatusChange, AddressOf mRFIDCtrl4_StatusChange
            RemoveHandler mRFIDCtrl4.TagsObserved, AddressOf mRFIDCtrl4_RFIDTagsObserved
            RemoveHandler mRFIDCtrl4.InputEvent, AddressOf mRFIDCtrl4_InputChanged
            If mReaderScanTimer4 IsNot Nothing Then mReaderScanTimer4.Dispose()
            If mRFIDCtrl4.IsRunning Then
                ' A graceful shutdown is given 500 ms and then 600 ms of waiting. If the control
                ' still reports running after that, it is forced down with Shutdown.
                mRFIDCtrl4.ShutdownWithWait(500)
                Thread.Sleep(600)
                If mRFIDCtrl4.IsRunning Then mRFIDCtrl4.Shutdown()
            End If
            ' Clearing the field makes later null checks, such as the one in
            ' Reader4_StartupExpire, treat the reader as gone.
            mRFIDCtrl4 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Stores the flag that Handle_mRFIDCtrl4RFIDConnectionStatusChanged raises and logs, then
    ''' posts the change as a system event instead of acting on the reader's thread.
    ''' </summary>
    Private Sub mRFIDCtrl4_ConnectionStatusChanged(IsConnected As Boolean)
        mRFIDCtrl4_isConnected = IsConnected
        'Change SysMgr ReaderIsConnected state.
        SendEvent(SysEventCode.Reader4_RFIDConnectionStatusChanged, IsConnected)
    End Sub

#Region "Handle_RFIDStatusAndConnectionChange"

    Private Sub Handle_mRFIDCtrl4RFIDConnectionStatusChanged(isConnected As Boolean)
        Try
            ' The raised value is the stored flag, not the parameter. mRFIDCtrl4_RFIDTagsObserved
            ' can also rewrite that flag.
            RaiseEvent SysMgr_RFID4_ConnectionStatusChanged(mRFIDCtrl4_isConnected)
            LogMsg(LogLevel.Debug, "SystemManager.Handle_mRFIDCtrl4RFIDConnectionStatusChanged ReaderIsConnected: {0}", mRFIDCtrl4_isConnected.ToString)

            '**************  
            '  When an RFID Reader conection status has changed, check each reader to see if 
            '   * IF the connection was lost from a previously connected connection 
            '   * IF we are currently setting up the CoreClient 
            If isConnected Then
                'Stop the Reader Startup Expiration Timer
                mReaderStartupTimer4.Change(Timeout.Infinite, Timeout.Infinite)

                'If the System is Running - and we're just doing this to stop.... 
                If mCoreAuthenticated Then
                    'Set the Antenna Settings
                    SetReader4_AntennaConfiguration()
                End If

                'Staying in this state, stopping the Timeout.... 
                'And If the reader WAS connected.... 
                mRFIDCtrl4_wasConnected = True
            Else
                ' wasConnected separates losing an established connection from never having
                ' connected. The flag is only cleared and logged here; the startup timer is not
                ' rearmed.
                If mRFIDCtrl4_wasConnected Then
                    mRFIDCtrl4_wasConnected = False
                    LogMsg(LogLevel.Debug, "SystemManager.Handle_mRFIDCtrl4RFIDConnectionStatusChanged Start REaderStartupExpire   Handle_mRFIDCtrl4ReaderConnectionStatusChangedWasConnected: {0}", mRFIDCtrl4_wasConnected.ToString)
                End If
            End If
            ' Runs after both connect and disconnect, so every change is rechecked across all
            ' readers.
            AreAllReadersConnected()

        Catch ex As Exception
            LogMsg(LogLevel.Error, "Exception in SysMgr.Handle_mRFIDCtrl4RFIDConnectionStatusChanged:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Like the connection callback, this only logs and posts the new state. The reaction happens
    ''' in Handle_mRFIDCtrl4ReaderStatusChange.
    ''' </summary>
    Private Sub mRFIDCtrl4_StatusChange(mReaderCtrl As LLRPControl, RdrStatus As LLRPControl.CtrlState)
        Try
            LogMsg(LogLevel.Debug, "SystemManager.mRFIDCtrl4_StatusChange Reader Status: {0}", RdrStatus.ToString)
            'Change SysMgr mRFIDCtrl Status
            SendEvent(SysEventCode.Reader4_RFIDStatusChanged, RdrStatus)
        Catch ex As Exception
            LogMsg(LogLevel.Error, "Exception in SysMgr.mRFIDCtrl4_StatusChange:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The state is stored in RFIDCtrlState4 on every call, but acted on only while the control
    ''' reports connected. Initializing and Faulted are only logged, and Idle triggers the
    ''' all-readers idle check.
    ''' </summary>
    Protected Sub Handle_mRFIDCtrl4ReaderStatusChange(ByVal RFIDReaderCtrlState As LLRPControl.CtrlState)
        Try
            Dim ReaderIsConnected As Boolean
            RaiseEvent SysMgr_RFID4_StatusChange(mRFIDCtrl4, RFIDReaderCtrlState)

            ReaderIsConnected = mRFIDCtrl4.IsConnected
            RFIDCtrlState4 = RFIDReaderCtrlState

            If ReaderIsConnected Then
                'when a status changes, if that status changes to idle, we don't know if that's right. 
                Select Case RFIDReaderCtrlState
                    Case LLRPControl.CtrlState.Idle
                        Check_AllReadersIdle()

                    Case LLRPControl.CtrlState.Initializing, LLRPControl.CtrlState.Faulted
                        LogMsg(LogLevel.Debug, "SystemManager.Handle_mRFIDCtrl4ReaderStatusChange Start REaderStartupExpire ")
                End Select
            End If
            ' For example, a report that is connected, Idle, with mCoreCtrl Nothing and the core
            ' not authenticated starts the core. Once mCoreCtrl exists, later Idle reports no
            ' longer repeat it.
            If ReaderIsConnected = True AndAlso RFIDReaderCtrlState = LLRPControl.CtrlState.Idle AndAlso mCoreCtrl Is Nothing AndAlso mCoreAuthenticated = False Then
                StartupCoreWithLicensedReader()
            End If

        Catch ex As Exception
            LogMsg(LogLevel.Error, "Exception in SysMgr.Handle_mRFIDCtrl4ReaderStatusChange:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the startup timer fires. A reader that is absent or not connected sets
    ''' mReader4CanError and posts Reader4_StartupTimerExpired. A connected reader just has the
    ''' timer disabled.
    ''' </summary>
    Private Sub Reader4_StartupExpire(state As Object)
        Try
            If (mRFIDCtrl4 Is Nothing OrElse Not mRFIDCtrl4.IsConnected) Then
                mReader4CanError = True
                'the system will eventually check to see if reader startup is true. 
                '       if readerstartup is false, and RFIDCtrlState = cerror sysmgr should go to fail
                LogMsg(LogLevel.Error, "Failed To Connect To Reader 4 (" & App.Configuration.Impinj_Reader_Address4 & "), SystemManager.Reader4_StartupExpire ")
                SendEvent(SysEventCode.Reader4_StartupTimerExpired, Nothing)
            Else
                'reset the timer.
                mReaderStartupTimer4.Change(Timeout.Infinite, Timeout.Infinite)

            End If
        Catch ex As Exception
            ' Uses LogMsgUncond rather than LogMsg, as the other handlers do.
            LogMsgUncond(LogLevel.Error, "Exception in SysMgr.Reader4_StartupExpire:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Tags are deduplicated by serialized TID through mTagMgrReader4. Only a TID that is not yet
    ''' listed and that AddTag reports as New produces an observation, so repeat reads of the same
    ''' TID are dropped. While the system is paused, tags are dropped without being recorded.
    ''' </summary>
    Private Sub mRFIDCtrl4_RFIDTagsObserved(sender As Object, TagList As ArrayList)
        Try
            ' In ReaderFault, any tag report refreshes the stored connection flag from the
            ' control.
            If mCurState = SysState.ReaderFault Then
                'Tried to Restart Reader, Tag Was Detected, which signals success. 
                mRFIDCtrl4_isConnected = mRFIDCtrl4.IsConnected
            End If
            If Not mSystemPaused Then
                Dim curZenvilixTagID As MELLELIO.CabineTrack.TagStructure.Zenvilix128 = Nothing
                If TagList.Count > 0 Then
                    For Each Tag As LLRPControl.TagActivity In TagList
                        If mCoreCtrl IsNot Nothing AndAlso Not mTagMgrReader4.isTagInList(Tag.SerializedTIDString) Then
                            Select Case mTagMgrReader4.AddTag(Tag.SerializedTIDString)
                                Case TagManager.TagStatus.New
                                    Try
                                        ' A failed decode is caught and treated like a
                                        ' non-Zenvilix tag. The observation then carries the raw
                                        ' EPC hex, with IdType and UnitId set to 0.
                                        curZenvilixTagID = MELLELIO.CabineTrack.TagStructure.Zenvilix128.TryConvertTagHexToZenvilix128(Tag.EPCTag.GetHexStringFull)
                                    Catch ex As Exception
                                        curZenvilixTagID = Nothing
                                    End Try
                                    'Send the Active Tag for Processing... 
                                    If Not Tag.EPCTag.GetHexStringFull = "" Then
                                        Dim Ob As Observation = Nothing
                                        LogMsg(LogLevel.Debug, "SysMgr.mRFIDCtrl4_RFIDTagsObserved at Reader 4, EPC: {0}, Ant: {1},  RSSI: {2}", Tag.EPCTag.GetHexStringFull, Tag.Antenna.ToString, Tag.RSSI.ToString)
                                        If Not curZenvilixTagID Is Nothing Then
                                            ' A decoded tag is reported by its Zenvilix hex
                                            ' together with its IdType and UnitId. Either way, the
                                            ' RSSI is passed as text and the portal is taken from
                                            ' Reader4_PortalName.
                                            Ob = New Observation(Now, curZenvilixTagID.GetHexStringFull, Tag.SerializedTIDString, App.Configuration.StationName,
                                                Tag.Antenna, Observation.ObservationType.CartObs, Nothing, 0, CStr(Tag.RSSI), App.Configuration.Reader4_PortalName, 0,
                                                curZenvilixTagID.IdType, curZenvilixTagID.UnitId, "")
                                        Else
                                            Ob = New Observation(Now, Tag.EPCTag.GetHexStringFull, Tag.SerializedTIDString, App.Configuration.StationName,
                                               Tag.Antenna, Observation.ObservationType.CartObs, Nothing, 0, CStr(Tag.RSSI), App.Configuration.Reader4_PortalName, 0,
                                               0, 0, "")
                                        End If

                                        ' A tag read before mCoreCtrl exists is not added above,
                                        ' so a later read reports it. A failed log is noted only at
                                        ' DEBUG, and the tag stays marked as seen, so it is not
                                        ' resent.
                                        If Not mCoreCtrl.LogObservation(Ob) Then
                                            LogMsg(LogLevel.Debug, "SysMgr.mRFIDCtrl4_RFIDTagsObserved Failed To Log Observation For Tag: {0}", Tag.EPCTag.GetHexStringFull)
                                        End If
                                    End If
                                Case Else
                            End Select
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            LogMsg(LogLevel.Error, "Exception in SysMgr.mRFIDCtrl4_RFIDTagsObserved:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Port 1 re-enables reading and restarts the scan window, Stop then Start, so each trigger
    ''' gives a full ScanTime of reading from that moment. Port 2 and any other port do nothing.
    ''' </summary>
    Private Sub mRFIDCtrl4_InputChanged(Port As Int32, newState As Int32)
        'this is only registered for Looped readers (when the main IO events are disabled). 
        Try
            Select Case Port
                Case 1  'Port one is first input on Impinj readers
                    If newState = True Then
                        LogMsg(LogLevel.Debug, "Reader 4 Sensor Triggered")
                        'Turn Reader Power Back On and Stop Scan Timer:
                        mReaderScanTimer4.Stop()
                        ' Reading is turned on before the window restarts, so the scan timer's
                        ' later DisableRead always follows this EnableRead.
                        mRFIDCtrl4.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                        mReaderScanTimer4.Start()
                    End If

                Case 2  'reserved for bin-in-process
            End Select
        Catch ex As Exception
            LogMsg(LogLevel.Error, "Exception in SysMgr.mRFIDCtrl4_InputChanged:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub
#End Region

End Class
