' Stand-in du serveur de télémétrie (pas le vrai service) : écoute sur 127.0.0.1, affiche la
' ligne de chaque requête et son corps JSON, répond 200. Le programme l'atteint quand il est
' lancé avec http_proxy=http://127.0.0.1:<port>.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Module TelemetryStub
    Public Sub Run(port As Integer)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"Télémétrie (stand-in) sur 127.0.0.1:{port}")
        Do
            Using client = listener.AcceptTcpClient()
                Dim request = AnswerAsync(client).GetAwaiter().GetResult()
                Console.WriteLine(request.Line)
                Console.WriteLine(request.Body)
            End Using
        Loop
    End Sub

    ''' <summary>Lit une requête HTTP (ligne, en-têtes, corps selon Content-Length) et répond 200.</summary>
    Public Async Function AnswerAsync(client As TcpClient) As Task(Of (Line As String, Body As String))
        Dim stream = client.GetStream()
        Dim reader As New StreamReader(stream, Encoding.UTF8, False, 1, True)
        Dim line = Await reader.ReadLineAsync()
        Dim length = 0
        Dim header = Await reader.ReadLineAsync()
        Do While Not String.IsNullOrEmpty(header)
            If header.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then length = CInt(header.Substring(15).Trim())
            header = Await reader.ReadLineAsync()
        Loop
        Dim body = New Char(length - 1) {}
        Dim read = 0
        Do While read < length
            Dim n = Await reader.ReadAsync(body, read, length - read)
            If n = 0 Then Exit Do
            read += n
        Loop
        Dim answer = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        Await stream.WriteAsync(answer)
        Return (line, New String(body, 0, read))
    End Function
End Module
