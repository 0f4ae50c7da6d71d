Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Avalonia
Imports Avalonia.Headless
Imports FlightInterface.ConfigAvalonia
Imports FlightInterface.Hardware
Imports FlightInterface.Stubs
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
<Assembly: AvaloniaTestApplication(GetType(TestSupport.TestApp))>

''' <summary>Profil (dossier AppData) temporaire : FlightConfig.ConfigDir le suit, aucun test ne touche le profil réel.</summary>
Public Module TestEnv
    ''' <summary>
    ''' Unique per test run, so runs never share a profile; tests are not parallelized because they
    ''' share this folder, environment variables and the virtual panels.
    ''' </summary>
    Public ReadOnly Root As String

    Sub New()
        ' A GUID in N format gives a folder name with no separators.
        Root = Path.Combine(Path.GetTempPath(), "fi-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Root)
        ' Points the XDG configuration and data folders at the temporary root, so a configuration
        ' folder derived from them lands here.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Root)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Root)
        ' Installs the virtual panels once, when the module is first used.
        VirtualPanels.Install()
    End Sub

    ''' <summary>Profil vide : supprime la configuration et la clé éventuelles.</summary>
    Public Sub Reset()
        ' Recursive delete of the whole configuration folder; does nothing when it does not exist
        ' yet.
        If Directory.Exists(FlightConfig.ConfigDir) Then Directory.Delete(FlightConfig.ConfigDir, True)
    End Sub
End Module

''' <summary>Socket UDP du test, qui joue le simulateur sur 127.0.0.1.</summary>
Public NotInheritable Class FakeSim
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the system pick a free loopback port, read back through Port.
    ''' </summary>
    Public ReadOnly Udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
    ''' <summary>
    ''' Set by each received packet; Answer replies here, so a packet must be received from the link
    ''' before Answer is called.
    ''' </summary>
    Public LastSender As IPEndPoint

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Udp.Client.LocalEndPoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Paquets reçus pendant <paramref name="ms"/> ms.</summary>
    Public Function Receive(ms As Integer) As List(Of Byte())
        Dim packets As New List(Of Byte())()
        Dim until = Date.UtcNow.AddMilliseconds(ms)
        Do While Date.UtcNow < until
            ' Sets the timeout to the time left, at least 1 ms because a 0 timeout would block
            ' with no limit.
            Udp.Client.ReceiveTimeout = Math.Max(1, CInt((until - Date.UtcNow).TotalMilliseconds))
            Try
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                packets.Add(Udp.Receive(from))
                LastSender = from
            Catch ex As SocketException
            End Try
        Loop
        Return packets
    End Function

    ''' <summary>Texte des paquets CMND reçus pendant <paramref name="ms"/> ms.</summary>
    Public Function Commands(ms As Integer) As List(Of String)
        ' Keeps only CMND packets and returns the text after the 4-byte tag and its separator
        ' byte.
        Return Receive(ms).Where(Function(p) Encoding.ASCII.GetString(p, 0, 4) = "CMND").
            Select(Function(p) Encoding.ASCII.GetString(p, 5, p.Length - 5)).ToList()
    End Function

    ''' <summary>Réponse RREF d'une valeur pour un index, au dernier expéditeur.</summary>
    Public Sub Answer(index As Integer, value As Single)
        ' 13 bytes: "RREF," in 5 bytes, a 4-byte index at offset 5 and a 4-byte float at offset 9,
        ' in this machine's byte order.
        Dim p = New Byte(12) {}
        Encoding.ASCII.GetBytes("RREF,").CopyTo(p, 0)
        BitConverter.GetBytes(index).CopyTo(p, 5)
        BitConverter.GetBytes(value).CopyTo(p, 9)
        Udp.Send(p, p.Length, LastSender)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Udp.Dispose()
    End Sub
End Class

''' <summary>IFlightInterface qui garde les rapports envoyés.</summary>
Public NotInheritable Class RecordingPanel
    Implements IFlightInterface

    ''' <summary>
    ''' Every report passed to SendReport, in call order.
    ''' </summary>
    Public ReadOnly Sent As New List(Of Byte())()
    Public ReadOnly Property Name As String = "test" Implements IFlightInterface.Name
    Public Event OnReportReceived As Action(Of Byte()) Implements IFlightInterface.OnReportReceived

    Public Sub SendReport(report As Byte()) Implements IFlightInterface.SendReport
        Sent.Add(report)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Namespace TestSupport
    Public Class TestApp
        Public Shared Function BuildAvaloniaApp() As AppBuilder
            ' Runs the application on the headless platform, so window tests can run with no
            ' display.
            Return AppBuilder.Configure(Of App)().UseHeadless(New AvaloniaHeadlessPlatformOptions())
        End Function
    End Class
End Namespace

''' <summary>Attend qu'une condition devienne vraie (5 s au plus).</summary>
Public Module Wait
    ''' <summary>
    ''' Polls every 20 ms; returns True as soon as the condition holds, or False once five seconds
    ''' have passed without it.
    ''' </summary>
    Public Function Until(condition As Func(Of Boolean)) As Boolean
        Dim limit = Date.UtcNow.AddSeconds(5)
        Do Until condition()
            If Date.UtcNow > limit Then Return False
            System.Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function
End Module
