Imports System.Threading
Imports Zenvilix.ReaderService.clsSystemManager
Imports MELLELIO.CabineTrack.TagStructure
Imports RenleTro.CabineTrack.Zenvilix
Imports RenleTro.CabineTrack.Zenvilix.Core
Imports RenleTro.CabineTrack.Zenvilix.LFID_Reader
Imports RenleTro.CabineTrack.Zenvilix.LFID_Reader.clsLFIDReader
Imports RenleTro.Configuration
Imports RenleTro.Logger
Imports RenleTro.MicroIO.G400
Imports RenleTro.MicroIO.G400.G400_IO
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.Impinj
Imports RenleTro.RFID.Impinj.LLRPControl
Imports RenleTro.Threading


Partial Public Class clsSystemManager
    Inherits RenleTro.Threading.ThreadManager


#Region " Events "

#End Region

#Region " Member Variables - Core "

#End Region

#Region " Member Variables - Impinj Reader "

#End Region

#Region " Core Methods "

    ''' <summary>
    ''' mCoreCtrl is Shared, so restarting from any instance replaces the client for all of them.
    ''' The old client is shut down and given 500 ms before the new one is created.
    ''' </summary>
    Private Sub StartupCoreControl(ByVal SerialNum As String)
        ' mCoreCtrl is the one control that the methods below call, so it is swapped in two steps:
        ' the old one is stopped and cleared, then the new one is built, wired and started.
        Try
            ' On the first call the field is Nothing and this block is skipped; later calls stop
            ' the running control before a second one with the same SerialNum opens its own
            ' session.
            If (mCoreCtrl IsNot Nothing) Then
                mCoreCtrl.Shutdown()
                Thread.Sleep(500)
                mCoreCtrl = Nothing
            End If

            ' If the constructor throws, mCoreCtrl stays Nothing. If Start throws, an unstarted
            ' client remains assigned. In both cases the exception is only logged.
            mCoreCtrl = New CoreClientControl(App.Configuration.CoreEndPointName, SerialNum)
            ' Both handlers are attached before Start, so listeners are already in place for the
            ' first ConnectionStatusChanged and the first AuthenticationChanged. CoreClientControl
            ' raises the first ConnectionStatusChanged on its first connect attempt, whether or
            ' not the Core answered.
            AddHandler mCoreCtrl.ConnectionStatusChanged, AddressOf mCoreCtrl_ConnectionStatusChanged
            AddHandler mCoreCtrl.AuthenticationChanged, AddressOf mCoreCtrl_AuthenticationChanged
            ' Both events are raised from Connect inside the control's ThreadMain, so the two
            ' handlers below run on that control's thread rather than on the caller of this
            ' method.
            mCoreCtrl.Start()

        Catch ex As Exception
            ' The full exception goes to the log and nothing is rethrown, so a caller cannot tell
            ' a failed start from a good one.
            AppLogger.LogMsg(LogLevel.errors, "SystemManager: Exception in SysMgr.StartupCoreControl: {0}",
                             ex)
        End Try

    End Sub

    ''' <summary>
    ''' This handler only records the flag and posts a SysEvent. CoreConnectionStatusChanged itself
    ''' is raised from Handle_mCoreCtrl_ConnectionStatusChanged.
    ''' </summary>
    Private Sub mCoreCtrl_ConnectionStatusChanged(ByVal sender As Object, ByVal IsConnected As Boolean)
        ' Called from SetConnected on the control's thread: once with the result of the first
        ' connect attempt, then only on changes. For example, a session that drops gives True,
        ' then False when the loop finds the client gone, then True after a reconnect. A reconnect
        ' that also fails raises nothing, since the value is still False.
        Try
            AppLogger.LogMsg(LogLevel.track, "SystemManager.mCoreCtrl_ConnectionStatusChanged:  IsConnected: {0}", IsConnected.ToString)

            ' Handle_mCoreCtrl_AuthenticationChanged writes this same field, so its value is
            ' whichever of the two ran last.
            mCoreConnected = IsConnected

            'Raise SysEvent
            SendEvent(SysEventCode.CoreConnectionChanged, IsConnected)

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.errors, "SystemManager: Exception in SysMgr.mCoreCtrl_ConnectionStatusChanged: {0}",
                             ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the flag is passed on; subscribers to CoreConnectionStatusChanged do not receive the
    ''' sender.
    ''' </summary>
    Private Sub Handle_mCoreCtrl_ConnectionStatusChanged(ByVal IsConnected As Boolean)
        Try
            ' Subscribers run one after another on the calling thread; one that throws ends the
            ' call, the rest are skipped, and the exception is logged below.
            RaiseEvent CoreConnectionStatusChanged(IsConnected)
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.errors, "SystemManager: Exception in Handle_mCoreCtrl_ConnectionStatusChanged: {0}",
                                             ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing reply is replaced with a GENERAL_ERROR response, so mCoreAuthResponse is never
    ''' left Nothing by this handler. That response is also treated as an authentication failure.
    ''' </summary>
    Private Sub mCoreCtrl_AuthenticationChanged(ByVal sender As Object, ByVal AuthReply As CoreAuthResponse)
        ' Everything here runs inside the RaiseEvent in CoreClientControl.Connect, so the
        ' control's thread does not check the connection again until this handler returns. The
        ' antenna pass below, with its 100 ms pauses, delays that check.
        Try
            ' CoreClientControl passes Nothing when AuthenticateStation threw or returned nothing.
            ' When it threw, the control has already aborted the client, so the next loop pass
            ' reconnects and signs in again.
            If (AuthReply Is Nothing) Then
                AuthReply = New CoreAuthResponse(ErrorCode.GENERAL_ERROR, "No Response from Core.")
            End If
            ' This holds the latest reply, good or bad, so a refused sign-in after a reconnect
            ' replaces an earlier accepted one.
            mCoreAuthResponse = AuthReply
            ' Authenticated exactly when the reply carries no error.
            mCoreAuthenticated = Not (AuthReply.IsError)

            AppLogger.LogMsg(LogLevel.track, "SysMgr.mCoreCtrl_AuthenticationChanged   mCoreAuthenticated: {0}", mCoreAuthenticated.ToString)

            ' On failure, red is set directly here because AreAllReadersConnected only touches the
            ' lights while authenticated.
            If (mCoreAuthenticated = False) Then
                'clear all lights, turn on red
                If (mG400_IOCtrl IsNot Nothing) Then
                    ' Amber and green are switched off before red is switched on, so green and red
                    ' are never lit together during the change.
                    mG400_IOCtrl.SetSLAmber(False)
                    mG400_IOCtrl.SetSLGreen(False)
                    mG400_IOCtrl.SetSLRed(True)
                End If

                ' This runs before the failure is announced, so CoreAuthenticationChanged
                ' subscribers and the SysEvent see False only after it returns.
                StartupCoreWithLicensedReader()
                ' Subscribers get only the Boolean; the full reply, including ErrCode and ErrMsg,
                ' stays in mCoreAuthResponse.
                RaiseEvent CoreAuthenticationChanged(Me, mCoreAuthenticated)

                'Raise SysEvent
                SendEvent(SysEventCode.CoreAuthenticationChanged, mCoreAuthenticated)
            ElseIf (mCoreAuthenticated = True) Then
                'check if all readers are connected
                AreAllReadersConnected()

                'configure Antenna if configured data is available
                If (mCoreDataReceived = False) Then
                    ' Calling back into mCoreCtrl from inside its own event works because Connect
                    ' stores the new client before it raises AuthenticationChanged. If
                    ' GetAntennaListByStation fails with anything other than a FaultException, the
                    ' control aborts that client, and the loop reconnects after this handler
                    ' returns.
                    SetAllReader_AntennaConfiguration()
                    ' The latch is set even when the configuration pass failed, because
                    ' SetAllReader_AntennaConfiguration logs its own exceptions and never
                    ' rethrows. After the first successful authentication, later ones never
                    ' reapply antenna settings unless mCoreDataReceived is cleared.
                    mCoreDataReceived = True
                End If
                ' This follows the light update and, the first time, the antenna pass, so
                ' subscribers hear of success only after both have returned.
                RaiseEvent CoreAuthenticationChanged(Me, mCoreAuthenticated)

                'Raise SysEvent
                SendEvent(SysEventCode.CoreAuthenticationChanged, mCoreAuthenticated)

                AppLogger.LogMsg(LogLevel.track, "SysMgr.mCoreCtrl_AuthenticationChanged")
            End If

        Catch ex As Exception
            ' Any exception, from a subscriber or from the light control, ends the handler here,
            ' and the events of that branch not yet raised are skipped.
            AppLogger.LogMsg(LogLevel.errors, "SystemManager: Exception in SysMgr.mCoreCtrl_AuthenticationChanged: {0}",
                             ex)
        End Try
    End Sub

    ''' <summary>
    ''' This copies an authentication result into mCoreConnected, the field the connection handler
    ''' also sets. For example, a connect reported True followed by a refused sign-in passed here
    ''' would leave the field False.
    ''' </summary>
    Private Sub Handle_mCoreCtrl_AuthenticationChanged(ByVal CoreAuthenticated As Boolean)
        AppLogger.LogMsg(LogLevel.track, "SystemManager.Handle_mCoreCtrl_AuthenticationChanged:  CoreAuthenticated: {0}",
                         CoreAuthenticated.ToString)
        mCoreConnected = CoreAuthenticated
    End Sub

    ''' <summary>
    ''' Returns True only when the client is connected, the server list is non-empty, and both the
    ''' delete and the insert succeed. A Nothing or empty list leaves the local table untouched.
    ''' </summary>
    Private Function AntennaMaster_UpdateLocalDB() As Boolean
        Dim ret As Boolean = False
        Dim ErrMsg As String = String.Empty
        Dim AntennaMstr As List(Of AntennaMaster) = Nothing
        Try
            ' Start and End bracket the work; when an exception is thrown, the Catch logs its own
            ' line and End is not logged.
            AppLogger.LogMsg(LogLevel.track, "SysMgr.AntennaMaster_UpdateLocalDB - Start")

            ' A Nothing mCoreCtrl throws here, and the Catch turns that into a False return.
            If (mCoreCtrl.IsConnected) Then
                ' CoreClientControl returns Nothing when it has no client, on a fault and on other
                ' errors, and on other errors it also aborts the client. Each of these takes the
                ' Nothing branch and leaves the local table as it was.
                AntennaMstr = mCoreCtrl.GetAntennaListByStation(App.Configuration.StationName)
                If AntennaMstr IsNot Nothing Then
                    If AntennaMstr.Count > 0 Then
                        AppLogger.LogMsg(LogLevel.track, "SystemManager.AntennaMaster_UpdateLocalDB:  AntennaMstr Count: {0}", AntennaMstr.Count.ToString)
                        ' The delete and insert are separate calls. If the insert fails after the
                        ' delete succeeded, the local table is left empty and False is returned.
                        If DBManagerLocal._AntennaMaster_DeleteAll(ErrMsg) Then
                            ' The full server list is passed in one call, with no filter on portal
                            ' or antenna number such as the one SetAllReader_AntennaConfiguration
                            ' applies.
                            If DBManagerLocal._AntennaMaster_Insert(AntennaMstr, ErrMsg) Then
                                ret = True
                            End If
                        End If
                    End If
                End If

            End If
            ' The end marker is logged on every path that does not throw, whether or not the table
            ' was replaced.
            AppLogger.LogMsg(LogLevel.track, "SysMgr.AntennaMaster_UpdateLocalDB - End")

        Catch ex As Exception
            ' ret can already be True if the exception comes after the insert, for example from
            ' the end log; resetting it makes every exception path return False.
            ret = False
            AppLogger.LogMsg(LogLevel.errors, "SystemManager: Exception in SysMgr.AntennaMaster_UpdateLocalDB: {0}",
                                ex.Message & vbCrLf & ex.ToString)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Stops reads on every enabled, running reader, then pulls the station's antenna list from the
    ''' server and applies each entry to its reader. Finally it restarts reads on readers without IO
    ''' enabled. This blocks the calling thread for 100 ms per applied entry.
    ''' </summary>
    Private Sub SetAllReader_AntennaConfiguration()

        Try
            AppLogger.LogMsg(LogLevel.track, "Setting Antenna Config For All Enabled Readers")

            'Stop Reads
            If (App.Configuration.Reader1_Enabled = True) And (mRFIDCtrl1 IsNot Nothing) AndAlso (Me.mRFIDCtrl1.IsRunning) Then
                ' Only running readers are stopped here; an enabled reader that is not running is
                ' left alone, yet it can still be started at the end, where the test is different.
                Me.mRFIDCtrl1.DisableRead()
            End If

            ' Readers 2 to 5 follow the same test with their own flag and control.
            If (App.Configuration.Reader2_Enabled = True) And (mRFIDCtrl2 IsNot Nothing) AndAlso (Me.mRFIDCtrl2.IsRunning) Then
                Me.mRFIDCtrl2.DisableRead()
            End If

            If (App.Configuration.Reader3_Enabled = True) And (mRFIDCtrl3 IsNot Nothing) AndAlso (Me.mRFIDCtrl3.IsRunning) Then
                Me.mRFIDCtrl3.DisableRead()
            End If

            If (App.Configuration.Reader4_Enabled = True) And (mRFIDCtrl4 IsNot Nothing) AndAlso (Me.mRFIDCtrl4.IsRunning) Then
                Me.mRFIDCtrl4.DisableRead()
            End If

            If (App.Configuration.Reader5_Enabled = True) And (mRFIDCtrl5 IsNot Nothing) AndAlso (Me.mRFIDCtrl5.IsRunning) Then
                Me.mRFIDCtrl5.DisableRead()
            End If

            ' This replaces mAntennaList with the server's current list on every pass. A Nothing
            ' mCoreCtrl throws here and ends the pass with reads still stopped.
            mAntennaList = mCoreCtrl.GetAntennaListByStation(App.Configuration.StationName)

            ' When the server returns Nothing or an empty list, no antenna is set, but the readers
            ' stopped above are still restarted and the event at the end is raised.
            If ((mAntennaList IsNot Nothing) AndAlso (mAntennaList.Count > 0)) Then
                ' Each entry is matched by PortalName against the configured portal of readers 1
                ' to 5, in that order, and the first match wins. So when two enabled readers share
                ' a portal name, only the lower-numbered one is configured. An entry whose portal
                ' matches no enabled reader with a control is skipped without any pause.
                For Each AntennaMstr As AntennaMaster In mAntennaList
                    'Loop thru antennas and configure
                    If (AntennaMstr.PortalName = App.Configuration.Reader1_PortalName) And (App.Configuration.Reader1_Enabled) And (mRFIDCtrl1 IsNot Nothing) Then

                        ' This line is logged before the AntennaID is examined, so it appears even
                        ' for entries whose port is then not set.
                        AppLogger.LogMsg(LogLevel.track, "Setting Reader 1 Antenna Config For Portal: " & AntennaMstr.PortalName)

                        ' Only antenna ports 1 to 4 are applied. Any other AntennaID is logged and
                        ' skipped, and the sleep below still follows.
                        Select Case AntennaMstr.AntennaID
                            Case 1
                                ' The server's Enabled, TxPower and RxSensitivity go to the reader
                                ' as sent; this code checks no range, so any limit is left to
                                ' SetAntennaConfiguration.
                                Me.mRFIDCtrl1.SetAntennaConfiguration(1, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                ' Each applied port is logged with its three values, so the log
                                ' shows what was sent to the reader for that entry.
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 1 Ant 1  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case 2
                                Me.mRFIDCtrl1.SetAntennaConfiguration(2, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 1 Ant 2  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case 3
                                Me.mRFIDCtrl1.SetAntennaConfiguration(3, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 1 Ant 3  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case 4
                                Me.mRFIDCtrl1.SetAntennaConfiguration(4, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 1 Ant 4  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case Else
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Failed To Set Antenna Config For Reader 1.  Portal Name: {0}, AntennaID : {1};  Enabled: {2}",
                                                       AntennaMstr.PortalName, AntennaMstr.AntennaID, AntennaMstr.Enabled.ToString)
                        End Select
                        ' The 100 ms pause follows every matched entry. For example, 12 matched
                        ' entries hold this thread for about 1.2 s.
                        Call Thread.Sleep(WAKEUP_INTERVAL_MS)

                    ElseIf (AntennaMstr.PortalName = App.Configuration.Reader2_PortalName) And (App.Configuration.Reader2_Enabled) And (mRFIDCtrl2 IsNot Nothing) Then

                        ' Reader 2 uses the same port mapping as reader 1 and is reached only when
                        ' the entry's portal is not reader 1's, or reader 1 is disabled or has no
                        ' control.
                        AppLogger.LogMsg(LogLevel.track, "Setting Reader 2 Antenna Config For Portal: " & AntennaMstr.PortalName)

                        Select Case AntennaMstr.AntennaID
                            Case 1
                                ' Port numbers match AntennaID one to one, as for reader 1: an
                                ' entry with AntennaID 3 sets port 3.
                                Me.mRFIDCtrl2.SetAntennaConfiguration(1, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 2 Ant 1  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case 2
                                Me.mRFIDCtrl2.SetAntennaConfiguration(2, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 2 Ant 2  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case 3
                                Me.mRFIDCtrl2.SetAntennaConfiguration(3, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 2 Ant 3  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case 4
                                Me.mRFIDCtrl2.SetAntennaConfiguration(4, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 2 Ant 4  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case Else
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Failed To Set Antenna Config For Reader 2.  Portal Name: {0}, AntennaID : {1};  Enabled: {2}",
                                                       AntennaMstr.PortalName, AntennaMstr.AntennaID, AntennaMstr.Enabled.ToString)
                        End Select
                        Call Thread.Sleep(WAKEUP_INTERVAL_MS)

                    ElseIf (AntennaMstr.PortalName = App.Configuration.Reader3_PortalName) And (App.Configuration.Reader3_Enabled) And (mRFIDCtrl3 IsNot Nothing) Then

                        ' Reader 3 is tried only after the tests for readers 1 and 2 have failed.
                        AppLogger.LogMsg(LogLevel.track, "Setting Reader 3 Antenna Config For Portal: " & AntennaMstr.PortalName)

                        Select Case AntennaMstr.AntennaID
                            Case 1
                                ' Ports here map as for reader 1; the log line names reader 3 so
                                ' entries can be traced per reader.
                                Me.mRFIDCtrl3.SetAntennaConfiguration(1, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 3 Ant 1  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case 2
                                Me.mRFIDCtrl3.SetAntennaConfiguration(2, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 3 Ant 2  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case 3
                                Me.mRFIDCtrl3.SetAntennaConfiguration(3, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 3 Ant 3  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case 4
                                Me.mRFIDCtrl3.SetAntennaConfiguration(4, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 3 Ant 4  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case Else
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Failed To Set Antenna Config For Reader 3.  Portal Name: {0}, AntennaID : {1};  Enabled: {2}",
                                                       AntennaMstr.PortalName, AntennaMstr.AntennaID, AntennaMstr.Enabled.ToString)
                        End Select
                        Call Thread.Sleep(WAKEUP_INTERVAL_MS)
                    ElseIf (AntennaMstr.PortalName = App.Configuration.Reader4_PortalName) And (App.Configuration.Reader4_Enabled) And (mRFIDCtrl4 IsNot Nothing) Then

                        ' Reader 4 follows the same rules; its entries are reached only when none
                        ' of readers 1 to 3 took them.
                        AppLogger.LogMsg(LogLevel.track, "Setting Reader 4 Antenna Config For Portal: " & AntennaMstr.PortalName)

                        Select Case AntennaMstr.AntennaID
                            Case 1
                                Me.mRFIDCtrl4.SetAntennaConfiguration(1, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 4 Ant 1  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case 2
                                Me.mRFIDCtrl4.SetAntennaConfiguration(2, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 4 Ant 2  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case 3
                                Me.mRFIDCtrl4.SetAntennaConfiguration(3, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 4 Ant 3  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case 4
                                Me.mRFIDCtrl4.SetAntennaConfiguration(4, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 4 Ant 4  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case Else
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Failed To Set Antenna Config For Reader 4.  Portal Name: {0}, AntennaID : {1};  Enabled: {2}",
                                                       AntennaMstr.PortalName, AntennaMstr.AntennaID, AntennaMstr.Enabled.ToString)
                        End Select
                        Call Thread.Sleep(WAKEUP_INTERVAL_MS)
                    ElseIf (AntennaMstr.PortalName = App.Configuration.Reader5_PortalName) And (App.Configuration.Reader5_Enabled) And (mRFIDCtrl5 IsNot Nothing) Then

                        ' Reader 5 is the last test; an entry that fails it as well is skipped,
                        ' with no log line and no pause.
                        AppLogger.LogMsg(LogLevel.track, "Setting Reader 5 Antenna Config For Portal: " & AntennaMstr.PortalName)

                        Select Case AntennaMstr.AntennaID
                            Case 1
                                ' Reader 5 applies ports 1 to 4 exactly as the other readers do.
                                Me.mRFIDCtrl5.SetAntennaConfiguration(1, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 5 Ant 1  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case 2
                                Me.mRFIDCtrl5.SetAntennaConfiguration(2, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 5 Ant 2  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case 3
                                Me.mRFIDCtrl5.SetAntennaConfiguration(3, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 5 Ant 3  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case 4
                                Me.mRFIDCtrl5.SetAntennaConfiguration(4, AntennaMstr.Enabled, AntennaMstr.TxPower, AntennaMstr.RxSensitivity)
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Reader 5 Ant 4  Enabled: {0};  Pwr: {1};  Sens: {2}",
                                                       AntennaMstr.Enabled.ToString, AntennaMstr.TxPower.ToString, AntennaMstr.RxSensitivity.ToString)
                            Case Else
                                AppLogger.LogMsg(LogLevel.track, "SysMgr.SetReader_AntennaConfiguration: Failed To Set Antenna Config For Reader 5.  Portal Name: {0}, AntennaID : {1};  Enabled: {2}",
                                                       AntennaMstr.PortalName, AntennaMstr.AntennaID, AntennaMstr.Enabled.ToString)
                        End Select
                        Call Thread.Sleep(WAKEUP_INTERVAL_MS)

                    End If 'Reader 1, 2, 3, 4, 5
                Next
            End If 'NOT NOTHING

                'Start Reads
                If (Not (App.Configuration.Reader1_IO_Enabled) = True) And (mRFIDCtrl1 IsNot Nothing) Then
                    ' Not binds more loosely than =, so this reads Not (IO_Enabled = True), which
                    ' for a Boolean is Not IO_Enabled. Readers with IO enabled are not restarted
                    ' here and stay stopped after this pass. ReaderN_Enabled and IsRunning are not
                    ' checked at this step.
                    Me.mRFIDCtrl1.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                End If

                If (Not (App.Configuration.Reader2_IO_Enabled) = True) And (mRFIDCtrl2 IsNot Nothing) Then
                    ' Reader 2 is restarted under the same IO test, whether or not it was stopped
                    ' above.
                    Me.mRFIDCtrl2.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                End If

                If (Not (App.Configuration.Reader3_IO_Enabled) = True) And (mRFIDCtrl3 IsNot Nothing) Then
                    Me.mRFIDCtrl3.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                End If

                If (Not (App.Configuration.Reader4_IO_Enabled) = True) And (mRFIDCtrl4 IsNot Nothing) Then
                    Me.mRFIDCtrl4.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                End If

                If (Not (App.Configuration.Reader5_IO_Enabled) = True) And (mRFIDCtrl5 IsNot Nothing) Then
                    ' The same IO test applies to reader 5; And evaluates both sides here, but
                    ' neither side reads a member of the control, so a Nothing control is passed
                    ' over.
                    Me.mRFIDCtrl5.EnableRead(LLRPControl.CtrlEventId.EnableRead)
                End If

            ' This is raised on every completed pass, including an empty list. It carries
            ' mCurrAntennaMstr, which this method does not assign.
            RaiseEvent SysMgr_AntConfigChanged(Me, Me.mCurrAntennaMstr)

        Catch ex As Exception
            ' An exception part-way also skips SysMgr_AntConfigChanged, and it is logged at
            ' warning level, not at errors level as in the Core handlers above.
            AppLogger.LogMsg(LogLevel.warning, "Exception in SysMgr.SetReader_AntennaConfiguration:  Error: {0}",
                                ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Disabled readers are ignored. Every enabled reader needs a control and its isConnected flag
    ''' set to True. With no readers enabled the check passes and green is shown. The result only
    ''' drives the lights; nothing is returned.
    ''' </summary>
    Private Sub AreAllReadersConnected()
        ' ret starts True and each check can only lower it, so one failing reader is enough. With
        ' readers 1 and 3 enabled, reader 1 connected and reader 3's flag False, the result is
        ' False and amber flashes.
        Dim ret As Boolean = True

        Try
            If App.Configuration.Reader1_Enabled Then
                ' The connection state is read from the mRFIDCtrl1_isConnected field, not from the
                ' control, so it is only as current as whatever last wrote that field.
                If (mRFIDCtrl1 Is Nothing) OrElse (mRFIDCtrl1_isConnected = False) Then
                    ret = False
                End If
            End If

            If App.Configuration.Reader2_Enabled Then
                ' Readers 2 to 5 use the same test with their own control and flag.
                If (mRFIDCtrl2 Is Nothing) OrElse (mRFIDCtrl2_isConnected = False) Then
                    ret = False
                End If
            End If

            If App.Configuration.Reader3_Enabled Then
                If (mRFIDCtrl3 Is Nothing) OrElse (mRFIDCtrl3_isConnected = False) Then
                    ret = False
                End If
            End If

            If App.Configuration.Reader4_Enabled Then
                If (mRFIDCtrl4 Is Nothing) OrElse (mRFIDCtrl4_isConnected = False) Then
                    ret = False
                End If
            End If

            If App.Configuration.Reader5_Enabled Then
                If (mRFIDCtrl5 Is Nothing) OrElse (mRFIDCtrl5_isConnected = False) Then
                    ret = False
                End If
            End If

            ' The lights change only while authenticated. Otherwise they are left as the
            ' authentication handler set them, with red on.
            If ret = True Then
                If (mCoreAuthenticated) Then
                    If (mG400_IOCtrl IsNot Nothing) Then
                        ' This is the only place in this code that lights green; it needs all
                        ' enabled readers connected and the station authenticated.
                        mG400_IOCtrl.SetSLAmber(False)
                        mG400_IOCtrl.SetSLGreen(True)
                        mG400_IOCtrl.SetSLRed(False)
                    End If
                End If
            Else
                If (mCoreAuthenticated) Then
                    If (mG400_IOCtrl IsNot Nothing) Then
                        ' Amber flashing with green and red off means authenticated, but at least
                        ' one enabled reader is missing or not connected.
                        mG400_IOCtrl.SetSLAmberFlash()
                        mG400_IOCtrl.SetSLGreen(False)
                        mG400_IOCtrl.SetSLRed(False)
                    End If
                End If
            End If

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.warning, "Exception in SysMgr.AreAllReadersConnected:  Error: {0}",
                                ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Calls all five readers without checking ReaderN_Enabled or IO flags. The first Nothing
    ''' control throws, and the readers after it are not started. The 200 ms gaps make a full pass
    ''' take about 1 s.
    ''' </summary>
    Private Sub mRFIDCtrl_All_EnableReads()
        Try
            AppLogger.LogMsg(LogLevel.track, "SysMgr.mRFIDCtrl_All_EnableReads:  Start")

            ' Readers start in order 1 to 5 with a 200 ms gap after each call, so reader 5 starts
            ' about 800 ms after reader 1.
            Me.mRFIDCtrl1.EnableRead(LLRPControl.CtrlEventId.EnableRead)
            Call Thread.Sleep(200)
            Me.mRFIDCtrl2.EnableRead(LLRPControl.CtrlEventId.EnableRead)
            Call Thread.Sleep(200)
            Me.mRFIDCtrl3.EnableRead(LLRPControl.CtrlEventId.EnableRead)
            Call Thread.Sleep(200)
            Me.mRFIDCtrl4.EnableRead(LLRPControl.CtrlEventId.EnableRead)
            Call Thread.Sleep(200)
            Me.mRFIDCtrl5.EnableRead(LLRPControl.CtrlEventId.EnableRead)
            ' The last sleep also follows reader 5, so the caller is held for a final 200 ms with
            ' nothing left to start.
            Call Thread.Sleep(200)

        Catch ex As Exception
            ' A failure for any of the five is logged once here; which reader it was shows only in
            ' the stack trace.
            AppLogger.LogMsg(LogLevel.warning, "Exception in SysMgr.mRFIDCtrl_All_EnableRead:  Error: {0}",
                                ex.Message & vbCrLf & ex.ToString)
        End Try
    End Sub

#End Region

End Class
