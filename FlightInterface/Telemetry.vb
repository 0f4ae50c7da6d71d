Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

''' Anonymous usage ping: at most once a day it reports unique instances,
''' version, Licensed vs Trial and which sim platform is used. NO
''' identifying information leaves the machine: the only "ID" is a salted
''' SHA-256 hash of the license MachineCode. Opt-out via the config;
''' silent on any failure.
Public Module Telemetry
    Public Const Endpoint As String = "http://winctrldriver.example/ping"

    Private ReadOnly LastPingPath As String = Path.Combine(FlightConfig.ConfigDir, "telemetry-last.txt")

    ' One ping immediately, then every 6h while the app runs — deduped
    ' by the daily stamp so a long session still sends at most once/day.
    Public Sub Start(config As FlightConfig, license As LicenseManager, ct As Threading.CancellationToken)
        ' Telemetry is checked only here, so switching it on or off takes effect at the next
        ' start.
        If Not config.Telemetry OrElse Endpoint.Contains("<"c) Then Return
        ' The task is not awaited. Cancelling ct makes Task.Delay throw, and the empty Catch
        ' ends the loop. Any other exception that escapes PingIfDueAsync also stops all later
        ' pings.
        Task.Run(
            Async Function()
                Try
                    Do
                        Await PingIfDueAsync(config, license)
                        Await Task.Delay(TimeSpan.FromHours(6), ct)
                    Loop
                Catch
                End Try
            End Function)
    End Sub

    ' Non-reversible: hash the stable machine code with a fixed salt.
    Private Function AnonymousId(machineCode As String) As String
        ' Only the first 8 hash bytes are kept, giving 16 lowercase hex characters.
        Return Convert.ToHexString(
            SHA256.HashData(Encoding.UTF8.GetBytes("FlightInterface-telemetry|" & machineCode)),
            0, 8).ToLowerInvariant()
    End Function

    Private Function AppVersion() As String
        Dim v = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Return If(v Is Nothing, "?", $"{v.Major}.{v.Minor}.{v.Build}")
    End Function

    Private Function OsName() As String
        ' Produces values such as "windows-x64" or "linux-arm64".
        Return If(OperatingSystem.IsWindows(), "windows",
                 If(OperatingSystem.IsLinux(), "linux", "other")) & "-" &
                 Runtime.InteropServices.RuntimeInformation.OSArchitecture.ToString().ToLowerInvariant()
    End Function

    Private Async Function PingIfDueAsync(config As FlightConfig, license As LicenseManager) As Task
        ' The day is counted in UTC, so the once-a-day limit resets at UTC midnight, not local
        ' midnight.
        Dim today = DateTime.UtcNow.ToString("yyyy-MM-dd")
        Try
            ' If the stamp file cannot be read, it counts as not sent today and the ping goes
            ' ahead.
            If File.Exists(LastPingPath) AndAlso File.ReadAllText(LastPingPath).Trim() = today Then Return

        Catch
        End Try
        Dim payload = JsonSerializer.Serialize(New With {
            .id = AnonymousId(license.MachineCode),
            .version = AppVersion(),
            .sim = If(config.Simulator, "").ToLowerInvariant(),
            .license = If(license.State = LicenseState.Licensed, "licensed", "trial"),
            .os = OsName()})
        Try
            ' The 5 s timeout keeps an unreachable server from stalling the loop for long.
            Using http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(5)}
                Using content As New StringContent(payload, Encoding.UTF8, "application/json")
                    Using resp = Await http.PostAsync(Endpoint, content)
                        ' The stamp is written only on a success status, so a failed or
                        ' rejected post is retried on the next 6-hour tick.
                        If resp.IsSuccessStatusCode Then
                            ' The config directory may not exist yet on first run.
                            Directory.CreateDirectory(FlightConfig.ConfigDir)
                            File.WriteAllText(LastPingPath, today)
                        End If
                    End Using
                End Using
            End Using

        Catch
            ' Offline / server down / blocked — silently try again later.
        End Try
    End Function
End Module
