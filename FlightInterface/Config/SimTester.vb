Imports System.Threading
Imports FlightInterface.SimAdapters

Namespace Config
    ''' <summary>
    ''' Moteur "Tester le câblage" de l'onglet Simulateur : traduit une commande via le
    ''' catalogue du simulateur choisi, puis l'envoie à l'avion par son propre adaptateur.
    ''' </summary>
    Public NotInheritable Class SimTester
        Implements IAsyncDisposable

        ''' <summary>
        ''' One adapter is kept across tests and is replaced only when the simulator, host or port
        ''' changes.
        ''' </summary>
        Private _adapter As ISimAdapter
        ''' <summary>Identité du simulateur de l'adaptateur effectif ("xplane" / "msfs") :
        ''' décide de réutiliser l'adaptateur ou d'en créer un nouveau.</summary>
        Private _simKey As String = ""
        Private _host As String = ""
        Private _port As Integer

        Public Structure TestResult
            Public ReadOnly Ok As Boolean
            Public ReadOnly Message As String
            Public Sub New(ok As Boolean, message As String)
                Me.Ok = ok
                Me.Message = message
            End Sub
        End Structure

        ''' <summary>
        ''' Traduit la commande via le catalogue du sim sélectionné puis l'envoie.
        ''' </summary>
        Public Async Function TestAsync(simulator As String, host As String,
                                        port As Integer, cmd As Cmd) As Task(Of TestResult)
            ' Rejet AVANT toute connexion si aucune commande n'est définie.
            Dim catalog = CommandCatalog.ForSim(simulator)
            Dim payload As String = Nothing
            ' A missing or blank mapping fails before any connection, so no adapter is created for
            ' a command that cannot be sent.
            If Not catalog.TryGetValue(cmd, payload) OrElse String.IsNullOrWhiteSpace(payload) Then
                Return New TestResult(False, $"« {cmd} » n'a pas de commande définie " &
                    "pour ce simulateur — rien à envoyer.")
            End If
            Try
                Await EnsureConnectedAsync(simulator, host, port)
                Await _adapter.SendCommandAsync(payload)
                Return New TestResult(True, $"Envoyé : {cmd} → {payload}")
            Catch ex As NotImplementedException
                Return New TestResult(False,
                    "L'adaptateur MSFS/PMDG n'est pas encore fonctionnel (relais SimConnect requis)." & vbLf &
                    $"Commande qui SERAIT envoyée : {payload}" & vbLf &
                    "Le test en direct fonctionne pour X-Plane (Zibo) dès maintenant.")
            Catch ex As Exception
                ' Any other failure is reported with the target host and port.
                Return New TestResult(False,
                    $"Échec de l'envoi vers {host}:{port} — {ex.Message}" & vbLf &
                    "Vérifie l'IP/port du PC sim et que le simulateur écoute bien " &
                    "(X-Plane : réception UDP activée, port 49000 par défaut).")
            End Try
        End Function

        Private Async Function EnsureConnectedAsync(simulator As String, host As String,
                                                    port As Integer) As Task
            ' Réutiliser l'adaptateur seulement s'il vise le même sim, hôte et port.
            If _adapter IsNot Nothing AndAlso
               _simKey.Equals(simulator, StringComparison.OrdinalIgnoreCase) AndAlso
               _host = host AndAlso _port = port Then Return
            ' The old adapter is disposed before connecting. If ConnectAsync throws, the new
            ' adapter is disposed too, _adapter stays Nothing and the next test connects again.
            Await DisposeAdapterAsync()
            ' Any simulator other than "msfs", in any case, gets the X-Plane adapter.
            Dim a As ISimAdapter = If(Not simulator.Equals("msfs", StringComparison.OrdinalIgnoreCase),
                CType(New XPlaneAdapter(), ISimAdapter),
                New MsfsAdapter())
            Dim failure As Exception = Nothing
            Try
                Await a.ConnectAsync(host, port, CancellationToken.None)
            Catch ex As Exception
                failure = ex
            End Try
            If failure IsNot Nothing Then
                _adapter = a
                Await DisposeAdapterAsync()
                Runtime.ExceptionServices.ExceptionDispatchInfo.Throw(failure)
            End If
            _adapter = a
            _simKey = simulator
            _host = host
            _port = port
        End Function

        Private Async Function DisposeAdapterAsync() As Task
            If _adapter IsNot Nothing Then
                ' Disposal errors are ignored, so a failing adapter never blocks replacement or
                ' shutdown.
                Try
                    Await _adapter.DisposeAsync()
                Catch
                End Try
                _adapter = Nothing
            End If
        End Function

        Public Function DisposeAsync() As ValueTask Implements IAsyncDisposable.DisposeAsync
            Return New ValueTask(DisposeAdapterAsync())
        End Function

    End Class
End Namespace
