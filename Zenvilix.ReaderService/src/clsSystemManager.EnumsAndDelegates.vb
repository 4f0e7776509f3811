' Declares the event codes, state values and delegate signatures that the system manager partial
' class uses for its events and callbacks. The per-reader codes and delegates repeat one shape for
' five readers, so a change to one reader's entries usually needs matching changes for the other
' four.
Imports MELLELIO.CabineTrack.TagStructure
Imports RenleTro.CabineTrack.Zenvilix.Core
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.Impinj
Imports RenleTro.Threading
Imports System.ServiceProcess
Imports System.ServiceModel.Discovery
Imports System.ServiceModel
Imports System.ServiceModel.Description

Partial Public Class clsSystemManager
    Inherits ThreadManager

    ''' <summary>
    ''' Every value is set explicitly, so inserting a member does not shift the others, and
    ''' appending after 35 keeps all existing numbers unchanged.
    ''' </summary>
    Public Enum SysEventCode
        SystemReady = 0
        IncrementCounts = 1
        InputChanged = 2
        IOStatusChanged = 3
        SysEventFailed = 4
        ''' <summary>
        ''' Each reader n owns the five codes from 5*n to 5*n+4, in this order: startup timer,
        ''' connection, status, tag read, settings. For example, Reader3_TagRead is 5*3+3 = 18.
        ''' </summary>
        Reader1_StartupTimerExpired = 5
        Reader1_RFIDConnectionStatusChanged = 6
        Reader1_RFIDStatusChanged = 7
        Reader1_TagRead = 8
        Reader1_ReaderSettingsChanged = 9
        Reader2_StartupTimerExpired = 10
        Reader2_RFIDConnectionStatusChanged = 11
        Reader2_RFIDStatusChanged = 12
        Reader2_TagRead = 13
        Reader2_ReaderSettingsChanged = 14
        Reader3_StartupTimerExpired = 15
        Reader3_RFIDConnectionStatusChanged = 16
        Reader3_RFIDStatusChanged = 17
        Reader3_TagRead = 18
        Reader3_ReaderSettingsChanged = 19
        Reader4_StartupTimerExpired = 20
        Reader4_RFIDConnectionStatusChanged = 21
        Reader4_RFIDStatusChanged = 22
        Reader4_TagRead = 23
        Reader4_ReaderSettingsChanged = 24
        Reader5_StartupTimerExpired = 25
        Reader5_RFIDConnectionStatusChanged = 26
        Reader5_RFIDStatusChanged = 27
        Reader5_TagRead = 28
        Reader5_ReaderSettingsChanged = 29
        ''' <summary>
        ''' Codes from here on are system-wide again and follow directly after Reader5's last code,
        ''' 29.
        ''' </summary>
        Finished = 30
        CoreConnectionChanged = 31
        CoreAuthenticationChanged = 32
        PauseChanged = 33
        ResetSystem = 34
        ResetFault = 35
    End Enum

    ''' <summary>
    ''' These handlers receive the manager itself as the first argument, so one handler can tell
    ''' apart events from several manager instances.
    ''' </summary>
    Public Delegate Sub SysMgr_AntConfigChangedDelegate(ByVal SysMgr As clsSystemManager, ByVal AntMstr As AntennaMaster)
    Public Delegate Sub SysMgr_LocationChangedDelegate(ByVal SysMgr As clsSystemManager, ByVal NewLocation As Zenvilix128)
    Public Delegate Sub SysMgr_MessageDelegate(ByVal SysMgr As clsSystemManager, ByVal Message As String)
    ''' <summary>
    ''' Each reader has its own pair of connection and status delegate types, even though all five
    ''' pairs share identical signatures.
    ''' </summary>
    Public Delegate Sub SysMgr_RFID1_ConnectionStatusChangedDelegate(ByVal IsConnected As Boolean)
    Public Delegate Sub SysMgr_RFID1_StatusChangeDelegate(ByVal sender As LLRPControl, ByVal Status As LLRPControl.CtrlState)
    Public Delegate Sub SysMgr_RFID2_ConnectionStatusChangedDelegate(ByVal IsConnected As Boolean)
    Public Delegate Sub SysMgr_RFID2_StatusChangeDelegate(ByVal sender As LLRPControl, ByVal Status As LLRPControl.CtrlState)
    Public Delegate Sub SysMgr_RFID3_ConnectionStatusChangedDelegate(ByVal IsConnected As Boolean)
    Public Delegate Sub SysMgr_RFID3_StatusChangeDelegate(ByVal sender As LLRPControl, ByVal Status As LLRPControl.CtrlState)
    Public Delegate Sub SysMgr_RFID4_ConnectionStatusChangedDelegate(ByVal IsConnected As Boolean)
    Public Delegate Sub SysMgr_RFID4_StatusChangeDelegate(ByVal sender As LLRPControl, ByVal Status As LLRPControl.CtrlState)
    Public Delegate Sub SysMgr_RFID5_ConnectionStatusChangedDelegate(ByVal IsConnected As Boolean)
    Public Delegate Sub SysMgr_RFID5_StatusChangeDelegate(ByVal sender As LLRPControl, ByVal Status As LLRPControl.CtrlState)
    ''' <summary>
    ''' The sender is typed Object, unlike the manager-typed delegates above, so any source can
    ''' raise it.
    ''' </summary>
    Public Delegate Sub SysMgr_TagObservedDelegate(ByVal sender As Object, ByVal LP As Zenvilix128)

    ''' <summary>
    ''' Only Startup is given a value; the rest are numbered implicitly, so Idle is 1 and
    ''' ReaderFault is 5.
    ''' </summary>
    Public Enum SysState
        Startup = 0
        Idle
        Paused
        Failed
        Fault
        ReaderFault
    End Enum

    Public Delegate Sub VerboseLoggingEnabledDelegate(ByVal IsEnabled As Boolean)
    ''' <summary>
    ''' Carries the manager and a Boolean connection flag, like the per-reader connection delegates,
    ''' but it also identifies the sender.
    ''' </summary>
    Public Delegate Sub mG400_IOCtrlConnectionStatusChangedDelegate(ByVal SysMgr As clsSystemManager, ByVal mG400_IOCtrlConnectionStatus As Boolean)

End Class
