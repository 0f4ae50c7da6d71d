Imports FlightInterface
Imports FlightInterface.ConfigAvalonia

Module Launcher
    <STAThread>
    Public Sub Main(args As String())
        ' Arguments pass through unchanged; the launcher does no parsing itself.
        GuiEntry.Run(args)
    End Sub
End Module
