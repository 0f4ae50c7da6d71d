Namespace SimAdapters

    ''' Parsed state of the PMDG MCP — brightness, selector values, the IAS/Mach
    ''' window, and the FD/ref annunciators, incl. the captain/F/O
    ''' flight-director switches.
    Public Structure PmdgMcpState
        Public CrsCapt As Short          ' captain course
        Public CrsFo As Short
        ''' <summary>
        ''' Holds either knots or a Mach number, e.g. 250 or 0.78, in the same field.
        ''' </summary>
        Public IasMach As Single
        ''' <summary>
        ''' When True the window shows nothing, whatever IasMach holds.
        ''' </summary>
        Public IasBlank As Boolean
        Public Heading As UShort
        Public Altitude As UShort
        ''' <summary>
        ''' Signed: negative values are descents. VertSpeedBlank blanks the window like IasBlank.
        ''' </summary>
        Public VertSpeed As Short
        Public VertSpeedBlank As Boolean
        ''' <summary>
        ''' This is a value type, so assigning it copies every field. Changing the copy leaves the
        ''' original untouched.
        ''' </summary>
        Public Powered As Boolean        ' electrical power on
        Public MainPanelKnob As Byte     ' annunciator brightness dial
        Public MainPanelKnobFo As Byte   ' F/O
        Public AtArmSw As Boolean        ' autothrottle arm switch
        Public FdCapt As Boolean         ' captain flight-director switch
        Public FdFo As Boolean           ' F/O flight-director switch
        ' Lit annunciators
        Public AnnAtArm As Boolean
        Public AnnN1 As Boolean
        Public AnnSpeed As Boolean
        Public AnnVnav As Boolean
        Public AnnLvlChg As Boolean
        Public AnnHdgSel As Boolean
        Public AnnLnav As Boolean
        Public AnnVorLoc As Boolean
        Public AnnApp As Boolean
        Public AnnAltHold As Boolean
        Public AnnVs As Boolean
        Public AnnCmdA As Boolean
        Public AnnCwsA As Boolean
        Public AnnCmdB As Boolean
        Public AnnCwsB As Boolean
    End Structure

End Namespace
