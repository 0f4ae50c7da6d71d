Namespace SimAdapters
    ''' <summary>
    ''' Répartiteur des rotatifs Zibo (<see cref="CmdGroups.RangeOrder"/> /
    ''' <see cref="CmdGroups.ModeOrder"/>) : mémorise la position courante de chaque sélecteur
    ''' et rejoue, via <c>send</c>, le nombre de pas UP ou DOWN nécessaires pour atteindre la
    ''' position demandée.
    ''' </summary>
    Public NotInheritable Class ZiboRotaryStepper

        ''' <summary>État d'un sélecteur (positions indexées par leur ordre physique).</summary>
        Private NotInheritable Class Selector
            ''' <summary>
            ''' A position's index in Order is its physical detent. The number of pulses is the
            ''' difference between two indices.
            ''' </summary>
            Public Property Order As IReadOnlyList(Of Cmd)
            Public Property StepUp As String
            Public Property StepDn As String
            ''' <summary>Index physique du repère courant, -1 tant qu'inconnu.</summary>
            Public Property Current As Integer = -1
        End Class

        Private ReadOnly _range As Selector
        Private ReadOnly _mode As Selector

        Public Sub New(rangeUp As String, rangeDn As String, modeUp As String, modeDn As String)
            _range = New Selector With {.Order = CmdGroups.RangeOrder, .StepUp = rangeUp, .StepDn = rangeDn}
            _mode = New Selector With {.Order = CmdGroups.ModeOrder, .StepUp = modeUp, .StepDn = modeDn}
        End Sub

        ''' <summary>True si la commande est une position de l'un des deux sélecteurs.</summary>
        Public Function [Handles](cmd As Cmd) As Boolean
            ' RangeOrder is checked first, here and in Resolve. A command present in both orders
            ' belongs to the range selector.
            Return CmdGroups.PositionIndex(CmdGroups.RangeOrder, cmd) >= 0 OrElse
                   CmdGroups.PositionIndex(CmdGroups.ModeOrder, cmd) >= 0
        End Function

        Private Function Resolve(cmd As Cmd) As (sel As Selector, idx As Integer)
            Dim i = CmdGroups.PositionIndex(CmdGroups.RangeOrder, cmd)
            If i >= 0 Then Return (_range, i)
            Dim m = CmdGroups.PositionIndex(CmdGroups.ModeOrder, cmd)
            If m >= 0 Then Return (_mode, m)
            Return (Nothing, -1)
        End Function

        ''' <summary>Remet l'état des sélecteurs à inconnu.</summary>
        Public Sub Reset()
            ' After a reset, the next move on each selector sends a single UP pulse.
            _range.Current = -1
            _mode.Current = -1
        End Sub

        ''' <summary>
        ''' Déplace le sélecteur de <paramref name="cmd"/> jusqu'à sa position cible en rejouant
        ''' les pas via <paramref name="send"/>. Renvoie le nombre de pas envoyés.
        ''' </summary>
        Public Async Function StepToAsync(cmd As Cmd, send As Func(Of String, Task)) As Task(Of Integer)
            Dim g = Resolve(cmd)
            ' A command that belongs to neither selector sends nothing and returns 0.
            If g.sel Is Nothing OrElse g.idx < 0 Then Return 0
            Dim pulses As Integer
            ' With an unknown position, one UP pulse is sent and the target is then recorded as
            ' current. Later moves count from that target.
            If g.sel.Current < 0 Then
                ' État inconnu : un pas vers le haut.
                Await send(g.sel.StepUp)
                pulses = 1
            Else
                ' Example: current 1 and target 4 gives 3 UP pulses, while target 0 gives 1 DN
                ' pulse. When the target equals current, nothing is sent.
                Dim delta = g.idx - g.sel.Current
                Dim stepCommand = If(delta >= 0, g.sel.StepUp, g.sel.StepDn)
                Dim steps = Math.Abs(delta)
                For k = 0 To steps - 1
                    Await send(stepCommand)
                Next
                pulses = steps
            End If
            g.sel.Current = g.idx
            Return pulses
        End Function

    End Class
End Namespace
