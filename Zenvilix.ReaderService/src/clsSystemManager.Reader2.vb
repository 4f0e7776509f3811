' Runs the second LLRP RFID reader: start-up builds the control from configuration strings,
' subscribes to its events, optionally wires a sensor input to a one-shot scan timer, starts the
' control and arms a 45-second startup timer. The raw reader callbacks record state and post
' SysEventCode values through SendEvent, while the Handle_ methods raise the manager's own events,
' push antenna settings once the reader is connected and the core is authenticated, and can start
' the core when the reader goes idle. Tag reports are filtered by TID through mTagMgrReader2
' before observations are sent to mCoreCtrl. Shutdown removes the same handlers and stops the
' control, and the members share mRFIDCtrl2, its connection flags and both timers.
Imports System.Threading
Imports System.Timers
Imports Zenvilix.ReaderService.Tools
Imports MELLELIO.CabineTrack.Utilities
Imports MELLELIO.CabineTrack.TagStructure
Imports RenleTro
Imports RenleTro.CabineTrack.Zenvilix
Imports RenleTro.CabineTrack.Zenvilix.Core
Imports RenleTro.CabineTrack.TagStructure
Imports RenleTro.Logger


Partial Public Class clsSystemManager
    Inherits RenleTro.Threading.ThreadManager

#Region " LLRP Reader 1 Handles and fields "

#End Region

#Region " LLRP Reader 2 Handles and Fields"

    'LLRP Reader control 2

#End Region

    'Flags we set when various error occur from starting up readers..

    'Reader software debouncing timer


#Region " Reader 2 functions "

