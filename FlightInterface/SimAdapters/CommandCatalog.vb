Namespace SimAdapters
    ''' <summary>
    ''' Traduction Cmd → commande de l'avion du simulateur choisi : commandes X-Plane du Zibo 737
    ''' (laminar/B738/…, sim/…), ou noms d'événements PMDG 737 pour "msfs" (PMDG.B737.MCP_LNAV).
    ''' Une Cmd sans commande dans l'avion est absente du catalogue.
    ''' </summary>
    Public Module CommandCatalog

        ''' <summary>
        ''' MCP : commande Zibo et nom d'événement PMDG. Le Zibo n'a que des bascules pour A/T ARM,
        ''' F/D et la barre de débrayage : les deux positions d'un inverseur envoient la bascule.
        ''' </summary>
        Private ReadOnly Mcp As (Cmd As Cmd, Zibo As String, Pmdg As String)() = {
            (Cmd.Course1Cw, "laminar/B738/autopilot/course_pilot_up", "MCP_CRS_L_INC"),
            (Cmd.Course1Ccw, "laminar/B738/autopilot/course_pilot_dn", "MCP_CRS_L_DEC"),
            (Cmd.Course2Cw, "laminar/B738/autopilot/course_copilot_up", "MCP_CRS_R_INC"),
            (Cmd.Course2Ccw, "laminar/B738/autopilot/course_copilot_dn", "MCP_CRS_R_DEC"),
            (Cmd.SpeedCw, "sim/autopilot/airspeed_up", "MCP_SPEED_INC"),
            (Cmd.SpeedCcw, "sim/autopilot/airspeed_down", "MCP_SPEED_DEC"),
            (Cmd.HeadingCw, "laminar/B738/autopilot/heading_up", "MCP_HEADING_INC"),
            (Cmd.HeadingCcw, "laminar/B738/autopilot/heading_dn", "MCP_HEADING_DEC"),
            (Cmd.AltitudeCw, "laminar/B738/autopilot/altitude_up", "MCP_ALTITUDE_INC"),
            (Cmd.AltitudeCcw, "laminar/B738/autopilot/altitude_dn", "MCP_ALTITUDE_DEC"),
            (Cmd.VertSpeedCw, "sim/autopilot/vertical_speed_up", "MCP_VS_INC"),
            (Cmd.VertSpeedCcw, "sim/autopilot/vertical_speed_down", "MCP_VS_DEC"),
            (Cmd.N1, "laminar/B738/autopilot/n1_press", "MCP_N1"),
            (Cmd.Speed, "laminar/B738/autopilot/speed_press", "MCP_SPEED"),
            (Cmd.Vnav, "laminar/B738/autopilot/vnav_press", "MCP_VNAV"),
            (Cmd.LvlChg, "laminar/B738/autopilot/lvl_chg_press", "MCP_LVL_CHG"),
            (Cmd.HeadingSel, "laminar/B738/autopilot/hdg_sel_press", "MCP_HDG_SEL"),
            (Cmd.Lnav, "laminar/B738/autopilot/lnav_press", "MCP_LNAV"),
            (Cmd.VorLoc, "laminar/B738/autopilot/vorloc_press", "MCP_VOR_LOC"),
            (Cmd.App, "laminar/B738/autopilot/app_press", "MCP_APP"),
            (Cmd.AltHold, "laminar/B738/autopilot/alt_hld_press", "MCP_ALT_HOLD"),
            (Cmd.VertSpeed, "laminar/B738/autopilot/vs_press", "MCP_VS"),
            (Cmd.CmdA, "laminar/B738/autopilot/cmd_a_press", "MCP_CMD_A"),
            (Cmd.CmdB, "laminar/B738/autopilot/cmd_b_press", "MCP_CMD_B"),
            (Cmd.CwsA, "laminar/B738/autopilot/cws_a_press", "MCP_CWS_A"),
            (Cmd.CwsB, "laminar/B738/autopilot/cws_b_press", "MCP_CWS_B"),
            (Cmd.SpeedIntv, "laminar/B738/autopilot/spd_interv", "MCP_SPD_INTV"),
            (Cmd.AltIntv, "laminar/B738/autopilot/alt_interv", "MCP_ALT_INTV"),
            (Cmd.IasMachToggle, "laminar/B738/autopilot/change_over_press", "MCP_IAS_MACH"),
            (Cmd.ApDisengage, "laminar/B738/autopilot/disconnect_toggle", "MCP_DISENGAGE_BAR_DOWN"),
            (Cmd.ApEngage, "laminar/B738/autopilot/disconnect_toggle", "MCP_DISENGAGE_BAR_UP"),
            (Cmd.AtArm, "laminar/B738/autopilot/autothrottle_arm_toggle", "MCP_AT_ARM_ON"),
            (Cmd.AtDisarm, "laminar/B738/autopilot/autothrottle_arm_toggle", "MCP_AT_ARM_OFF"),
            (Cmd.FdCaptOn, "laminar/B738/autopilot/flight_director_toggle", "MCP_FD_L_ON"),
            (Cmd.FdCaptOff, "laminar/B738/autopilot/flight_director_toggle", "MCP_FD_L_OFF"),
            (Cmd.FdFoOn, "laminar/B738/autopilot/flight_director_fo_toggle", "MCP_FD_R_ON"),
            (Cmd.FdFoOff, "laminar/B738/autopilot/flight_director_fo_toggle", "MCP_FD_R_OFF"),
            (Cmd.BankAngle10, Nothing, "MCP_BANK_ANGLE_10"),
            (Cmd.BankAngle15, Nothing, "MCP_BANK_ANGLE_15"),
            (Cmd.BankAngle20, Nothing, "MCP_BANK_ANGLE_20"),
            (Cmd.BankAngle25, Nothing, "MCP_BANK_ANGLE_25"),
            (Cmd.BankAngle30, Nothing, "MCP_BANK_ANGLE_30")}

        ''' <summary>
        ''' EFIS commandant ; les membres Fo suivent dans le même ordre. Dans le motif Zibo, {s}
        ''' devient capt/fo, {p} pilot/copilot et {m} cpt/fo. Les positions des sélecteurs de
        ''' portée et de mode passent par ZiboRotaryStepper et n'ont pas de commande X-Plane.
        ''' </summary>
        Private ReadOnly Efis As (Cmd As Cmd, Zibo As String, Pmdg As String)() = {
            (Cmd.EfisWxr, "laminar/B738/EFIS_control/{s}/push_button/wxr_press", "WXR"),
            (Cmd.EfisSta, "laminar/B738/EFIS_control/{s}/push_button/sta_press", "STA"),
            (Cmd.EfisWpt, "laminar/B738/EFIS_control/{s}/push_button/wpt_press", "WPT"),
            (Cmd.EfisArpt, "laminar/B738/EFIS_control/{s}/push_button/arpt_press", "ARPT"),
            (Cmd.EfisData, "laminar/B738/EFIS_control/{s}/push_button/data_press", "DATA"),
            (Cmd.EfisPos, "laminar/B738/EFIS_control/{s}/push_button/pos_press", "POS"),
            (Cmd.EfisTerr, "laminar/B738/EFIS_control/{s}/push_button/terr_press", "TERR"),
            (Cmd.EfisCtr, "laminar/B738/EFIS_control/{s}/push_button/ctr_press", "CTR"),
            (Cmd.EfisVsd, Nothing, "VSD"),
            (Cmd.EfisTfc, "laminar/B738/EFIS_control/{s}/push_button/tfc_press", "TFC"),
            (Cmd.EfisRst, "laminar/B738/EFIS_control/{s}/push_button/rst_press", "RST"),
            (Cmd.EfisStd, "laminar/B738/EFIS_control/{s}/push_button/std_press", "STD"),
            (Cmd.EfisMtrs, "laminar/B738/EFIS_control/{s}/push_button/mtrs_press", "MTRS"),
            (Cmd.EfisFpv, "laminar/B738/EFIS_control/{s}/push_button/fpv_press", "FPV"),
            (Cmd.EfisBaroUp, "laminar/B738/{p}/barometer_up", "BARO_INC"),
            (Cmd.EfisBaroDn, "laminar/B738/{p}/barometer_down", "BARO_DEC"),
            (Cmd.EfisBaroInHpaHpa, "laminar/B738/EFIS_control/{s}/baro_in_hpa_up", "BARO_HPA"),
            (Cmd.EfisBaroInHpaIn, "laminar/B738/EFIS_control/{s}/baro_in_hpa_dn", "BARO_IN"),
            (Cmd.EfisMinimumsUp, "laminar/B738/pfd/dh_{p}_up", "MINIMUMS_INC"),
            (Cmd.EfisMinimumsDn, "laminar/B738/pfd/dh_{p}_dn", "MINIMUMS_DEC"),
            (Cmd.EfisMinsRadio, "laminar/B738/EFIS_control/{m}/minimums_dn", "MINIMUMS_RADIO"),
            (Cmd.EfisMinsBaro, "laminar/B738/EFIS_control/{m}/minimums_up", "MINIMUMS_BARO"),
            (Cmd.EfisVor1On, "laminar/B738/EFIS_control/{s}/vor1_off_up", "VOR1_ON"),
            (Cmd.EfisVor1Off, "laminar/B738/EFIS_control/{s}/vor1_off_dn", "VOR1_OFF"),
            (Cmd.EfisAdf1On, "laminar/B738/EFIS_control/{s}/vor1_off_dn", "ADF1_ON"),
            (Cmd.EfisAdf1Off, "laminar/B738/EFIS_control/{s}/vor1_off_up", "ADF1_OFF"),
            (Cmd.EfisVor2On, "laminar/B738/EFIS_control/{s}/vor2_off_up", "VOR2_ON"),
            (Cmd.EfisVor2Off, "laminar/B738/EFIS_control/{s}/vor2_off_dn", "VOR2_OFF"),
            (Cmd.EfisAdf2On, "laminar/B738/EFIS_control/{s}/vor2_off_dn", "ADF2_ON"),
            (Cmd.EfisAdf2Off, "laminar/B738/EFIS_control/{s}/vor2_off_up", "ADF2_OFF"),
            (Cmd.EfisModeUp, "laminar/B738/EFIS_control/{s}/map_mode_up", "MODE_INC"),
            (Cmd.EfisModeDn, "laminar/B738/EFIS_control/{s}/map_mode_dn", "MODE_DEC"),
            (Cmd.EfisRangeUp, "laminar/B738/EFIS_control/{s}/map_range_up", "RANGE_INC"),
            (Cmd.EfisRangeDn, "laminar/B738/EFIS_control/{s}/map_range_dn", "RANGE_DEC"),
            (Cmd.EfisRange5, Nothing, "RANGE_5"),
            (Cmd.EfisRange10, Nothing, "RANGE_10"),
            (Cmd.EfisRange20, Nothing, "RANGE_20"),
            (Cmd.EfisRange40, Nothing, "RANGE_40"),
            (Cmd.EfisRange80, Nothing, "RANGE_80"),
            (Cmd.EfisRange160, Nothing, "RANGE_160"),
            (Cmd.EfisRange320, Nothing, "RANGE_320"),
            (Cmd.EfisRange640, Nothing, "RANGE_640"),
            (Cmd.EfisModeApp, Nothing, "MODE_APP"),
            (Cmd.EfisModeVor, Nothing, "MODE_VOR"),
            (Cmd.EfisModeMap, Nothing, "MODE_MAP"),
            (Cmd.EfisModePln, Nothing, "MODE_PLN")}

        ''' <summary>Touches CDU dont le suffixe Zibo (fmc1_…) n'est pas le nom de la Cmd en minuscules.</summary>
        Private ReadOnly CduSuffixes As New Dictionary(Of Cmd, String) From {
            {Cmd.InitRef, "init_ref"}, {Cmd.MenuKey, "menu"}, {Cmd.DepArr, "dep_app"},
            {Cmd.N1Limit, "n1_lim"}, {Cmd.PrevPage, "prev_page"}, {Cmd.NextPage, "next_page"},
            {Cmd.Dot, "period"}, {Cmd.PlusMinus, "minus"}, {Cmd.Space, "SP"}}

        ''' <summary>
        ''' Built once, when the module is first used. VB runs shared field initializers in the
        ''' order they are written, so Mcp, Efis and CduSuffixes already hold their arrays when
        ''' Build reads them. If these two lines were moved above those tables, Build would read
        ''' Nothing and fail.
        ''' </summary>
        Private ReadOnly Zibo As IReadOnlyDictionary(Of Cmd, String) = Build(False)
        ''' <summary>
        ''' This table and Zibo are separate dictionaries. Each call to ForSim hands out one of
        ''' these two shared instances rather than building a new one.
        ''' </summary>
        Private ReadOnly Pmdg As IReadOnlyDictionary(Of Cmd, String) = Build(True)

        ''' <summary>
        ''' Catalogue du simulateur : "msfs" (casse indifférente) donne les événements PMDG, tout
        ''' autre simulateur les commandes X-Plane du Zibo.
        ''' </summary>
        Public Function ForSim(simulator As String) As IReadOnlyDictionary(Of Cmd, String)
            ' String.Equals returns False for a Nothing simulator, so a missing setting falls back
            ' to the Zibo table. LiveLink.StartAsync uses the same "msfs" test to pick its
            ' adapter, which keeps the catalog and the adapter matched.
            Return If(String.Equals(simulator, "msfs", StringComparison.OrdinalIgnoreCase), Pmdg, Zibo)
        End Function

        ''' <summary>
        ''' Fills one table from three sources: the MCP rows, the EFIS rows (each expanded into a
        ''' captain entry and an FO entry), and the contiguous CDU range (expanded the same way). A
        ''' later assignment to the same Cmd replaces an earlier one.
        ''' </summary>
        Private Function Build(pmdg As Boolean) As IReadOnlyDictionary(Of Cmd, String)
            Dim map As New Dictionary(Of Cmd, String)()
            ' Two Cmds may share one Zibo command, as ApDisengage and ApEngage do. This causes no
            ' clash, because the key is the Cmd and not the command text.
            For Each m In Mcp
                ' Every PMDG row carries an event name, so each becomes a full event such as
                ' "PMDG.B737.MCP_LNAV". The Zibo value is used as it stands and may be Nothing.
                Dim name = If(pmdg, "PMDG.B737." & m.Pmdg, m.Zibo)
                ' Rows without a Zibo command are left out here, so Cmd.BankAngle10 to
                ' Cmd.BankAngle30 have no X-Plane entry. LiveLink.Payload then returns Nothing for
                ' them, and nothing is sent.
                If name IsNot Nothing Then map(m.Cmd) = name
            Next
            ' Les membres Fo de l'EFIS et du CDU suivent ceux du commandant dans le même ordre.
            Dim efisFo = Cmd.EfisWxrFo - Cmd.EfisWxr
            ' Each EFIS row produces two entries: one under its own Cmd, and one under the Cmd
            ' that lies efisFo values further on. That second entry is correct only while the Fo
            ' enum members keep exactly the same order and spacing as the captain ones.
            For Each e In Efis
                If pmdg Then
                    ' The PMDG side is written even for rows whose Zibo value is Nothing. For
                    ' example, Cmd.EfisRange40 becomes "PMDG.B737.EFIS_CPT_RANGE_40" and its FO
                    ' twin becomes "PMDG.B737.EFIS_FO_RANGE_40".
                    map(e.Cmd) = "PMDG.B737.EFIS_CPT_" & e.Pmdg
                    map(e.Cmd + efisFo) = "PMDG.B737.EFIS_FO_" & e.Pmdg
                ElseIf e.Zibo IsNot Nothing Then
                    ' Captain substitution: "laminar/B738/pfd/dh_{p}_up" becomes
                    ' "laminar/B738/pfd/dh_pilot_up", and "EFIS_control/{m}/minimums_dn" becomes
                    ' "EFIS_control/cpt/minimums_dn". Only one placeholder appears in each
                    ' pattern, but all three are replaced anyway.
                    map(e.Cmd) = e.Zibo.Replace("{s}", "capt").Replace("{p}", "pilot").Replace("{m}", "cpt")
                    ' The same pattern for the FO side: {s} becomes "fo", {p} becomes "copilot"
                    ' and {m} becomes "fo". For example, "laminar/B738/copilot/barometer_up".
                    map(e.Cmd + efisFo) = e.Zibo.Replace("{s}", "fo").Replace("{p}", "copilot").Replace("{m}", "fo")
                End If
            Next
            ' The distance between the two CDUs in the enum. It works like efisFo, so the FO keys
            ' must be declared in the same order as the captain keys.
            Dim cduFo = Cmd.Lsk1LFo - Cmd.Lsk1L
            ' Walks every numeric enum value from Lsk1L through Clr. Any key placed outside that
            ' range, or declared out of order, would be missed or given the wrong FO twin.
            For c = Cmd.Lsk1L To Cmd.Clr
                Dim key As String = Nothing
                If pmdg Then
                    ' PMDG ignores CduSuffixes and uses the upper-cased Cmd name. For example,
                    ' Lsk1L gives "PMDG.B737.CDU_L_LSK1L" and "PMDG.B737.CDU_R_LSK1L", and InitRef
                    ' gives "CDU_L_INITREF".
                    key = c.ToString().ToUpperInvariant()
                    map(c) = "PMDG.B737.CDU_L_" & key
                    map(c + cduFo) = "PMDG.B737.CDU_R_" & key
                Else
                    ' The override table wins over the name rule. For example, Cmd.Dot gives
                    ' "fmc1_period" and Cmd.Space gives "fmc1_SP". The keys listed there keep
                    ' their exact case.
                    If Not CduSuffixes.TryGetValue(c, key) Then
                        ' The name rule is tried in this order: the "Lsk" prefix is dropped, then
                        ' "D" plus a single digit keeps only the digit, then single characters
                        ' keep their case, and every other name is lower-cased.
                        Dim n = c.ToString()
                        ' Lsk1L → 1L, D7 → 7, A → A, Exec → exec.
                        key = If(n.StartsWith("Lsk"), n.Substring(3),
                              If(n.Length = 2 AndAlso n(0) = "D"c AndAlso Char.IsDigit(n(1)), n.Substring(1),
                              If(n.Length = 1, n, n.ToLowerInvariant())))
                    End If
                    ' The captain CDU uses the fmc1 prefix and the FO CDU uses the fmc2 prefix,
                    ' both with the same key. For example, D7 gives "fmc1_7" and "fmc2_7".
                    map(c) = "laminar/B738/button/fmc1_" & key
                    map(c + cduFo) = "laminar/B738/button/fmc2_" & key
                End If
            Next
            ' The mutable Dictionary is returned typed as read-only. ForSim gives the same
            ' instance to every caller, so nothing is ever added after Build.
            Return map
        End Function
    End Module
End Namespace
