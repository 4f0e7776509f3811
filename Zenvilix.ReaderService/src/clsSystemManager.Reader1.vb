' Drives the first RFID reader and the shared stop-all-reads step. StartupRFIDReader1 builds the
' reader control from configuration, hooks its events, starts it and arms a one-shot connection
' deadline. The control's connection and status callbacks record state and forward it through
' SendEvent; the Handle_ methods then apply it by raising manager events, pushing antenna settings
' and starting the core once the reader is idle. Tag batches become Observation records for the
' core, kept to one per TID by mTagMgrReader1. When reader IO is enabled, a sensor input opens a
' timed read window that mReaderScanTimer1 closes.
Imports System.Threading
Imports System.Timers
Imports Zenvilix.ReaderService.clsCabineTrack_OpsConfig
Imports Zenvilix.ReaderService.clsSystemManager.SysState
Imports MELLELIO.CabineTrack.TagStructure
Imports RenleTro
Imports RenleTro.CabineTrack.Zenvilix.Core
Imports RenleTro.Logger
Imports RenleTro.MicroIO
Imports RenleTro.RFID.Impinj

Partial Public Class clsSystemManager
    Inherits RenleTro.Threading.ThreadManager


#Region "Declarations"

    'shared resources

    'reader1 resources

    'additional reader resources (reader 2,3,4,5)

    'antenna list

#End Region

