Imports System.Threading

Namespace SimAdapters

    ''' <summary>
    ''' Every command, value and autopilot setter throws NotImplementedException, and DatarefChanged
    ''' is never raised, so no value ever comes back.
    ''' </summary>
    Public Class MsfsAdapter
        Implements ISimAdapter

        '   ===========================================================
        '   WIP: Microsoft Flight Simulator + PMDG 737
        '
        '   PROBLEME :
        '   - Pas de SDK PMDG pour MSFS. Le simulateur expose un set
        '     restreint de PMDG 737 (MCP, altimeter).
        '   - SendCommandAsync (autopilot mode toggle) est envisageable
        '     via SimConnect en appel d'evenement custom.
        '   ===========================================================

        '   Choisir entre deux pistes techniques:
        '   A) Front SimConnect + DLL custom: un DLL natif .NET expose
        '      un serveur SimConnect (ou communique avec PMDG 737 via
        '      leurs SimVar customs), on lit/ecrit ces SimVars via
        '      ce serveur. Complexe mais robuste.
        '   B) Front "flight model spoofing": on ne touche pas a la vrai
        '      SimVar PMDG, mais au FS9GPS / FSX simlib pour les valeurs
        '      de navigation visibles (Hdg/Alt/etc.), on accepte la
        '      limitation sur le pilote automatique.
        '   =============================================================
        Public Event DatarefChanged As Action(Of String, Double) Implements ISimAdapter.DatarefChanged

        Public Function ConnectAsync(host As String, port As Integer, ct As CancellationToken) As Task Implements ISimAdapter.ConnectAsync

            ' This method is not Async, so the exception is thrown at the call itself rather than
            ' stored in a returned Task. A caller that keeps the task to await later fails before
            ' it gets one.
            Throw New NotImplementedException("MsfsAdapter : choisis une des deux pistes décrites en commentaire avant d'implémenter.")
        End Function

        Public Function IsAliveAsync() As Task(Of Boolean) Implements ISimAdapter.IsAliveAsync

            ' Reports the link as down instead of throwing, so a liveness poll gets False here
            ' every time.
            Return Task.FromResult(False)
        End Function

        Public Function SendCommandAsync(command As String) As Task Implements ISimAdapter.SendCommandAsync

            Throw New NotImplementedException("MsfsAdapter : à relayer vers SimConnect (event PMDG custom, ex. PMDG.B737.MCP_LNAV).")
        End Function

        Public Function SetValueAsync(name As String, value As Double) As Task Implements ISimAdapter.SetValueAsync

            Throw New NotImplementedException("MsfsAdapter : à relayer vers SimConnect (écriture L:var PMDG).")
        End Function

#Region "Autopilot targets - à remplir selon le sim"

        Public Function SetAutopilotAltitudeAsync(feet As Integer) As Task Implements ISimAdapter.SetAutopilotAltitudeAsync

            ' These setters throw with no message, unlike the command and value setters above.
            Throw New NotImplementedException()
        End Function

        Public Function SetAutopilotHeadingAsync(degrees As Integer) As Task Implements ISimAdapter.SetAutopilotHeadingAsync

            Throw New NotImplementedException()
        End Function

        Public Function SetAutopilotSpeedAsync(knots As Integer) As Task Implements ISimAdapter.SetAutopilotSpeedAsync

            Throw New NotImplementedException()
        End Function

        Public Function SetAutopilotVerticalSpeedAsync(fpm As Integer) As Task Implements ISimAdapter.SetAutopilotVerticalSpeedAsync

            Throw New NotImplementedException()
        End Function

        Public Function SetBarometerAsync(inHg As Double) As Task Implements ISimAdapter.SetBarometerAsync

            Throw New NotImplementedException()
        End Function

#End Region

#Region "IAsyncDisposable"

        ''' <summary>
        ''' No connection or handle is ever opened here, so there is nothing to release. This
        ''' completes at once, even after ConnectAsync threw.
        ''' </summary>
        Public Function DisposeAsync() As ValueTask Implements IAsyncDisposable.DisposeAsync

            Return ValueTask.CompletedTask
        End Function

#End Region

    End Class

End Namespace
