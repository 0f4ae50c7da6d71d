Imports System.Text
Imports FlightInterface.Config
Imports FlightInterface.SimAdapters
Imports Xunit

Public Class SimulatorTests
    Public Sub New()
        ' Deletes the shared temporary profile before each test.
        TestEnv.Reset()
    End Sub

    <Fact>
    Public Async Function SimTester_SendsCatalogCommand_RefusesMissing_ReportsPmdgPayload() As Task
        Using sim As New FakeSim()
            Dim tester As New SimTester()
            ' TestAsync returns an outcome with Ok and a user message; on success the command is
            ' sent as a CMND packet to the given port.
            Dim r = Await tester.TestAsync("xplane", "127.0.0.1", sim.Port, Cmd.Lnav)
            Assert.True(r.Ok)
            Assert.StartsWith("Envoyé : ", r.Message)
            Assert.Equal({"laminar/B738/autopilot/lnav_press"}, sim.Commands(500))

            ' Un hôte introuvable prouve qu'aucune connexion n'est tentée.
            Dim missing = Await tester.TestAsync("xplane", "no.such.host.invalid", sim.Port, Cmd.EfisRange10)
            ' EfisRange10 has no entry in the X-Plane catalog, so the tester refuses before
            ' sending.
            Assert.False(missing.Ok)
            Assert.Contains("n'a pas de commande", missing.Message)

            Dim msfs = Await tester.TestAsync("MSFS", "127.0.0.1", sim.Port, Cmd.Lnav)
            ' For MSFS the tester does not report success but names the PMDG event it would use in
            ' its message.
            Assert.False(msfs.Ok)
            Assert.Contains("PMDG.B737.MCP_LNAV", msfs.Message)
            Await tester.DisposeAsync()
        End Using
    End Function

    <Fact>
    Public Sub Catalog_BuildsSideAndCduNamesFromTheirPatterns()
        ' The X-Plane catalog maps a command to the Zibo command path it sends.
        Dim zibo = CommandCatalog.ForSim("xplane")
        ' Captain-side CDU keys use fmc1 and first-officer keys use fmc2, with the same key
        ' suffix.
        Assert.Equal("laminar/B738/button/fmc1_1L", zibo(Cmd.Lsk1L))
        Assert.Equal("laminar/B738/button/fmc2_7", zibo(Cmd.D7Fo))
        Assert.Equal("laminar/B738/button/fmc2_period", zibo(Cmd.DotFo))
        Assert.Equal("laminar/B738/button/fmc1_exec", zibo(Cmd.Exec))
        Assert.Equal("laminar/B738/EFIS_control/fo/map_range_up", zibo(Cmd.EfisRangeUpFo))
        ' First-officer minimums use the copilot name rather than fo.
        Assert.Equal("laminar/B738/pfd/dh_copilot_dn", zibo(Cmd.EfisMinimumsDnFo))
        ' No direct command for this detent; the live link reaches it by stepping map_range_up
        ' instead.
        Assert.False(zibo.ContainsKey(Cmd.EfisRange10))
        Dim pmdg = CommandCatalog.ForSim("msfs")
        Assert.Equal("PMDG.B737.EFIS_FO_WXR", pmdg(Cmd.EfisWxrFo))
        Assert.Equal("PMDG.B737.CDU_R_CLR", pmdg(Cmd.ClrFo))
    End Sub

    <Fact>
    Public Async Function XPlane_Subscribe_RaisesOnlyChangedValues() As Task
        Using sim As New FakeSim()
            Dim xp As New XPlaneAdapter()
            Await xp.ConnectAsync("127.0.0.1", sim.Port, Threading.CancellationToken.None)
            Dim seen As New Concurrent.ConcurrentQueue(Of (String, Double))()
            AddHandler xp.DatarefChanged, Sub(i, v) seen.Enqueue((i, v))
            Dim index = xp.Subscribe("laminar/B738/autopilot/mcp_hdg_dial", 5)
            ' X-Plane RREF request layout: 4-byte tag and a separator, frequency at offset 5,
            ' index at 9, then a fixed 400-byte name field, 413 bytes in all.
            Dim request = sim.Receive(300).Single()
            Assert.Equal("RREF", Encoding.ASCII.GetString(request, 0, 4))
            Assert.Equal(413, request.Length)
            Assert.Equal(5, BitConverter.ToInt32(request, 5))
            Assert.Equal(index, BitConverter.ToInt32(request, 9))

            sim.Answer(index, 123)
            Assert.True(Wait.Until(Function() seen.Count = 1))
            ' A repeated value of 123 raises nothing; only the change to 124 raises a second
            ' event.
            sim.Answer(index, 123)
            sim.Answer(index, 124)
            Assert.True(Wait.Until(Function() seen.Count = 2))
            ' Events carry the subscription index as text, not the dataref name.
            Assert.Equal({(index.ToString(), 123.0), (index.ToString(), 124.0)}, seen.ToArray())

            Await xp.DisposeAsync()
            ' Disposing unsubscribes by resending the request with frequency 0.
            Dim cancel = sim.Receive(300).Single()
            Assert.Equal(0, BitConverter.ToInt32(cancel, 5))
        End Using
    End Function

    <Fact>
    Public Async Function Stepper_ReplaysStepsToTheTargetDetent() As Task
        Dim sent As New List(Of String)()
        Dim send As Func(Of String, Task) = Function(c)
                                                sent.Add(c)
                                                Return Task.CompletedTask
                                            End Function
        ' The first pair of commands steps the range selector and the second pair steps the mode
        ' selector; each selector keeps its own position.
        Dim stepper As New ZiboRotaryStepper("RUP", "RDN", "MUP", "MDN")
        ' Each call returns how many steps it sent: 1 up to reach Range10, 2 more up to Range40, 3
        ' down to Range5.
        Assert.Equal(1, Await stepper.StepToAsync(Cmd.EfisRange10, send))
        Assert.Equal(2, Await stepper.StepToAsync(Cmd.EfisRange40, send))
        Assert.Equal(3, Await stepper.StepToAsync(Cmd.EfisRange5, send))
        ' The mode selector moves independently: one mode-up step, with the range position
        ' untouched.
        Assert.Equal(1, Await stepper.StepToAsync(Cmd.EfisModeMap, send))
        ' A command the stepper does not handle sends nothing and returns 0.
        Assert.Equal(0, Await stepper.StepToAsync(Cmd.Lnav, send))
        Assert.False(stepper.Handles(Cmd.Lnav))
        Assert.Equal({"RUP", "RUP", "RUP", "RDN", "RDN", "RDN", "MUP"}, sent.ToArray())
    End Function
End Class
