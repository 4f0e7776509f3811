' Part of clsSystemManager that runs the manager's state machine: it takes queued SysEvent items,
' handles each according to the current SysState, and performs state changes with exit and entry
' actions. ProcessEvent dispatches on mCurState and then on the event code, passing connection,
' status, core and input changes to their handlers and caching each reader's last status. A
' transition happens in one of two ways. ChangeState only records mStateChangeReq, which
' ProcessEvent performs after its dispatch; HandleInitializeEvent calls PerformStateChange at
' once. While a request is pending, ProcessEvent uses a smaller handling path and raises
' EventProcessed instead of dispatching by state.
Imports System.ServiceModel.Discovery
Imports RenleTro
Imports RenleTro.Configuration
Imports RenleTro.Logger
Imports RenleTro.MicroIO
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.Threading
Imports RenleTro.Utility

Partial Public Class clsSystemManager
    Inherits ThreadManager

#Region "State Machine Variables"

#End Region


    ''' <summary>
    ''' Handles one event. The normal path runs only when no state change is pending. Otherwise the
    ''' event goes to the smaller path below, and the pending change is performed at the end in both
    ''' cases. Ev must not be Nothing on the normal path, because reading Ev.EventCode throws and
    ''' the Catch then only logs it. Any exception jumps past the final step, so a pending request
    ''' stays in place until a later call.
    ''' </summary>
    Private Sub ProcessEvent(Ev As SysEvent)
        ' A Static local in an instance method belongs to each manager instance, so the lock
        ' orders concurrent ProcessEvent calls on the same manager. It covers only the state
        ' dispatch; the pending-request path and the final state change run outside it.
        Static syncObj As New Object

        Try
            If mStateChangeReq Is Nothing Then

                ' Any error left by an earlier event is cleared, so mEventError only reflects what
                ' SetEventError records while this event is handled.
                mEventError = Nothing

                SyncLock syncObj

                    ' Each state lists the event codes it reacts to; any code not listed under the
                    ' current state is dropped without logging or raising anything.
                    Select Case mCurState
                        ' In Startup every event, whatever its code, re-checks readiness after its
                        ' own handling. Example: core authentication arrives while reader 1 is
                        ' still disconnected, so the check fails and the state stays Startup; a
                        ' later reader 1 connection event finds both true and the state moves to
                        ' Idle.
                        Case SysState.Startup
                            Select Case Ev.EventCode
                                Case SysEventCode.IOStatusChanged
                                    ' Passes the cached flag mG400_IOCtrl_isConnected, not event
                                    ' data, so subscribers get the value the field holds when the
                                    ' event is processed rather than when it was queued.
                                    RaiseEvent mG400_IOCtrlConnectionStatusChanged(Me, mG400_IOCtrl_isConnected)
                                Case SysEventCode.Reader1_RFIDConnectionStatusChanged
                                    ' The connection handlers also get the cached per-reader flag
                                    ' rather than Ev.Data, so several queued changes for one
                                    ' reader all report its latest value.
                                    Handle_mRFIDCtrl1RFIDConnectionStatusChanged(mRFIDCtrl1_isConnected)
                                Case SysEventCode.Reader1_RFIDStatusChanged
                                    ' Ev.Data carries the new reader state. It is stored in
                                    ' RFIDCtrlState1 before the handler runs, so the field keeps
                                    ' the last state reported on this path.
                                    RFIDCtrlState1 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl1ReaderStatusChange(RFIDCtrlState1)
                                Case SysEventCode.Reader2_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl2RFIDConnectionStatusChanged(mRFIDCtrl2_isConnected)
                                Case SysEventCode.Reader2_RFIDStatusChanged
                                    RFIDCtrlState2 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl2ReaderStatusChange(RFIDCtrlState2)
                                Case SysEventCode.Reader3_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl3RFIDConnectionStatusChanged(mRFIDCtrl3_isConnected)
                                Case SysEventCode.Reader3_RFIDStatusChanged
                                    RFIDCtrlState3 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl3ReaderStatusChange(RFIDCtrlState3)
                                Case SysEventCode.Reader4_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl4RFIDConnectionStatusChanged(mRFIDCtrl4_isConnected)
                                Case SysEventCode.Reader4_RFIDStatusChanged
                                    RFIDCtrlState4 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl4ReaderStatusChange(RFIDCtrlState4)
                                Case SysEventCode.Reader5_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl5RFIDConnectionStatusChanged(mRFIDCtrl5_isConnected)
                                Case SysEventCode.Reader5_RFIDStatusChanged
                                    RFIDCtrlState5 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl5ReaderStatusChange(RFIDCtrlState5)
                                Case SysEventCode.CoreAuthenticationChanged
                                    Handle_mCoreCtrl_AuthenticationChanged(mCoreAuthenticated)
                                Case SysEventCode.CoreConnectionChanged
                                    ' For core connection events the value comes from Ev.Data
                                    ' through CBool, so a Nothing payload is read as False
                                    ' (disconnected).
                                    Handle_mCoreCtrl_ConnectionStatusChanged(CBool(Ev.Data))
                            End Select

                            ' Runs after the status handlers, so the readiness check sees any
                            ' flags they have just updated. It may move the state to Idle
                            ' immediately, inside the lock.
                            HandleInitializeEvent()

                            ' Input changes are handled after the readiness check. If that check
                            ' has just entered Idle, HandleInputChange runs with mCurState already
                            ' set to Idle.
                            Select Case Ev.EventCode
                                Case SysEventCode.InputChanged
                                    HandleInputChange(CType(Ev.Data, InputChange))
                            End Select

                        Case SysState.Idle
                            Select Case Ev.EventCode
                                ' These codes are accepted in Idle but take no action here; the
                                ' empty cases behave the same as codes that are not listed.
                                Case SysEventCode.SysEventFailed

                                Case SysEventCode.Reader1_StartupTimerExpired

                                Case SysEventCode.Reader1_TagRead

                                Case SysEventCode.Reader1_ReaderSettingsChanged

                                Case SysEventCode.Reader2_StartupTimerExpired

                                Case SysEventCode.Reader3_TagRead

                                Case SysEventCode.Reader3_ReaderSettingsChanged

                                Case SysEventCode.Reader4_StartupTimerExpired

                                Case SysEventCode.Reader5_TagRead

                                Case SysEventCode.Reader5_ReaderSettingsChanged

                                Case SysEventCode.Finished

                                Case SysEventCode.IOStatusChanged
                                    RaiseEvent mG400_IOCtrlConnectionStatusChanged(Me, mG400_IOCtrl_isConnected)
                                Case SysEventCode.Reader1_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl1RFIDConnectionStatusChanged(mRFIDCtrl1_isConnected)
                                Case SysEventCode.Reader1_RFIDStatusChanged
                                    RFIDCtrlState1 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl1ReaderStatusChange(RFIDCtrlState1)
                                Case SysEventCode.Reader2_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl2RFIDConnectionStatusChanged(mRFIDCtrl2_isConnected)
                                Case SysEventCode.Reader2_RFIDStatusChanged
                                    RFIDCtrlState2 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl2ReaderStatusChange(RFIDCtrlState2)
                                Case SysEventCode.Reader3_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl3RFIDConnectionStatusChanged(mRFIDCtrl3_isConnected)
                                Case SysEventCode.Reader3_RFIDStatusChanged
                                    RFIDCtrlState3 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl3ReaderStatusChange(RFIDCtrlState3)
                                Case SysEventCode.Reader4_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl4RFIDConnectionStatusChanged(mRFIDCtrl4_isConnected)
                                Case SysEventCode.Reader4_RFIDStatusChanged
                                    RFIDCtrlState4 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl4ReaderStatusChange(RFIDCtrlState4)
                                Case SysEventCode.Reader5_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl5RFIDConnectionStatusChanged(mRFIDCtrl5_isConnected)
                                Case SysEventCode.Reader5_RFIDStatusChanged
                                    RFIDCtrlState5 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl5ReaderStatusChange(RFIDCtrlState5)
                                ' Apart from Startup, Idle is the only state whose dispatch passes
                                ' InputChanged to HandleInputChange; the other states drop input
                                ' changes.
                                Case SysEventCode.InputChanged
                                    HandleInputChange(CType(Ev.Data, InputChange))
                                Case SysEventCode.CoreConnectionChanged
                                    Handle_mCoreCtrl_ConnectionStatusChanged(CBool(Ev.Data))
                                Case SysEventCode.CoreAuthenticationChanged
                                    Handle_mCoreCtrl_AuthenticationChanged(mCoreAuthenticated)
                            End Select

                        ' Paused, Failed, Fault and ReaderFault handle the same set of events: the
                        ' I/O connection, core connection and authentication, and readers 1 to 3.
                        ' Events from readers 4 and 5 are dropped in these states.
                        Case SysState.Paused
                            Select Case Ev.EventCode
                                Case SysEventCode.IOStatusChanged
                                    RaiseEvent mG400_IOCtrlConnectionStatusChanged(Me, mG400_IOCtrl_isConnected)
                                Case SysEventCode.Reader1_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl1RFIDConnectionStatusChanged(mRFIDCtrl1_isConnected)
                                Case SysEventCode.Reader1_RFIDStatusChanged
                                    RFIDCtrlState1 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl1ReaderStatusChange(RFIDCtrlState1)
                                Case SysEventCode.Reader2_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl2RFIDConnectionStatusChanged(mRFIDCtrl2_isConnected)
                                Case SysEventCode.Reader2_RFIDStatusChanged
                                    RFIDCtrlState2 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl2ReaderStatusChange(RFIDCtrlState2)
                                Case SysEventCode.Reader3_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl3RFIDConnectionStatusChanged(mRFIDCtrl3_isConnected)
                                Case SysEventCode.Reader3_RFIDStatusChanged
                                    RFIDCtrlState3 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl3ReaderStatusChange(RFIDCtrlState3)
                                Case SysEventCode.CoreConnectionChanged
                                    Handle_mCoreCtrl_ConnectionStatusChanged(CBool(Ev.Data))
                                Case SysEventCode.CoreAuthenticationChanged
                                    Handle_mCoreCtrl_AuthenticationChanged(mCoreAuthenticated)
                            End Select

                        Case SysState.Failed
                            Select Case Ev.EventCode
                                Case SysEventCode.IOStatusChanged
                                    RaiseEvent mG400_IOCtrlConnectionStatusChanged(Me, mG400_IOCtrl_isConnected)
                                Case SysEventCode.Reader1_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl1RFIDConnectionStatusChanged(mRFIDCtrl1_isConnected)
                                Case SysEventCode.Reader1_RFIDStatusChanged
                                    RFIDCtrlState1 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl1ReaderStatusChange(RFIDCtrlState1)
                                Case SysEventCode.Reader2_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl2RFIDConnectionStatusChanged(mRFIDCtrl2_isConnected)
                                Case SysEventCode.Reader2_RFIDStatusChanged
                                    RFIDCtrlState2 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl2ReaderStatusChange(RFIDCtrlState2)
                                Case SysEventCode.Reader3_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl3RFIDConnectionStatusChanged(mRFIDCtrl3_isConnected)
                                Case SysEventCode.Reader3_RFIDStatusChanged
                                    RFIDCtrlState3 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl3ReaderStatusChange(RFIDCtrlState3)
                                Case SysEventCode.CoreConnectionChanged
                                    Handle_mCoreCtrl_ConnectionStatusChanged(CBool(Ev.Data))
                                Case SysEventCode.CoreAuthenticationChanged
                                    Handle_mCoreCtrl_AuthenticationChanged(mCoreAuthenticated)
                            End Select

                        Case SysState.Fault
                            Select Case Ev.EventCode
                                Case SysEventCode.IOStatusChanged
                                    RaiseEvent mG400_IOCtrlConnectionStatusChanged(Me, mG400_IOCtrl_isConnected)
                                Case SysEventCode.Reader1_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl1RFIDConnectionStatusChanged(mRFIDCtrl1_isConnected)
                                Case SysEventCode.Reader1_RFIDStatusChanged
                                    RFIDCtrlState1 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl1ReaderStatusChange(RFIDCtrlState1)
                                Case SysEventCode.Reader2_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl2RFIDConnectionStatusChanged(mRFIDCtrl2_isConnected)
                                Case SysEventCode.Reader2_RFIDStatusChanged
                                    RFIDCtrlState2 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl2ReaderStatusChange(RFIDCtrlState2)
                                Case SysEventCode.Reader3_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl3RFIDConnectionStatusChanged(mRFIDCtrl3_isConnected)
                                Case SysEventCode.Reader3_RFIDStatusChanged
                                    RFIDCtrlState3 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl3ReaderStatusChange(RFIDCtrlState3)
                                Case SysEventCode.CoreConnectionChanged
                                    Handle_mCoreCtrl_ConnectionStatusChanged(CBool(Ev.Data))
                                Case SysEventCode.CoreAuthenticationChanged
                                    Handle_mCoreCtrl_AuthenticationChanged(mCoreAuthenticated)
                            End Select

                        Case SysState.ReaderFault
                            Select Case Ev.EventCode
                                Case SysEventCode.IOStatusChanged
                                    RaiseEvent mG400_IOCtrlConnectionStatusChanged(Me, mG400_IOCtrl_isConnected)
                                Case SysEventCode.Reader1_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl1RFIDConnectionStatusChanged(mRFIDCtrl1_isConnected)
                                Case SysEventCode.Reader1_RFIDStatusChanged
                                    RFIDCtrlState1 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl1ReaderStatusChange(RFIDCtrlState1)
                                Case SysEventCode.Reader2_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl2RFIDConnectionStatusChanged(mRFIDCtrl2_isConnected)
                                Case SysEventCode.Reader2_RFIDStatusChanged
                                    RFIDCtrlState2 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl2ReaderStatusChange(RFIDCtrlState2)
                                Case SysEventCode.Reader3_RFIDConnectionStatusChanged
                                    Handle_mRFIDCtrl3RFIDConnectionStatusChanged(mRFIDCtrl3_isConnected)
                                Case SysEventCode.Reader3_RFIDStatusChanged
                                    RFIDCtrlState3 = CType(Ev.Data, LLRPControl.CtrlState)
                                    Handle_mRFIDCtrl3ReaderStatusChange(RFIDCtrlState3)
                                Case SysEventCode.CoreConnectionChanged
                                    Handle_mCoreCtrl_ConnectionStatusChanged(CBool(Ev.Data))
                                Case SysEventCode.CoreAuthenticationChanged
                                    Handle_mCoreCtrl_AuthenticationChanged(mCoreAuthenticated)
                            End Select

                    End Select

                End SyncLock

            ElseIf Ev IsNot Nothing Then

                ' A state change is pending. Only this smaller set is handled: the cached
                ' RFIDCtrlState fields are not updated, and for connection changes only reader 1
                ' is handled.
                Select Case Ev.EventCode
                    Case SysEventCode.IOStatusChanged
                        ' Unlike the state dispatch, this path reads IsConnected from the
                        ' controller directly instead of the cached mG400_IOCtrl_isConnected flag.
                        RaiseEvent mG400_IOCtrlConnectionStatusChanged(Me, mG400_IOCtrl.IsConnected)
                    Case SysEventCode.CoreAuthenticationChanged
                        Handle_mCoreCtrl_AuthenticationChanged(mCoreAuthenticated)
                    Case SysEventCode.Reader1_RFIDConnectionStatusChanged
                        Handle_mRFIDCtrl1RFIDConnectionStatusChanged(mRFIDCtrl1_isConnected)
                    Case SysEventCode.Reader1_RFIDStatusChanged
                        Handle_mRFIDCtrl1ReaderStatusChange(CType(Ev.Data, LLRPControl.CtrlState))
                    Case SysEventCode.Reader2_RFIDStatusChanged
                        Handle_mRFIDCtrl2ReaderStatusChange(CType(Ev.Data, LLRPControl.CtrlState))
                    Case SysEventCode.Reader3_RFIDStatusChanged
                        Handle_mRFIDCtrl3ReaderStatusChange(CType(Ev.Data, LLRPControl.CtrlState))
                    Case SysEventCode.Reader4_RFIDStatusChanged
                        Handle_mRFIDCtrl4ReaderStatusChange(CType(Ev.Data, LLRPControl.CtrlState))
                    Case SysEventCode.Reader5_RFIDStatusChanged
                        Handle_mRFIDCtrl5ReaderStatusChange(CType(Ev.Data, LLRPControl.CtrlState))
                    Case SysEventCode.CoreConnectionChanged
                        Handle_mCoreCtrl_ConnectionStatusChanged(CBool(Ev.Data))
                End Select

                ' EventProcessed is raised only on this path. It carries mCurState before the
                ' pending change is performed, so subscribers see the state being left.
                RaiseEvent EventProcessed(Me, mCurState, Ev)

            End If

            ' The request is cleared before the change is performed. A request set during the
            ' exit or entry actions, such as Paused's exit request, waits for the next event.
            If mStateChangeReq IsNot Nothing Then
                ' The request is copied to a local before the field is cleared, because the exit
                ' action called by PerformStateChange may store a new request in mStateChangeReq.
                Dim Req As StateChangeRequest = mStateChangeReq
                mStateChangeReq = Nothing
                PerformStateChange(Req.NewState)
            End If

        Catch ex As Exception
            ' Logs the message followed by the full exception text, including the stack trace. The
            ' event is then lost and is not retried.
            LogMsg(LogLevel.Error, "SysManager.ProcessEvent: Exception: {0}", ex.Message & vbNewLine &
                                                                            ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Moves to Idle when the core is authenticated and reader 1 is connected. The state of readers
    ''' 2 to 5 and of the I/O controller does not affect this check. It is called for each event in
    ''' Startup and from HandleFaultResetEvent.
    ''' </summary>
    Private Sub HandleInitializeEvent()

        Try
            ' Both operands are plain Boolean fields, so the non-short-circuit And has the same
            ' result as AndAlso.
            If mCoreAuthenticated And mRFIDCtrl1_isConnected Then

                ' mSystemWasReady is only ever set here and never cleared in this file, so it
                ' records that the system has been ready at least once, while mSystemReady follows
                ' the latest check.
                mSystemWasReady = True
                mSystemReady = True

                ' Performs the change immediately instead of through ChangeState. If the state is
                ' already Idle, Idle is exited and entered again and StateChanged is raised with
                ' Idle as both the old and new state.
                PerformStateChange(SysState.Idle)

            Else
                ' mSystemWasReady is left as it is, so a failed check after an earlier success
                ' leaves it True and mSystemReady False.
                mSystemReady = False
            End If

        Catch ex As Exception
            LogMsg(LogLevel.Error, "SysManager.HandleInitializeEvent: Exception: {0}", ex.Message & vbNewLine &
                                                                                    ex.ToString)
        End Try
    End Sub

