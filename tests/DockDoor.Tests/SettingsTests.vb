Imports Xunit
Imports DrabeVia.Zenvilix.ScanningDockDoors

Public Class SettingsTests

    ' App reads its file once per process, so the recovery runs in an application domain of its own.
    <Fact>
    Public Sub UnreadableFileIsMovedAsideAndDefaultsWritten()
        ' The same path that LoadFromUnreadableFile writes; its content is saved here and written
        ' back in Finally.
        Dim SettingsFile As String = IO.Path.Combine(GlobalFunctions.LocalAppDataPath, "ApplicationConfig.json")
        Dim SavedSettings As String = If(IO.File.Exists(SettingsFile), IO.File.ReadAllText(SettingsFile), Nothing)
        Dim Domain As AppDomain = AppDomain.CreateDomain("settings", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' DoCallBack runs the shared method inside the new domain, and the results come back
            ' only through the domain's SetData and GetData.
            Domain.DoCallBack(AddressOf LoadFromUnreadableFile)
            Dim Moved As String = CStr(Domain.GetData("Moved"))
            ' The moved file keeps the bad value x14221, and its name ends in .old. followed by 14
            ' digits.
            Assert.Contains("value=""x14221""", IO.File.ReadAllText(Moved))
            Assert.Matches("ApplicationConfig\.json\.old\.\d{14}$", Moved)
            ' The value that is not a number yields port 14221 in the loaded configuration and in
            ' the defaults written.
            Assert.Equal(14221, CInt(Domain.GetData("Port")))
            Assert.Contains("<add key=""HostServerPort"" value=""14221"" />", CStr(Domain.GetData("Written")))
            Assert.Contains("<add key=""Impinj_Reader_Address"" value=""172.16.0.2"" />", CStr(Domain.GetData("Written")))
            Assert.Contains("<add key=""RFID_ScanTime_Sec"" value=""30"" />", CStr(Domain.GetData("Written")))
            Assert.Contains("<add key=""RescanResetTmr"" value=""300"" />", CStr(Domain.GetData("Written")))
            IO.File.Delete(Moved)
        Finally
            AppDomain.Unload(Domain)
            ' When there was no file before the test, the defaults written in the other domain
            ' stay in place.
            If SavedSettings IsNot Nothing Then IO.File.WriteAllText(SettingsFile, SavedSettings)
        End Try
    End Sub

    Private Shared Sub LoadFromUnreadableFile()
        Dim File As String = IO.Path.Combine(GlobalFunctions.LocalAppDataPath, "ApplicationConfig.json")
        IO.Directory.CreateDirectory(GlobalFunctions.LocalAppDataPath)
        ' Files moved aside before this load are listed so that Except and Single pick the one
        ' file this load moved; Single throws when there is none or more than one.
        Dim Before As String() = IO.Directory.GetFiles(GlobalFunctions.LocalAppDataPath, "*.old.*")
        ' XML in place of JSON, with a port value that is not a number.
        IO.File.WriteAllText(File, "<configuration><AppConfig><add key=""HostServerPort"" value=""x14221"" /></AppConfig></configuration>")
        ' Reading App.Configuration is what makes App load the file, once, in this domain.
        AppDomain.CurrentDomain.SetData("Port", App.Configuration.HostServerPort)
        AppDomain.CurrentDomain.SetData("Moved", IO.Directory.GetFiles(GlobalFunctions.LocalAppDataPath, "*.old.*").Except(Before).Single())
        AppDomain.CurrentDomain.SetData("Written", IO.File.ReadAllText(File))
    End Sub

    <Fact>
    Public Sub StripFileNameRemovesOrReplacesInvalidChars()
        ' The '/' is replaced by the given character, or removed when none is given.
        Assert.Equal("a_b", StripFileNameOfInvalidChars("a/b", "_"c))
        Assert.Equal("ab", StripFileNameOfInvalidChars("a/b"))
    End Sub

End Class
