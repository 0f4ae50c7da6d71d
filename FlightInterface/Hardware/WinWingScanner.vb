Imports HidSharp

Namespace Hardware
    ''' <summary>
    ''' Liste les périphériques HID du fabricant WinCtrl (<see cref="WinCtrlIds.VendorId"/>) et
    ''' leur donne un nom lisible.
    ''' </summary>
    Public Module WinWingScanner
        Public Function Enumerate() As IEnumerable(Of HidDevice)
            Return DeviceList.Local.GetHidDevices(WinCtrlIds.VendorId).ToList()
        End Function

        ''' <summary>
        ''' Le nom de HardwareDefaults.DeviceNames pour le pid, sinon <paramref name="baseName"/>,
        ''' sinon "WinCtrl" et le pid en hexadécimal.
        ''' </summary>
        Public Function DisplayName(pid As Integer, baseName As String) As String
            Dim name As String = Nothing
            If HardwareDefaults.DeviceNames.TryGetValue(pid.ToString("X4"), name) Then Return name
            If Not String.IsNullOrWhiteSpace(baseName) Then Return baseName
            Return "WinCtrl " & pid.ToString("X4")
        End Function
    End Module
End Namespace
