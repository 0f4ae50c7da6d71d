Imports FlightInterface.Hardware
Imports FlightInterface.SimAdapters
Imports FlightInterface.Stubs
Imports Xunit

Public Class LiveLinkTests
    ''' <summary>
    ''' The command the live link sends for a range detent change; the range selector test expects
    ''' only this step command, never a direct per-detent command.
    ''' </summary>
    Private Const RangeUp As String = "laminar/B738/EFIS_control/capt/map_range_up"

    Public Sub New()
        ' Each test starts from an empty temporary profile, so mappings saved by another test
        ' cannot leak into this one.
        TestEnv.Reset()
    End Sub

    ''' <summary>Liaison X-Plane vers le socket du test, panneaux virtuels ouverts.</summary>
    Private Shared Async Function RunLinkAsync(sim As FakeSim, configure As Action(Of FlightConfig), body As Action(Of List(Of Byte()))) As Task
        ' The configure callback runs after these defaults, so a test can add mappings but cannot
        ' lose the loopback host and port.
        Dim config As New FlightConfig With {.Simulator = "xplane", .Host = "127.0.0.1", .Port = sim.Port}
        configure(config)
        Using devices As New GenericDeviceManager()
            devices.OpenAll()
            Dim link As New LiveLink(config, devices)
            Await link.StartAsync()
            ' Collects the RREF subscription packets the link sends on start, which are also what
            ' set FakeSim.LastSender for later answers; body receives them so a test can look up
            ' the index given to each dataref.
            Dim subscriptions = sim.Receive(300)
            Try
                body(subscriptions)
            Finally
                ' Body is a synchronous action, so disposal is waited on here; the link is stopped
                ' before the virtual devices are disposed by the Using block.
                link.DisposeAsync().AsTask().Wait()
            End Try
        End Using
    End Function

    <Fact>
    Public Async Function Press_SendsBoundCommand_ReleaseWithoutOnReleaseSendsNothing() As Task
        Using sim As New FakeSim()
            Await RunLinkAsync(sim, Sub(c) c.SetDeviceMapping("BF0F", 5, New ButtonBinding With {.OnPress = Cmd.Lnav}),
                Sub(subscriptions)
                    Dim pap = VirtualPanels.Find(WinCtrlIds.PapMcpProductId)
                    pap.SetButton(5, True)
                    Assert.Equal({"laminar/B738/autopilot/lnav_press"}, sim.Commands(400))
                    pap.SetButton(5, False)
                    ' The 400 ms window gives a late packet time to arrive, so an empty result
                    ' means release produced no command.
                    Assert.Empty(sim.Commands(400))
                End Sub)
        End Using
    End Function

    <Fact>
    Public Async Function HeldButton_Repeats_UntilReleased() As Task
        Using sim As New FakeSim()
            Await RunLinkAsync(sim, Sub(c) c.SetDeviceMapping("BB61", 3, New ButtonBinding With {.OnPress = Cmd.HeadingCw, .AutoRepeat = True, .RepeatDelayMs = 100, .RepeatIntervalMs = 50}),
                Sub(subscriptions)
                    Dim pdc = VirtualPanels.Find(WinCtrlIds.PdcLeftProductId)
                    pdc.SetButton(3, True)
                    ' With a 100 ms delay and 50 ms interval, the press plus several repeats fit
                    ' in 800 ms; three is a deliberately low floor.
                    Assert.True(sim.Commands(800).Count >= 3)
                    pdc.SetButton(3, False)
                    ' Drains packets already in flight at release, so only commands sent after
                    ' release can fail the next check.
                    sim.Receive(100)
                    Assert.Empty(sim.Commands(300))
                End Sub)
        End Using
    End Function

    <Fact>
    Public Async Function RangeSelector_StepsFromItsLastDetent() As Task
        Using sim As New FakeSim()
            Await RunLinkAsync(sim, Sub(c)
                                        c.SetDeviceMapping("BB61", 10, New ButtonBinding With {.OnPress = Cmd.EfisRange10})
                                        c.SetDeviceMapping("BB61", 11, New ButtonBinding With {.OnPress = Cmd.EfisRange40})
                                    End Sub,
                Sub(subscriptions)
                    Dim pdc = VirtualPanels.Find(WinCtrlIds.PdcLeftProductId)
                    pdc.SetButton(10, True)
                    pdc.SetButton(10, False)
                    ' The first range detent is one up-step from where the link starts.
                    Assert.Equal({RangeUp}, sim.Commands(400))
                    pdc.SetButton(11, True)
                    pdc.SetButton(11, False)
                    ' Commands(400) returns only what arrived in its own window, so this is two
                    ' fresh up-steps: detent 40 is two steps beyond detent 10.
                    Assert.Equal({RangeUp, RangeUp}, sim.Commands(400))
                End Sub)
        End Using
    End Function

    <Fact>
    Public Async Function Pap3FollowsXPlane_DisplayAndBacklight() As Task
        Dim reports As New Concurrent.ConcurrentQueue(Of Byte())()
        Dim pap = VirtualPanels.Find(WinCtrlIds.PapMcpProductId)
        Dim record As Action(Of VirtualPanel, Byte()) = Sub(p, r) reports.Enqueue(r)
        ' Attached before the link starts, so output reports sent during startup are captured too.
        AddHandler pap.OutputReport, record
        Using sim As New FakeSim()
            Await RunLinkAsync(sim, Sub(c)
                                    End Sub,
                Sub(requests)
                    ' Finds the subscription whose dataref name starts at offset 13 and reads its
                    ' index at offset 9; First throws if that dataref was never subscribed.
                    Dim index = Function(dataref As String) BitConverter.ToInt32(requests.First(Function(p) Text.Encoding.ASCII.GetString(p, 13, dataref.Length) = dataref), 9)
                    ' Empties the queue so the following checks only see reports caused by the
                    ' answers below.
                    While reports.TryDequeue(Nothing)
                    End While

                    sim.Answer(index("laminar/B738/autopilot/mcp_hdg_dial"), 123)
                    ' Waits up to five seconds for an output report with these byte values after
                    ' the heading answer.
                    Assert.True(Wait.Until(Function() reports.Any(Function(r) r(5) = &H44 AndAlso r(13) = &H4F)))
                    ' Uses the backlight dataref of a default configuration, matching the one the
                    ' link subscribed to.
                    sim.Answer(index(New FlightConfig().XPlaneBacklightDataref), 0.5F)
                    ' Answering 0.5 is expected to produce a report with 3 at byte 5, 0 at byte 7
                    ' and 128 at byte 8.
                    Assert.True(Wait.Until(Function() reports.Any(Function(r) r(5) = 3 AndAlso r(7) = 0 AndAlso r(8) = 128)))
                End Sub)
        End Using
        ' Removes the handler so later tests that use the same virtual panel do not keep filling
        ' this queue.
        RemoveHandler pap.OutputReport, record
    End Function
End Class
