' Starts, configures, watches and shuts down the third LLRP RFID reader for the system manager,
' and turns its tag reports into logged observations. StartupRFIDReader3 builds the controller
' from configuration, wires its events, starts it and arms a one-shot 45-second startup timer.
' Controller callbacks record state and post events through SendEvent, and the Handle_ methods
' react: they stop the startup timer, push antenna settings once the core is authenticated, and
' may start the core. When IO is enabled, input port 1 opens a scan window that the one-shot scan
' timer later closes; otherwise reads are enabled right after the antennas are configured. Tag
' reports are de-duplicated by TID through mTagMgrReader3 and logged through mCoreCtrl, sharing
' mRFIDCtrl3, its connection flags and both timers across these methods.
Imports RenleTro.CabineTrack.Zenvilix.Core
Imports MELLELIO.CabineTrack.TagStructure
Imports RenleTro.Logger
Imports RenleTro.Threading
Imports Westwind.Utilities
Imports RenleTro.RFID.Impinj
Imports RenleTro.RFID.EPCglobal.TDS
Imports System.Timers

Partial Public Class clsSystemManager
    Inherits ThreadManager



    '----- RFID Controller 3 -----------

    ' Tag Mgr contains a queue of observed tags to prevent double-ups


    Private Sub StartupRFIDReader3()
        Try


            ' The controller is created, configured and given its event handlers before Start is
            ' called further down, so the first connection and status events already reach the
            ' handlers.
            mRFIDCtrl3 = New LLRPControl(App.Configuration.Impinj_Reader_Address3)

            Dim curRFIDMode As New LLRPControl.RFIDMode
            With curRFIDMode
                ' get the mode settings from the application config...
                Select Case App.Configuration.Reader3_RFID_ReaderMode
                    ' Any ReaderMode text not listed, including an empty value, falls back to
                    ' HybridMode.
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

                ' Unlisted SearchMode text falls back to Single_Target.
                Select Case App.Configuration.Reader3_RFID_SearchMode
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

                ' Unlisted Session text falls back to Session1.
                Select Case App.Configuration.Reader3_RFID_Session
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

            ' Only the three resolved values go to the controller; the RFIDMode object itself is
            ' not kept after this method.
            mRFIDCtrl3.SetRFIDConfig(curRFIDMode.ReaderMode, curRFIDMode.Session, curRFIDMode.SearchMode)

            AddHandler mRFIDCtrl3.ConnectionStatusChanged, AddressOf mRFIDCtrl3_ConnectionStatusChanged
            AddHandler mRFIDCtrl3.StatusChange, AddressOf mRFIDCtrl3_StatusChange
            AddHandler mRFIDCtrl3.TagsObserved, AddressOf mRFIDCtrl3_RFIDTagsObserved

            ' In IO mode reading is driven by the sensor input, so the input handler and scan
            ' timer are set up only here and SetReader3_AntennaConfiguration does not enable
            ' reads.
            If App.Configuration.Reader3_IO_Enabled = True Then
                AppLogger.LogMsg(LogLevel.Debug, "Enabling IO For Reader 3")
                AddHandler mRFIDCtrl3.InputEvent, AddressOf mRFIDCtrl3_InputChanged

                ' The interval is in milliseconds, so a ScanTime_Sec of 5 gives 5000 ms. AutoReset
                ' False makes each Start fire Elapsed once, and Enabled False keeps it idle until
                ' the first sensor trigger.
                mReaderScanTimer3 = New System.Timers.Timer(App.Configuration.RFID_Reader3_ScanTime_Sec * 1000)
                AddHandler mReaderScanTimer3.Elapsed, AddressOf mReaderScanTimer3Tick
                mReaderScanTimer3.AutoReset = False
                mReaderScanTimer3.Enabled = False
            End If

            ' After Start, the startup timer below fires once after 45000 ms; its Infinite period
            ' means it never repeats unless changed.
            mRFIDCtrl3.Start()


            ' also start a timer to check if the reader is actually initialized during startup
            mReaderStartupTimer3 = New System.Threading.Timer(cb_ReaderStartupExpire3, Nothing, 45000, System.Threading.Timeout.Infinite)

        Catch ex As Exception
            ' A failure is only logged, so mRFIDCtrl3 may stay assigned without having been
            ' started and no startup timer is armed.
            AppLogger.LogMsg(LogLevel.Error, "Exception in SysMgr.StartupRFIDReader3:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Elapsed runs on a thread-pool thread and closes the scan window opened by
    ''' mRFIDCtrl3_InputChanged. Stopping leaves the timer ready for the next Start from that
    ''' handler.
    ''' </summary>
    Private Sub mReaderScanTimer3Tick(source As Object, e As System.Timers.ElapsedEventArgs)
        mRFIDCtrl3.DisableRead()
        mReaderScanTimer3.Stop()

    End Sub

    ' Set the antenna config on reader 3 If It's in the antenna list. 
    Private Sub SetReader3_AntennaConfiguration()
        Try

            ' Reads are disabled before any antenna is changed and are only re-enabled at the end
            ' of the list handling.
            AppLogger.LogMsg(LogLevel.Debug, "Setting Antenna Config For Reader 3")


            ' disable the reader
            If (App.Configuration.Reader3_Enabled = True And Not mRFIDCtrl3 Is Nothing) Then
                If mRFIDCtrl3.IsRunning Then
                    mRFIDCtrl3.DisableRead()
                End If
            End If

            ' When the list is Nothing or empty, nothing below runs, so reads disabled above are
            ' not re-enabled by this method.
            If (Not mAntennaList Is Nothing) AndAlso mAntennaList.Count > 0 Then
                For Each cAnt As AntennaMaster In mAntennaList
                    ' Only antennas whose PortalName matches Reader3_PortalName are applied. Both
                    ' conditions are always evaluated because And does not short-circuit.
                    If (cAnt.PortalName = App.Configuration.Reader3_PortalName And App.Configuration.Reader3_Enabled = True) Then
                        ' Antenna IDs 9 to 12 map to reader ports 1 to 4, so ID 11 configures port
                        ' 3. Any other ID is skipped, and a nonzero Enabled value counts as
                        ' enabled.
                        Select Case cAnt.AntennaID
                            Case 9
                                mRFIDCtrl3.SetAntennaConfiguration(1, (cAnt.Enabled <> 0), cAnt.TxPower, cAnt.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.Debug, "SysMgr.SetReader_AntennaConfiguration: Reader 3 Ant 1  Enabled: {0};  Pwr: {1};  Sens: {2}", cAnt.Enabled.ToString, cAnt.TxPower.ToString, cAnt.RxSensitivity.ToString)
                            Case 10
                                mRFIDCtrl3.SetAntennaConfiguration(2, (cAnt.Enabled <> 0), cAnt.TxPower, cAnt.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.Debug, "SysMgr.SetReader_AntennaConfiguration: Reader 3 Ant 2  Enabled: {0};  Pwr: {1};  Sens: {2}", cAnt.Enabled.ToString, cAnt.TxPower.ToString, cAnt.RxSensitivity.ToString)
                            Case 11
                                mRFIDCtrl3.SetAntennaConfiguration(3, (cAnt.Enabled <> 0), cAnt.TxPower, cAnt.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.Debug, "SysMgr.SetReader_AntennaConfiguration: Reader 3 Ant 3  Enabled: {0};  Pwr: {1};  Sens: {2}", cAnt.Enabled.ToString, cAnt.TxPower.ToString, cAnt.RxSensitivity.ToString)
                            Case 12
                                mRFIDCtrl3.SetAntennaConfiguration(4, (cAnt.Enabled <> 0), cAnt.TxPower, cAnt.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.Debug, "SysMgr.SetReader_AntennaConfiguration: Reader 3 Ant 4  Enabled: {0};  Pwr: {1};  Sens: {2}", cAnt.Enabled.ToString, cAnt.TxPower.ToString, cAnt.RxSensitivity.ToString)
                        End Select
                        ' The pause follows every matching antenna, including those whose ID falls
                        ' outside 9 to 12.
                        System.Threading.Thread.Sleep(WAKEUP_INTERVAL_MS)
                    End If
                Next

                ' enable the reader
                If (App.Configuration.Reader3_IO_Enabled = False And Not mRFIDCtrl3 Is Nothing) Then
                    ' With IO enabled reads stay off here and start only when the sensor triggers.
                    mRFIDCtrl3.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in SysMgr.SetReader3_AntennaConfiguration:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shutdown order matters: reads stop, handlers are detached so no callback touches the
    ''' controller, the scan timer is disposed, then a graceful stop is tried before a forced one.
    ''' RemoveHandler for InputEvent is a no-op when that handler was never added.
    ''' </summary>
    Private Sub ShutdownRFIDReader3()
        AppLogger.LogMsg(LogLevel.Debug, "SysMgr.ShutdownManager: Shutdown mRFIDCtrl3")
        If Not mRFIDCtrl3 Is Nothing Then
            If mRFIDCtrl3.IsRunning Then
                mRFIDCtrl3.DisableRead()
            End If
            RemoveHandler mRFIDCtrl3.ConnectionStatusChanged, AddressOf mRFIDCtrl3_ConnectionStatusChanged
            RemoveHandler mRFIDCtrl3.StatusChange, AddressOf mRFIDCtrl3_StatusChange
            RemoveHandler mRFIDCtrl3.TagsObserved, AddressOf mRFIDCtrl3_RFIDTagsObserved
            RemoveHandler mRFIDCtrl3.InputEvent, AddressOf mRFIDCtrl3_InputChanged
            If mReaderScanTimer3 IsNot Nothing Then mReaderScanTimer3.Dispose()
            If mRFIDCtrl3.IsRunning Then
                ' The graceful stop waits up to 500 ms; the extra 600 ms sleep gives it time to
                ' finish before IsRunning is checked again and a forced Shutdown is used.
                mRFIDCtrl3.ShutdownWithWait(500)
                System.Threading.Thread.Sleep(600)
                If mRFIDCtrl3.IsRunning Then
                    mRFIDCtrl3.Shutdown()
                End If
            End If
            ' Clearing the field lets the Nothing checks in other methods see the reader as gone.
            mRFIDCtrl3 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs on the controller's callback thread. The flag is stored before posting so the handler
    ''' can raise its event from the field rather than from the event argument.
    ''' </summary>
    Private Sub mRFIDCtrl3_ConnectionStatusChanged(IsConnected As Boolean)
        mRFIDCtrl3_isConnected = IsConnected
        ' have the main thread handle it...
        Me.SendEvent(SysEventCode.Reader3_RFIDConnectionStatusChanged, IsConnected)
    End Sub

    Private Sub Handle_mRFIDCtrl3RFIDConnectionStatusChanged(ByVal isConnected As Boolean)
        Try
            ' Raised on every change, before the connect and disconnect handling below.
            RaiseEvent SysMgr_RFID3_ConnectionStatusChanged(Me.mRFIDCtrl3_isConnected)
            AppLogger.LogMsg(LogLevel.Debug, "SystemManager.Handle_mRFIDCtrl3RFIDConnectionStatusChanged ReaderIsConnected: {0}", Me.mRFIDCtrl3_isConnected.ToString)
            If isConnected = True Then
                ' A connection within the startup window cancels the startup timer by setting both
                ' due time and period to Infinite.
                mReaderStartupTimer3.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

                ' Before the core is authenticated the antenna settings are not pushed here, so
                ' reads stay as they were.
                If mCoreAuthenticated = True Then
                    SetReader3_AntennaConfiguration()
                End If
                mRFIDCtrl3_wasConnected = True
            Else
                ' wasConnected makes only the first disconnect after a connection reset the flag
                ' and log; repeated disconnect events without a reconnect are ignored.
                If mRFIDCtrl3_wasConnected = True Then
                    mRFIDCtrl3_wasConnected = False
                    AppLogger.LogMsg(LogLevel.Debug, "SystemManager.Handle_mRFIDCtrl3RFIDConnectionStatusChanged Start REaderStartupExpire   Handle_mRFIDCtrl3ReaderConnectionStatusChangedWasConnected: {0}", mRFIDCtrl3_wasConnected.ToString)

                End If
            End If
            ' Every connection change, up or down, re-runs the all-readers check.
            AreAllReadersConnected()
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in SysMgr.Handle_mRFIDCtrl3RFIDConnectionStatusChanged:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub
    Private Sub mRFIDCtrl3_StatusChange(mReaderCtrl As LLRPControl, RdrStatus As LLRPControl.CtrlState)
        Try
            AppLogger.LogMsg(LogLevel.Debug, "SystemManager.mRFIDCtrl3_StatusChange Reader Status: {0}", RdrStatus.ToString)
            ' The status is posted as an event, and Handle_mRFIDCtrl3ReaderStatusChange acts on
            ' it.
            Me.SendEvent(SysEventCode.Reader3_RFIDStatusChanged, RdrStatus)
            If RdrStatus = LLRPControl.CtrlState.Idle Then
                If (App.Configuration.Reader3_IO_Enabled = False) Then

                End If

            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in SysMgr.mRFIDCtrl3_StatusChange:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    Protected Sub Handle_mRFIDCtrl3ReaderStatusChange(ByVal RFIDReaderCtrlState As LLRPControl.CtrlState)
        Try
            ' The event and RFIDCtrlState3 are updated for every state, whether or not the reader
            ' is connected.
            RaiseEvent SysMgr_RFID3_StatusChange(Me.mRFIDCtrl3, RFIDReaderCtrlState)
            Dim ReaderIsConnected As Boolean = Me.mRFIDCtrl3.IsConnected
            Me.RFIDCtrlState3 = RFIDReaderCtrlState
            ' State handling applies only while connected; an Idle report from a disconnected
            ' reader does not count toward the all-idle check.
            If ReaderIsConnected Then          ' started listening
                Select Case RFIDReaderCtrlState
                    Case LLRPControl.CtrlState.Idle
                        Check_AllReadersIdle()
                    Case LLRPControl.CtrlState.Initializing, LLRPControl.CtrlState.Running
                        AppLogger.LogMsg(LogLevel.Debug, "SystemManager.Handle_mRFIDCtrl3ReaderStatusChange Start REaderStartupExpire ")
                End Select
            End If

            ' The core is started at most from the first connected Idle report while no core
            ' controller exists and the core is not authenticated, so later Idle reports do not
            ' start it again.
            If ReaderIsConnected AndAlso RFIDReaderCtrlState = LLRPControl.CtrlState.Idle AndAlso mCoreCtrl Is Nothing AndAlso Me.mCoreAuthenticated = False Then
                'start the core
                StartupCoreWithLicensedReader()
            End If

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in SysMgr.Handle_mRFIDCtrl3ReaderStatusChange:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread when the startup timer fires. A controller that is missing or
    ''' still unconnected sets mReader3CanError and posts StartupTimerExpired; a connected one just
    ''' cancels the timer.
    ''' </summary>
    Private Sub Reader3_StartupExpire(ByVal state As Object)
        Try
            If mRFIDCtrl3 Is Nothing OrElse Not mRFIDCtrl3.IsConnected Then
                mReader3CanError = True
                AppLogger.LogMsg(LogLevel.Error, "Failed To Connect To Reader 3 (" & App.Configuration.Impinj_Reader_Address3 & "), SystemManager.Reader3_StartupExpire ")
                Me.SendEvent(SysEventCode.Reader3_StartupTimerExpired, Nothing)
            Else
                'disable the timer
                mReaderStartupTimer3.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            End If
        Catch ex As Exception
            ' The unconditional logger is used here so the failure is recorded whatever the
            ' logging level.
            AppLogger.LogMsgUncond(LogLevel.Error, "Exception in SysMgr.Reader3_StartupExpire:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Handles a batch of tag reports from the reader callback; any exception aborts the rest of
    ''' the batch and is only logged.
    ''' </summary>
    Private Sub mRFIDCtrl3_RFIDTagsObserved(sender As Object, TagList As System.Collections.ArrayList)
        Dim curZenvilixTagID As Zenvilix128
        Try

            'check the system state. If it's not ready, set the reader state
            If mCurState = SysState.ReaderFault Then
                ' While the system is in ReaderFault, each incoming batch refreshes the connected
                ' flag from the controller, since tags arriving show the reader is talking.
                mRFIDCtrl3_isConnected = mRFIDCtrl3.IsConnected
            End If

            ' While paused, the whole batch is dropped and nothing is added to the tag manager.
            If Not mSystemPaused = True Then


                curZenvilixTagID = Nothing
                ' there may be more than one tag in the list
                If TagList.Count > 0 Then

                    For Each tagAct As LLRPControl.TagActivity In TagList
                        ' Tags are keyed by serialized TID, not EPC. A tag is skipped when there
                        ' is no core controller or its TID is already held, and logged only when
                        ' AddTag reports it as New.
                        If mCoreCtrl IsNot Nothing AndAlso mTagMgrReader3.isTagInList(tagAct.SerializedTIDString) = False Then
                            ' check if the tag is in frequent request queue
                            If mTagMgrReader3.AddTag(tagAct.SerializedTIDString) = TagManager.TagStatus.New Then

                                ' check if this tag is a BT128 format tag...
                                Try
                                    ' A conversion that throws leaves Bt Nothing for this tag.
                                    curZenvilixTagID = Zenvilix128.TryConvertTagHexToZenvilix128(tagAct.EPCTag.GetHexStringFull)
                                Catch ex As Exception
                                    curZenvilixTagID = Nothing
                                End Try

                                ' A tag with an empty EPC hex string is not logged, although
                                ' AddTag has already recorded its TID.
                                If Not tagAct.EPCTag.GetHexStringFull = "" Then
                                    Dim obs As Observation = Nothing

                                    AppLogger.LogMsg(LogLevel.Debug, "SysMgr.mRFIDCtrl3_RFIDTagsObserved at Reader 3, EPC: {0}, Ant: {1},  RSSI: {2}", _
                                                     tagAct.EPCTag.GetHexStringFull, tagAct.Antenna.ToString, tagAct.RSSI.ToString)

                                    If Not curZenvilixTagID Is Nothing Then

                                        ' A tag in Zenvilix128 format is logged with its re-encoded
                                        ' hex, IdType and UnitId. Any other tag uses its raw EPC
                                        ' hex with zeros in those two fields.
                                        obs = New Observation(Now, curZenvilixTagID.GetHexStringFull, tagAct.SerializedTIDString, _
                                                              App.Configuration.StationName, tagAct.Antenna, Observation.ObservationType.CartObs, _
                                                              Nothing, 0, CStr(tagAct.RSSI), App.Configuration.Reader3_PortalName, 0, curZenvilixTagID.IdType, curZenvilixTagID.UnitId, "")
                                    Else
                                        ' Fallback observation for tags that did not convert; the
                                        ' EPC hex is used as-is.
                                        obs = New Observation(Now, tagAct.EPCTag.GetHexStringFull, tagAct.SerializedTIDString, App.Configuration.StationName, _
                                                              tagAct.Antenna, Observation.ObservationType.CartObs, Nothing, 0, CStr(tagAct.RSSI), _
                                                              App.Configuration.Reader3_PortalName, 0, 0, 0, "")
                                    End If

                                    ' A refused observation is only logged at debug level; the TID
                                    ' stays in the tag manager, so the tag is not retried while it
                                    ' remains there.
                                    If Not mCoreCtrl.LogObservation(obs) Then
                                        AppLogger.LogMsg(LogLevel.Debug, "SysMgr.mRFIDCtrl3_RFIDTagsObserved Failed To Log Observation For Tag: {0}", tagAct.EPCTag.GetHexStringFull)
                                    End If
                                End If

                            End If

                        End If
                    Next

                End If

            End If

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in SysMgr.mRFIDCtrl3_RFIDTagsObserved:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Wired only when Reader3 IO is enabled, which is also when mReaderScanTimer3 exists.
    ''' </summary>
    Private Sub mRFIDCtrl3_InputChanged(ByVal Port As Integer, ByVal newState As Integer)
        Try
            Select Case Port
                Case 1 ' Sensormatic sensor 1
                    ' A newState of -1 on port 1 opens or extends the scan window: stopping then
                    ' starting resets the full interval. With a 5-second scan, triggers at 0 s and
                    ' 3 s keep reads on until 8 s.
                    If newState = -1 Then
                        AppLogger.LogMsg(LogLevel.Debug, "Reader 3 Sensor Triggered")
                        mReaderScanTimer3.Stop()
                        mRFIDCtrl3.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                        mReaderScanTimer3.Start()
                    End If


                ' Port 2 and any other port are ignored.
                Case 2

            End Select

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in SysMgr.mRFIDCtrl3_InputChanged:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

End Class