#Region "State Transition Methods"
    ''' <summary>
    ''' Only records the request; no exit or entry action runs until ProcessEvent performs it after
    ''' the next dispatch. A second call before then replaces the first, so the last requested state
    ''' wins.
    ''' </summary>
    Private Sub ChangeState(NewState As SysState)
        mStateChangeReq = New StateChangeRequest(NewState)
    End Sub

    ''' <summary>
    ''' Stores the format and arguments in a new EventError. HandleUnexpectedEvent reads its Msg,
    ''' and ProcessEvent clears the field at the start of each event on its normal path.
    ''' </summary>
    Private Sub SetEventError(ByVal Format As String, ByVal ParamArray Params() As Object)
        mEventError = New EventError(Format, Params)
    End Sub

    ''' <summary>
    ''' Runs the exit action of the current state, records it as mPrevState, sets the new state,
    ''' runs its entry action and raises StateChanged. Exit and entry have their own Catch blocks,
    ''' so an error in them does not stop the change. An exception from a StateChanged subscriber is
    ''' logged here after the state has already changed.
    ''' </summary>
    Private Sub PerformStateChange(NewState As SysState)
        Try
            Me.ProcessStateExit()   'First process pending state's exit action if any required

            mPrevState = mCurState  'Before changing state save state transitioning from 
            mCurState = NewState    '  then set new state

            Me.ProcessStateEntry()  'Change state

            'Notify Others of State Change
            RaiseEvent StateChanged(Me, mPrevState, mCurState)
        Catch ex As Exception
            LogMsg(LogLevel.Error, "SystemManager: Exception in PerformStateChange: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Entry actions only log the state being entered. ReaderFault has no case here, so entering it
    ''' writes no entry log.
    ''' </summary>
    Private Sub ProcessStateEntry()
        Try
            Select Case mCurState
                Case SysState.Startup
                    LogMsg(LogLevel.Info, "clsSystemManager.ProcessStateEntry:  mCurState={0}",
                           "Startup")

                Case SysState.Idle
                    LogMsg(LogLevel.Info, "clsSystemManager.ProcessStateEntry:  mCurState={0}",
                           "Idle")

                Case SysState.Failed
                    LogMsg(LogLevel.Info, "clsSystemManager.ProcessStateEntry:  mCurState={0}",
                           "Failed")

                Case SysState.Fault
                    LogMsg(LogLevel.Info, "clsSystemManager.ProcessStateEntry:  mCurState={0}",
                           "Fault")

                Case SysState.Paused
                    LogMsg(LogLevel.Info, "clsSystemManager.ProcessStateEntry:  mCurState={0}",
                           "Paused")

            End Select

        Catch ex As Exception
            LogMsg(LogLevel.Error, "SystemManager: Exception in ProcessStateEntry: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs while mCurState still holds the state being left, which is why PerformStateChange calls
    ''' it before assigning the new state.
    ''' </summary>
    Private Sub ProcessStateExit()

        Try
            LogMsg(LogLevel.Info, "SysMgr.ProcessStateExit:  CurState(Exiting)={0}", mCurState.ToString)

            Select Case mCurState
                ' Leaving Paused always leads back to Idle. Example: a change from Paused to Fault
                ' enters Fault, then after the next event ProcessEvent performs the queued Idle
                ' request, so the system settles in Idle.
                Case SysState.Paused
                    ' ChangeState only sets mStateChangeReq. When this exit runs from
                    ' ProcessEvent's final step, that request is performed after the next event.
                    ChangeState(SysState.Idle)
                Case SysState.Startup

                Case SysState.Idle

                Case SysState.Failed

                Case SysState.Fault

            End Select

        Catch ex As Exception
            LogMsg(LogLevel.Error, "SystemManager: Exception in ProcessStateExit: {0}", ex)

        End Try
    End Sub

#End Region

#Region "Event Methods"

    ''' <summary>
    ''' Wraps the code and optional data in a new SysEvent and adds it to mSysEventQueue. Any result
    ''' of TryEnqueue is discarded, so the caller is not told if the queue refuses the event.
    ''' </summary>
    Private Sub SendEvent(EventCode As SysEventCode, Optional Data As Object = Nothing)

        mSysEventQueue.TryEnqueue(New SysEvent(EventCode, Data))

    End Sub

    ''' <summary>
    ''' Adds an already built SysEvent to the same queue; as above, the result of TryEnqueue is
    ''' ignored.
    ''' </summary>
    Private Sub SendEvent(Ev As SysEvent)
        mSysEventQueue.TryEnqueue(Ev)
    End Sub

    ''' <summary>
    ''' Same as SendEvent, but uses mPltReadEventQueue, so these events are kept separate from the
    ''' main system queue.
    ''' </summary>
    Private Sub SendPltReadEvent(EventCode As SysEventCode, Optional Data As Object = Nothing)

        mPltReadEventQueue.TryEnqueue(New SysEvent(EventCode, Data))

    End Sub

    Private Sub SendPltReadEvent(Ev As SysEvent)
        mPltReadEventQueue.TryEnqueue(Ev)
    End Sub


    ''' <summary>
    ''' Records an error for an event that the current state should not receive and reports it
    ''' through EventFailed together with the current state.
    ''' </summary>
    Private Sub HandleUnexpectedEvent(Ev As SysEvent)

        ' Ev is the only format argument, so its string form fills {0} in the message.
        SetEventError("Event was NOT Expected: {0}",
                     Ev)

        ' SetEventError has just assigned the field, so this check passes unless building the
        ' EventError fails.
        If mEventError IsNot Nothing Then
            RaiseEvent EventFailed(Me, mCurState, Ev, mEventError.Msg)
        End If

    End Sub

    ''' <summary>
    ''' After a fault, readiness is checked again only when the I/O controller reports it is
    ''' connected. A successful check moves the system directly to Idle from whatever state it is
    ''' in.
    ''' </summary>
    Private Sub HandleFaultResetEvent()

        If mG400_IOCtrl.IsConnected Then
            HandleInitializeEvent()
        End If

    End Sub


#End Region

End Class
