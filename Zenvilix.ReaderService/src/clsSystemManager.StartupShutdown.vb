' Brings the manager's hardware side up and down: a file logger, a 5-second reader-reconnect
' timer, two event queues, IO control and up to five RFID readers, each paired with its own
' TagManager. InitManager runs these steps in a fixed order on the manager thread, and
' ShutdownManager undoes them in roughly reverse order. CheckIfReadersAreConnected runs from the
' timer and shares the reader controls, addresses and enabled flags with both. Shutdown must
' disarm the timer through AutoReset before disabling it so that a running pass does not re-arm
' it.
Imports System.Threading
Imports System.IO
Imports system.Xml.XPath
Imports System.ServiceModel
Imports RenleTro.Threading
Imports RenleTro.Logger
Imports RenleTro
Imports RenleTro.Utility
Imports RenleTro.IpNet
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.Impinj
Imports RenleTro.Common
Imports RenleTro.CabineTrack.Zenvilix.Core
Imports MELLELIO.CabineTrack.TagStructure
Imports Westwind.Utilities
Imports System.Timers
Imports RenleTro.ExceptionHandling.ReportFatalError

Partial Public Class clsSystemManager
    Inherits ThreadManager


#Region " Member Variables "

    ' Constants


#End Region ' Member Variables

