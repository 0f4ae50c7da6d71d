' Stand-in des panneaux WinCtrl (un périphérique n'est pas refait) : des HidSharp.HidDevice
' virtuels placés dans DeviceList.Local, avant de lancer le vrai programme par GuiEntry.Run.
' L'entrée standard donne "press <pid> <index>" et "release <pid> <index>", envoyés comme un
' rapport de masque de boutons (ID 1, 12 octets de masque) ; chaque rapport de sortie reçu est
' affiché.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports FlightInterface.ConfigAvalonia
Imports FlightInterface.Hardware
Imports HidSharp

Public NotInheritable Class VirtualPanel
    Inherits HidDevice

    Private ReadOnly _pid As Integer
    Private ReadOnly _name As String
    Private ReadOnly _mask(11) As Byte
    Private ReadOnly _streams As New List(Of VirtualPanelStream)()

    ''' <summary>Chaque rapport de sortie que le programme envoie à ce panneau.</summary>
    Public Event OutputReport As Action(Of VirtualPanel, Byte())

    Public Sub New(pid As Integer, name As String)
        _pid = pid
        _name = name
    End Sub

    Public Overrides ReadOnly Property ProductID As Integer
        Get
            Return _pid
        End Get
    End Property

    Public Overrides ReadOnly Property VendorID As Integer
        Get
            Return WinCtrlIds.VendorId
        End Get
    End Property

    Public Overrides ReadOnly Property ReleaseNumberBcd As Integer
        Get
            Return &H100
        End Get
    End Property

    Public Overrides ReadOnly Property DevicePath As String
        Get
            Return "virtual/winctrl/" & _pid.ToString("X4")
        End Get
    End Property

    Public Overrides Function GetFileSystemName() As String
        Return DevicePath
    End Function

    Public Overrides Function GetProductName(flags As GetStringFlags) As String
        Return _name
    End Function

    Public Overrides Function GetManufacturer(flags As GetStringFlags) As String
        Return "WinCtrl (virtuel)"
    End Function

    Public Overrides Function GetSerialNumber(flags As GetStringFlags) As String
        Return _pid.ToString("X4")
    End Function

    Public Overrides Function GetMaxInputReportLength() As Integer
        Return 13
    End Function

    Public Overrides Function GetMaxOutputReportLength() As Integer
        Return 64
    End Function

    Public Overrides Function GetMaxFeatureReportLength() As Integer
        Return 0
    End Function

    Protected Overrides Function OpenDeviceDirectly(openConfig As OpenConfiguration) As DeviceStream
        Dim s As New VirtualPanelStream(Me)
        SyncLock _streams
            _streams.Add(s)
        End SyncLock
        Return s
    End Function

    ''' <summary>Appui ou relâchement : envoie le masque complet du panneau aux flux ouverts.</summary>
    Public Sub SetButton(index As Integer, pressed As Boolean)
        Dim report = New Byte(12) {}
        SyncLock _mask
            If pressed Then
                _mask(index \ 8) = _mask(index \ 8) Or CByte(1 << (index Mod 8))
            Else
                _mask(index \ 8) = _mask(index \ 8) And Not CByte(1 << (index Mod 8))
            End If
            report(0) = 1
            _mask.CopyTo(report, 1)
        End SyncLock
        SendInput(report)
    End Sub

    ''' <summary>Remet un rapport d'entrée brut aux flux ouverts.</summary>
    Public Sub SendInput(report As Byte())
        SyncLock _streams
            For Each s In _streams
                s.Feed(report)
            Next
        End SyncLock
    End Sub

    Friend Sub Received(report As Byte())
        RaiseEvent OutputReport(Me, report)
    End Sub

    Friend Sub Closed(stream As VirtualPanelStream)
        SyncLock _streams
            _streams.Remove(stream)
        End SyncLock
    End Sub
End Class

Public NotInheritable Class VirtualPanelStream
    Inherits HidStream

    Private ReadOnly _panel As VirtualPanel
    Private ReadOnly _input As New BlockingCollection(Of Byte())()

    Public Sub New(panel As VirtualPanel)
        MyBase.New(panel)
        _panel = panel
    End Sub

    Public Overrides Property ReadTimeout As Integer = Timeout.Infinite
    Public Overrides Property WriteTimeout As Integer = Timeout.Infinite

    Friend Sub Feed(report As Byte())
        If Not _input.IsAddingCompleted Then _input.Add(report)
    End Sub

    Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
        Dim report As Byte() = Nothing
        If Not _input.TryTake(report, ReadTimeout) Then
            If _input.IsCompleted Then Throw New IOException("flux fermé")
            Throw New TimeoutException()
        End If
        ' Read hands each fed report back at its own length, so the three-byte report in the
        ' hardware test stays three bytes, whereas a Windows HID read returns every input report
        ' at the device's full input report length.
        Dim n = Math.Min(count, report.Length)
        Array.Copy(report, 0, buffer, offset, n)
        Return n
    End Function

    Public Overrides Sub Write(buffer As Byte(), offset As Integer, count As Integer)
        Dim report = New Byte(count - 1) {}
        Array.Copy(buffer, offset, report, 0, count)
        _panel.Received(report)
    End Sub

    Public Overrides Sub GetFeature(buffer As Byte(), offset As Integer, count As Integer)
        Throw New NotSupportedException()
    End Sub

    Public Overrides Sub SetFeature(buffer As Byte(), offset As Integer, count As Integer)
        Throw New NotSupportedException()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        _input.CompleteAdding()
        _panel.Closed(Me)
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Module VirtualPanels
    Public ReadOnly Panels As VirtualPanel() = {
        New VirtualPanel(WinCtrlIds.PapMcpProductId, "PAP3 MCP"),
        New VirtualPanel(WinCtrlIds.PdcLeftProductId, "PDC L"),
        New VirtualPanel(WinCtrlIds.PdcRightProductId, "PDC R"),
        New VirtualPanel(WinCtrlIds.Pfp3NCptProductId, "PFP3N CPT")}

    ''' <summary>Met les panneaux virtuels dans DeviceList.Local (son setter n'est pas public).</summary>
    Public Sub Install()
        Dim list As New FilteredDeviceList()
        For Each p In Panels
            list.Add(p)
        Next
        GetType(DeviceList).GetProperty("Local").GetSetMethod(True).Invoke(Nothing, {list})
    End Sub

    Public Function Find(pid As Integer) As VirtualPanel
        Return Panels.First(Function(p) p.ProductID = pid)
    End Function

    ''' <summary>Rapport de sortie en hexadécimal ; pour le rapport de commande, sa cible, son id et sa valeur.</summary>
    Public Function Describe(report As Byte()) As String
        Dim hex = Convert.ToHexString(report)
        If report.Length >= 9 AndAlso report(0) = 2 AndAlso report(5) = 3 AndAlso report(6) = &H49 Then
            Return $"{hex}  commande : cible {report(1):X2}{report(2):X2}, canal/LED {report(7)}, valeur {report(8)}"
        End If
        Return hex
    End Function

    Public Sub Run(args As String())
        Install()
        For Each p In Panels
            AddHandler p.OutputReport, Sub(panel, report) Console.WriteLine($"[{panel.ProductID:X4}] " & Describe(report))
        Next
        Dim input As New Thread(AddressOf ReadCommands) With {.IsBackground = True}
        input.Start()
        GuiEntry.Run(args)
    End Sub

    Private Sub ReadCommands()
        Dim line = Console.ReadLine()
        Do While line IsNot Nothing
            Dim parts = line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            Dim index As Integer
            Try
                Dim pid = Convert.ToInt32(parts(1).Replace("0x", "", StringComparison.OrdinalIgnoreCase), 16)
                If parts.Length = 3 AndAlso (parts(0) = "press" OrElse parts(0) = "release") AndAlso Integer.TryParse(parts(2), index) Then
                    Find(pid).SetButton(index, parts(0) = "press")
                Else
                    Console.WriteLine("press|release <pid> <index>")
                End If
            Catch ex As Exception
                Console.WriteLine("press|release <pid> <index> : " & ex.Message)
            End Try
            line = Console.ReadLine()
        Loop
    End Sub
End Module
