Namespace SimAdapters

    ''' <summary>
    ''' Inherits IAsyncDisposable, so callers should await DisposeAsync when finished with an
    ''' adapter.
    ''' </summary>
    Public Interface ISimAdapter
        Inherits IAsyncDisposable

        ''' <summary>
        ''' Raised with the subscription index (as text) that the adapter gave the dataref, and its new value.
        ''' </summary>
        Event DatarefChanged As Action(Of String, Double)

        Function ConnectAsync(host As String, port As Integer,
            ct As Threading.CancellationToken) As Task

        Function IsAliveAsync() As Task(Of Boolean)

        Function SendCommandAsync(command As String) As Task

        Function SetValueAsync(name As String, value As Double) As Task

        Function SetAutopilotAltitudeAsync(feet As Integer) As Task
        Function SetAutopilotHeadingAsync(degrees As Integer) As Task
        Function SetAutopilotSpeedAsync(knots As Integer) As Task
        Function SetAutopilotVerticalSpeedAsync(fpm As Integer) As Task
        ''' <summary>
        ''' Takes inches of mercury, not hPa.
        ''' </summary>
        Function SetBarometerAsync(inHg As Double) As Task
    End Interface
End Namespace
