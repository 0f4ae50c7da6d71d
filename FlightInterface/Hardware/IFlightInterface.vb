' Defines the CDU colours and a disposable device contract that receives raw byte reports through
' an event and sends them through SendReport.
Namespace Hardware
    Public Enum CduColor
        White
        Cyan
        Green
        Magenta
        Amber
        Red
        Grey
    End Enum

    Public Interface IFlightInterface
        Inherits IDisposable

        ReadOnly Property Name As String
        Event OnReportReceived As Action(Of Byte())
        Sub SendReport(report As Byte())
    End Interface

End Namespace
