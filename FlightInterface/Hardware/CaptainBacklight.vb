Namespace Hardware
    ''' <summary>
    ''' Backlight dimmer for a set of panel modules. Each level is sent as a control report
    ''' carrying a channel and a value (<see cref="SendChannel"/>):
    ''' <list type="bullet">
    ''' <item><description>channel <c>0x00</c>: backlight;</description></item>
    ''' <item><description>channel <c>0x01</c>: displays;</description></item>
    ''' <item><description>channel <c>0x02</c>: LEDs.</description></item>
    ''' </list>
    ''' <para>
    ''' <see cref="CaptainBacklight"/> only depends on <see cref="IFlightInterface"/>, never on an implementation.
    ''' </para>
    ''' </summary>
    Public NotInheritable Class CaptainBacklight
        ''' <summary>Channel of the backlight intensity.</summary>
        Public Const BacklightChannel As Byte = &H0

        ''' <summary>Channel of the displays.</summary>
        Public Const DisplayChannel As Byte = &H1

        ''' <summary>Channel of the LEDs.</summary>
        Public Const LedChannel As Byte = &H2

        ''' <summary>Default targeted modules: the captain-side modules.</summary>
        Public Shared ReadOnly CaptainPids As Integer() = {WinCtrlIds.PapMcpProductId, WinCtrlIds.PdcLeftProductId, 47953, WinCtrlIds.Pfp3NCptProductId, 47926, 47927, 47928}

        ''' <summary>First officer modules.</summary>
        Public Shared ReadOnly FoPids As Integer() = {47970, WinCtrlIds.PdcRightProductId, 47933, 47934, 47935, 47936}

        ''' <summary>PIDs of the targeted modules.</summary>
        Private ReadOnly _pids As Integer()

        ''' <summary>Registered modules (name for the logs, HID of the backend, PID).</summary>
        Private ReadOnly _modules As New List(Of (Name As String, Hid As IFlightInterface, Pid As Integer))

        ''' <summary>Protects <see cref="_last"/>: SetLevel can be called by several threads.</summary>
        Private ReadOnly _sync As New Object()

        ''' <summary>Last level sent (0-255), or -1 if nothing was sent yet.</summary>
        Private _last As Integer = -1

        ''' <summary>
        ''' Creates the backlight dimmer for the given PIDs (defaults to the captain-side modules).
        ''' </summary>
        Public Sub New(Optional pids As Integer() = Nothing)
            ' Nothing selects the captain list. Any other array, even an empty one, is used as
            ' given, and an empty one makes Add ignore every module.
            _pids = If(pids, CaptainPids)
        End Sub

        ''' <summary>
        ''' Registers a module. Modules absent from the targeted PIDs are ignored: the caller can add
        ''' all its modules without filtering.
        ''' </summary>
        ''' <param name="name">Name used in the logs (e.g. "Captain PAP3").</param>
        ''' <param name="hid">Opened HID of the module.</param>
        ''' <param name="productId">Declared PID of the module.</param>
        Public Sub Add(name As String, hid As IFlightInterface, productId As Integer)
            ' Modules with no HID, or with a PID not in _pids, are dropped silently. There is no
            ' duplicate check, so adding the same module twice makes every send go out twice.
            If hid Is Nothing OrElse Array.IndexOf(_pids, productId) < 0 Then Return
            _modules.Add((name, hid, productId))
        End Sub

        ''' <summary>Number of registered modules (to detect an empty assembly).</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return _modules.Count
            End Get
        End Property

        ''' <summary>Sets channels 1 and 2 to 255 on every module, then the backlight level to 0.</summary>
        Public Sub Start()
            ' Displays and LEDs are set to full (255) on every module before the backlight level
            ' is sent.
            ForEachModule(Sub(m)
                              Send(m.Hid, m.Pid, DisplayChannel, 255)
                              Send(m.Hid, m.Pid, LedChannel, 255)
                          End Sub)
            ' If _last already holds 0, for instance after a second Start without TurnOff, this
            ' call sends nothing.
            SetLevel(0)
        End Sub

        ''' <summary>
        ''' Applies the same backlight level to all modules. A value equal to the last one sent is
        ''' ignored to avoid flooding the devices.
        ''' </summary>
        ''' <param name="level">Intensity level (0-255).</param>
        Public Sub SetLevel(level As Byte)
            ' The lock covers the compare-and-store and the sends, so the devices receive the
            ' levels in the order in which _last stores them.
            SyncLock _sync
                ' _last starts at -1, which no Byte can equal, so the first call always sends.
                If level = _last Then Return
                _last = level
                ForEachModule(Sub(m) Send(m.Hid, m.Pid, BacklightChannel, level))
            End SyncLock
        End Sub

        ''' <summary>Computes the backlight level from an intensity ratio.</summary>
        ''' <param name="ratio">Intensity ratio (0-1).</param>
        Public Sub SetRatio(ratio As Double)
            ' Example: 0.5 gives 127.5, which Math.Round rounds to the even value 128. Ratios
            ' below 0 give 0, and ratios above 1 give 255.
            SetLevel(CByte(Math.Clamp(Math.Round(ratio * 255), 0.0, 255.0)))
        End Sub

        ''' <summary>Turns off every channel of every module.</summary>
        Public Sub TurnOff()
            ForEachModule(Sub(m)
                              Send(m.Hid, m.Pid, BacklightChannel, 0)
                              Send(m.Hid, m.Pid, DisplayChannel, 0)
                              Send(m.Hid, m.Pid, LedChannel, 0)
                          End Sub)
            SyncLock _sync
                ' Resetting to -1 makes the next SetLevel send even if it repeats the level used
                ' before TurnOff.
                _last = -1
            End SyncLock
        End Sub

        ''' <summary>Runs the action on every registered module, isolating the failures (a missing module must not block the others).</summary>
        Private Sub ForEachModule(action As Action(Of (Name As String, Hid As IFlightInterface, Pid As Integer)))
            ' Runs synchronously on the caller's thread, one module after another. A module that
            ' throws is logged, and the loop goes on.
            For Each m In _modules
                Try
                    action(m)
                Catch ex As Exception
                    ' Only the console log sees the failure; the caller is not told.
                    Console.WriteLine(Lang.L($"[Rétroéclairage] {m.Name} : envoi en échec ({ex.Message}).", $"[Backlight] {m.Name}: send failed ({ex.Message})."))
                End Try
            Next
        End Sub

        ''' <summary>Sends a level to a module on a channel.</summary>
        Private Shared Sub Send(hid As IFlightInterface, pid As Integer, channel As Byte, value As Byte)
            SendChannel(hid, pid, channel, value)
        End Sub

        ''' <summary>
        ''' Sends a control byte (channel + value) to a module, over the given HID. The channel is
        ''' in byte 7 of the report and the value in byte 8.
        ''' </summary>
        ''' <param name="hid">Opened HID of the module.</param>
        ''' <param name="pid">PID of the module, which selects the destination bytes.</param>
        ''' <param name="channel">Channel (see the channel constants).</param>
        ''' <param name="value">Value to set (0-255).</param>
        Public Shared Sub SendChannel(hid As IFlightInterface, pid As Integer, channel As Byte, value As Byte)
            Dim dst = DestinationFor(pid)
            ' The report is always 14 bytes. Bytes 1-2 come from DestinationFor, bytes 7 and 8
            ' carry the channel and value, and bytes 9-13 are zero.
            hid.SendReport(New Byte() {&H2, dst.Item1, dst.Item2, &H0, &H0, &H3, &H49, channel, value, &H0, &H0, &H0, &H0, &H0})
        End Sub

        ''' <summary>Bytes 1-2 of the control reports for a module PID.</summary>
        Public Shared Function DestinationFor(pid As Integer) As (Byte, Byte)
            ' Several PIDs share one destination pair. A PID that matches no case falls back to
            ' its own low byte, then its high byte.
            Select Case pid
                Case WinCtrlIds.PapMcpProductId
                    Return (&HF, &HBF)
                Case WinCtrlIds.PdcLeftProductId, &HBB62
                    Return (&H60, &HBB)
                Case &HBB51, WinCtrlIds.PdcRightProductId
                    Return (&H50, &HBB)
                Case WinCtrlIds.Pfp3NCptProductId, &HBB39, &HBB3D
                    Return (&H31, &HBB)
                Case &HBB36, &HBB3A, &HBB3E
                    Return (&H32, &HBB)
                Case &HBB37, &HBB3B, &HBB3F
                    Return (&H33, &HBB)
                Case &HBB38, &HBB3C, &HBB40
                    Return (&H34, &HBB)
                Case Else
                    ' Example: pid &H1234 gives (&H34, &H12).
                    Return (CByte(pid And &HFF), CByte((pid >> 8) And &HFF))
            End Select
        End Function
    End Class
End Namespace
