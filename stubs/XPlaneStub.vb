' Stand-in d'X-Plane (pas le simulateur) : écoute le protocole UDP sur 127.0.0.1, affiche chaque
' CMND et DREF reçu, garde les valeurs que donnent les DREF et l'entrée standard
' ("set <dataref> <valeur>"), et répond à chaque abonnement RREF à sa fréquence avec la valeur
' courante du dataref (0 tant qu'elle n'est pas donnée), jusqu'à une fréquence 0.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Module XPlaneStub
    Private ReadOnly Values As New ConcurrentDictionary(Of String, Single)()
    ''' <summary>Abonnements par (expéditeur, index) : dataref, période et prochain envoi.</summary>
    Private ReadOnly Subs As New ConcurrentDictionary(Of (IPEndPoint, Integer), (Dataref As String, Period As TimeSpan, Due As Date))()

    Public Sub Run(port As Integer)
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
        Console.WriteLine($"X-Plane (stand-in) sur 127.0.0.1:{port}")
        Dim receiver As New Thread(Sub() Receive(udp)) With {.IsBackground = True}
        receiver.Start()
        Dim sender As New Thread(Sub() Answer(udp)) With {.IsBackground = True}
        sender.Start()
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            Dim parts = line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            Dim value As Single
            If parts.Length = 3 AndAlso parts(0) = "set" AndAlso Single.TryParse(parts(2), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
                Values(parts(1)) = value
                Console.WriteLine($"{parts(1)} = {value.ToString(CultureInfo.InvariantCulture)}")
            Else
                Console.WriteLine("set <dataref> <valeur>")
            End If
            line = Console.ReadLine()
        Loop
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Private Function Text(packet As Byte(), offset As Integer, length As Integer) As String
        Dim s = Encoding.ASCII.GetString(packet, offset, Math.Max(0, Math.Min(length, packet.Length - offset)))
        Dim zero = s.IndexOf(ChrW(0))
        Return If(zero >= 0, s.Substring(0, zero), s)
    End Function

    Private Sub Receive(udp As UdpClient)
        Do
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim p As Byte()
            Try
                p = udp.Receive(from)
            Catch ex As SocketException
                Continue Do
            End Try
            If p.Length < 5 Then Continue Do
            Select Case Text(p, 0, 4)
                Case "CMND"
                    Console.WriteLine("CMND " & Text(p, 5, p.Length - 5))
                Case "DREF"
                    If p.Length < 10 Then Continue Do
                    Dim name = Text(p, 9, 500)
                    Values(name) = BitConverter.ToSingle(p, 5)
                    Console.WriteLine($"DREF {name} = {Values(name).ToString(CultureInfo.InvariantCulture)}")
                Case "RREF"
                    If p.Length < 14 Then Continue Do
                    Dim freq = BitConverter.ToInt32(p, 5)
                    Dim index = BitConverter.ToInt32(p, 9)
                    Dim name = Text(p, 13, 400)
                    Console.WriteLine($"RREF {name} index {index} à {freq}/s pour {from}")
                    If freq <= 0 Then
                        Subs.TryRemove((from, index), Nothing)
                    Else
                        Subs((from, index)) = (name, TimeSpan.FromSeconds(1 / freq), Date.UtcNow)
                    End If
            End Select
        Loop
    End Sub

    Private Sub Answer(udp As UdpClient)
        Do
            Dim now = Date.UtcNow
            For Each s In Subs
                If s.Value.Due > now Then Continue For
                Subs(s.Key) = (s.Value.Dataref, s.Value.Period, now + s.Value.Period)
                Dim value As Single
                Values.TryGetValue(s.Value.Dataref, value)
                ' Each due subscription goes out in its own 13-byte packet carrying one index and
                ' one value, whereas X-Plane groups several subscribed values into a single RREF
                ' packet.
                Dim p = New Byte(12) {}
                Encoding.ASCII.GetBytes("RREF,").CopyTo(p, 0)
                BitConverter.GetBytes(s.Key.Item2).CopyTo(p, 5)
                BitConverter.GetBytes(value).CopyTo(p, 9)
                Try
                    udp.Send(p, p.Length, s.Key.Item1)
                Catch ex As SocketException
                End Try
            Next
            Thread.Sleep(10)
        Loop
    End Sub
End Module
