' Runs the fifth RFID reader's life cycle: it builds its controller from configuration, applies
' antenna settings, turns observed tags into core observations, and shuts the reader down again.
' Reader callbacks only store state and post codes through SendEvent, while the Handle_ methods
' react to connection and status changes. Those reactions stop the 45-second startup watchdog,
' push antenna settings once the core is authenticated, and start the core with a reader's
' activation key. With IO enabled, reading is gated by the sensor on input port 1 and a one-shot
' scan timer. The nested SysEvent, StateChangeRequest and EventError classes and the delegates
' give the manager's queued events and raised events their shapes.
Imports System.Threading
Imports MELLELIO.CabineTrack.TagStructure
Imports RenleTro
Imports RenleTro.CabineTrack.Zenvilix.Core
Imports RenleTro.Logger
Imports RenleTro.MicroIO
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.Impinj
Imports RenleTro.Threading
Imports Westwind.Utilities

Partial Public Class clsSystemManager
    Inherits ThreadManager

    ''' <summary>
    ''' Builds the reader-5 controller, maps the three configuration strings onto its mode, search
    ''' mode and session, and wires its events before Start. Handlers must be attached before Start
    ''' so that no early connection or tag event is missed. Any exception is only logged, so
    ''' mRFIDCtrl5 may be left set but not started.
    ''' </summary>
    Private Sub StartupRFIDReader5()
        Try
            mRFIDCtrl5 = New LLRPControl(App.Configuration.Impinj_Reader_Address5)
            ' Setup RFID Config
            Dim rfid_config As New LLRPControl.RFIDMode
            ' Each Select falls back to a default when the configured text matches no case
            ' exactly. A blank or misspelled ReaderMode gives HybridMode, SearchMode gives
            ' Single_Target and Session gives Session1.
            With rfid_config
                ' Set RFID Mode From Config
                Select Case App.Configuration.Reader5_RFID_ReaderMode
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
                ' Set RFID Search Mode From Config
                Select Case App.Configuration.Reader5_RFID_SearchMode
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
                ' Set RFID Session From Config
                Select Case App.Configuration.Reader5_RFID_Session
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

            ' Passes the collected values individually; the RFIDMode object itself is not handed
            ' to the controller.
            mRFIDCtrl5.SetRFIDConfig(rfid_config.ReaderMode, rfid_config.Session, rfid_config.SearchMode)
            AddHandler mRFIDCtrl5.ConnectionStatusChanged, AddressOf mRFIDCtrl5_ConnectionStatusChanged
            AddHandler mRFIDCtrl5.StatusChange, AddressOf mRFIDCtrl5_StatusChange
            AddHandler mRFIDCtrl5.TagsObserved, AddressOf mRFIDCtrl5_RFIDTagsObserved
            ' With IO enabled, reading is not left on after antenna setup. It runs only in the
            ' window opened by a port-1 sensor trigger and closed by the scan timer.
            If App.Configuration.Reader5_IO_Enabled Then
                AppLogger.LogMsg(LogLevel.Info,
                             "Enabling IO For Reader 5")
                AddHandler mRFIDCtrl5.InputEvent, AddressOf mRFIDCtrl5_InputChanged

                ' The configured seconds become the millisecond interval, so a scan time of 5
                ' gives 5000 ms.
                mReaderScanTimer5 = New System.Timers.Timer(App.Configuration.RFID_Reader5_ScanTime_Sec * 1000)
                AddHandler mReaderScanTimer5.Elapsed, AddressOf mReaderScanTimer5Tick
                ' AutoReset False makes the timer fire once per Start. Enabled False keeps it idle
                ' until the first sensor trigger.
                mReaderScanTimer5.AutoReset = False
                mReaderScanTimer5.Enabled = False
            End If

            mRFIDCtrl5.Start()
            ' One-shot watchdog: due in 45000 ms, and a period of Timeout.Infinite means it never
            ' repeats. The connection handler stops it once the reader connects.
            mReaderStartupTimer5 = New System.Threading.Timer(cb_ReaderStartupExpire5, Nothing, 45000, Timeout.Infinite)

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error,
                         "Exception in SysMgr.StartupRFIDReader5:  Error: {0}",
                         ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a timer thread when the scan window ends. It stops reading until the next sensor
    ''' trigger and makes sure the timer is stopped.
    ''' </summary>
    Private Sub mReaderScanTimer5Tick(source As Object, e As System.Timers.ElapsedEventArgs)
        mRFIDCtrl5.DisableRead()
        mReaderScanTimer5.Stop()
    End Sub

    ''' <summary>
    ''' Pushes every antenna record for reader 5's portal to the reader's four ports. Reading is
    ''' paused first, and is resumed afterwards only when IO gating is off. It is called from the
    ''' connection handler once the core is authenticated.
    ''' </summary>
    Private Sub SetReader5_AntennaConfiguration()
        Try
            AppLogger.LogMsg(LogLevel.Info,
                         "Setting Antenna Config For Reader 5")
            ' Disable Reader		
            If App.Configuration.Reader5_Enabled And mRFIDCtrl5 IsNot Nothing AndAlso mRFIDCtrl5.IsRunning Then
                mRFIDCtrl5.DisableRead()
            End If
            ' When the list is null or empty, nothing is configured and reading is not re-enabled
            ' here.
            If mAntennaList IsNot Nothing AndAlso mAntennaList.Count > 0 Then
                ' Configure Antenna
                For Each antenna In mAntennaList
                    ' Records of other portals are skipped, and so is every record when reader 5
                    ' is disabled.
                    If antenna.PortalName = App.Configuration.Reader5_PortalName And App.Configuration.Reader5_Enabled = True Then
                        ' Global antenna IDs 17 to 20 map to reader 5's local ports 1 to 4; for
                        ' example, ID 19 configures port 3. Any other ID on this portal is
                        ' ignored, but the sleep below still runs for it.
                        Select Case antenna.AntennaID
                            Case 17
                                mRFIDCtrl5.SetAntennaConfiguration(1,
                                                               antenna.Enabled,
                                                               antenna.TxPower,
                                                               antenna.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.Info,
                                             "SysMgr.SetReader_AntennaConfiguration: Reader 5 Ant 1  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                             antenna.Enabled.ToString, antenna.TxPower.ToString, antenna.RxSensitivity.ToString)
                            Case 18
                                mRFIDCtrl5.SetAntennaConfiguration(2,
                                                               antenna.Enabled,
                                                               antenna.TxPower,
                                                               antenna.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.Info,
                                             "SysMgr.SetReader_AntennaConfiguration: Reader 5 Ant 2  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                             antenna.Enabled.ToString, antenna.TxPower.ToString, antenna.RxSensitivity.ToString)
                            Case 19
                                mRFIDCtrl5.SetAntennaConfiguration(3,
                                                               antenna.Enabled,
                                                               antenna.TxPower,
                                                               antenna.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.Info,
                                             "SysMgr.SetReader_AntennaConfiguration: Reader 5 Ant 3  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                             antenna.Enabled.ToString, antenna.TxPower.ToString, antenna.RxSensitivity.ToString)
                            Case 20
                                mRFIDCtrl5.SetAntennaConfiguration(4,
                                                               antenna.Enabled,
                                                               antenna.TxPower,
                                                               antenna.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.Info,
                                             "SysMgr.SetReader_AntennaConfiguration: Reader 5 Ant 4  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                             antenna.Enabled.ToString, antenna.TxPower.ToString, antenna.RxSensitivity.ToString)
                        End Select
                        ' Pauses between antenna writes for each matching record.
                        System.Threading.Thread.Sleep(WAKEUP_INTERVAL_MS)
                    End If
                Next
                ' With IO enabled, reading stays off here and only a sensor trigger turns it on.
                If Not App.Configuration.Reader5_IO_Enabled And mRFIDCtrl5 IsNot Nothing Then
                    ' Enable Reader		
                    mRFIDCtrl5.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                End If
            End If

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error,
                         "Exception in SysMgr.SetReader5_AntennaConfiguration:  Error: {0}",
                         ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Stops reader 5 in steps: stop reading, detach handlers, dispose the scan timer, then shut
    ''' the controller down. A graceful stop is tried first, and a hard one follows only if the
    ''' reader still runs.
    ''' </summary>
    Private Sub ShutdownRFIDReader5()
        AppLogger.LogMsg(LogLevel.Info,
                         "SysMgr.ShutdownManager: Shutdown mRFIDCtrl5")
        If mRFIDCtrl5 IsNot Nothing Then
            If mRFIDCtrl5.IsRunning Then
                mRFIDCtrl5.DisableRead()
            End If

            RemoveHandler mRFIDCtrl5.ConnectionStatusChanged, AddressOf mRFIDCtrl5_ConnectionStatusChanged
            RemoveHandler mRFIDCtrl5.StatusChange, AddressOf mRFIDCtrl5_StatusChange
            RemoveHandler mRFIDCtrl5.TagsObserved, AddressOf mRFIDCtrl5_RFIDTagsObserved
            ' InputEvent is removed even when IO was disabled and it was never added. In VB,
            ' removing a handler that is not attached has no effect.
            RemoveHandler mRFIDCtrl5.InputEvent, AddressOf mRFIDCtrl5_InputChanged
            If mReaderScanTimer5 IsNot Nothing Then mReaderScanTimer5.Dispose()

            If mRFIDCtrl5.IsRunning Then
                ' Asks for a stop with a 500 ms wait, then sleeps 600 ms so the controller has the
                ' full window to finish before IsRunning is checked again.
                mRFIDCtrl5.ShutdownWithWait(500)
                System.Threading.Thread.Sleep(600)
                If mRFIDCtrl5.IsRunning Then
                    mRFIDCtrl5.Shutdown()
                End If
            End If

            ' Cleared so that later checks such as Reader5_StartupExpire and
            ' SetReader5_AntennaConfiguration see no reader.
            mRFIDCtrl5 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Raised from the reader controller's context. It records the new flag and posts it as a
    ''' queued SysEvent rather than acting on it directly.
    ''' </summary>
    Private Sub mRFIDCtrl5_ConnectionStatusChanged(IsConnected As Boolean)
        mRFIDCtrl5_isConnected = IsConnected
        SendEvent(SysEventCode.Reader5_RFIDConnectionStatusChanged, IsConnected)
    End Sub

    ''' <summary>
    ''' Reacts to a reader-5 connection change. The event raised here reports the stored
    ''' mRFIDCtrl5_isConnected, while the branch below uses the isConnected argument.
    ''' </summary>
    Private Sub Handle_mRFIDCtrl5RFIDConnectionStatusChanged(isConnected As Boolean)
        Try
            RaiseEvent SysMgr_RFID5_ConnectionStatusChanged(mRFIDCtrl5_isConnected)
            AppLogger.LogMsg(LogLevel.Info,
                             "SystemManager.Handle_mRFIDCtrl5RFIDConnectionStatusChanged ReaderIsConnected: {0}",
                             mRFIDCtrl5_isConnected.ToString)
            If isConnected Then
                ' A connection stops the startup watchdog, so Reader5_StartupExpire will not
                ' report a failure.
                mReaderStartupTimer5.Change(Timeout.Infinite, Timeout.Infinite)
                ' Antenna settings are pushed only after the core is authenticated; before that
                ' the reader is left with its current antenna setup.
                If mCoreAuthenticated Then
                    SetReader5_AntennaConfiguration()
                End If
                mRFIDCtrl5_wasConnected = True
            Else
                ' wasConnected makes only the first disconnect after a connection get logged;
                ' repeated disconnects stay silent until the reader connects again.
                If mRFIDCtrl5_wasConnected Then
                    mRFIDCtrl5_wasConnected = False
                    AppLogger.LogMsg(LogLevel.Info,
                         "SystemManager.Handle_mRFIDCtrl5RFIDConnectionStatusChanged Start REaderStartupExpire   Handle_mRFIDCtrl5ReaderConnectionStatusChangedWasConnected: {0}",
                         mRFIDCtrl5_wasConnected.ToString)
                End If
            End If

            ' Runs on every connection change, in either direction.
            AreAllReadersConnected()
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error,
                         "Exception in SysMgr.Handle_mRFIDCtrl5RFIDConnectionStatusChanged:  Error: {0}",
                         ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Status callback from the controller: it logs the new state and forwards it as a queued
    ''' SysEvent for the handler below.
    ''' </summary>
    Private Sub mRFIDCtrl5_StatusChange(mReaderCtrl As LLRPControl, RdrStatus As LLRPControl.CtrlState)
        Try
            AppLogger.LogMsg(LogLevel.Info,
                             "SystemManager.mRFIDCtrl5_StatusChange Reader Status: {0}",
                             RdrStatus.ToString)
            SendEvent(SysEventCode.Reader5_RFIDStatusChanged, RdrStatus)

            If RdrStatus = LLRPControl.CtrlState.Idle Then
                If App.Configuration.Reader5_IO_Enabled = True Then
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error,
                         "Exception in SysMgr.mRFIDCtrl5_StatusChange:  Error: {0}",
                         ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Records reader 5's control state in RFIDCtrlState5, which StartupCoreWithLicensedReader and
    ''' Check_AllReadersIdle can read. Status is acted on only while the controller reports a
    ''' connection.
    ''' </summary>
    Protected Sub Handle_mRFIDCtrl5ReaderStatusChange(RFIDReaderCtrlState As LLRPControl.CtrlState)
        Try
            Dim isConnected As Boolean
            RaiseEvent SysMgr_RFID5_StatusChange(mRFIDCtrl5, RFIDReaderCtrlState)
            isConnected = mRFIDCtrl5.IsConnected
            RFIDCtrlState5 = RFIDReaderCtrlState
            If isConnected Then
                Select Case RFIDReaderCtrlState
                    Case LLRPControl.CtrlState.Idle
                        ' Each reader reaching Idle triggers a check across all readers.
                        Call Check_AllReadersIdle()
                    Case LLRPControl.CtrlState.Initializing
                        AppLogger.LogMsg(LogLevel.Info,
                         "SystemManager.Handle_mRFIDCtrl5ReaderStatusChange Start ReaderStartupExpire ")
                End Select
            End If
            If isConnected AndAlso RFIDReaderCtrlState = LLRPControl.CtrlState.Idle Then
                ' The first connected, Idle reader while no core exists and none is authenticated
                ' starts the licensing attempt.
                If mCoreCtrl Is Nothing AndAlso Not mCoreAuthenticated Then
                    StartupCoreWithLicensedReader()
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error,
                         "Exception in SysMgr.Handle_mRFIDCtrl5ReaderStatusChange:  Error: {0}",
                         ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Watchdog callback, due 45 s after startup. No controller, or a controller that is still not
    ''' connected, is treated as a startup failure: it sets mReader5CanError and posts
    ''' Reader5_StartupTimerExpired. Otherwise it only stops the timer.
    ''' </summary>
    Private Sub Reader5_StartupExpire(ByVal state As Object)
        Try
            If mRFIDCtrl5 Is Nothing OrElse Not mRFIDCtrl5.IsConnected Then
                mReader5CanError = True
                AppLogger.LogMsg(LogLevel.Error, "Failed To Connect To Reader 5 (" & App.Configuration.Impinj_Reader_Address5 & "), SystemManager.Reader5_StartupExpire ")

                SendEvent(SysEventCode.Reader5_StartupTimerExpired, Nothing)
            Else
                mReaderStartupTimer5.Change(Timeout.Infinite, Timeout.Infinite)
            End If
        Catch ex As Exception
            ' Uses the unconditional logger, so this error is written regardless of the logger's
            ' normal filtering.
            AppLogger.LogMsgUncond(LogLevel.Error, "Exception in SysMgr.Reader5_StartupExpire:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Turns each tag in a report into at most one core observation per TID. mTagMgrReader5 is the
    ''' de-duplication list, so a TID already known to it is skipped.
    ''' </summary>
    Private Sub mRFIDCtrl5_RFIDTagsObserved(sender As Object, TagList As ArrayList)
        Try
            ' In ReaderFault state the stored connection flag is refreshed from the controller,
            ' since a tag report shows the reader is delivering data.
            If mCurState = SysState.ReaderFault Then
                mRFIDCtrl5_isConnected = mRFIDCtrl5.IsConnected
            End If

            ' While paused, whole reports are dropped and their tags are not added to the
            ' de-duplication list.
            If mSystemPaused = False Then
                Dim curZenvilixTagID As Zenvilix128 = Nothing
                If TagList.Count > 0 Then
                    For Each tagAct As LLRPControl.TagActivity In TagList
                        ' When mCoreCtrl is Nothing, AndAlso skips the list check and AddTag, so
                        ' the tag is not recorded. It can still produce an observation in a later
                        ' report once the core exists.
                        If mCoreCtrl IsNot Nothing AndAlso Not mTagMgrReader5.isTagInList(tagAct.SerializedTIDString) Then
                            If mTagMgrReader5.AddTag(tagAct.SerializedTIDString) = TagManager.TagStatus.New Then
                                Try
                                    ' A failed decode leaves curZenvilixTagID as Nothing, which
                                    ' selects the raw-EPC branch below.
                                    curZenvilixTagID = Zenvilix128.TryConvertTagHexToZenvilix128(tagAct.EPCTag.GetHexStringFull)
                                Catch ex As Exception
                                    curZenvilixTagID = Nothing
                                End Try
                                'Don't log empty EPCs
                                If tagAct.EPCTag.GetHexStringFull <> "" Then

                                    Dim o As Observation = Nothing
                                    AppLogger.LogMsg(LogLevel.Info,
                            "SysMgr.mRFIDCtrl5_RFIDTagsObserved at Reader 5, EPC: {0}, Ant: {1},  RSSI: {2}",
                            tagAct.EPCTag.GetHexStringFull, tagAct.Antenna.ToString, tagAct.RSSI.ToString)
                                    ' With a decoded tag, the EPC, IdType and UnitId come from it.
                                    ' Otherwise the raw EPC hex is sent with 0 for both ids.
                                    If curZenvilixTagID IsNot Nothing Then
                                        o = New Observation(Now, curZenvilixTagID.GetHexStringFull, tagAct.SerializedTIDString,
                                    App.Configuration.StationName,
                                    tagAct.Antenna, Observation.ObservationType.Read, Nothing, 0,
                                    tagAct.RSSI, App.Configuration.Reader5_PortalName, 0, curZenvilixTagID.IdType, curZenvilixTagID.UnitId, "")
                                    Else
                                        o = New Observation(Now, tagAct.EPCTag.GetHexStringFull, tagAct.SerializedTIDString,
                                    App.Configuration.StationName,
                                    tagAct.Antenna, Observation.ObservationType.Read, Nothing, 0,
                                    tagAct.RSSI, App.Configuration.Reader5_PortalName, 0, 0, 0, "")
                                    End If
                                    ' A rejected observation is only logged. The TID stays in the
                                    ' list, so that read is not retried.
                                    If Not mCoreCtrl.LogObservation(o) Then
                                        AppLogger.LogMsg(LogLevel.Info,
                           "SysMgr.mRFIDCtrl5_RFIDTagsObserved Failed To Log Observation For Tag: {0}",
                           tagAct.EPCTag.GetHexStringFull)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error,
                             "Exception in SysMgr.mRFIDCtrl5_RFIDTagsObserved:  Error: {0}",
                             ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Sensor input from reader 5. A port-1 trigger opens or extends a scan window, and port 2 does
    ''' nothing.
    ''' </summary>
    Private Sub mRFIDCtrl5_InputChanged(Port As Integer, newState As Integer)
        Try

            Select Case Port
                Case 1
                    If newState = True Then
                        AppLogger.LogMsg(LogLevel.Info, "Reader 5 Sensor Triggered")
                        ' Stopping before Start restarts the full interval, so each trigger
                        ' extends the window. With a 5 s scan time, triggers at t=0 and t=3 keep
                        ' reading on until t=8.
                        mReaderScanTimer5.Stop()
                        mRFIDCtrl5.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                        mReaderScanTimer5.Start()
                    End If
                Case 2
            End Select
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error,
                         "Exception in SysMgr.mRFIDCtrl5_InputChanged:  Error: {0}",
                         ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Tries one reader's activation key per call to start the core. mLicensedReaderNum is a cursor
    ''' over readers 1 to 5 that records which reader was tried last. A disabled reader advances the
    ''' cursor and falls through to the next reader within the same call. For example, from 0 with
    ''' all readers enabled, the first call uses reader 1 and the next uses reader 2.
    ''' </summary>
    Private Sub StartupCoreWithLicensedReader()
        AppLogger.LogMsg(LogLevel.Info, "Attempting To Start The Core With A Licensed Reader")
        Try
            AppLogger.LogMsg(LogLevel.Info, "Checking Core")
            If Not mCoreAuthenticated Then
                If App.Configuration.Reader1_Enabled Then
                    ' Matches only when the counter is 0, that is, at the start or after the chain
                    ' has wrapped, and reader 1 is Idle, so its key is known.
                    If mRFIDCtrl1 IsNot Nothing And RFIDCtrlState1 = LLRPControl.CtrlState.Idle And mLicensedReaderNum = Nothing Then
                        'Check to see if this is configured with enough reader licensing
                        mLicensedReaderNum = 1
                        AppLogger.LogMsg(LogLevel.Info,
                                         "Startup Core Control For Reader 1")
                        StartupCoreControl(mRFIDCtrl1.ActivationKey)
                        Exit Sub
                    End If
                Else
                    ' Reader 1 disabled: the cursor jumps to 1, so reader 2 is tried in this same
                    ' call.
                    mLicensedReaderNum = 1
                End If

                If App.Configuration.Reader2_Enabled Then
                    ' Each later step needs the cursor to equal the previous reader's number. If
                    ' reader 2 is enabled but its controller is Nothing, the cursor stays at 1,
                    ' every later check fails, and the call ends without starting anything.
                    If mRFIDCtrl2 IsNot Nothing AndAlso mLicensedReaderNum = 1 Then
                        'Check to see if this is configured with enough reader licensing
                        mLicensedReaderNum = 2
                        AppLogger.LogMsg(LogLevel.Info,
                                         "Startup Core Control For Reader 2")
                        StartupCoreControl(mRFIDCtrl2.ActivationKey)
                        Exit Sub
                    End If
                Else
                    mLicensedReaderNum = 2
                End If

                If App.Configuration.Reader3_Enabled Then
                    If mRFIDCtrl3 IsNot Nothing AndAlso mLicensedReaderNum = 2 Then
                        'Check to see if this is configured with enough reader licensing
                        mLicensedReaderNum = 3
                        AppLogger.LogMsg(LogLevel.Info,
                                         "Startup Core Control For Reader 3")
                        StartupCoreControl(mRFIDCtrl3.ActivationKey)
                        Exit Sub
                    End If
                Else
                    mLicensedReaderNum = 3
                End If

                If App.Configuration.Reader4_Enabled Then
                    If mRFIDCtrl4 IsNot Nothing AndAlso mLicensedReaderNum = 3 Then
                        'Check to see if this is configured with enough reader licensing
                        mLicensedReaderNum = 4
                        AppLogger.LogMsg(LogLevel.Info,
                                         "Startup Core Control For Reader 4")
                        StartupCoreControl(mRFIDCtrl4.ActivationKey)
                        Exit Sub
                    End If
                Else
                    mLicensedReaderNum = 4
                End If

                If App.Configuration.Reader5_Enabled Then
                    If mRFIDCtrl5 IsNot Nothing AndAlso mLicensedReaderNum = 4 Then
                        ' Reader 5 is the last link. Resetting the cursor to 0 lets the next call
                        ' start over at reader 1.
                        mLicensedReaderNum = Nothing
                        AppLogger.LogMsg(LogLevel.Info,
                                         "Startup Core Control For Reader 5")
                        StartupCoreControl(mRFIDCtrl5.ActivationKey)
                        Exit Sub
                    End If
                Else
                    ' Reader 5 disabled: the cursor wraps to 0 without an attempt in this call.
                    mLicensedReaderNum = Nothing
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error,
                         "Exception in SysMgr.StartupCoreWithLicensedReader:  Error: {0}",
                         ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Event record posted through SendEvent: a code plus an optional payload, which is the
    ''' connection flag or control state for the reader-5 callbacks above. It is immutable after
    ''' construction.
    ''' </summary>
    Public Class SysEvent
        Private mEventCode As SysEventCode
        Private mData As Object

        Public ReadOnly Property EventCode As SysEventCode
            Get
                Return mEventCode
            End Get
        End Property

        Public ReadOnly Property Data As Object
            Get
                Return mData
            End Get
        End Property

        Public Sub New(EventCode As SysEventCode, Optional Data As Object = Nothing)
            mEventCode = EventCode
            mData = Data
        End Sub

        ''' <summary>
        ''' Prints the code alone when there is no payload, otherwise the code and the quoted
        ''' payload. Reader5_RFIDConnectionStatusChanged with True gives
        ''' Reader5_RFIDConnectionStatusChanged, "True".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim str As String
            If mData Is Nothing Then
                str = String.Format("{0}", mEventCode)
            Else
                str = String.Format("{0}, ""{1}""", mEventCode, mData)
            End If
            Return str
        End Function
    End Class

    ''' <summary>
    ''' Immutable request naming the SysState to move to; ToString gives just the state name.
    ''' </summary>
    Private Class StateChangeRequest
        Private mNewState As SysState

        Public Sub New(NewState As SysState)
            mNewState = NewState
        End Sub

        Public ReadOnly Property NewState As SysState
            Get
                Return mNewState
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return mNewState.ToString
        End Function
    End Class

    ''' <summary>
    ''' Holds an error message formatted once, at construction, with String.Format. A format string
    ''' that refers to more placeholders than Params supplies throws a FormatException there.
    ''' </summary>
    Private Class EventError
        Private mMsg As String

        Public Sub New(Format As String, ParamArray Params() As Object)
            mMsg = String.Format(Format, Params)
        End Sub

        Public ReadOnly Property Msg As String
            Get
                Return mMsg
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return mMsg
        End Function
    End Class

    ''' <summary>
    ''' Handler signatures for the manager's public events. Most pass the manager itself first, so
    ''' one handler can serve several managers.
    ''' </summary>
    Public Delegate Sub CoreAuthenticationChangedDelegate(SysMgr As clsSystemManager, CoreIsAuthenticated As Boolean)
    Public Delegate Sub CoreConnectionStatusChangedDelegate(isConnected As Boolean)
    Public Delegate Sub EventFailedDelegate(SysMgr As clsSystemManager, CurState As SysState, Ev As SysEvent, ErrMsg As String)
    Public Delegate Sub EventProcessedDelegate(SysMgr As clsSystemManager, CurState As SysState, Ev As SysEvent)
    Public Delegate Sub InputChangedDelegate(SysMgr As clsSystemManager, IChg As InputChange)
    Public Delegate Sub StateChangedDelegate(SysMgr As clsSystemManager, OldState As SysState, NewState As SysState)

End Class
