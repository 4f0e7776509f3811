Imports MELLELIO.CabineTrack.TagStructure
Imports RenleTro.Logger
Imports Westwind.Utilities.Configuration

''' <summary>
''' App holds one shared AppConfig for the whole process. The shared constructor loads it once,
''' before App is first used, and the public setter lets other code replace it later.
''' </summary>
Public Class App
    Private Shared _Configuration As AppConfig
    Shared Sub New()
        ' A new AppConfig starts with the property defaults declared below. Initialize then reads
        ' its settings through the provider returned by AppConfig.OnCreateDefaultProvider.
        Configuration = New AppConfig()
        Try
            Configuration.Initialize()
        Catch ex As Exception
            ' The settings file that failed to load is renamed aside, so the second Initialize
            ' below does not read it again. If that retry also throws, the shared constructor
            ' fails and App cannot be used.
            Dim file = DirectCast(Configuration.Provider, Westwind.Utilities.Configuration.ConfigurationFileConfigurationProvider(Of Zenvilix.ReaderService.AppConfig)).ConfigurationFile
            ' Underscores replace colons in the time because colons are not allowed in Windows
            ' file names. Milliseconds keep names from repeated failures apart.
            Dim newfile = IO.Path.Combine(IO.Path.GetDirectoryName(file), $"Zenvilix.ReaderService-PARSE_ERROR-{Now.ToString("yyyy-MM-dd HH_mm_ss_fff")}.config")

            ' If the move itself throws, for example because the target name already exists, the
            ' exception leaves the shared constructor and App cannot be used.
            IO.File.Move(file, newfile)

            ' A new instance starts again from the property defaults. Because the old file is no
            ' longer at its path, the retry works from those defaults.
            Configuration = New AppConfig()
            Configuration.Initialize()

            ' The original exception is logged only after the move and the retry have both
            ' succeeded, so a failure in either one skips this log line.
            AppLogger.LogMsgUncond(LogLevel.Error4, "Exception in Configuration Init: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Code that kept a reference to an earlier AppConfig keeps using that object after the setter
    ''' replaces it.
    ''' </summary>
    Public Shared Property Configuration As AppConfig
        Get
            Return _Configuration
        End Get
        Set(value As AppConfig)
            _Configuration = value
        End Set
    End Property
End Class

''' <summary>
''' The service's settings, read from Zenvilix.ReaderService.config beside the program (section
''' AppConfig). Missing keys are written back with the defaults below.
''' </summary>
Public Class AppConfig
    Inherits AppConfiguration

    Public Property StationName As String = "ZENVILIX-STATION-01"
    Public Property CoreEndPointName As String = "NetTcpBinding_ICoreService"
    Public Property VerboseLoggingEnabled As Boolean = True

    ''' <summary>
    ''' The address and port are separate keys with no check here, so any Integer is accepted as the
    ''' port.
    ''' </summary>
    Public Property G400IPAddress As String = "127.0.0.1"
    Public Property G400IPPort As Integer = 10001

    ''' <summary>
    ''' The same ten keys repeat for readers 1 to 5. By default only readers 1 and 2 are enabled,
    ''' and readers 3 to 5 have empty addresses. MainActivity tracks only readers 1 to 3.
    ''' </summary>
    Public Property Reader1_Enabled As Boolean = True
    Public Property Impinj_Reader_Address1 As String = "127.0.0.1"
    Public Property Reader1_PortalName As String = "PORTAL-1"
    Public Property Reader1_IO_Enabled As Boolean = False
    Public Property RFID_Reader1_ScanTime_Sec As Integer = 5
    ''' <summary>
    ''' The mode, search mode and session are kept as plain strings, so this class does not check
    ''' them against any list of allowed values.
    ''' </summary>
    Public Property Reader1_RFID_ReaderMode As String = "HybridMode"
    Public Property Reader1_RFID_SearchMode As String = "Single_Target"
    Public Property Reader1_RFID_Session As String = "Session1"
    Public Property Reader1_DuplicateTagRead As Integer = 20
    Public Property Reader1_TagRemoveFromList As Integer = 20

    Public Property Reader2_Enabled As Boolean = True
    Public Property Impinj_Reader_Address2 As String = "127.0.0.2"
    Public Property Reader2_PortalName As String = "PORTAL-2"
    Public Property Reader2_IO_Enabled As Boolean = True
    Public Property RFID_Reader2_ScanTime_Sec As Integer = 5
    Public Property Reader2_RFID_ReaderMode As String = "HybridMode"
    Public Property Reader2_RFID_SearchMode As String = "Single_Target"
    Public Property Reader2_RFID_Session As String = "Session1"
    Public Property Reader2_DuplicateTagRead As Integer = 20
    Public Property Reader2_TagRemoveFromList As Integer = 20

    Public Property Reader3_Enabled As Boolean = False
    Public Property Impinj_Reader_Address3 As String = ""
    Public Property Reader3_PortalName As String = "PORTAL-3"
    Public Property Reader3_IO_Enabled As Boolean = False
    Public Property RFID_Reader3_ScanTime_Sec As Integer = 5
    Public Property Reader3_RFID_ReaderMode As String = "HybridMode"
    Public Property Reader3_RFID_SearchMode As String = "Single_Target"
    Public Property Reader3_RFID_Session As String = "Session1"
    Public Property Reader3_DuplicateTagRead As Integer = 20
    Public Property Reader3_TagRemoveFromList As Integer = 20

    Public Property Reader4_Enabled As Boolean = False
    Public Property Impinj_Reader_Address4 As String = ""
    Public Property Reader4_PortalName As String = "PORTAL-4"
    Public Property Reader4_IO_Enabled As Boolean = False
    Public Property RFID_Reader4_ScanTime_Sec As Integer = 5
    Public Property Reader4_RFID_ReaderMode As String = "HybridMode"
    Public Property Reader4_RFID_SearchMode As String = "Single_Target"
    Public Property Reader4_RFID_Session As String = "Session1"
    Public Property Reader4_DuplicateTagRead As Integer = 20
    Public Property Reader4_TagRemoveFromList As Integer = 20

    Public Property Reader5_Enabled As Boolean = False
    Public Property Impinj_Reader_Address5 As String = ""
    Public Property Reader5_PortalName As String = "PORTAL-5"
    Public Property Reader5_IO_Enabled As Boolean = False
    Public Property RFID_Reader5_ScanTime_Sec As Integer = 5
    Public Property Reader5_RFID_ReaderMode As String = "HybridMode"
    Public Property Reader5_RFID_SearchMode As String = "Single_Target"
    Public Property Reader5_RFID_Session As String = "Session1"
    Public Property Reader5_DuplicateTagRead As Integer = 20
    Public Property Reader5_TagRemoveFromList As Integer = 20

    ''' <summary>
    ''' The local SQL connection is stored as separate keys rather than as one connection string.
    ''' </summary>
    Public Property SQLCabineTrackLocalDataSource As String = "127.0.0.1"
    Public Property SQLCabineTrackLocalInitialCatalog As String = "CabineTrackLocal"
    Public Property SQLCabineTrackLocalIntegratedSecurity As Boolean = False
    Public Property SQLCabineTrackLocalUser As String = ""
    Public Property SQLCabineTrackLocalPassword As String = ""

    ''' <summary>
    ''' The base class calls this to get the provider. sectionName and configData are ignored, so
    ''' the file path and section name are always the ones below.
    ''' </summary>
    Protected Overrides Function OnCreateDefaultProvider(sectionName As String, configData As Object) As IConfigurationProvider
        ' The path is built from the AppDomain base directory, not the current directory, so the
        ' file is found even when a service starts in another folder. App's catch block casts
        ' Provider to this exact type, so changing the provider type would break the rename of a
        ' bad file.
        Return New ConfigurationFileConfigurationProvider(Of AppConfig) With {
            .ConfigurationFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Zenvilix.ReaderService.config"),
            .ConfigurationSection = "AppConfig"}
    End Function
End Class
