Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports Avalonia.Controls
Imports Avalonia.Headless.XUnit
Imports Avalonia.LogicalTree
Imports FlightInterface.ConfigAvalonia
Imports FlightInterface.SimAdapters
Imports FlightInterface.Stubs
Imports Xunit

Public Class WindowTests
    Public Sub New()
        TestEnv.Reset()
    End Sub

    ''' <summary>
    ''' Ouvre la fenêtre sur un profil temporaire tenant un binding, liaison vers le socket du
    ''' test, puis la ferme.
    ''' </summary>
    Private Shared Sub WithWindow(simulator As String, body As Action(Of MainWindow))
        ' The window's link is pointed at this socket, so any packets it sends stay on loopback.
        Using sim As New FakeSim()
            Dim cfg = FlightConfig.CreateDefault()
            cfg.Simulator = simulator
            cfg.Port = sim.Port
            ' Turned off so opening the window does not start telemetry posts.
            cfg.Telemetry = False
            ' The repeat delay and interval appear in the row as "400/80 ms".
            cfg.SetDeviceMapping("BF0F", 5, New ButtonBinding With {.OnPress = Cmd.Lnav, .AutoRepeat = True, .RepeatDelayMs = 400, .RepeatIntervalMs = 80})
            ' Saved before the window is created, so the window starts with this one binding.
            cfg.Save()
            Dim window As New MainWindow()
            window.Show()
            Try
                body(window)
            Finally
                window.Close()
            End Try
        End Using
    End Sub

    Private Shared Function Rows(Of T)(window As Window) As List(Of T)
        ' Picks the single grid whose items are of type T; Single throws if no grid or more than
        ' one matches.
        Return window.GetLogicalDescendants().OfType(Of DataGrid)().Distinct().
            Select(Function(g) g.ItemsSource).OfType(Of IEnumerable(Of T))().Single().ToList()
    End Function

    Private Shared Function Status(window As Window) As String
        ' First throws if the window has no TextBlock named Status.
        Return window.GetLogicalDescendants().OfType(Of TextBlock)().First(Function(t) t.Name = "Status").Text
    End Function

    <AvaloniaFact>
    Public Sub Opens_ShowsBindingRow_AndPickerResultsAreSaved()
        WithWindow("xplane",
            Sub(window)
                Dim row = Rows(Of MappingRow)(window).Single()
                Assert.Equal(("PAP3 MCP", "BF0F", 5, "Lnav", "400/80 ms"), (row.Device, row.Pid, row.Index, row.OnPress, row.Repeat))

                window.ApplyPick("PDC L", "BB61", 7, New CommandPickerWindow.PickResult(CommandPickerWindow.PickOutcome.Assign, New ButtonBinding With {.OnPress = Cmd.Vnav}))
                ' Reloading from disk shows the pick was saved, not only shown.
                Assert.Equal(Cmd.Vnav, FlightConfig.Load().BindingFor("BB61", 7).OnPress)
                Assert.Contains(Rows(Of MappingRow)(window), Function(r) r.Pid = "BB61" AndAlso r.OnPress = "Vnav")

                ' Unassign passes no binding and removes the saved one.
                window.ApplyPick("PAP3 MCP", "BF0F", 5, New CommandPickerWindow.PickResult(CommandPickerWindow.PickOutcome.Unassign, Nothing))
                Assert.Null(FlightConfig.Load().BindingFor("BF0F", 5))
                ' Only the BB61 row added above remains.
                Assert.Single(Rows(Of MappingRow)(window))
            End Sub)
    End Sub

    <AvaloniaFact>
    Public Sub Press_ShowsInLogWithItsCommand()
        WithWindow("xplane",
            Sub(window)
                Dim pap = VirtualPanels.Find(Hardware.WinCtrlIds.PapMcpProductId)
                ' Press and release each add a log row for button 5.
                pap.SetButton(5, True)
                pap.SetButton(5, False)
                Dim log As List(Of LogRow) = Nothing
                Assert.True(Wait.Until(Function()
                                           ' Runs pending UI jobs each poll so log rows posted to
                                           ' the dispatcher appear in the grid.
                                           Avalonia.Threading.Dispatcher.UIThread.RunJobs()
                                           log = Rows(Of LogRow)(window)
                                           Return log.Where(Function(r) r.Index = "5").Count() = 2
                                       End Function))
                ' Only the press row carries a command, so exactly one row for index 5 has a
                ' non-empty Cmd.
                Assert.Equal("Lnav", log.Single(Function(r) r.Index = "5" AndAlso r.Cmd <> "").Cmd)
                ' The log also holds a PDC L row with an empty index.
                Assert.Contains(log, Function(r) r.Device = "PDC L" AndAlso r.Index = "")
            End Sub)
    End Sub

    <AvaloniaFact>
    Public Sub Import_RefusesNonConfiguration_AddMergesAndCounts()
        WithWindow("xplane",
            Sub(window)
                Dim notConfig = Path.Combine(TestEnv.Root, "other.json")
                File.WriteAllText(notConfig, "{""name"": ""x""}")
                ' A JSON file without device mappings is refused and leaves the rows unchanged.
                window.ImportFrom(notConfig, False)
                Assert.Contains("n'est pas une configuration", Status(window))
                Assert.Single(Rows(Of MappingRow)(window))

                Dim sharedFile = Path.Combine(TestEnv.Root, "shared.json")
                File.WriteAllText(sharedFile, "{""DeviceMappings"": {""BB52"": {""1"": ""App"", ""2"": ""Exec""}}}")
                ' True merges with the existing bindings instead of replacing them.
                window.ImportFrom(sharedFile, True)
                ' The status starts with the number of bindings imported, here 2.
                Assert.StartsWith("2 ", Status(window))
                ' One original row plus the two imported ones.
                Assert.Equal(3, Rows(Of MappingRow)(window).Count)
                Assert.Equal(Cmd.Exec, FlightConfig.Load().BindingFor("BB52", 2).OnPress)
            End Sub)
    End Sub

    <AvaloniaFact>
    Public Sub Msfs_LinkFailureIsShown_AndButtonsStillBind()
        WithWindow("msfs",
            Sub(window)
                Assert.True(Wait.Until(Function()
                                           Avalonia.Threading.Dispatcher.UIThread.RunJobs()
                                           ' The status may be empty at first; waits until it
                                           ' names the MSFS adapter, showing the link failure.
                                           Return If(Status(window), "").Contains("MsfsAdapter")
                                       End Function))
                ' Bindings can still be edited and saved while the link is down.
                window.ApplyPick("PDC R", "BB52", 1, New CommandPickerWindow.PickResult(CommandPickerWindow.PickOutcome.Assign, New ButtonBinding With {.OnPress = Cmd.App}))
                Assert.Equal(Cmd.App, FlightConfig.Load().BindingFor("BB52", 1).OnPress)
            End Sub)
    End Sub

    <Fact>
    Public Async Function Telemetry_PostsOncePerDay_UnlessTurnedOff() As Task
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim stamp = Path.Combine(FlightConfig.ConfigDir, "telemetry-last.txt")
        Dim previous = HttpClient.DefaultProxy
        ' Routes HttpClient through the local listener, so the telemetry post arrives as a proxy
        ' request to the test.
        HttpClient.DefaultProxy = New WebProxy($"http://127.0.0.1:{CType(listener.LocalEndpoint, IPEndPoint).Port}")
        Using cts As New Threading.CancellationTokenSource()
            Try
                Telemetry.Start(New FlightConfig With {.Simulator = "XPlane"}, New LicenseManager(), cts.Token)
                ' Fails after ten seconds if telemetry never connects.
                Using client = Await listener.AcceptTcpClientAsync().WaitAsync(TimeSpan.FromSeconds(10))
                    Dim request = Await TelemetryStub.AnswerAsync(client)
                    ' A proxy request line holds the full endpoint after the method.
                    Assert.StartsWith("POST " & Telemetry.Endpoint, request.Line)
                    Assert.Contains("""license"":""trial""", request.Body)
                    ' The simulator name "XPlane" is sent in lower case.
                    Assert.Contains("""sim"":""xplane""", request.Body)
                End Using
                Assert.True(Wait.Until(Function() File.Exists(stamp)))
                ' The stamp holds the UTC date of the last post in yyyy-MM-dd form.
                Assert.Equal(Date.UtcNow.ToString("yyyy-MM-dd"), File.ReadAllText(stamp))

                ' With the stamp gone, a post would be due again today, so only the off setting
                ' can keep the next start quiet.
                File.Delete(stamp)
                Telemetry.Start(New FlightConfig With {.Telemetry = False}, New LicenseManager(), cts.Token)
                Await Task.Delay(500)
                ' No connection within 500 ms shows no post was attempted.
                Assert.False(listener.Pending())
            Finally
                cts.Cancel()
                ' Restores the process-wide proxy so later tests use the normal one.
                HttpClient.DefaultProxy = previous
                listener.Stop()
            End Try
        End Using
    End Function
End Class