#Region " Stop All Reades for Programming "
    'reader1, 2,3...
    Private Sub mRFIDCtrl_All_DisableReads()
        ' VB keeps a Static local in an instance method once per manager instance, so every caller
        ' on this manager shares the same lock and calls run one at a time.
        Static lockObj As New Object
        Try
            SyncLock lockObj
                'log that we will set the mAllReaderIdle manual reset event to set, before we actually stop the reads; which will set the mAllReaderIdle object set
                AppLogger.LogMsg(LogLevel.DebugMsg, "SysMgr.mRFIDCtrl_All_DisableReads:  Start")
                ' Only controls that exist and are running are told to stop reading; a missing or
                ' stopped reader is skipped without error.
                If mRFIDCtrl1 IsNot Nothing AndAlso mRFIDCtrl1.IsRunning Then mRFIDCtrl1.DisableRead()
                If mRFIDCtrl2 IsNot Nothing AndAlso mRFIDCtrl2.IsRunning Then mRFIDCtrl2.DisableRead()
                If mRFIDCtrl3 IsNot Nothing AndAlso mRFIDCtrl3.IsRunning Then mRFIDCtrl3.DisableRead()
                If mRFIDCtrl4 IsNot Nothing AndAlso mRFIDCtrl4.IsRunning Then mRFIDCtrl4.DisableRead()
                If mRFIDCtrl5 IsNot Nothing AndAlso mRFIDCtrl5.IsRunning Then mRFIDCtrl5.DisableRead()
                ' Check_AllReadersIdle also resets mAllReaderIdle when it returns True, so after
                ' this block the event is set only while at least one reader is missing or not yet
                ' idle.
                If Not Check_AllReadersIdle() Then
                    AppLogger.LogMsg(LogLevel.DebugMsg, "SysMgr.mRFIDCtrl_All_DisableReads:  mAllReaderIdle.set()")
                    mAllReaderIdle.Set()        'Set if not idle, otherwise they are idle already and Handle_mRFIDCtrlStatusChange will never reset flag as its not going to call the status handler.
                End If
            End SyncLock
        Catch ex As Exception
            ' Exceptions are logged and not rethrown, so a caller cannot tell whether every reader
            ' actually stopped.
            AppLogger.LogMsg(LogLevel.ErrorMsg, "Exception in SysMgr.mRFIDCtrl_All_DisableReads:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when all five controls exist and each reports IsIdle. If any of them is
    ''' Nothing, the result is False even when the others are idle.
    ''' </summary>
    Private Function Check_AllReadersIdle() As Boolean
        Dim retVal As Boolean
        Try
            ' False is the default for the missing-reader case and for the exception path.
            retVal = False
            If mRFIDCtrl1 IsNot Nothing AndAlso
                    mRFIDCtrl2 IsNot Nothing AndAlso
                    mRFIDCtrl3 IsNot Nothing AndAlso
                    mRFIDCtrl4 IsNot Nothing AndAlso
                    mRFIDCtrl5 IsNot Nothing AndAlso
                    mRFIDCtrl1.IsIdle AndAlso
                    mRFIDCtrl2.IsIdle AndAlso
                    mRFIDCtrl3.IsIdle AndAlso
                    mRFIDCtrl4.IsIdle AndAlso
                    mRFIDCtrl5.IsIdle Then

                retVal = True
                AppLogger.LogMsg(LogLevel.DebugMsg, "SysMgr.mRFIDCtrl_All_DisableReads:  mAllReaderIdle.reSet()")
                ' Resetting here is a side effect of the check, and it is why
                ' Handle_mRFIDCtrl1ReaderStatusChange calls this method without using its result.
                mAllReaderIdle.Reset()
            End If
        Catch ex As Exception
            ' A failure while reading a control's state counts as not idle and leaves
            ' mAllReaderIdle as it was.
            retVal = False
            AppLogger.LogMsg(LogLevel.ErrorMsg, "Exception in SysMgr.AllReadersIdle:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
        Return retVal
    End Function
#End Region

#Region " Reader 1 Control "
    ' create object, set configuration, connect
    Private Sub StartupRFIDReader1()
        Try
            ' setup reader 1 but set state to idle so we don't try to start the core until after the reader is connected...
            mRFIDCtrl1 = New LLRPControl(App.Configuration.Impinj_Reader_Address1)

            ' The three configuration strings are mapped to control enums. Any value that matches
            ' no case gets the default named in Case Else: for example, Session "Session4" becomes
            ' Session1.
            Dim curRFIDMode As New LLRPControl.RFIDMode
            With curRFIDMode
                Select Case App.Configuration.Reader1_RFID_ReaderMode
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

                Select Case App.Configuration.Reader1_RFID_SearchMode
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

                Select Case App.Configuration.Reader1_RFID_Session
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

            ' Mode, session and search mode are all applied before Start, so the reader first runs
            ' with this configuration.
            mRFIDCtrl1.SetRFIDConfig(curRFIDMode.ReaderMode, curRFIDMode.Session, curRFIDMode.SearchMode)

            ' The handlers are attached before Start so that the first connection and status
            ' changes are not missed.
            AddHandler mRFIDCtrl1.ConnectionStatusChanged, AddressOf mRFIDCtrl1_ConnectionStatusChanged
            AddHandler mRFIDCtrl1.StatusChange, AddressOf mRFIDCtrl1_StatusChange
            AddHandler mRFIDCtrl1.TagsObserved, AddressOf mRFIDCtrl1_RFIDTagsObserved

            ' Enable IO for readers with that facility
            If App.Configuration.Reader1_IO_Enabled Then
                AppLogger.LogMsg(LogLevel.DebugMsg, "Enabling IO For Reader 1")
                AddHandler mRFIDCtrl1.InputEvent, AddressOf mRFIDCtrl1_InputChanged

                ' The configuration holds seconds and the timer takes milliseconds, so a scan time
                ' of 5 gives a 5000 ms read window.
                mReaderScanTimer1 = New System.Timers.Timer(App.Configuration.RFID_Reader1_ScanTime_Sec * 1000)
                AddHandler mReaderScanTimer1.Elapsed, AddressOf mReaderScanTimer1Tick
                ' With AutoReset off, each Start fires Elapsed once. The window then stays closed
                ' until the sensor handler starts the timer again.
                mReaderScanTimer1.AutoReset = False
                mReaderScanTimer1.Enabled = False
            End If

            mRFIDCtrl1.Start()
            ' One-shot deadline: the callback runs once after 45000 ms, and the Infinite period
            ' stops it repeating. A later connection cancels it through Change(Infinite,
            ' Infinite).
            mReaderStartupTimer1 = New System.Threading.Timer(cb_ReaderStartupExpire1, Nothing, 45000, Timeout.Infinite) ' start a timer that should expire when impionj reader should have connected and be licensed (should take ~ 10 seconds)

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ErrorMsg, "Exception in SysMgr.StartupRFIDReader1:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the sensor-opened read window. This only runs when IO is enabled, because the timer
    ''' exists only then.
    ''' </summary>
    Private Sub mReaderScanTimer1Tick(source As Object, e As System.Timers.ElapsedEventArgs)
        mRFIDCtrl1.DisableRead()
        mReaderScanTimer1.Stop()
    End Sub


    'Set_Antenna_Configuration For the Readers  - Gets a list of antennas with configuration - only set the reader that is enabled
    ' first shutdown the read; then set configuration; then CoreClient will re-invoke SysMgr.PostEventSysMgr_WorkingStartReadRFID() to restart reads
    Private Sub SetReader1_AntennaConfiguration()
        ' Reads are stopped before any antenna setting changes, and all four antennas are written
        ' while the reader is not inventorying.
        Try
            AppLogger.LogMsg(LogLevel.DebugMsg, "Setting Antenna Config For Reader 1")
            If App.Configuration.Reader1_Enabled And mRFIDCtrl1 IsNot Nothing AndAlso mRFIDCtrl1.IsRunning Then mRFIDCtrl1.DisableRead()
            If mAntennaList IsNot Nothing AndAlso mAntennaList.Count > 0 Then
                ' Only entries whose PortalName matches Reader1_PortalName are applied, and only
                ' while reader 1 is enabled. Entries for other portals fall through untouched.
                For Each loopantcfg In mAntennaList
                    ' read antenna list from Core
                    If (loopantcfg.PortalName = App.Configuration.Reader1_PortalName) And (App.Configuration.Reader1_Enabled) Then
                        ' Only antenna IDs 1 to 4 are applied; any other ID for this portal is
                        ' ignored.
                        Select Case loopantcfg.AntennaID
                            Case 1
                                mRFIDCtrl1.SetAntennaConfiguration(1, loopantcfg.Enabled, loopantcfg.TxPower, loopantcfg.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.DebugMsg, "SysMgr.SetReader_AntennaConfiguration: Reader 1 Ant 1  Enabled: {0};  Pwr: {1};  Sens: {2}", loopantcfg.Enabled.ToString, loopantcfg.TxPower.ToString, loopantcfg.RxSensitivity.ToString)
                            Case 2
                                mRFIDCtrl1.SetAntennaConfiguration(2, loopantcfg.Enabled, loopantcfg.TxPower, loopantcfg.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.DebugMsg, "SysMgr.SetReader_AntennaConfiguration: Reader 1 Ant 2  Enabled: {0};  Pwr: {1};  Sens: {2}", loopantcfg.Enabled.ToString, loopantcfg.TxPower.ToString, loopantcfg.RxSensitivity.ToString)
                            Case 3
                                mRFIDCtrl1.SetAntennaConfiguration(3, loopantcfg.Enabled, loopantcfg.TxPower, loopantcfg.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.DebugMsg, "SysMgr.SetReader_AntennaConfiguration: Reader 1 Ant 3  Enabled: {0};  Pwr: {1};  Sens: {2}", loopantcfg.Enabled.ToString, loopantcfg.TxPower.ToString, loopantcfg.RxSensitivity.ToString)
                            Case 4
                                mRFIDCtrl1.SetAntennaConfiguration(4, loopantcfg.Enabled, loopantcfg.TxPower, loopantcfg.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.DebugMsg, "SysMgr.SetReader_AntennaConfiguration: Reader 1 Ant 4  Enabled: {0};  Pwr: {1};  Sens: {2}", loopantcfg.Enabled.ToString, loopantcfg.TxPower.ToString, loopantcfg.RxSensitivity.ToString)
                        End Select
                        ' The pause follows every matching entry, including one with an ignored
                        ' ID. Four entries for this portal therefore add four WAKEUP_INTERVAL_MS
                        ' waits.
                        Thread.Sleep(WAKEUP_INTERVAL_MS)       ' needed for Impinj Reader Management System
                    End If
                Next
                ' Without IO, reads resume at once for continuous reading. With IO, reads stay off
                ' until a sensor trigger calls EnableRead.
                If Not App.Configuration.Reader1_IO_Enabled And mRFIDCtrl1 IsNot Nothing Then
                    mRFIDCtrl1.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ErrorMsg, "Exception in SysMgr.SetReader1_AntennaConfiguration:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Reads are stopped and handlers detached first, so no tag or status callback reaches the
    ''' manager while the control is being torn down.
    ''' </summary>
    Private Sub ShutdownRFIDReader1()
        AppLogger.LogMsg(LogLevel.DebugMsg, "SysMgr.ShutdownManager: Shutdown mRFIDCtrl1")
        If mRFIDCtrl1 IsNot Nothing Then
            If mRFIDCtrl1.IsRunning Then
                mRFIDCtrl1.DisableRead()
            End If
            RemoveHandler mRFIDCtrl1.ConnectionStatusChanged, AddressOf mRFIDCtrl1_ConnectionStatusChanged
            RemoveHandler mRFIDCtrl1.StatusChange, AddressOf mRFIDCtrl1_StatusChange
            RemoveHandler mRFIDCtrl1.TagsObserved, AddressOf mRFIDCtrl1_RFIDTagsObserved
            RemoveHandler mRFIDCtrl1.InputEvent, AddressOf mRFIDCtrl1_InputChanged
            ' The scan timer is disposed but the field keeps its reference, so a new
            ' StartupRFIDReader1 call must create a new timer.
            If mReaderScanTimer1 IsNot Nothing Then mReaderScanTimer1.Dispose()

            If mRFIDCtrl1.IsRunning Then
                ' The 600 ms sleep gives 100 ms beyond the 500 ms graceful wait. Only if the
                ' control still reports running after that is the plain Shutdown forced.
                mRFIDCtrl1.ShutdownWithWait(500)
                Thread.Sleep(600)
                If mRFIDCtrl1.IsRunning Then mRFIDCtrl1.Shutdown()
            End If
            ' Clearing the field makes Check_AllReadersIdle return False until a new control is
            ' created.
            mRFIDCtrl1 = Nothing
        End If
    End Sub

    'Raised by the control
    Private Sub mRFIDCtrl1_ConnectionStatusChanged(ByVal IsConnected As Boolean)
        ' The flag is stored before SendEvent, because
        ' Handle_mRFIDCtrl1RFIDConnectionStatusChanged raises its event from this field rather
        ' than from its own argument.
        mRFIDCtrl1_isConnected = IsConnected
        SendEvent(SysEventCode.Reader1_RFIDConnectionStatusChanged, IsConnected)
    End Sub

    Private Sub Handle_mRFIDCtrl1RFIDConnectionStatusChanged(ByVal isConnected As Boolean)
        Try
            RaiseEvent SysMgr_RFID1_ConnectionStatusChanged(mRFIDCtrl1_isConnected)
            AppLogger.LogMsg(LogLevel.DebugMsg, "SystemManager.Handle_mRFIDCtrl1RFIDConnectionStatusChanged ReaderIsConnected: {0}",
                                 mRFIDCtrl1_isConnected.ToString)

            If isConnected Then
                ' A connection before the 45 second deadline cancels the startup timer, so
                ' Reader1_StartupExpire never reports a failure.
                mReaderStartupTimer1.Change(Timeout.Infinite, Timeout.Infinite)    'cancel timer that waits for connection to the reader
                ' Without core authentication the antenna list is not applied here and reads are
                ' not re-enabled by this path.
                If mCoreAuthenticated Then SetReader1_AntennaConfiguration()       ' only set antenna configuration if core is authenticated 
                mRFIDCtrl1_wasConnected = True
            Else
                ' mRFIDCtrl1_wasConnected limits the disconnect log to the first drop after a
                ' connection. Repeated disconnect reports are silent until the reader connects
                ' again.
                If mRFIDCtrl1_wasConnected Then
                    mRFIDCtrl1_wasConnected = False
                    AppLogger.LogMsg(LogLevel.DebugMsg, "SystemManager.Handle_mRFIDCtrl1RFIDConnectionStatusChanged Start REaderStartupExpire   Handle_mRFIDCtrl1ReaderConnectionStatusChangedWasConnected: {0}",
                                         mRFIDCtrl1_wasConnected.ToString)
                End If
            End If

            AreAllReadersConnected()

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ErrorMsg, "Exception in SysMgr.Handle_mRFIDCtrl1RFIDConnectionStatusChanged:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub

    'Raised by the control
    Private Sub mRFIDCtrl1_StatusChange(mReaderCtrl As LLRPControl, ByVal RdrStatus As LLRPControl.CtrlState)
        Try
            AppLogger.LogMsg(LogLevel.DebugMsg, "SystemManager.mRFIDCtrl1_StatusChange Reader Status: {0}",
                                 RdrStatus.ToString)
            ' The status is forwarded as Reader1_RFIDStatusChanged for the manager to act on in
            ' Handle_mRFIDCtrl1ReaderStatusChange.
            SendEvent(SysEventCode.Reader1_RFIDStatusChanged, RdrStatus)

            If RdrStatus = LLRPControl.CtrlState.Idle Then
                If App.Configuration.Reader1_IO_Enabled Then
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ErrorMsg, "Exception in SysMgr.mRFIDCtrl1_StatusChange:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub

    Protected Sub Handle_mRFIDCtrl1ReaderStatusChange(ByVal RFIDReaderCtrlState As LLRPControl.CtrlState)
        Try
            RaiseEvent SysMgr_RFID1_StatusChange(mRFIDCtrl1, RFIDReaderCtrlState)

            ' The live connection state is read from the control, so a status change that arrives
            ' while the reader is disconnected skips the idle handling below.
            Dim ReaderIsConnected = mRFIDCtrl1.IsConnected
            RFIDCtrlState1 = RFIDReaderCtrlState

            If ReaderIsConnected Then
                Select Case RFIDReaderCtrlState
                    Case LLRPControl.CtrlState.Idle
                        ' This call is made for its side effect: it resets mAllReaderIdle once all
                        ' five readers are idle, which is the reset that
                        ' mRFIDCtrl_All_DisableReads waits on.
                        Check_AllReadersIdle()
                        If mCurState = SysState.Startup Then
                        End If
                    Case LLRPControl.CtrlState.Initializing
                        AppLogger.LogMsg(LogLevel.DebugMsg, "SystemManager.Handle_mRFIDCtrl1ReaderStatusChange Start REaderStartupExpire ")
                End Select
            End If


            'Core and all readers are connected - start system
            If ReaderIsConnected AndAlso RFIDReaderCtrlState = LLRPControl.CtrlState.Idle AndAlso mCoreCtrl Is Nothing AndAlso Not mCoreAuthenticated Then
                StartupCoreWithLicensedReader()
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ErrorMsg, "Exception in SysMgr.Handle_mRFIDCtrl1ReaderStatusChange:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub

    'Startup Timeout occured
    Private Sub Reader1_StartupExpire(state As Object)
        Try
            ' A reader that never got a control, or is still not connected at the deadline, is
            ' marked with mReader1CanError and reported as Reader1_StartupTimerExpired.
            If mRFIDCtrl1 Is Nothing OrElse Not mRFIDCtrl1.IsConnected Then
                mReader1CanError = True
                AppLogger.LogMsg(LogLevel.ErrorMsg, "Failed To Connect To Reader 1 (" & App.Configuration.Impinj_Reader_Address1 & "), SystemManager.Reader1_StartupExpire ")
                SendEvent(SysEventCode.Reader1_StartupTimerExpired, Nothing)
            Else
                ' A reader that connected late only has its deadline timer disarmed here.
                mReaderStartupTimer1.Change(Timeout.Infinite, Timeout.Infinite)
            End If
        Catch ex As Exception
            ' The unconditional logger is used here so the failure is recorded whatever the
            ' configured log level.
            AppLogger.LogMsgUncond(LogLevel.ErrorMsg, "Exception in SysMgr.Reader1_StartupExpire:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub
    Private Sub mRFIDCtrl1_RFIDTagsObserved(ByVal sender As Object, ByVal TagList As ArrayList)
        Try
            ' In ReaderFault, each tag batch refreshes the connected flag from the control,
            ' because tags arriving show the reader is working again.
            If mCurState = SysState.ReaderFault Then mRFIDCtrl1_isConnected = mRFIDCtrl1.IsConnected
            ' While the system is paused, tags are neither logged nor added to mTagMgrReader1, so
            ' the same tags count as new after the pause ends.
            If Not mSystemPaused Then
                Dim curZenvilixTagID As Zenvilix128 = Nothing
                If TagList.Count > 0 Then
                    ' create list of observations to add to the database some are commanded by the tunnel entry, some by the IO trigger
                    For Each newTag As LLRPControl.TagActivity In TagList
                        ' Duplicates are keyed on the serialized TID, not the EPC. While mCoreCtrl
                        ' is Nothing, tags are dropped without being recorded in the tag list.
                        If mCoreCtrl IsNot Nothing AndAlso Not mTagMgrReader1.isTagInList(newTag.SerializedTIDString) Then   'check if in active tag list first 
                            ' The list check is followed by AddTag because another reader may have
                            ' added the same TID in between; only a New result goes on to logging.
                            If mTagMgrReader1.AddTag(newTag.SerializedTIDString) = TagManager.TagStatus.New Then  ' check in case two readers read tag simulataneously meaning it would be in the early session array)
                                ' Create tag structure and check to make sure it is valid and transform it to our tag standard
                                Try
                                    ' The conversion result is assigned on every tag, and a throw
                                    ' sets it to Nothing, so a value from an earlier tag in the
                                    ' batch is never reused.
                                    curZenvilixTagID = Zenvilix128.TryConvertTagHexToZenvilix128(newTag.EPCTag.GetHexStringFull)
                                Catch ex As Exception
                                    curZenvilixTagID = Nothing
                                End Try
                                ' A tag with an empty EPC gets no observation, but its TID is
                                ' already in mTagMgrReader1, so later reads of it are skipped as
                                ' well.
                                If newTag.EPCTag.GetHexStringFull <> "" Then
                                    Dim curObs As Observation = Nothing
                                    AppLogger.LogMsg(LogLevel.DebugMsg, "SysMgr.mRFIDCtrl1_RFIDTagsObserved at Reader 1, EPC: {0}, Ant: {1},  RSSI: {2}",
                                        newTag.EPCTag.GetHexStringFull, newTag.Antenna.ToString, newTag.RSSI.ToString)
                                    ' If the EPC could not be turned into a Zenvilix128, the raw
                                    ' EPC hex is recorded with id type 0 and unit id 0.
                                    If Not (curZenvilixTagID Is Nothing) Then
                                        curObs = New Observation(Now, curZenvilixTagID.GetHexStringFull, newTag.SerializedTIDString,
                                                                                           App.Configuration.StationName, newTag.Antenna, Observation.ObservationType.NearField, Nothing, 0, CStr(newTag.RSSI),
                                                                                           App.Configuration.Reader1_PortalName, 0, curZenvilixTagID.IdType, curZenvilixTagID.UnitId, "")
                                    Else
                                        curObs = New Observation(Now, newTag.EPCTag.GetHexStringFull, newTag.SerializedTIDString,
                                                                                           App.Configuration.StationName, newTag.Antenna, Observation.ObservationType.NearField, Nothing, 0, CStr(newTag.RSSI),
                                                                                           App.Configuration.Reader1_PortalName, 0, 0, 0, "")
                                    End If
                                    ' A rejected observation is only logged at debug level. It is
                                    ' not retried, and the tag stays in the list as already seen.
                                    If Not mCoreCtrl.LogObservation(curObs) Then
                                        AppLogger.LogMsg(LogLevel.DebugMsg, "SysMgr.mRFIDCtrl1_RFIDTagsObserved Failed To Log Observation For Tag: {0}",
                                            newTag.EPCTag.GetHexStringFull)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ErrorMsg, "Exception in SysMgr.mRFIDCtrl1_RFIDTagsObserved:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub

    ' sensor triggering, new way of detecting vehicles
    ' IO is being handled at the core layer for zenvilix RFID system. It should be event driven and NOT polling
    Private Sub mRFIDCtrl1_InputChanged(ByVal Port As Integer, ByVal newState As Integer)
        Try
            ' Only port 1 starts reads; other ports have no effect here.
            Select Case Port
                Case 1
                    If newState = -1 Then
                        AppLogger.LogMsg(LogLevel.DebugMsg, "Reader 1 Sensor Triggered")
                        ' start read until reader is finished
                        mReaderScanTimer1.Stop()
                        mRFIDCtrl1.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                        mReaderScanTimer1.Start()
                        ' right now... because we don't know exactly in speed and length of time truck is within the portal. Maybe in the future. We should enable reads based on the IO trigger
                    End If
                Case 2
            End Select
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.ErrorMsg, "Exception in SysMgr.mRFIDCtrl1_InputChanged:  Error: {0}", ex.Message & vbNewLine & ex.ToString)
        End Try
    End Sub

#End Region

End Class
