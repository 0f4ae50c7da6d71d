' Stand-ins (stubs/) : ce programme remplace, pour essayer FlightInterface sur un poste sans
' simulateur ni panneaux, X-Plane (xplane), les panneaux WinCtrl (panels) et le serveur de
' télémétrie (telemetry). Aucun ne refait le vrai : chacun fait juste le travail que le
' programme attend de lui.
Module Program
    Public Sub Main(args As String())
        Dim mode = If(args.Length > 0, args(0).ToLowerInvariant(), "")
        Dim rest = args.Skip(1).ToArray()
        Select Case mode
            Case "xplane"
                XPlaneStub.Run(If(rest.Length > 0, CInt(rest(0)), 49000))
            Case "panels"
                VirtualPanels.Run(rest)
            Case "telemetry"
                TelemetryStub.Run(If(rest.Length > 0, CInt(rest(0)), 8080))
            Case Else
                Console.WriteLine("usage: xplane [port] | panels [arguments du programme] | telemetry [port]")
        End Select
    End Sub
End Module
