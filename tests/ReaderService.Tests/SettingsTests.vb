Imports System.IO

Public Class SettingsTests

    <Fact>
    Public Sub TheSettingsFileIsLoadedAndOneThatFailsToParseIsRenamedAsideForTheDefaults()
        ' This test's settings file, beside the test dll.
        Assert.Equal(10011, App.Configuration.G400IPPort)
        Assert.Equal("127.0.0.12", App.Configuration.Impinj_Reader_Address2)

        ' App's Shared constructor runs once per AppDomain: a fresh one, based in a folder holding a file that fails to parse.
        Dim Folder = Path.Combine(Path.GetTempPath(), "ReaderService.Tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Try
            ' Every .dll and .exe is copied, so the new AppDomain can load the service and its App
            ' class from its own base folder.
            For Each Dll In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory).Where(Function(f) f.EndsWith(".dll") OrElse f.EndsWith(".exe"))
                File.Copy(Dll, Path.Combine(Folder, Path.GetFileName(Dll)))
            Next
            ' The copy drops the StationName value and leaves a key with no value, the entry
            ' expected to fail parsing; the file beside the tests is not changed.
            File.WriteAllText(Path.Combine(Folder, "Zenvilix.ReaderService.config"),
                File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Zenvilix.ReaderService.config")).
                Replace("<add key=""StationName"" value=""ZENVILIX-STATION-01"" />", "<add key=""StationName"" />"))

            Dim Domain = AppDomain.CreateDomain("Settings", Nothing, New AppDomainSetup With {.ApplicationBase = Folder})
            Try
                ' DoCallBack runs LoadSettings inside the new domain; since it returns nothing,
                ' the values come back through SetData and GetData.
                Domain.DoCallBack(AddressOf LoadSettings)
                ' 10001 differs from the test file's 10011, and StationName still reads
                ' ZENVILIX-STATION-01 although the broken file had no value for it.
                Assert.Equal(10001, Domain.GetData("G400IPPort"))
                Assert.Equal("ZENVILIX-STATION-01", Domain.GetData("StationName"))
            Finally
                AppDomain.Unload(Domain)
            End Try
            ' Exactly one renamed file must exist and still hold the broken entry, so the file was
            ' moved aside rather than rewritten.
            Dim Aside = Directory.GetFiles(Folder, "Zenvilix.ReaderService-PARSE_ERROR-*.config")
            Assert.Single(Aside)
            Assert.Contains("<add key=""StationName"" />", File.ReadAllText(Aside(0)))
        Finally
            Directory.Delete(Folder, True)
        End Try
    End Sub

    ''' <summary>Runs in the fresh AppDomain.</summary>
    Private Shared Sub LoadSettings()
        ' Reading App.Configuration here runs App's Shared constructor in this domain, so the
        ' settings are loaded from the copied folder.
        AppDomain.CurrentDomain.SetData("G400IPPort", App.Configuration.G400IPPort)
        AppDomain.CurrentDomain.SetData("StationName", App.Configuration.StationName)
    End Sub

End Class
