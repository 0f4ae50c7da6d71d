Namespace Hardware
    ''' Shared USB identifiers for the WinCtrl controller family — one place,
    ''' so the device factory and the rest of the code can't drift.
    Public Module WinCtrlIds
        ''' <summary>
        ''' All four panels share this vendor ID, so the product ID alone tells them apart.
        ''' </summary>
        Public Const VendorId As Integer = &H4098           ' 16536

        Public Const PapMcpProductId As Integer = &HBF0F   ' Pap MCP
        Public Const Pfp3NCptProductId As Integer = &HBB35 ' Pfp3N CPT
        Public Const PdcLeftProductId As Integer = &HBB61  ' PDC, left variant
        Public Const PdcRightProductId As Integer = &HBB52 ' PDC, right variant
    End Module
End Namespace
