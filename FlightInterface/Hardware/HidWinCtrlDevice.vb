Imports System.Threading
Imports HidSharp

Namespace Hardware
    ''' <summary>
    ''' Un panneau WinCtrl ouvert par HidSharp : un fil de lecture lève OnReportReceived avec une
    ''' copie de chaque rapport d'entrée ; SendReport écrit un rapport de sortie.
    ''' </summary>
    Public NotInheritable Class HidWinCtrlDevice
        Implements IFlightInterface

        Private ReadOnly _stream As HidStream
        Private ReadOnly _reader As Thread
        Private _disposed As Boolean

        Public ReadOnly Property Name As String Implements IFlightInterface.Name
        Public ReadOnly Property ProductId As Integer

        Public Event OnReportReceived As Action(Of Byte()) Implements IFlightInterface.OnReportReceived

        ''' <summary>Ouvre le périphérique ; un échec lève une exception.</summary>
        Public Sub New(name As String, device As HidDevice)
            Me.Name = name
            ProductId = device.ProductID
            _stream = device.Open()
            _stream.ReadTimeout = Timeout.Infinite
            Dim length = Math.Max(1, device.GetMaxInputReportLength())
            _reader = New Thread(Sub() ReadLoop(length)) With {.IsBackground = True, .Name = "HID " & name}
            _reader.Start()
        End Sub

        Private Sub ReadLoop(length As Integer)
            Dim buffer = New Byte(length - 1) {}
            Do Until _disposed
                Dim n As Integer
                Try
                    n = _stream.Read(buffer, 0, buffer.Length)
                Catch ex As TimeoutException
                    Continue Do
                Catch
                    ' Flux fermé ou périphérique débranché : fin de la lecture.
                    Exit Do
                End Try
                If n <= 0 Then Continue Do
                Dim report = New Byte(n - 1) {}
                Array.Copy(buffer, report, n)
                RaiseEvent OnReportReceived(report)
            Loop
        End Sub

        Public Sub SendReport(report As Byte()) Implements IFlightInterface.SendReport
            _stream.Write(report)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True
            _stream.Dispose()
        End Sub
    End Class
End Namespace