#Region " Start,Configure, and Shutdown Reader 2 "

    ''' <summary>
    ''' Creates and starts reader 2 from configuration. Each setting string must match a case
    ''' exactly as spelled; anything else falls back, for example a session of "Session4" becomes
    ''' Session1, an unknown reader mode becomes HybridMode and an unknown search mode becomes
    ''' Single_Target. Any exception is logged and not rethrown, so the caller cannot tell whether
    ''' start-up completed.
    ''' </summary>
    Private Sub StartupRFIDReader2()

        Try
            mRFIDCtrl2 = New LLRPControl(App.Configuration.Impinj_Reader_Address2)

            'set the mode
            Dim newReaderMode As New LLRPControl.RFIDMode
            With newReaderMode
                ' Note that the accepted spelling is "AutoSet_Statid", not "AutoSet_Static"; a
                ' configuration value written the other way drops to the HybridMode default.
                Select Case App.Configuration.Reader2_RFID_ReaderMode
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
                Select Case App.Configuration.Reader2_RFID_SearchMode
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
                Select Case App.Configuration.Reader2_RFID_Session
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

            ' The RFIDMode instance only collects the three choices; the control receives them as
            ' separate values before Start is called.
            mRFIDCtrl2.SetRFIDConfig(newReaderMode.ReaderMode, newReaderMode.Session, newReaderMode.SearchMode)


            ' Handlers are attached before Start so events raised during connection are not lost.
            ' ShutdownRFIDReader2 removes these same handlers plus InputEvent.
            AddHandler mRFIDCtrl2.ConnectionStatusChanged, AddressOf Me.mRFIDCtrl2_ConnectionStatusChanged
            AddHandler mRFIDCtrl2.StatusChange, AddressOf Me.mRFIDCtrl2_StatusChange
            AddHandler mRFIDCtrl2.TagsObserved, AddressOf Me.mRFIDCtrl2_RFIDTagsObserved
            ' With IO enabled, reading is not left on: a sensor input opens a read window of
            ' ScanTime_Sec seconds, for example 3 seconds gives a 3000 ms timer.
            If App.Configuration.Reader2_IO_Enabled Then
                AppLogger.LogMsg(LogLevel.Internals, "Enabling IO For Reader 2")
                AddHandler mRFIDCtrl2.InputEvent, AddressOf Me.mRFIDCtrl2_InputChanged
                'build the reader timer
                mReaderScanTimer2 = New System.Timers.Timer(App.Configuration.RFID_Reader2_ScanTime_Sec * 1000)   'time in milliseconds
                AddHandler mReaderScanTimer2.Elapsed, AddressOf mReaderScanTimer2Tick
                ' AutoReset False makes Elapsed fire once per Start, and Enabled False keeps the
                ' timer idle until the sensor first triggers.
                mReaderScanTimer2.AutoReset = False
                mReaderScanTimer2.Enabled = False
            End If
            mRFIDCtrl2.Start()

            'build the reader startup timer
            mReaderStartupTimer2 = New System.Threading.Timer(cb_ReaderStartupExpire2, Nothing, 45000, Timeout.Infinite)

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errs, "Exception in SysMgr.StartupRFIDReader2:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Closes a sensor-triggered read window. System.Timers.Timer raises Elapsed on a thread-pool
    ''' thread, so this can run at the same time as the reader callbacks.
    ''' </summary>
    Private Sub mReaderScanTimer2Tick(ByVal source As Object, ByVal e As ElapsedEventArgs)
        mRFIDCtrl2.DisableRead()
        mReaderScanTimer2.Stop()
    End Sub

    ''' <summary>
    ''' Pushes antenna settings to reader 2 with reading paused. Antenna records for this portal
    ''' with AntennaID 5 to 8 map to reader ports 1 to 4, so AntennaID 7 configures port 3; other
    ''' IDs are skipped but still cause the pause. If the list is empty or Nothing, reading is not
    ''' re-enabled here.
    ''' </summary>
    Private Sub SetReader2_AntennaConfiguration()
        Try
            AppLogger.LogMsg(LogLevel.Internals, "Setting Antenna Config For Reader 2")
            ' Reading is stopped only when the control exists and is running, so settings are not
            ' changed during an active inventory.
            If (App.Configuration.Reader2_Enabled And mRFIDCtrl2 IsNot Nothing) AndAlso (mRFIDCtrl2.IsRunning) Then
                Me.mRFIDCtrl2.DisableRead()
            End If
            If (mAntennaList IsNot Nothing) AndAlso (mAntennaList.Count > 0) Then
                For Each ant As AntennaMaster In mAntennaList
                    If (ant.PortalName = App.Configuration.Reader2_PortalName) And App.Configuration.Reader2_Enabled Then
                        Select Case ant.AntennaID
                            Case 5
                                Me.mRFIDCtrl2.SetAntennaConfiguration(1, ant.Enabled, ant.TxPower, ant.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.Internals, "SysMgr.SetReader_AntennaConfiguration: Reader 2 Ant 1  Enabled: {0};  Pwr: {1};  Sens: {2}", ant.Enabled.ToString, ant.TxPower.ToString, ant.RxSensitivity.ToString)
                            Case 6
                                Me.mRFIDCtrl2.SetAntennaConfiguration(2, ant.Enabled, ant.TxPower, ant.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.Internals, "SysMgr.SetReader_AntennaConfiguration: Reader 2 Ant 2  Enabled: {0};  Pwr: {1};  Sens: {2}", ant.Enabled.ToString, ant.TxPower.ToString, ant.RxSensitivity.ToString)
                            Case 7
                                Me.mRFIDCtrl2.SetAntennaConfiguration(3, ant.Enabled, ant.TxPower, ant.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.Internals, "SysMgr.SetReader_AntennaConfiguration: Reader 2 Ant 3  Enabled: {0};  Pwr: {1};  Sens: {2}", ant.Enabled.ToString, ant.TxPower.ToString, ant.RxSensitivity.ToString)
                            Case 8
                                Me.mRFIDCtrl2.SetAntennaConfiguration(4, ant.Enabled, ant.TxPower, ant.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.Internals, "SysMgr.SetReader_AntennaConfiguration: Reader 2 Ant 4  Enabled: {0};  Pwr: {1};  Sens: {2}", ant.Enabled.ToString, ant.TxPower.ToString, ant.RxSensitivity.ToString)
                        End Select
                        ' The pause follows every matching antenna record, whatever its ID, so
                        ' four records cost four WAKEUP_INTERVAL_MS delays.
                        Thread.Sleep(WAKEUP_INTERVAL_MS)
                    End If
                Next
                ' Not binds tighter than And, so this reads as "IO disabled and control present".
                ' In IO mode reading stays off until the sensor input turns it on.
                If Not App.Configuration.Reader2_IO_Enabled And (mRFIDCtrl2 IsNot Nothing) Then
                    Me.mRFIDCtrl2.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errs, "Exception in SysMgr.SetReader2_AntennaConfiguration:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Tears down reader 2 in order: stop reading, detach handlers so no callback reaches a
    ''' half-released control, dispose the scan timer, then attempt a graceful stop. The control is
    ''' set to Nothing so later checks treat the reader as absent.
    ''' </summary>
    Private Sub ShutdownRFIDReader2()
        AppLogger.LogMsg(LogLevel.Internals, "SysMgr.ShutdownManager: Shutdown mRFIDCtrl2")
        If mRFIDCtrl2 IsNot Nothing Then
            If mRFIDCtrl2.IsRunning Then
                Me.mRFIDCtrl2.DisableRead()
            End If

            RemoveHandler mRFIDCtrl2.ConnectionStatusChanged, AddressOf Me.mRFIDCtrl2_ConnectionStatusChanged
            RemoveHandler mRFIDCtrl2.StatusChange, AddressOf Me.mRFIDCtrl2_StatusChange
            RemoveHandler mRFIDCtrl2.TagsObserved, AddressOf Me.mRFIDCtrl2_RFIDTagsObserved
            RemoveHandler mRFIDCtrl2.InputEvent, AddressOf Me.mRFIDCtrl2_InputChanged
            If mReaderScanTimer2 IsNot Nothing Then mReaderScanTimer2.Dispose()
            If mRFIDCtrl2.IsRunning Then
                ' Allows up to 500 ms for a clean stop, sleeps a further 600 ms, and forces
                ' Shutdown only if the control still reports running.
                mRFIDCtrl2.ShutdownWithWait(500)
                Thread.Sleep(600)
                If mRFIDCtrl2.IsRunning Then
                    mRFIDCtrl2.Shutdown()
                End If
            End If
            mRFIDCtrl2 = Nothing
        End If
    End Sub

