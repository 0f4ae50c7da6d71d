Imports FlightInterface.Hardware
Imports FlightInterface.Stubs
Imports Xunit

Public Class HardwareTests
    Public Sub New()
        TestEnv.Reset()
    End Sub

    <Fact>
    Public Sub OpenAll_OpensPanels_AndReportsEachButtonChange()
        Dim opened As New List(Of String)()
        Dim changes As New Concurrent.ConcurrentQueue(Of (String, Integer, Boolean))()
        Using manager As New GenericDeviceManager()
            AddHandler manager.DeviceOpened, Sub(name, pid) opened.Add($"{name} {pid}")
            AddHandler manager.ButtonChanged, Sub(panel, i, p) changes.Enqueue((panel.DeviceKey, i, p))
            manager.OpenAll()
            ' Opening is expected to follow the order of VirtualPanels.Panels, with each product
            ' ID given as four uppercase hex digits.
            Assert.Equal({"PAP3 MCP BF0F", "PDC L BB61", "PDC R BB52", "PFP3N CPT BB35"}, opened.ToArray())

            Dim pap = VirtualPanels.Find(WinCtrlIds.PapMcpProductId)
            ' The test expects only button 5's press and release to come through: neither the
            ' report with bit 50 set nor the three-byte report with ID 2 may raise an event.
            pap.SetButton(50, True)
            pap.SendInput(New Byte() {2, &HFF, &HFF})
            pap.SetButton(5, True)
            pap.SetButton(5, False)
            ' After the two expected events arrive, the 100 ms pause lets any late extra event
            ' land before the exact comparison.
            Assert.True(Wait.Until(Function() changes.Count >= 2))
            Threading.Thread.Sleep(100)
            Assert.Equal({("BF0F", 5, True), ("BF0F", 5, False)}, changes.ToArray())
            ' VirtualPanels.Panels is a shared module-level array, so bit 50 is cleared here to
            ' keep it from carrying into later tests.
            pap.SetButton(50, False)
        End Using
    End Sub

    <Fact>
    Public Sub ButtonBitmask_ReportsEachChangedBitLowestFirst_AndResetReportsHeldBitsAgain()
        Dim seen As New List(Of (Integer, Boolean))()
        Dim mask As New ButtonBitmask(2) With {.ButtonChanged = Sub(i, p) seen.Add((i, p))}
        ' Two mask bytes cover buttons 0 to 15. Byte 1 = 0x05 (binary 101) sets buttons 8 and 10.
        ' Then 0x06 (binary 110) releases 8 and presses 9, and 10 is unchanged so it gives no
        ' event.
        mask.Update({0, &H5}, 0, 2)
        mask.Update({0, &H6}, 0, 2)
        Assert.Equal({(8, True), (10, True), (8, False), (9, True)}, seen.ToArray())
        seen.Clear()
        ' Reset forgets the held state, so the same 0x06 report again reports 9 and 10 as newly
        ' pressed, lowest first.
        mask.Reset()
        mask.Update({0, &H6}, 0, 2)
        Assert.Equal({(9, True), (10, True)}, seen.ToArray())
    End Sub

    <Fact>
    Public Sub MaskOffset_WithId_WithoutId_TooShort()
        ' The arguments are 1, 5 and 2. If the first byte equals 1, the mask starts at 5. With any
        ' other first byte it starts one earlier, at 4. A three-byte report cannot hold two mask
        ' bytes at either place, so the result is -1.
        Assert.Equal(5, ReportLayout.MaskOffset({1, 0, 0, 0, 0, 9, 9}, 1, 5, 2))
        Assert.Equal(4, ReportLayout.MaskOffset({7, 0, 0, 0, 9, 9}, 1, 5, 2))
        Assert.Equal(-1, ReportLayout.MaskOffset({7, 0, 0}, 1, 5, 2))
    End Sub

    <Fact>
    Public Sub Backlight_SendsChangedLevelsToItsModulesOnly()
        Dim captain As New RecordingPanel()
        Dim fo As New RecordingPanel()
        Dim backlight As New CaptainBacklight()
        backlight.Add("PAP3", captain, WinCtrlIds.PapMcpProductId)
        backlight.Add("PDC R", fo, WinCtrlIds.PdcRightProductId)
        ' The PDC R module is not counted, so only the captain's PAP3 is kept.
        Assert.Equal(1, backlight.Count)

        backlight.SetRatio(0.5)
        ' A ratio of 0.5 gives one 14-byte frame with level 128 in byte 8 and channel 0 in byte 7.
        ' Bytes 5 and 6 hold the 3 and 0x49 that Describe in VirtualPanels recognises as a command
        ' report.
        Assert.Equal({2, &HF, &HBF, 0, 0, 3, &H49, 0, 128, 0, 0, 0, 0, 0}, captain.Sent.Single().Select(Function(b) CInt(b)).ToArray())
        backlight.SetRatio(0.5)
        ' Setting the same ratio again sends nothing, because only changed levels go out.
        Assert.Single(captain.Sent)
        backlight.TurnOff()
        backlight.SetRatio(0.5)
        ' TurnOff and the following 0.5 add four frames between them, so the same level is sent
        ' again after an off. The PDC R panel never receives anything.
        Assert.Equal(5, captain.Sent.Count)
        Assert.Empty(fo.Sent)
        ' Both left PDC product IDs, 0xBB61 and 0xBB62, are expected to share one destination.
        Assert.Equal(CaptainBacklight.DestinationFor(&HBB61), CaptainBacklight.DestinationFor(&HBB62))
    End Sub

    <Fact>
    Public Sub PapMcpOutput_FrameFollowsData_AndLedUsesControlReport()
        Dim hid As New RecordingPanel()
        Dim output As New PapMcpOutput(hid)
        Dim data = McpDisplayData.Default()
        data.Heading = 123
        output.SendDisplay(data)
        data.Heading = 124
        output.SendDisplay(data)
        Dim a = hid.Sent(0)
        Dim b = hid.Sent(1)
        ' Changing the heading from 123 to 124 changes only the units digit. Counting HDG digits
        ' from 0 after the 7-byte header, that digit is byte 7 + 6 = 13.
        Dim differing = Enumerable.Range(0, a.Length).Where(Function(i) a(i) <> b(i)).ToArray()
        ' HDG occupe les chiffres 4 à 6 de la trame, après l'en-tête de 7 octets.
        Assert.Equal({13}, differing)

        data.DisplayEnabled = False
        output.SendDisplay(data)
        ' With the display disabled, every byte after the 7-byte header is zero, whatever the data
        ' holds.
        Assert.All(hid.Sent(2).Skip(7), Sub(d) Assert.Equal(0, d))

        output.SetLed(5, True)
        ' SetLed puts the LED index (5) at byte 7 and the on state as 1 at byte 8, the same places
        ' the backlight frame uses for channel and level.
        Assert.Equal(CByte(5), hid.Sent(3)(7))
        Assert.Equal(CByte(1), hid.Sent(3)(8))
    End Sub
End Class
