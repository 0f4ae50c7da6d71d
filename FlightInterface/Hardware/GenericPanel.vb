Namespace Hardware
    Public NotInheritable Class GenericDeviceManager
        Implements IDisposable

        Private ReadOnly _panels As New List(Of GenericPanel)()
        ''' <summary>
        ''' Skip keys are compared without regard to case against the product ID formatted as four
        ''' uppercase hex digits, so "0a1b" and "0A1B" both match.
        ''' </summary>
        Private ReadOnly _skipPids As HashSet(Of String)
        Private _disposed As Boolean

        Public Sub New(Optional skipPids As IEnumerable(Of String) = Nothing)
            _skipPids = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If skipPids IsNot Nothing Then
                For Each s In skipPids
                    _skipPids.Add(s)
                Next
            End If
        End Sub

        Public ReadOnly Property Panels As IReadOnlyList(Of GenericPanel)
            Get
                Return _panels
            End Get
        End Property

        Public Event ButtonChanged As Action(Of GenericPanel, Integer, Boolean)
        Public Event DeviceOpened As Action(Of String, String)
        Public Event DeviceFailed As Action(Of String, String)

        ''' <summary>
        ''' Each enumerated device whose product ID is not in the skip set is wrapped in a panel. A
        ''' device that fails to open raises DeviceFailed and the loop goes on to the next device,
        ''' so one bad device does not stop the others.
        ''' </summary>
        Public Sub OpenAll()
            For Each dev In WinWingScanner.Enumerate()
                Dim pid = dev.ProductID
                Dim key = pid.ToString("X4")
                If _skipPids.Contains(key) Then Continue For

                Dim baseName = SafeProductName(dev)
                Dim fullName = WinWingScanner.DisplayName(pid, baseName)
                Try
                    Dim hid As New HidWinCtrlDevice(fullName, dev)
                    Dim gp As New GenericPanel(hid, fullName)
                    ' The lambda captures gp, so handlers of the manager's event learn which panel
                    ' the button change came from.
                    AddHandler gp.ButtonChanged, Sub(i As Integer, p As Boolean) RaiseEvent ButtonChanged(gp, i, p)
                    _panels.Add(gp)
                    RaiseEvent DeviceOpened(fullName, pid.ToString("X4"))
                Catch ex As Exception
                    RaiseEvent DeviceFailed(fullName, ex.Message)
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Returns Nothing if reading the product name throws, so a device whose name can't be read
        ''' is still opened.
        ''' </summary>
        Private Shared Function SafeProductName(d As HidSharp.HidDevice) As String
            Try
                Return d.GetProductName()
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The guard makes repeated calls harmless. Each panel is disposed, which also disposes its
        ''' HID device, before the list is emptied.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True
            For Each p In _panels : p.Dispose() : Next
            _panels.Clear()
        End Sub
    End Class
    Public NotInheritable Class GenericPanel
        Implements IDisposable

        ''' <summary>
        ''' Expected report layout: byte 0 holds report ID 1, and the button mask follows from byte
        ''' 1 for up to 12 bytes.
        ''' </summary>
        Private Const ReportId As Integer = 1
        Private Const MaskOffsetWithId As Integer = 1
        Private Const MaskLength As Integer = 12

        Private ReadOnly _hid As HidWinCtrlDevice
        Private ReadOnly _buttons As New ButtonBitmask(MaskLength)
        Private ReadOnly _ignoredIds As New HashSet(Of Byte)()
        Private _disposed As Boolean
        Private ReadOnly _maxIndexExclusive As Integer

        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property ProductId As Integer
            Get
                Return _hid.ProductId
            End Get
        End Property
        Public ReadOnly Property DeviceKey As String
            Get
                Return _hid.ProductId.ToString("X4")
            End Get
        End Property
        Public ReadOnly Property Output As IFlightInterface
            Get
                Return _hid
            End Get
        End Property
        Public Event ButtonChanged As Action(Of Integer, Boolean)

        Public Sub New(hid As HidWinCtrlDevice, displayName As String)
            If hid Is Nothing Then Throw New ArgumentNullException(NameOf(hid))
            _hid = hid
            Me.DisplayName = displayName
            Dim maxIndex As Integer = 0
            ' A per-PID limit from HardwareDefaults caps which button indices are reported.
            ' Without an entry the limit is Integer.MaxValue, so every index passes.
            _maxIndexExclusive = If(HardwareDefaults.MaxIndexExclusiveByPid.TryGetValue(_hid.ProductId.ToString("X4"), maxIndex), maxIndex, Integer.MaxValue)
            _buttons.ButtonChanged = Sub(i As Integer, p As Boolean)
                                         ' An index at or above the limit is still stored in the
                                         ' bitmask and visible through IsSet. Only its event is
                                         ' suppressed. With a limit of 40, index 40 never raises
                                         ' ButtonChanged.
                                         If i < _maxIndexExclusive Then RaiseEvent ButtonChanged(i, p)
                                     End Sub
            ' This subscription is undone in Dispose.
            AddHandler _hid.OnReportReceived, AddressOf DecodeReport
        End Sub

        Private Sub DecodeReport(report As Byte())
            If report Is Nothing OrElse report.Length = 0 Then Exit Sub
            Dim rid = report(0)
            If rid <> ReportId Then
                ' HashSet.Add returns True only the first time, so each foreign report ID is
                ' logged once rather than on every report.
                If _ignoredIds.Add(rid) Then Console.WriteLine(
                    $"[{DisplayName}] rapport HID id 0x{rid:X2} ignoré (pas un masque de boutons).")
                Exit Sub
            End If

            ' Short reports are decoded partially. A 6-byte report gives len 5, a 20-byte report
            ' is capped at 12, and a 1-byte report gives 0 and is dropped.
            Dim available = report.Length - MaskOffsetWithId
            Dim len = Math.Min(MaskLength, available)
            If len <= 0 Then Exit Sub
            _buttons.Update(report, MaskOffsetWithId, len)
        End Sub

        Public Sub ResetState()
            _buttons.Reset()
        End Sub

        Public Function IsSet(index As Integer) As Boolean
            Return _buttons.IsSet(index)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True
            ' The handler is detached before the device is disposed, so DecodeReport is not left
            ' subscribed to a disposed device.
            RemoveHandler _hid.OnReportReceived, AddressOf DecodeReport
            _hid.Dispose()
        End Sub

    End Class

End Namespace
