Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace SimAdapters

    ''' <summary>
    ''' Adaptateur X-Plane par son protocole UDP (port 49000 par défaut) : CMND pour une commande,
    ''' DREF pour écrire un dataref, RREF pour s'abonner à un dataref. Chaque valeur RREF reçue qui
    ''' change lève DatarefChanged avec l'index d'abonnement (texte) rendu par Subscribe.
    ''' </summary>
    Public NotInheritable Class XPlaneAdapter
        Implements ISimAdapter

        ''' <summary>
        ''' Raised on the receive-loop task, not on the caller's thread. The first argument is the
        ''' subscription index written as text.
        ''' </summary>
        Public Event DatarefChanged As Action(Of String, Double) Implements ISimAdapter.DatarefChanged

        ''' <summary>
        ''' Nothing until ConnectAsync runs and again after CloseAsync. Until ConnectAsync runs,
        ''' Send and every method that sends will fail.
        ''' </summary>
        Private _udp As UdpClient
        Private _target As IPEndPoint
        Private _cts As CancellationTokenSource
        Private _receiver As Task
        ''' <summary>
        ''' One counter shared by Subscribe and IsAliveAsync, so a probe index can never match a
        ''' subscription index. Increment minus 1 yields 0, 1, 2 and so on.
        ''' </summary>
        Private _nextIndex As Integer
        ''' <summary>Abonnements actifs (index → dataref), annulés à la libération.</summary>
        Private ReadOnly _subs As New ConcurrentDictionary(Of Integer, String)()
        ''' <summary>Dernière valeur vue par index : seules les valeurs qui changent sont levées.</summary>
        Private ReadOnly _last As New ConcurrentDictionary(Of Integer, Single)()
        ''' <summary>Sondes d'IsAliveAsync en attente, par index.</summary>
        Private ReadOnly _probes As New ConcurrentDictionary(Of Integer, TaskCompletionSource(Of Boolean))()

        Public Function ConnectAsync(host As String, port As Integer, ct As CancellationToken) As Task Implements ISimAdapter.ConnectAsync
            ' Socket non connecté : tant qu'X-Plane n'écoute pas, les envois ne lèvent pas d'erreur.
            Dim address = Dns.GetHostAddresses(host).OrderBy(Function(a) If(a.AddressFamily = AddressFamily.InterNetwork, 0, 1)).First()
            _target = New IPEndPoint(address, port)
            ' Binds to port 0, an ephemeral port, in the target's address family, so RREF replies
            ' return to this socket.
            _udp = New UdpClient(New IPEndPoint(If(address.AddressFamily = AddressFamily.InterNetwork, IPAddress.Any, IPAddress.IPv6Any), 0))
            ' Linked to the caller's token, so both that token and CloseAsync stop the receive
            ' loop.
            _cts = CancellationTokenSource.CreateLinkedTokenSource(ct)
            _receiver = Task.Run(Function() ReceiveLoopAsync(_cts.Token))
            ' Completes without any reply from X-Plane. IsAliveAsync is how the caller checks that
            ' the simulator answers.
            Return Task.CompletedTask
        End Function

        Private Async Function ReceiveLoopAsync(ct As CancellationToken) As Task
            Do While Not ct.IsCancellationRequested
                Dim packet As Byte()
                Try
                    ' When the token is cancelled, ReceiveAsync throws. The bare Catch below then
                    ' ends the loop, as it does after the socket is disposed.
                    packet = (Await _udp.ReceiveAsync(ct)).Buffer
                Catch ex As SocketException
                    ' Port fermé côté X-Plane (ICMP, sous Windows) : on continue d'écouter.
                    Continue Do
                Catch
                    Exit Do
                End Try
                ' Only RREF replies are read. Anything shorter than the 5-byte header, or with
                ' another tag, is ignored.
                If packet.Length < 5 OrElse Encoding.ASCII.GetString(packet, 0, 4) <> "RREF" Then Continue Do
                ' En-tête de 5 octets, puis des paires (index Int32, valeur Single).
                For i = 5 To packet.Length - 8 Step 8
                    ' A 21-byte packet holds two pairs, at offsets 5 and 13, with a last offset of
                    ' 21 minus 8, which is 13. An incomplete trailing pair is skipped.
                    Dim idx = BitConverter.ToInt32(packet, i)
                    Dim value = BitConverter.ToSingle(packet, i + 4)
                    Dim probe As TaskCompletionSource(Of Boolean) = Nothing
                    ' Probe answers complete the waiting IsAliveAsync. They are never stored in
                    ' _last and never raised.
                    If _probes.TryGetValue(idx, probe) Then
                        probe.TrySetResult(True)
                        Continue For
                    End If
                    Dim previous As Single
                    ' The first value for an index is always raised, and after that only changes.
                    ' NaN never equals itself, so it is raised every time.
                    If _last.TryGetValue(idx, previous) AndAlso previous = value Then Continue For
                    _last(idx) = value
                    RaiseEvent DatarefChanged(idx.ToString(), value)
                Next
            Loop
        End Function

        ''' <summary>
        ''' Synchronous. Each UDP datagram goes to the target endpoint set by ConnectAsync.
        ''' </summary>
        Private Sub Send(packet As Byte())
            _udp.Send(packet, packet.Length, _target)
        End Sub

        ''' <summary>Paquet "XXXX\0" suivi du corps.</summary>
        Private Shared Function Packet(header As String, size As Integer) As Byte()
            ' The size includes the 5-byte header. Byte 4 stays zero as the separator, and the
            ' header must have at least four characters.
            Dim p = New Byte(size - 1) {}
            Encoding.ASCII.GetBytes(header, 0, 4, p, 0)
            Return p
        End Function

        Private Function RrefPacket(dataref As String, freq As Integer, index As Integer) As Byte()
            ' 413 bytes: the 5-byte header, the frequency Int32 at offset 5, the index at offset
            ' 9, then a 400-byte name field. The name is cut to 399 characters so its last byte
            ' stays zero.
            Dim p = Packet("RREF", 413)
            BitConverter.GetBytes(freq).CopyTo(p, 5)
            BitConverter.GetBytes(index).CopyTo(p, 9)
            Encoding.ASCII.GetBytes(dataref, 0, Math.Min(dataref.Length, 399), p, 13)
            Return p
        End Function

        ''' <summary>
        ''' Abonne <paramref name="dataref"/> à <paramref name="freq"/> envois par seconde ; rend
        ''' l'index que DatarefChanged portera.
        ''' </summary>
        Public Function Subscribe(dataref As String, freq As Integer) As Integer
            ' The index is recorded before sending, so CloseAsync can cancel this subscription
            ' even if its first reply never arrives.
            Dim idx = Interlocked.Increment(_nextIndex) - 1
            _subs(idx) = dataref
            Send(RrefPacket(dataref, freq, idx))
            Return idx
        End Function

        Public Async Function IsAliveAsync() As Task(Of Boolean) Implements ISimAdapter.IsAliveAsync
            Dim idx = Interlocked.Increment(_nextIndex) - 1
            ' RunContinuationsAsynchronously keeps the awaiting code from running inline on the
            ' receive loop when it completes the probe.
            Dim probe As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            _probes(idx) = probe
            Const ProbeDataref As String = "sim/time/total_running_time_sec"
            Try
                Send(RrefPacket(ProbeDataref, 10, idx))
                ' Any reply for this index within 1000 ms counts as alive. Otherwise the result is
                ' False.
                Dim first = Await Task.WhenAny(probe.Task, Task.Delay(1000))
                Return first Is probe.Task
            Catch
                ' A Send failure, for example before ConnectAsync, reads as not alive instead of
                ' throwing.
                Return False
            Finally
                ' The probe is unregistered, then a frequency of 0 cancels its subscription.
                ' Errors from that last send are ignored.
                _probes.TryRemove(idx, Nothing)
                Try
                    Send(RrefPacket(ProbeDataref, 0, idx))
                Catch
                End Try
            End Try
        End Function

        Public Function SendCommandAsync(command As String) As Task Implements ISimAdapter.SendCommandAsync
            Dim body = Encoding.ASCII.GetBytes(command)
            ' The command's ASCII bytes follow the header with no terminator. For example,
            ' "sim/autopilot/airspeed_up" (25 characters) makes a 30-byte packet.
            Dim p = Packet("CMND", 5 + body.Length)
            body.CopyTo(p, 5)
            Send(p)
            Return Task.CompletedTask
        End Function

        Public Function SetValueAsync(name As String, value As Double) As Task Implements ISimAdapter.SetValueAsync
            ' Valeur en Single sur 4 octets, puis le nom complété de zéros sur 500 octets.
            Dim p = Packet("DREF", 509)
            ' The Double is narrowed to Single, so values keep only Single precision.
            BitConverter.GetBytes(CSng(value)).CopyTo(p, 5)
            ' The name is cut to 499 characters so the field always ends with a zero byte.
            Encoding.ASCII.GetBytes(name, 0, Math.Min(name.Length, 499), p, 9)
            Send(p)
            Return Task.CompletedTask
        End Function

        Public Function SetAutopilotAltitudeAsync(feet As Integer) As Task Implements ISimAdapter.SetAutopilotAltitudeAsync
            ' The integer widens to Double, then to Single in SetValueAsync, so 35000 is written
            ' as 35000.0.
            Return SetValueAsync("laminar/B738/autopilot/mcp_alt_dial", feet)
        End Function

        Public Function SetAutopilotHeadingAsync(degrees As Integer) As Task Implements ISimAdapter.SetAutopilotHeadingAsync
            ' Writes the heading dial dataref directly, with no range check on the degrees.
            Return SetValueAsync("laminar/B738/autopilot/mcp_hdg_dial", degrees)
        End Function

        Public Function SetAutopilotSpeedAsync(knots As Integer) As Task Implements ISimAdapter.SetAutopilotSpeedAsync
            ' The whole number is written to the combined knots/Mach dial dataref.
            Return SetValueAsync("laminar/B738/autopilot/mcp_speed_dial_kts_mach", knots)
        End Function

        Public Function SetAutopilotVerticalSpeedAsync(fpm As Integer) As Task Implements ISimAdapter.SetAutopilotVerticalSpeedAsync
            ' Writes the standard X-Plane vertical speed dial, in feet per minute.
            Return SetValueAsync("sim/cockpit2/autopilot/vvi_dial_fpm", fpm)
        End Function

        Public Function SetBarometerAsync(inHg As Double) As Task Implements ISimAdapter.SetBarometerAsync
            ' Sets only the pilot-side barometer.
            Return SetValueAsync("sim/cockpit2/gauges/actuators/barometer_setting_in_hg_pilot", inHg)
        End Function

        ''' <summary>Annule chaque abonnement (fréquence 0), arrête la réception et ferme le socket.</summary>
        Public Function DisposeAsync() As ValueTask Implements IAsyncDisposable.DisposeAsync
            ' Wraps CloseAsync.
            Return New ValueTask(CloseAsync())
        End Function

        Private Async Function CloseAsync() As Task
            ' Returns at once before ConnectAsync runs or after a first close, so a second dispose
            ' does nothing.
            If _udp Is Nothing Then Return
            For Each s In _subs
                ' Each subscription is cancelled separately, and a failed send does not stop the
                ' rest.
                Try
                    Send(RrefPacket(s.Value, 0, s.Key))
                Catch
                End Try
            Next
            _subs.Clear()
            ' Cancel first, then wait for the loop to end; its exceptions are ignored. The socket
            ' is disposed only after that.
            _cts.Cancel()
            Try
                Await _receiver
            Catch
            End Try
            _udp.Dispose()
            _udp = Nothing
        End Function
    End Class
End Namespace