#End Region

#Region " RFID Enents For Reader 2 "

    ''' <summary>
    ''' Raw connection callback: stores the flag first, so the handler that later raises
    ''' SysMgr_RFID2_ConnectionStatusChanged reports the value stored here.
    ''' </summary>
    Private Sub mRFIDCtrl2_ConnectionStatusChanged(ByVal IsConnected As Boolean)
        Me.mRFIDCtrl2_isConnected = IsConnected
        SendEvent(SysEventCode.Reader2_RFIDConnectionStatusChanged, IsConnected)
    End Sub

    ''' <summary>
    ''' On connect it disarms the startup timer so the 45-second expiry does not report a failure,
    ''' applies antenna settings only once the core is authenticated, and marks the reader as having
    ''' been connected. On disconnect it clears that mark once. AreAllReadersConnected runs in both
    ''' cases.
    ''' </summary>
    Private Sub Handle_mRFIDCtrl2RFIDConnectionStatusChanged(ByVal isConnected As Boolean)
        Try
            RaiseEvent SysMgr_RFID2_ConnectionStatusChanged(mRFIDCtrl2_isConnected)

            AppLogger.LogMsg(LogLevel.Internals, "SystemManager.Handle_mRFIDCtrl2RFIDConnectionStatusChanged ReaderIsConnected: {0}", mRFIDCtrl2_isConnected.ToString)

            If isConnected Then
                mReaderStartupTimer2.Change(Timeout.Infinite, Timeout.Infinite)
                If mCoreAuthenticated Then
                    SetReader2_AntennaConfiguration()
                End If
                mRFIDCtrl2_wasConnected = True
            Else
                If mRFIDCtrl2_wasConnected Then
                    mRFIDCtrl2_wasConnected = False
                    AppLogger.LogMsg(LogLevel.Internals, "SystemManager.Handle_mRFIDCtrl2RFIDConnectionStatusChanged Start REaderStartupExpire   Handle_mRFIDCtrl2ReaderConnectionStatusChangedWasConnected: {0}", mRFIDCtrl1_wasConnected.ToString)
                End If
            End If

            AreAllReadersConnected()

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errs, "Exception in SysMgr.Handle_mRFIDCtrl2RFIDConnectionStatusChanged:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Raw status callback: logs the new state and posts it through SendEvent with the state as the
    ''' payload.
    ''' </summary>
    Private Sub mRFIDCtrl2_StatusChange(ByVal mReaderCtrl As LLRPControl, ByVal RdrStatus As LLRPControl.CtrlState)
        Try
            AppLogger.LogMsg(LogLevel.Internals, "SystemManager.mRFIDCtrl2_StatusChange Reader Status: {0}", RdrStatus.ToString)
            SendEvent(SysEventCode.Reader2_RFIDStatusChanged, RdrStatus)
            If RdrStatus = LLRPControl.CtrlState.Idle Then
                If App.Configuration.Reader2_IO_Enabled Then
                End If
            End If

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errs, "Exception in SysMgr.mRFIDCtrl2_StatusChange:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Raises the status event, records the state in RFIDCtrlState2, and when the reader is
    ''' connected and Idle checks whether every reader is idle. A connected, idle reader with no
    ''' core control and no authentication also starts the core, so core start-up can be driven by
    ''' this reader reaching Idle.
    ''' </summary>
    Protected Sub Handle_mRFIDCtrl2ReaderStatusChange(ByVal RFIDReaderCtrlState As LLRPControl.CtrlState)
        Try

            Dim ReaderIsConnected As Boolean

            RaiseEvent SysMgr_RFID2_StatusChange(mRFIDCtrl2, RFIDReaderCtrlState)

            ' Uses the control's live IsConnected rather than mRFIDCtrl2_isConnected, so a
            ' connection callback still in transit does not affect this decision.
            ReaderIsConnected = mRFIDCtrl2.IsConnected
            RFIDCtrlState2 = RFIDReaderCtrlState

            If ReaderIsConnected Then


                Select Case RFIDReaderCtrlState
                    Case LLRPControl.CtrlState.Idle
                        Check_AllReadersIdle()
                    Case LLRPControl.CtrlState.Initializing
                        AppLogger.LogMsg(LogLevel.Internals, "SystemManager.Handle_mRFIDCtrl1ReaderStatusChange Start REaderStartupExpire ")
                End Select
            End If

            If ReaderIsConnected AndAlso RFIDReaderCtrlState = LLRPControl.CtrlState.Idle AndAlso mCoreCtrl Is Nothing AndAlso Not mCoreAuthenticated Then
                Me.StartupCoreWithLicensedReader()
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errs, "Exception in SysMgr.Handle_mRFIDCtrl2ReaderStatusChange:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Startup timer callback. If the reader is missing or still not connected, it sets
    ''' mReader2CanError and posts Reader2_StartupTimerExpired; otherwise it only disarms the timer.
    ''' The timer has an infinite period, so it fires at most once per arming.
    ''' </summary>
    Private Sub Reader2_StartupExpire(state As Object)
        Try
            If mRFIDCtrl2 Is Nothing OrElse mRFIDCtrl2.IsConnected = False Then
                mReader2CanError = True
                AppLogger.LogMsg(LogLevel.Errs, "Failed To Connect To Reader 2 (" & App.Configuration.Impinj_Reader_Address2 & "), SystemManager.Reader2_StartupExpire ")
                SendEvent(SysEventCode.Reader2_StartupTimerExpired, Nothing)
            Else
                mReaderStartupTimer2.Change(Timeout.Infinite, Timeout.Infinite)
            End If
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Errs, "Exception in SysMgr.Reader2_StartupExpire:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a batch of tag reports into core observations. Duplicates are judged by serialized
    ''' TID, not EPC, and nothing is recorded while the system is paused or before mCoreCtrl exists.
    ''' </summary>
    Private Sub mRFIDCtrl2_RFIDTagsObserved(ByVal sender As Object, ByVal TagList As System.Collections.ArrayList)
        Try
            ' While in ReaderFault, each batch refreshes the stored connection flag from the
            ' control, since a tag report means the link is working.
            If mCurState = SysState.ReaderFault Then
                mRFIDCtrl2_isConnected = mRFIDCtrl2.IsConnected
            End If


            If mSystemPaused Then Exit Sub

            Dim curZenvilixTagID As Zenvilix128 = Nothing
            If TagList.Count > 0 Then

                ' Each element is cast to TagActivity; an element of another type throws, and the
                ' outer Catch then drops the rest of that batch.
                For Each t As LLRPControl.TagActivity In TagList

                    'Only handle tag if it has not been seen in the time period
                    If mCoreCtrl IsNot Nothing AndAlso Not mTagMgrReader2.isTagInList(t.SerializedTIDString) Then
                        'We add the tag to the list, this should always happen since we just checked if it was in the list
                        If mTagMgrReader2.AddTag(t.SerializedTIDString) = TagManager.TagStatus.New Then
                            'Tag was successfully added, build the observation and send it to the core for logging
                            Try
                                ' A conversion that throws is treated the same as one that yields
                                ' Nothing, and both lead to the raw-EPC observation below.
                                curZenvilixTagID = Zenvilix128.TryConvertTagHexToZenvilix128(t.EPCTag.GetHexStringFull)
                            Catch ex As Exception
                                curZenvilixTagID = Nothing
                            End Try


                            ' An empty EPC string produces no observation, but the TID has already
                            ' been added, so that tag is not logged while it stays in the list.
                            If t.EPCTag.GetHexStringFull <> "" Then
                                Dim nObsv As Observation = Nothing
                                AppLogger.LogMsg(LogLevel.Internals, "SysMgr.mRFIDCtrl2_RFIDTagsObserved at Reader 2, EPC: {0}, Ant: {1},  RSSI: {2}", t.EPCTag.GetHexStringFull, t.Antenna.ToString, t.RSSI.ToString)
                                ' A converted ID supplies the normalised hex string, IdType and
                                ' UnitId; otherwise the raw EPC hex is sent with both of those
                                ' fields as 0.
                                If curZenvilixTagID IsNot Nothing Then
                                    ' RSSI is sent as integer text.
                                    nObsv = New Observation(Now, curZenvilixTagID.GetHexStringFull, t.SerializedTIDString, App.Configuration.StationName, _
                                                                 t.Antenna, Observation.ObservationType.Detection, Nothing, _
                                                                 0, CStr(t.RSSI), App.Configuration.Reader2_PortalName, 0, _
                                                                 curZenvilixTagID.IdType, curZenvilixTagID.UnitId, "")
                                Else
                                    nObsv = New Observation(Now, t.EPCTag.GetHexStringFull, t.SerializedTIDString, App.Configuration.StationName, _
                                                                 t.Antenna, Observation.ObservationType.Detection, Nothing, _
                                                                 0, CStr(t.RSSI), App.Configuration.Reader2_PortalName, 0, 0, 0, "")
                                End If


                                ' A failed log is not retried: the TID stays in the list. A tag
                                ' read before mCoreCtrl exists is not added, so a later read sends it.
                                If Not mCoreCtrl.LogObservation(nObsv) Then
                                    AppLogger.LogMsg(LogLevel.Internals, "SysMgr.mRFIDCtrl2_RFIDTagsObserved Failed To Log Observation For Tag: {0}", t.EPCTag.GetHexStringFull)
                                End If

                            End If
                        End If
                    End If

                Next
            End If

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errs, "Exception in SysMgr.mRFIDCtrl2_RFIDTagsObserved:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Sensor input handler, attached only when IO is enabled, so mReaderScanTimer2 exists here.
    ''' Only port 1 with state -1 acts; other states and port 2 are ignored.
    ''' </summary>
    Private Sub mRFIDCtrl2_InputChanged(ByVal Port As Integer, ByVal newState As Integer)
        Try
            Select Case Port
                Case 1 ' sensor
                    If newState = -1 Then
                        AppLogger.LogMsg(LogLevel.Internals, "Reader 2 Sensor Triggered")
                        ' Stop then Start restarts the countdown from the full interval. With a
                        ' 3-second window, a second trigger at 2 seconds keeps reading until about
                        ' 5 seconds.
                        mReaderScanTimer2.Stop()
                        Me.mRFIDCtrl2.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                        mReaderScanTimer2.Start()
                    End If
                Case 2 ' activity
            End Select

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Errs, "Exception in SysMgr.mRFIDCtrl2_InputChanged:  Error: {0}", ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub
#End Region

#End Region
End Class
