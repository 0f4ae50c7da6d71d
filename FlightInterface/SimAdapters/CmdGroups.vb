Namespace SimAdapters
    ''' <summary>
    ''' Ordres physiques (crans) des sélecteurs EFIS de portée et de mode, rejoués par
    ''' ZiboRotaryStepper.
    ''' </summary>
    Public Module CmdGroups
        Public ReadOnly RangeOrder As IReadOnlyList(Of Cmd) = {
            Cmd.EfisRange5, Cmd.EfisRange10, Cmd.EfisRange20, Cmd.EfisRange40,
            Cmd.EfisRange80, Cmd.EfisRange160, Cmd.EfisRange320, Cmd.EfisRange640}

        Public ReadOnly ModeOrder As IReadOnlyList(Of Cmd) = {
            Cmd.EfisModeApp, Cmd.EfisModeVor, Cmd.EfisModeMap, Cmd.EfisModePln}

        ''' <summary>Position de <paramref name="cmd"/> dans <paramref name="order"/>, ou -1.</summary>
        Public Function PositionIndex(order As IReadOnlyList(Of Cmd), cmd As Cmd) As Integer
            For i = 0 To order.Count - 1
                If order(i) = cmd Then Return i
            Next
            Return -1
        End Function
    End Module
End Namespace
