Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.ServiceModel
Imports System.ServiceModel.Discovery
Imports System.ServiceProcess
Imports Zenvilix.ReaderService.TagManager
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.Threading

''' <summary>
''' Windows service entry class. OnStart publishes a WCF host that WS-Discovery clients can find,
''' then starts the system manager. OnStop undoes both steps in reverse order.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class SvcMain
    Inherits System.ServiceProcess.ServiceBase
    Public Const EVENTLOGGER_SOURCE As String = "CabineTrack.Zenvilix.ReaderService"
    Public Const EVENTLOGGER_LOGNAME As String = "CabineTrack"

#Region " Variable Declarations "

#Region "Declare Thread Object"

    Protected mSysMgr As clsSystemManager
    Protected mReaderSvcHost As ServiceHost

#End Region

#End Region

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If (disposing) Then
                If Not (Components Is Nothing) Then
                    Components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' A single user Service can be run. The user Service's Main() method will be called
        ' when the user Service is started.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SvcMain()}

        ' Start running the user services
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' Required by the user Service Designer
    Private Components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the user Service Designer
    ' It can be modified using the user Service Designer.  Do not modify
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        ServiceName = "Service1"
    End Sub

    Public Sub New()
        MyBase.New()

        Try

            'This call is required by the Windows User Service Designer.
            InitializeComponent()

            ' Log and Source must be set before WriteEntry is used. The source is registered under
            ' the CabineTrack log only if it is missing. Registering it needs administrative
            ' rights, and a failure is handled by the Catch below.
            EventLog.Log = EVENTLOGGER_LOGNAME
            EventLog.Source = EVENTLOGGER_SOURCE
            AppLogger.Add(New FileLogger(LogLevel.DebugVerbose))
            AppLogger.LogMsgUncond(LogLevel.DebugVerbose, "CabineTrack.svcMain.New")

            If Not EventLog.SourceExists(EVENTLOGGER_SOURCE) Then
                AppLogger.LogMsgUncond(LogLevel.DebugVerbose, "CabineTrack.svcMain.New- EventLog Don't exist - Ready to create")
                EventLog.CreateEventSource(EVENTLOGGER_SOURCE, EVENTLOGGER_LOGNAME)
            End If
            ' The log size is only ever raised to 10240 KB (10 MB). It is never lowered.
            If EventLog.MaximumKilobytes < 10240 Then
                AppLogger.LogMsgUncond(LogLevel.DebugVerbose, "CabineTrack.svcMain.New- Not EventLog.MaximumKilobytes >= 10240- Ready to change")
                EventLog.MaximumKilobytes = 10240
            End If

        Catch ex As Exception
            ' The constructor swallows all errors, so the service object is still created and
            ' handed to ServiceBase.Run.
            EventLog.WriteEntry("Error Integer SvcMain.New: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Start the service:
    ''' Actions:
    ''' Build, configure and start all worker threads
    ''' </summary>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnStart(ByVal args() As String)

        Try

            AppLogger.LogMsgUncond(LogLevel.DebugVerbose, "Zenvilix Reader Service: SvcMain: OnStart (Beginning)")
            AppLogger.LogMsgUncond(LogLevel.DebugVerbose, "OnStart - {0} v{1}", My.Application.Info.Title, My.Application.Info.Version.ToString())

            'Force the Zenvilix128 TagStruct class to be registered into the Tag Factory
            MELLELIO.CabineTrack.TagStructure.Zenvilix128Factory.Register()

            'Instantiate the Service Host
            ' with a reference to the implementing type (the concrete class).
            mReaderSvcHost = New ServiceHost(GetType(MainActivity))

            ' In Code: Configure the service endpoint and allow multiple
            ' services to announce to the same client.
            mReaderSvcHost.Description.Behaviors.Add(New ServiceDiscoveryBehavior)
            ' The discovery behavior and the UDP endpoint must be added before Open. Clients
            ' probing by WS-Discovery over UDP multicast then receive this host's endpoints.
            mReaderSvcHost.AddServiceEndpoint(New UdpDiscoveryEndpoint)

            ' Open the proxy. This will make the services
            ' visible to the client.
            mReaderSvcHost.Open()

            'Instantiate the System Manager.
            mSysMgr = New clsSystemManager()
            ' The manager starts only after Open succeeds. If any step throws, the Catch logs it
            ' and throws it on, so the service does not report itself running.
            mSysMgr.Start()

        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.Error, "CabineTrack Customer Core: SvcMain: OnStart Error: {0}", ex.Message)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The host is closed first so no new calls arrive while worker threads are shut down. The
    ''' threads get 5000 ms to stop.
    ''' </summary>
    Protected Overrides Sub OnStop()
        EventLog.WriteEntry("OnStop", EventLogEntryType.Information)

        'Close the ServiceProxy; a host that faulted while opening can only be aborted
        If mReaderSvcHost IsNot Nothing Then
            If mReaderSvcHost.State = CommunicationState.Faulted Then mReaderSvcHost.Abort() Else mReaderSvcHost.Close()
        End If

        ' Stop Worker Threads
        ThreadManager.ShutdownThreads(5000, mSysMgr)
    End Sub

End Class
