Imports System.Threading
Imports FlightInterface.Hardware

Namespace SimAdapters
    ''' <summary>
    ''' Liaison en vol : chaque bouton de panneau envoie au simulateur la commande qui lui est liée
    ''' (répétition tant qu'il est tenu, sélecteurs EFIS rejoués pas à pas) et, avec X-Plane, le
    ''' PAP3 MCP et les rétroéclairages suivent le simulateur (ZiboMcpOutputs).
    ''' </summary>
    Public NotInheritable Class LiveLink
        Implements IAsyncDisposable

        ''' <summary>
        ''' Supplies the simulator, host and port, the button bindings and the two backlight
        ''' datarefs. All of them are read when StartAsync or a button event runs.
        ''' </summary>
        Private ReadOnly _config As FlightConfig
        Private ReadOnly _devices As GenericDeviceManager
        ''' <summary>
        ''' Cancelled only by StopAsync. Every repeat token is linked to it, and it also guards
        ''' connection and sends, so one Cancel stops all of them.
        ''' </summary>
        Private ReadOnly _cts As New CancellationTokenSource()
        ''' <summary>Un seul envoi à la fois, dans l'ordre des boutons.</summary>
        Private ReadOnly _gate As New SemaphoreSlim(1, 1)
        ''' <summary>
        ''' At most one repeat source per held button, keyed by the panel's DeviceKey and the button
        ''' index. Every access goes through SyncLock.
        ''' </summary>
        Private ReadOnly _repeats As New Dictionary(Of (String, Integer), CancellationTokenSource)()
        ''' <summary>
        ''' Set by StartAsync. _stepper stays Nothing except with X-Plane, and _outputs also needs a
        ''' PAP3 MCP panel to be present.
        ''' </summary>
        Private _adapter As ISimAdapter
        Private _catalog As IReadOnlyDictionary(Of Cmd, String)
        Private _stepper As ZiboRotaryStepper
        Private _outputs As ZiboMcpOutputs

        ''' <summary>Levé quand un envoi échoue (panneau, index, commande, message) ; les envois suivants continuent.</summary>
        Public Event SendFailed As Action(Of GenericPanel, Integer, Cmd, String)

        ''' <summary>
        ''' Only stores its arguments. Nothing connects and no button is handled until StartAsync.
        ''' </summary>
        Public Sub New(config As FlightConfig, devices As GenericDeviceManager)
            _config = config
            _devices = devices
        End Sub

        ''' <summary>Connecte l'adaptateur de config.Simulator ; un échec lève l'exception de l'adaptateur.</summary>
        Public Async Function StartAsync() As Task
            ' The catalog is chosen before the stepper is built, because Payload reads it to fetch
            ' the four EFIS range and mode commands.
            _catalog = CommandCatalog.ForSim(_config.Simulator)
            Dim adapter As ISimAdapter = If(String.Equals(_config.Simulator, "msfs", StringComparison.OrdinalIgnoreCase),
                New MsfsAdapter(), CType(New XPlaneAdapter(), ISimAdapter))
            _adapter = adapter
            ' If ConnectAsync throws, the ButtonChanged handler is never attached, so the panels
            ' send nothing.
            Await adapter.ConnectAsync(_config.Host, _config.Port, _cts.Token)
            Dim xp = TryCast(adapter, XPlaneAdapter)
            If xp IsNot Nothing Then
                ' With X-Plane the catalog is Zibo, so this passes the captain commands, for
                ' example "laminar/B738/EFIS_control/capt/map_range_up".
                _stepper = New ZiboRotaryStepper(Payload(Cmd.EfisRangeUp), Payload(Cmd.EfisRangeDn), Payload(Cmd.EfisModeUp), Payload(Cmd.EfisModeDn))
                ' Only the first panel with the PAP3 MCP product id drives the display. Without
                ' one, no outputs are started.
                Dim mcp = _devices.Panels.FirstOrDefault(Function(p) p.ProductId = WinCtrlIds.PapMcpProductId)
                If mcp IsNot Nothing Then
                    Dim captain As New CaptainBacklight()
                    Dim fo As New CaptainBacklight(CaptainBacklight.FoPids)
                    ' Every panel is offered to both backlight groups, including the MCP itself.
                    For Each p In _devices.Panels
                        captain.Add(p.DisplayName, p.Output, p.ProductId)
                        fo.Add(p.DisplayName, p.Output, p.ProductId)
                    Next
                    _outputs = New ZiboMcpOutputs(New PapMcpOutput(mcp.Output), xp, captain, _config.XPlaneBacklightDataref, fo, _config.XPlaneBacklightDatarefFo)
                    _outputs.Start()
                End If
            End If
            ' Attached last, so no button reaches SendAsync before _adapter, _catalog and _stepper
            ' are set.
            AddHandler _devices.ButtonChanged, AddressOf OnButtonChanged
        End Function

        Private Function Payload(cmd As Cmd) As String
            Dim p As String = Nothing
            ' If the key is missing, TryGetValue leaves p as Nothing, so a Cmd the chosen aircraft
            ' lacks returns Nothing.
            _catalog.TryGetValue(cmd, p)
            Return p
        End Function

        ''' <summary>
        ''' Async Sub: it awaits SendAsync, and SendAsync turns send errors into SendFailed instead
        ''' of letting them escape.
        ''' </summary>
        Private Async Sub OnButtonChanged(panel As GenericPanel, index As Integer, pressed As Boolean)
            Dim binding = _config.BindingFor(panel.DeviceKey, index)
            If binding Is Nothing Then Return
            Dim key = (panel.DeviceKey, index)
            ' A release first stops that button's repeat, then still sends the binding's release
            ' action below.
            If Not pressed Then
                Dim running As CancellationTokenSource = Nothing
                SyncLock _repeats
                    If _repeats.Remove(key, running) Then running.Cancel()
                End SyncLock
            ElseIf binding.AutoRepeat AndAlso binding.OnPress.HasValue Then
                ' Linked to _cts, so StopAsync also ends a repeat whose button is still held.
                Dim repeat = CancellationTokenSource.CreateLinkedTokenSource(_cts.Token)
                SyncLock _repeats
                    _repeats(key) = repeat
                End SyncLock
                ' Fire and forget: RepeatAsync absorbs its own cancellation, so the returned task
                ' is never awaited.
                Dim unused = RepeatAsync(panel, index, binding, repeat.Token)
            End If
            Dim cmd = binding.ActionFor(pressed)
            ' The first press is sent here right away, and RepeatAsync only starts after its
            ' delay. This send uses _cts.Token, so cancelling the repeat never drops the release
            ' action.
            If cmd.HasValue Then Await SendAsync(panel, index, cmd.Value, _cts.Token)
        End Sub

        ''' <summary>OnPress renvoyé après RepeatDelayMs puis toutes les RepeatIntervalMs, jusqu'au relâchement.</summary>
        Private Async Function RepeatAsync(panel As GenericPanel, index As Integer, binding As ButtonBinding, ct As CancellationToken) As Task
            Try
                ' With a delay of 400 and an interval of 100, the press is sent at 0 (from
                ' OnButtonChanged), then at about 400, 500, 600 ms, and so on.
                Await Task.Delay(binding.RepeatDelayMs, ct)
                Do
                    Await SendAsync(panel, index, binding.OnPress.Value, ct)
                    Await Task.Delay(binding.RepeatIntervalMs, ct)
                Loop
            Catch ex As OperationCanceledException
            End Try
        End Function

        Private Async Function SendAsync(panel As GenericPanel, index As Integer, cmd As Cmd, ct As CancellationToken) As Task
            ' The wait has no token, so a queued send still gets the gate after a release. The
            ' check below then drops it.
            Await _gate.WaitAsync()
            Try
                If ct.IsCancellationRequested Then Return
                ' Only set with X-Plane. With MSFS the range and mode positions are sent as plain
                ' PMDG events.
                If _stepper IsNot Nothing AndAlso _stepper.Handles(cmd) Then
                    Await _stepper.StepToAsync(cmd, AddressOf _adapter.SendCommandAsync)
                Else
                    Dim p = Payload(cmd)
                    ' A Cmd missing from the catalog is skipped silently and does not raise
                    ' SendFailed.
                    If p IsNot Nothing Then Await _adapter.SendCommandAsync(p)
                End If
            Catch ex As Exception
                ' Any failure from the stepper or the adapter becomes an event. The Finally block
                ' still frees the gate, so the next button proceeds.
                RaiseEvent SendFailed(panel, index, cmd, ex.Message)
            Finally
                _gate.Release()
            End Try
        End Function

        ''' <summary>Arrête les répétitions, éteint les sorties et libère l'adaptateur.</summary>
        Public Function DisposeAsync() As ValueTask Implements IAsyncDisposable.DisposeAsync
            ' Wraps StopAsync.
            Return New ValueTask(StopAsync())
        End Function

        Private Async Function StopAsync() As Task
            ' Order matters: detach first so no new sends start, then cancel repeats and queued
            ' sends, then dispose the outputs before the adapter they write through.
            RemoveHandler _devices.ButtonChanged, AddressOf OnButtonChanged
            _cts.Cancel()
            If _outputs IsNot Nothing Then Await _outputs.DisposeAsync()
            If _adapter IsNot Nothing Then Await _adapter.DisposeAsync()
        End Function
    End Class
End Namespace
