Imports System.Diagnostics
Imports System.Net

Namespace SimAdapters
    ''' <summary>
    ''' Detects a running simulator by exact process names, then by a name prefix across all
    ''' processes, returning "msfs", "xplane" or Nothing; that key picks a profile name, and a
    ''' separate check classifies a host string as local.
    ''' </summary>
    Public Module SimDetector
        Private ReadOnly MsfsProcesses() As String = {"FlightSimulator", "FlightSimulator2024"}

        Public Function DetectLocal() As String
            Try
                For Each name In MsfsProcesses
                    Dim procs = Process.GetProcessesByName(name)
                    Dim found = procs.Length > 0
                    ' The array is disposed even on a match, so the result is saved first.
                    For Each p In procs : p.Dispose() : Next
                    If found Then Return "msfs"
                Next
                Dim all = Process.GetProcesses()
                ' Matches by prefix, so any process named "X-Plane…" counts.
                Dim foundX = all.Any(Function(p)
                                         ' A process that has exited can throw here; its empty
                                         ' name never matches.
                                         Return SafeName(p).StartsWith("X-Plane", StringComparison.OrdinalIgnoreCase)
                                     End Function)
                For Each p In all : p.Dispose() : Next
                If foundX Then Return "xplane"
            Catch
            End Try
            ' Nothing also covers an enumeration failure caught above.
            Return Nothing
        End Function

        Private Function SafeName(p As Process) As String
            Try
                Return p.ProcessName
            Catch
                Return ""
            End Try
        End Function

        Public Function IsLocalHost(host As String) As Boolean
            Dim h = (If(host, "")).Trim()
            If h = "" OrElse h.Equals("localhost", StringComparison.OrdinalIgnoreCase) Then Return True
            Dim ip As IPAddress = Nothing
            Return IPAddress.TryParse(h, ip) AndAlso IPAddress.IsLoopback(ip)
        End Function

        Public Function ProfileName(simulator As String) As String
            If String.Equals(simulator, "msfs", StringComparison.OrdinalIgnoreCase) Then Return "PMDG"
            ' Any other value, including Nothing, gets this profile.
            Return "ZIBO"
        End Function
    End Module
End Namespace