#Region " Startup / Shutdown "

    ' Perform Initialization for Manager
    ' Called by start on new thread
    Private Sub InitManager()

        ' Any exception ends setup at that step and is only logged, so readers after the failing
        ' one are not started, the factory is not registered, and the caller never sees the error.
        Try

            ' The level is chosen once, so the Verbose messages below reach the file only when
            ' verbose logging is on.
            If (App.Configuration.VerboseLoggingEnabled) Then
                ' Enable File Logger
                AppLogger.Add(New FileLogger(LogLevel.Verbose))
            Else
                AppLogger.Add(New FileLogger(LogLevel.Info))
            End If


            ' Change State To Starting Up
            ChangeState(SysState.Startup)

            ' The timer starts before any reader exists; a pass that fires during startup skips
            ' readers whose control is still Nothing.
            CheckReaderDisconnectedTimer = New Timers.Timer(5000) '5 sec
            AddHandler CheckReaderDisconnectedTimer.Elapsed, AddressOf CheckIfReadersAreConnected
            CheckReaderDisconnectedTimer.AutoReset = True
            CheckReaderDisconnectedTimer.Enabled = True

            ' Created unsignalled, so anything waiting on it blocks until another part of the
            ' manager sets it.
            mAllReaderIdle = New ManualResetEvent(False)


            RaiseEvent VerboseLoggingEnabled(App.Configuration.VerboseLoggingEnabled)

            AppLogger.LogMsg(LogLevel.Verbose, "System Manager Startup")

            ' Create System Event Queue
            mSysEventQueue = New BlockingQueue(Of SysEvent)(WAKEUP_INTERVAL_MS)
            mPltReadEventQueue = New BlockingQueue(Of SysEvent)(3500)

            Thread.Sleep(500)
            Startup_IO_Control()

            ' Each block needs the reader enabled and an address that is not Nothing; an empty
            ' address still passes. Each setting is multiplied by 1000, and the last argument is
            ' half the duplicate setting: "/" divides as Double before CInt, so a value of 5 gives
            ' 5000 and 2500, and 3 gives 3000 and 1500.
            If (App.Configuration.Reader1_Enabled And Not (App.Configuration.Impinj_Reader_Address1 Is Nothing)) Then
                AppLogger.LogMsg(LogLevel.Verbose, "Starting RFID Reader 1 (" & App.Configuration.Impinj_Reader_Address1 & ")")
                StartupRFIDReader1()
                mTagMgrReader1 = New TagManager(0, App.Configuration.Reader1_TagRemoveFromList * 1000, App.Configuration.Reader1_DuplicateTagRead * 1000, CInt((App.Configuration.Reader1_DuplicateTagRead / 2) * 1000))
                mTagMgrReader1.Start()
            End If

            If (App.Configuration.Reader2_Enabled And Not (App.Configuration.Impinj_Reader_Address2 Is Nothing)) Then
                AppLogger.LogMsg(LogLevel.Verbose, "Starting RFID Reader 2 (" & App.Configuration.Impinj_Reader_Address2 & ")")
                StartupRFIDReader2()
                mTagMgrReader2 = New TagManager(0, App.Configuration.Reader2_TagRemoveFromList * 1000, App.Configuration.Reader2_DuplicateTagRead * 1000, CInt((App.Configuration.Reader2_DuplicateTagRead / 2) * 1000))
                mTagMgrReader2.Start()
            End If

            If (App.Configuration.Reader3_Enabled And Not (App.Configuration.Impinj_Reader_Address3 Is Nothing)) Then
                AppLogger.LogMsg(LogLevel.Verbose, "Starting RFID Reader 3 (" & App.Configuration.Impinj_Reader_Address3 & ")")
                StartupRFIDReader3()
                mTagMgrReader3 = New TagManager(0, App.Configuration.Reader3_TagRemoveFromList * 1000, App.Configuration.Reader3_DuplicateTagRead * 1000, CInt((App.Configuration.Reader3_DuplicateTagRead / 2) * 1000))
                mTagMgrReader3.Start()
            End If

            If (App.Configuration.Reader4_Enabled And Not (App.Configuration.Impinj_Reader_Address4 Is Nothing)) Then
                AppLogger.LogMsg(LogLevel.Verbose, "Starting RFID Reader 4 (" & App.Configuration.Impinj_Reader_Address4 & ")")
                StartupRFIDReader4()
                mTagMgrReader4 = New TagManager(0, App.Configuration.Reader4_TagRemoveFromList * 1000, App.Configuration.Reader4_DuplicateTagRead * 1000, CInt((App.Configuration.Reader4_DuplicateTagRead / 2) * 1000))
                mTagMgrReader4.Start()
            End If

            ' This is the last of five matching blocks; a sixth reader would need a matching block
            ' here, in CheckIfReadersAreConnected and in ShutdownManager.
            If (App.Configuration.Reader5_Enabled And Not (App.Configuration.Impinj_Reader_Address5 Is Nothing)) Then
                AppLogger.LogMsg(LogLevel.Verbose, "Starting RFID Reader 5 (" & App.Configuration.Impinj_Reader_Address5 & ")")
                StartupRFIDReader5()
                mTagMgrReader5 = New TagManager(0, App.Configuration.Reader5_TagRemoveFromList * 1000, App.Configuration.Reader5_DuplicateTagRead * 1000, CInt((App.Configuration.Reader5_DuplicateTagRead / 2) * 1000))
                mTagMgrReader5.Start()
            End If

            ' Runs only after every enabled reader and tag manager has started without an
            ' exception.
            Zenvilix128Factory.Register()

        Catch ex As Exception
            ' Log Error
            AppLogger.LogMsg(LogLevel.FatalError, "SysManager.InitManager: Exception: {0}", ex)
        End Try




    End Sub

    Private Sub CheckIfReadersAreConnected(ByVal source As Object, ByVal e As ElapsedEventArgs)
        Try
            ' This runs on a thread-pool thread 5 seconds after the last pass ended, not on the
            ' manager thread. A reader whose control was never created is skipped, so only a
            ' reader that started once and then lost its connection is retried. Each retry tears
            ' the reader down fully before starting it again.
            CheckReaderDisconnectedTimer.Stop()
            ' AndAlso keeps IsConnected from being read on a control that was never created.
            ' Shutdown comes before Startup so the old connection is released before a new one is
            ' made.
            If (App.Configuration.Reader1_Enabled And Not (App.Configuration.Impinj_Reader_Address1 Is Nothing) And (Not (mRFIDCtrl1 Is Nothing) AndAlso mRFIDCtrl1.IsConnected = False)) Then
                AppLogger.LogMsg(LogLevel.Verbose, "SystemManager: Attempting To Reconnect To Reader 1")
                ShutdownRFIDReader1()
                StartupRFIDReader1()
            End If

            If (App.Configuration.Reader2_Enabled And Not (App.Configuration.Impinj_Reader_Address2 Is Nothing) And (Not (mRFIDCtrl2 Is Nothing) AndAlso mRFIDCtrl2.IsConnected = False)) Then
                AppLogger.LogMsg(LogLevel.Verbose, "SystemManager: Attempting To Reconnect To Reader 2")
                ShutdownRFIDReader2()
                StartupRFIDReader2()
            End If

            If (App.Configuration.Reader3_Enabled And Not (App.Configuration.Impinj_Reader_Address3 Is Nothing) And (Not (mRFIDCtrl3 Is Nothing) AndAlso mRFIDCtrl3.IsConnected = False)) Then
                AppLogger.LogMsg(LogLevel.Verbose, "SystemManager: Attempting To Reconnect To Reader 3")
                ShutdownRFIDReader3()
                StartupRFIDReader3()
            End If

            If (App.Configuration.Reader4_Enabled And Not (App.Configuration.Impinj_Reader_Address4 Is Nothing) And (Not (mRFIDCtrl4 Is Nothing) AndAlso mRFIDCtrl4.IsConnected = False)) Then
                AppLogger.LogMsg(LogLevel.Verbose, "SystemManager: Attempting To Reconnect To Reader 4")
                ShutdownRFIDReader4()
                StartupRFIDReader4()
            End If

            If (App.Configuration.Reader5_Enabled And Not (App.Configuration.Impinj_Reader_Address5 Is Nothing) And (Not (mRFIDCtrl5 Is Nothing) AndAlso mRFIDCtrl5.IsConnected = False)) Then
                AppLogger.LogMsg(LogLevel.Verbose, "SystemManager: Attempting To Reconnect To Reader 5")
                ShutdownRFIDReader5()
                StartupRFIDReader5()
            End If

        Catch ex As Exception
            ' An exception in one reader's retry skips the readers after it for this pass only;
            ' the restart below still runs, so they are tried again 5 seconds later.
            AppLogger.LogMsg(LogLevel.FatalError, "SysManager.InitManager: CheckIfReadersAreConnected: {0}", ex)
        End Try
        ' ShutdownManager clears AutoReset before it stops the timer, so no pass restarts it then.
        If CheckReaderDisconnectedTimer.AutoReset Then CheckReaderDisconnectedTimer.Start()
    End Sub

    ' Shutdown Manager
    Private Sub ShutdownManager()

        Try
            ' A pass already running when this line executes still finishes its retries; it just
            ' does not start the timer again.
            CheckReaderDisconnectedTimer.AutoReset = False
            CheckReaderDisconnectedTimer.Enabled = False

            mRFIDCtrl_All_DisableReads()
            mPltReadEventQueue.Clear()

            AppLogger.LogMsg(LogLevel.Verbose, "SysMgr.ShutdownManager: Shutdown mCoreCtrl")

            ' The handlers are removed before the control stops, so status changes raised during
            ' teardown do not reach this manager.
            If (Not (mCoreCtrl Is Nothing)) Then
                RemoveHandler mCoreCtrl.ConnectionStatusChanged, AddressOf mCoreCtrl_ConnectionStatusChanged
                RemoveHandler mCoreCtrl.AuthenticationChanged, AddressOf mCoreCtrl_AuthenticationChanged
                'Must stop each comm worker thread before logging out
                If mCoreCtrl.IsRunning Then
                    ' This is a graceful stop, then a fixed 600 ms pause, then a forced Shutdown
                    ' only if it is still running.
                    mCoreCtrl.ShutdownWithWait(500)
                    Thread.Sleep(600) ' Sleep 600ms
                    If mCoreCtrl.IsRunning Then
                        mCoreCtrl.Shutdown()
                    End If

                    ' The reference is cleared only inside the IsRunning branch, so a control that
                    ' had already stopped stays assigned.
                    mCoreCtrl = Nothing
                End If
            End If

            Shutdown_IO_Control()

            AppLogger.LogMsg(LogLevel.Verbose, "SysMgr.ShutdownManager: Shutdown Tag Managers")

            ' Shutdown RFID Control Gracefully. A startup timer still armed would report a
            ' failed connect once the reader is gone; a reconnect keeps it running.
            If (App.Configuration.Reader1_Enabled And Not (mTagMgrReader1 Is Nothing)) Then
                ShutdownRFIDReader1()
                ' The timer is disposed but the field keeps its reference.
                If mReaderStartupTimer1 IsNot Nothing Then mReaderStartupTimer1.Dispose()
                ' Shutdown Tag Manager.
                mTagMgrReader1.ShutdownWithWait(500)
                ' Each enabled reader adds a fixed 600 ms sleep, on top of whatever
                ' ShutdownWithWait takes. With the core control and five readers, the sleeps alone
                ' come to 3.6 s.
                Thread.Sleep(600) ' Sleep 600ms
                If (mTagMgrReader1.IsRunning) Then
                    mTagMgrReader1.Shutdown()
                End If
                ' Clearing the field stops a second ShutdownManager call from entering this block
                ' again.
                mTagMgrReader1 = Nothing

            End If

            ' Reader 2 follows the same order as reader 1: reader, startup timer, then tag
            ' manager.
            If (App.Configuration.Reader2_Enabled And Not (mTagMgrReader2 Is Nothing)) Then
                ShutdownRFIDReader2()
                If mReaderStartupTimer2 IsNot Nothing Then mReaderStartupTimer2.Dispose()
                ' Shutdown Tag Manager.
                mTagMgrReader2.ShutdownWithWait(500)
                Thread.Sleep(600) ' Sleep 600ms
                If (mTagMgrReader2.IsRunning) Then
                    mTagMgrReader2.Shutdown()
                End If
                mTagMgrReader2 = Nothing

            End If


            ' The blocks run in order, so a reader's teardown starts only after every earlier
            ' reader's tag manager has stopped.
            If (App.Configuration.Reader3_Enabled And Not (mTagMgrReader3 Is Nothing)) Then
                ShutdownRFIDReader3()
                If mReaderStartupTimer3 IsNot Nothing Then mReaderStartupTimer3.Dispose()
                ' Shutdown Tag Manager.
                mTagMgrReader3.ShutdownWithWait(500)
                Thread.Sleep(600) ' Sleep 600ms
                If (mTagMgrReader3.IsRunning) Then
                    mTagMgrReader3.Shutdown()
                End If
                mTagMgrReader3 = Nothing

            End If

            If (App.Configuration.Reader4_Enabled And Not (mTagMgrReader4 Is Nothing)) Then
                ShutdownRFIDReader4()
                If mReaderStartupTimer4 IsNot Nothing Then mReaderStartupTimer4.Dispose()
                ' Shutdown Tag Manager.
                mTagMgrReader4.ShutdownWithWait(500)
                Thread.Sleep(600) ' Sleep 600ms
                If (mTagMgrReader4.IsRunning) Then
                    mTagMgrReader4.Shutdown()
                End If
                mTagMgrReader4 = Nothing

            End If

            If (App.Configuration.Reader5_Enabled And Not (mTagMgrReader5 Is Nothing)) Then
                ShutdownRFIDReader5()
                If mReaderStartupTimer5 IsNot Nothing Then mReaderStartupTimer5.Dispose()
                ' Shutdown Tag Manager.
                mTagMgrReader5.ShutdownWithWait(500)
                Thread.Sleep(600) ' Sleep 600ms
                If (mTagMgrReader5.IsRunning) Then
                    mTagMgrReader5.Shutdown()
                End If
                mTagMgrReader5 = Nothing

            End If

            ' This is logged only when every step above has completed without an exception.
            AppLogger.LogMsg(LogLevel.Verbose, "System Manager Shutdown")

        Catch ex As Exception
            ' Log Error
            AppLogger.LogMsg(LogLevel.FatalError, "SysManager.ShutdownManager: Exception: {0}", ex)
        End Try

    End Sub

#End Region ' Startup / Shutdown


End Class
