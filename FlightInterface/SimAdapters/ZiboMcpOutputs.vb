' Mirrors the Zibo 737 MCP state from X-Plane onto the PAP3 MCP hardware. Start subscribes each
' dataref through XPlaneAdapter and stores one handler per returned subscription index.
' OnDatarefChanged then looks up that index and runs the handler. Display handlers change one
' field of the shared _display and resend the whole set; LED, solenoid and backlight handlers
' drive their outputs directly. DisposeAsync detaches the event, drops the handlers and turns
' every output off.
Imports FlightInterface.Hardware

''' <summary>
''' Pont temps réel : datarefs du MCP Zibo -> PAP3 MCP (afficheurs 7 segments + LED).
'''
''' Chaque dataref est abonné auprès de <see cref="XPlaneAdapter"/> ; la valeur reçue est
''' routée vers son handler par l'index d'abonnement.
''' </summary>
Namespace SimAdapters
    Public NotInheritable Class ZiboMcpOutputs
        Implements IAsyncDisposable

        ' Datarefs statiques.
        Private Const DrMcpSpeed As String = "laminar/B738/autopilot/mcp_speed_dial_kts_mach"
        Private Const DrSpeedIsMach As String = "sim/cockpit/autopilot/airspeed_is_mach"
        Private Const DrMcpHdg As String = "laminar/B738/autopilot/mcp_hdg_dial"
        Private Const DrMcpAlt As String = "laminar/B738/autopilot/mcp_alt_dial"

        Private ReadOnly _out As PapMcpOutput
        Private ReadOnly _xp As XPlaneAdapter
        ''' <summary>
        ''' Holds the last known value of every MCP display field. Each handler changes one field
        ''' and Refresh sends the whole set, so fields not touched by an update keep their previous
        ''' values.
        ''' </summary>
        Private _display As McpDisplayData = McpDisplayData.Default()
        ''' <summary>
        ''' Keyed by the index that _xp.Subscribe returns. Assigning through the indexer means a
        ''' repeated index replaces the earlier handler instead of throwing.
        ''' </summary>
        Private ReadOnly _handlers As New Dictionary(Of Integer, Action(Of Single))()

        ' Rétroéclairage des cadrans, piloté par un dataref optionnel.
        Private ReadOnly _backlight As CaptainBacklight
        Private ReadOnly _backlightDataref As String
        ' Rétroéclairage côté copilote.
        Private ReadOnly _foBacklight As CaptainBacklight
        Private ReadOnly _foBacklightDataref As String

        ' Puissance des afficheurs = avionics_on ET dspl_light_test <> 2.
        Private _avionicsOn As Boolean = True
        ''' <summary>
        ''' Raw dspl_light_test value, rounded with CInt only in RecomputePower. The default 0 means
        ''' no test mode, so power then depends only on _avionicsOn, which starts True.
        ''' </summary>
        Private _displayTestMode As Single

        Public Sub New(output As PapMcpOutput, xplane As XPlaneAdapter,
                       backlight As CaptainBacklight, backlightDataref As String,
                       Optional foBacklight As CaptainBacklight = Nothing,
                       Optional foBacklightDataref As String = Nothing)
            ' Only the output and the adapter are required. A null backlight gets a stand-alone
            ' CaptainBacklight, and a blank backlight dataref just skips that subscription in
            ' Start.
            If output Is Nothing Then Throw New ArgumentNullException(NameOf(output))
            If xplane Is Nothing Then Throw New ArgumentNullException(NameOf(xplane))
            _out = output
            _xp = xplane
            ' Both backlights are always non-null after construction, so Start and DisposeAsync
            ' call them without checks. The copilot default is built on CaptainBacklight.FoPids.
            _backlight = If(backlight, New CaptainBacklight(Nothing))
            _backlightDataref = backlightDataref
            ' Copilote : rétroéclairage sur les pids FO.
            _foBacklight = If(foBacklight,
                New CaptainBacklight(CaptainBacklight.FoPids))
            _foBacklightDataref = foBacklightDataref
        End Sub

        ''' <summary>
        ''' Backlights start and the display is initialised and sent with its default state before
        ''' any dataref is subscribed. The hardware is therefore coherent before the first simulator
        ''' value arrives.
        ''' </summary>
        Public Sub Start()
            _backlight.Start()
            _foBacklight.Start()
            _out.InitializeDisplay()
            _out.SendDisplay(_display) ' état initial cohérent

            ' The event handler is attached before any Subscribe call. Each later call to Start
            ' attaches it once more.
            AddHandler _xp.DatarefChanged, AddressOf OnDatarefChanged

            If Not String.IsNullOrWhiteSpace(_backlightDataref) Then
                Subscribe(_backlightDataref,
                    Sub(v) _backlight.SetRatio(v))
            End If
            If Not String.IsNullOrWhiteSpace(_foBacklightDataref) Then
                Subscribe(_foBacklightDataref,
                    Sub(v) _foBacklight.SetRatio(v))
            End If

            ' Vitesse (IAS/Mach).
            Subscribe(DrMcpSpeed, Sub(v)
                                      _display.Speed = v
                                      Refresh()
                                  End Sub)
            Subscribe(DrSpeedIsMach, Sub(v)
                                         ' Any nonzero value counts as Mach, so 1.0 and 0.3 both
                                         ' set SpdMach, while the LEDs below use a 0.5 threshold.
                                         _display.SpdMach = v <> 0
                                         Refresh()
                                     End Sub)
            ' Cap / Altitude.
            Subscribe(DrMcpHdg, Sub(v)
                                    ' CInt rounds to nearest with ties to even: 359.6 gives 360
                                    ' and 2.5 gives 2.
                                    _display.Heading = CInt(v)
                                    Refresh()
                                End Sub)
            Subscribe(DrMcpAlt, Sub(v)
                                    _display.Altitude = CInt(v)
                                    Refresh()
                                End Sub)
            ' Vario : valeur + affichage.
            Subscribe("sim/cockpit2/autopilot/vvi_dial_fpm",
                Sub(v)
                    _display.VerticalSpeed = v
                    Refresh()
                End Sub)
            Subscribe("laminar/B738/autopilot/vvi_dial_show",
                Sub(v)
                    _display.VerticalSpeedVisible = v <> 0
                    Refresh()
                End Sub)
            ' SPD : affichage.
            Subscribe("laminar/B738/autopilot/show_ias",
                Sub(v)
                    _display.SpeedVisible = v <> 0
                    Refresh()
                End Sub)
            ' Course Capt / FO.
            Subscribe("laminar/B738/autopilot/course_pilot",
                Sub(v)
                    _display.CrsCapt = CInt(v)
                    Refresh()
                End Sub)
            Subscribe("laminar/B738/autopilot/course_copilot",
                Sub(v)
                    _display.CrsFo = CInt(v)
                    Refresh()
                End Sub)

            ' Digits A / 8.
            Subscribe("laminar/B738/mcp/digit_A", Sub(v)
                                                      _display.DigitA = v <> 0
                                                      Refresh()
                                                  End Sub)
            Subscribe("laminar/B738/mcp/digit_8", Sub(v)
                                                      _display.Digit8 = v <> 0
                                                      Refresh()
                                                  End Sub)

            ' Puissance des afficheurs.
            Subscribe("sim/cockpit/electrical/avionics_on",
                Sub(v)
                    _avionicsOn = v <> 0
                    RecomputePower()
                End Sub)
            Subscribe("laminar/B738/dspl_light_test",
                Sub(v)
                    _displayTestMode = v
                    RecomputePower()
                End Sub)

            ' LED (ids 3..19 du PAP3).
            SubLed("laminar/B738/autopilot/n1_status1", 3)
            SubLed("laminar/B738/autopilot/speed_status1", 4)
            SubLed("laminar/B738/autopilot/vnav_status1", 5)
            SubLed("laminar/B738/autopilot/lvl_chg_status", 6)
            SubLed("laminar/B738/autopilot/hdg_sel_status", 7)
            SubLed("laminar/B738/autopilot/lnav_status", 8)
            SubLed("laminar/B738/autopilot/vorloc_status", 9)
            SubLed("laminar/B738/autopilot/app_status", 10)
            SubLed("laminar/B738/autopilot/alt_hld_status", 11)
            SubLed("laminar/B738/autopilot/vs_status", 12)
            SubLed("laminar/B738/autopilot/cmd_a_status", 13)
            SubLed("laminar/B738/autopilot/cws_a_status", 14)
            SubLed("laminar/B738/autopilot/cmd_b_status", 15)
            SubLed("laminar/B738/autopilot/cws_b_status", 16)
            SubLed("laminar/B738/autopilot/autothrottle_status1", 17)
            SubLed("laminar/B738/autopilot/master_capt_status", 18)
            SubLed("laminar/B738/autopilot/master_fo_status", 19)

            ' Solénoïde A/T.
            Subscribe("laminar/B738/autopilot/autothrottle_arm_pos",
                Sub(v) _out.SetAtSolenoid(v <> 0))
        End Sub

        ''' <summary>
        ''' Shared by all display and power subscriptions. Each dataref is subscribed with the same
        ''' second argument, 5.
        ''' </summary>
        Private Sub Subscribe(dataref As String, apply As Action(Of Single))
            Dim idx = _xp.Subscribe(dataref, 5)
            _handlers(idx) = apply
        End Sub

        Private Sub SubLed(dataref As String, led As Byte)
            Dim idx = _xp.Subscribe(dataref, 5)
            ' An LED is lit only above 0.5, so a value of 0.5 leaves it off and 1.0 turns it on.
            ' The led byte is captured per call, so each lambda keeps its own id.
            _handlers(idx) = Sub(v) _out.SetLed(led, v > 0.5F)
        End Sub

        ''' <summary>
        ''' A non-numeric index, or one with no stored handler, is ignored silently. A handler that
        ''' throws is logged and swallowed, so one failing output does not stop later updates.
        ''' </summary>
        Private Sub OnDatarefChanged(indexText As String, value As Double)
            Dim idx As Integer
            Dim h As Action(Of Single) = Nothing
            If Integer.TryParse(indexText, idx) AndAlso _handlers.TryGetValue(idx, h) Then
                Try
                    ' The adapter's Double is narrowed to Single here, the only type the handlers
                    ' take.
                    h(CSng(value))
                Catch ex As Exception
                    Console.WriteLine($"[Sorties] Envoi MCP en échec : {ex.Message}")
                End Try
            End If
        End Sub

        Private Sub RecomputePower()
            ' Worked values: mode 0 with avionics on gives test off and enabled. Mode 1 gives test
            ' on and enabled. Mode 2 gives test on and blank. A raw 1.6 rounds to 2 and also
            ' blanks; with avionics off the display is blank in every mode.
            Dim mode = CInt(_displayTestMode)
            ' dspl_light_test >= 1 => affichage de test ; = 2 => extinction ;
            ' allumage seulement si avionics_on l'autorise.
            _display.DisplayTest = mode >= 1
            _display.DisplayEnabled = mode <> 2 AndAlso _avionicsOn
            Refresh()
        End Sub

        Private Sub Refresh()
            _out.SendDisplay(_display)
        End Sub

        Public Function DisposeAsync() As ValueTask Implements IAsyncDisposable.DisposeAsync
            ' Unhooking comes first so no handler can resend the display after the outputs are
            ' turned off below. Datarefs stay subscribed on the adapter, but their values no
            ' longer reach a handler.
            RemoveHandler _xp.DatarefChanged, AddressOf OnDatarefChanged
            _handlers.Clear()
            ' Extinction des sorties au détachement.
            _out.TurnOff()
            _backlight.TurnOff()
            _foBacklight.TurnOff()
            Return ValueTask.CompletedTask
        End Function
    End Class
End Namespace
