Imports System.IO
Imports FlightInterface.SimAdapters
Imports Xunit

Public Class ConfigTests
    ''' <summary>
    ''' xUnit builds a new instance for every fact, so TestEnv.Reset runs before each test here.
    ''' </summary>
    Public Sub New()
        TestEnv.Reset()
    End Sub

    <Fact>
    Public Sub SaveThenLoad_KeepsBindingAcrossStarts()
        ' Two bindings go on the same device key: button 5 sets every field, and button 6 sets
        ' only OnPress, so it exercises the defaults that are left out.
        Dim cfg = FlightConfig.CreateDefault()
        cfg.SetDeviceMapping("BF0F", 5, New ButtonBinding With {.OnPress = Cmd.Lnav, .OnRelease = Cmd.Vnav, .AutoRepeat = True, .RepeatDelayMs = 300, .RepeatIntervalMs = 50}, "PAP3 MCP")
        cfg.SetDeviceMapping("BF0F", 6, New ButtonBinding With {.OnPress = Cmd.App})
        cfg.Save()

        Dim json = File.ReadAllText(FlightConfig.DefaultPath)
        ' The saved file is expected to use camelCase member names and to write the command as its
        ' name ("Lnav"), not as a number.
        Assert.Contains("""onPress"": ""Lnav""", json)
        ' Button 6 has no OnRelease, so the absence of any "null" shows that unset members are
        ' left out of the file rather than written as null.
        Assert.DoesNotContain("null", json)
        Dim b = FlightConfig.Load().BindingFor("BF0F", 5)
        Assert.Equal(Cmd.Lnav, b.OnPress)
        Assert.Equal(Cmd.Vnav, b.OnRelease)
        Assert.True(b.AutoRepeat)
        Assert.Equal(300, b.RepeatDelayMs)
        Assert.Equal(50, b.RepeatIntervalMs)
        ' A second Load from disk shows that the members left out come back as Nothing for
        ' OnRelease and False for AutoRepeat.
        Dim pressOnly = FlightConfig.Load().BindingFor("BF0F", 6)
        Assert.Null(pressOnly.OnRelease)
        Assert.False(pressOnly.AutoRepeat)
    End Sub

    <Fact>
    Public Sub Load_ReadsShorthand_ClampsRepeat_DropsBadEntries()
        Dim path = IO.Path.Combine(TestEnv.Root, "rules.json")
        ' Each entry tests one rule. "1" is the string shorthand with a lowercase command. "2" is
        ' an object whose repeat values are out of range. The entries "x" (not a number), "3"
        ' (unknown command) and "4" (neither a string nor an object) should all be dropped.
        File.WriteAllText(path, "{""DeviceMappings"": {""BB61"": {""1"": ""lnav"", ""2"": {""onPress"": ""Vnav"", ""autoRepeat"": true, ""repeatDelayMs"": 9000, ""repeatIntervalMs"": 2}, ""x"": ""Lnav"", ""3"": ""NoSuchCmd"", ""4"": 12}}}")
        Dim cfg = FlightConfig.Load(path)
        Dim map = cfg.MapForDevice("BB61")
        ' Only buttons 1 and 2 survive, and the bad entries are skipped without making Load fail.
        Assert.Equal(New Integer() {1, 2}, map.Keys.OrderBy(Function(k) k).ToArray())
        Assert.Equal(Cmd.Lnav, map(1).OnPress)
        Assert.Null(map(1).OnRelease)
        ' The delay of 9000 comes back as 5000 and the interval of 2 comes back as 10, so those
        ' are the clamp's upper and lower bounds for these two fields.
        Assert.Equal(5000, map(2).RepeatDelayMs)
        Assert.Equal(10, map(2).RepeatIntervalMs)
        ' Un fichier qui omet Simulator garde la valeur de la propriété.
        Assert.Equal("msfs", cfg.Simulator)
    End Sub

    <Fact>
    Public Sub Load_FirstRun_MigratesLegacy_ElseCopiesInstallerDefaults_ElseCreatesDefault()
        Try
            ' Both first-run sources exist at first, and the legacy file is expected to win over
            ' the installer defaults and to be saved to DefaultPath.
            File.WriteAllText(FlightConfig.LegacyPath, "{""Simulator"": ""legacy"", ""DeviceMappings"": {}}")
            File.WriteAllText(FlightConfig.DefaultsPath, "{""Simulator"": ""installer"", ""DeviceMappings"": {}}")
            Assert.Equal("legacy", FlightConfig.Load().Simulator)
            Assert.True(File.Exists(FlightConfig.DefaultPath))

            TestEnv.Reset()
            ' After a reset, with the legacy file gone, the installer defaults become the source
            ' and are saved as well.
            File.Delete(FlightConfig.LegacyPath)
            Assert.Equal("installer", FlightConfig.Load().Simulator)
            Assert.True(File.Exists(FlightConfig.DefaultPath))

            TestEnv.Reset()
            File.Delete(FlightConfig.DefaultsPath)
            ' With neither source present, the built-in default is used (simulator "xplane", BF0F
            ' named "PAP3 MCP") and nothing is written to disk.
            Dim cfg = FlightConfig.Load()
            Assert.Equal("xplane", cfg.Simulator)
            Assert.Equal("PAP3 MCP", cfg.DeviceNames("BF0F"))
            Assert.False(File.Exists(FlightConfig.DefaultPath))
        Finally
            ' Both seed files are removed even if an assert fails, so later tests do not find a
            ' first-run source. File.Delete does not throw for the files already deleted above.
            File.Delete(FlightConfig.LegacyPath)
            File.Delete(FlightConfig.DefaultsPath)
        End Try
    End Sub

    <Fact>
    Public Sub PmdgMcpOffsetValue_ReadsHex_ElseDefault()
        ' "0x1A" parses as hexadecimal 26. "zz" cannot be parsed, and "FFFFFFFF" does not fit a
        ' positive Int32, so both fall back to 26048.
        Assert.Equal(26, New FlightConfig With {.PmdgMcpOffset = "0x1A"}.PmdgMcpOffsetValue())
        Assert.Equal(26048, New FlightConfig With {.PmdgMcpOffset = "zz"}.PmdgMcpOffsetValue())
        Assert.Equal(26048, New FlightConfig With {.PmdgMcpOffset = "FFFFFFFF"}.PmdgMcpOffsetValue())
    End Sub

    <Fact>
    Public Sub SimDetector_LocalHostAndProfile()
        ' The host check trims the surrounding spaces, accepts the loopback address and rejects a
        ' private LAN address. ProfileName maps "MSFS" to PMDG and Nothing to ZIBO.
        Assert.True(SimDetector.IsLocalHost(" localhost "))
        Assert.True(SimDetector.IsLocalHost("127.0.0.1"))
        Assert.False(SimDetector.IsLocalHost("10.1.2.3"))
        Assert.Equal("PMDG", SimDetector.ProfileName("MSFS"))
        Assert.Equal("ZIBO", SimDetector.ProfileName(Nothing))
    End Sub

    <Fact>
    Public Sub PmdgOptions_FindsInstall_ThenEnablesSdk()
        ' A package tree is created under TestEnv.Root so that FindInstalls reports exactly one
        ' install. Single throws if it finds none or more than one.
        Dim work = Path.Combine(TestEnv.Root, "Microsoft Flight Simulator", "Packages", "pmdg-aircraft-737", "work")
        Directory.CreateDirectory(work)
        Try
            Dim install = PmdgOptionsFile.FindInstalls().Single()
            Assert.False(install.Exists)
            ' With no options file, EnableSdk returns an empty string instead of a backup path,
            ' and afterwards no key is reported missing.
            Assert.Equal("", PmdgOptionsFile.EnableSdk(install.OptionsPath))
            Assert.Empty(install.MissingKeys)

            ' The [SDK] section sets EnableDataBroadcast to 0 and lacks the other keys, and
            ' together this counts as three missing keys.
            File.WriteAllText(install.OptionsPath, "[SDK]" & vbCrLf & "EnableDataBroadcast=0" & vbCrLf & "[Other]" & vbCrLf & "x=1" & vbCrLf)
            Assert.Equal(3, install.MissingKeys.Length)
            ' Once the file exists, EnableSdk returns the path of a backup it wrote. It fills in
            ' all three keys and keeps the unrelated [Other] section.
            Dim backup = PmdgOptionsFile.EnableSdk(install.OptionsPath)
            Assert.True(File.Exists(backup))
            Assert.Empty(install.MissingKeys)
            Assert.Contains("[Other]", File.ReadAllText(install.OptionsPath))
        Finally
            ' The fake install tree is deleted recursively so FindInstalls in later tests does not
            ' see it.
            Directory.Delete(Path.Combine(TestEnv.Root, "Microsoft Flight Simulator"), True)
        End Try
    End Sub
End Class
