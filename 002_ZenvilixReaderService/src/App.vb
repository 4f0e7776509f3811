Imports MELLELIO.CabineTrack.TagStructure
Imports RenleTro.Logger
Imports Westwind.Utilities.Configuration

Public Class App
    Private Shared _Configuration As AppConfig
    Shared Sub New()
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

            IO.File.Move(file, newfile)

            Configuration = New AppConfig()
            Configuration.Initialize()

            AppLogger.LogMsgUncond(LogLevel.Error4, "Exception in Configuration Init: {0}", ex)
        End Try
    End Sub

    Public Shared Property Configuration As AppConfig
        Get
            Return _Configuration
        End Get
        Set(value As AppConfig)
            _Configuration = value
        End Set
    End Property
End Class
