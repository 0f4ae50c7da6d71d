Namespace Hardware
    ''' <summary>
    ''' Sends to the backlight, display and LED channels of the panels whose product id is in the
    ''' chosen list.
    ''' </summary>
    Public NotInheritable Class CaptainBacklight
        Public Shared ReadOnly CaptainPids As Integer() = {&HBF0F, &HBB61, &HBB51, &HBB35, &HBB36, &HBB37, &HBB38}
        Public Shared ReadOnly FoPids As Integer() = {&HBB62, &HBB52, &HBB3D, &HBB3E, &HBB3F, &HBB40}

        Public Const BacklightChannel As Byte = 0 ' backlight (intensité)
        Public Const DisplayChannel As Byte = 1
        Public Const LedChannel As Byte = 2

        Private ReadOnly _pids As Integer()
        Private ReadOnly _modules As New List(Of (Name As String, Hid As IFlightInterface, PID As Integer))()
        Private ReadOnly _sync As New Object()
        ''' <summary>
        ''' Integer rather than Byte so that -1 never equals a level, which makes the first SetLevel
        ''' always send.
        ''' </summary>
        Private _last As Integer = -1 ' dernier niveau envoyé (-1 = aucun).

        ''' <param name="pids">Produits pilotés ; par défaut <see cref="CaptainPids"/>.</param>
        Public Sub New(Optional pids As Integer() = Nothing)
            _pids = If(pids, CaptainPids)
        End Sub

        Public Sub Add(name As String, hid As IFlightInterface, productId As Integer)
            ' A Nothing device or a product id outside the list is dropped silently. Duplicates
            ' are not checked, so a module added twice receives every report twice.
            If hid Is Nothing OrElse Array.IndexOf(_pids, productId) < 0 Then Exit Sub
            _modules.Add((name, hid, productId))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _modules.Count
            End Get
        End Property

        ''' <summary>Allume écrans et LED à 100 % puis met le back-light à 0.</summary>
        Public Sub Start()
            ForEachModule(Sub(m)
                              Send(m.Hid, m.PID, DisplayChannel, 255)
                              Send(m.Hid, m.PID, LedChannel, 255)
                          End Sub)
            ' Sends nothing if the recorded level is already 0. TurnOff clears it, so a later
            ' Start sends again.
            SetLevel(0)
        End Sub

        ''' <summary>Envoie un niveau 0-255 sur tous les modules captain (ignoré si inchangé).</summary>
        Public Sub SetLevel(level As Byte)
            SyncLock _sync
                ' Only the compare-and-store is locked. The sends run outside the lock, so two
                ' concurrent calls may reach the panels in either order.
                If level = _last Then Exit Sub
                _last = level
            End SyncLock
            ForEachModule(Sub(m) Send(m.Hid, m.PID, BacklightChannel, level))
        End Sub

        ''' <summary>Applique un ratio 0.0-1.0 (clampé) sur tous les modules captain.</summary>
        Public Sub SetRatio(ratio As Double)
            ' Clamped before CByte so ratios outside 0–1 cannot overflow. For example, 0.5 × 255 =
            ' 127.5, which rounds to even and gives 128.
            SetLevel(CByte(Math.Clamp(Math.Round(ratio * 255), 0, 255)))
        End Sub

        ''' <summary>Coupe le back-light de tous les modules captain.</summary>
        Public Sub TurnOff()
            ForEachModule(Sub(m)
                              Send(m.Hid, m.PID, BacklightChannel, 0)
                              Send(m.Hid, m.PID, DisplayChannel, 0)
                              Send(m.Hid, m.PID, LedChannel, 0)
                          End Sub)
            SyncLock _sync
                ' Makes the next SetLevel send even if it repeats the level in force before
                ' TurnOff.
                _last = -1
            End SyncLock
        End Sub

        ''' <summary>Applique <paramref name="action"/> à chaque module ; une exception est journalisée sans stopper la boucle.</summary>
        Private Sub ForEachModule(action As Action(Of (Name As String, Hid As IFlightInterface, PID As Integer)))
            For Each m In _modules
                Try
                    ' A failure on one module does not stop the others from receiving the same
                    ' value.
                    action(m)
                Catch ex As Exception
                    Console.WriteLine($"[Rétroéclairage] {m.Name} : envoi en échec ({ex.Message}).")
                End Try
            Next
        End Sub

        Private Shared Sub Send(hid As IFlightInterface, pid As Integer, channel As Byte, value As Byte)
            SendChannel(hid, pid, channel, value)
        End Sub

        ''' <summary>Rapport <c>02 …</c> minimal sélectionnant un panneau <paramref name="pid"/> et lui envoyant <paramref name="value"/> sur <paramref name="channel"/>.</summary>
        Public Shared Sub SendChannel(hid As IFlightInterface, pid As Integer, channel As Byte, value As Byte)
            Dim d = DestinationFor(pid)
            ' The report has 14 bytes: report ID 0x02, then the two destination bytes, the channel
            ' at offset 7 and the value at offset 8.
            hid.SendReport(New Byte() {&H2, d.D1, d.D2, &H0, &H0, &H3, &H49, channel, value, &H0, &H0, &H0, &H0, &H0})
        End Sub

        ''' <summary>Produit (pid) vers octets destination ; inconnu : repli sur (octet bas, octet haut) du pid.</summary>
        Public Shared Function DestinationFor(pid As Integer) As (D1 As Byte, D2 As Byte)
            Select Case pid
                Case &HBF0F : Return (&HF, &HBF)
                ' Captain and first-officer variants of a panel share a destination. For example,
                ' 0xBB61 and 0xBB62 both give (0x60, 0xBB).
                Case &HBB61, &HBB62 : Return (&H60, &HBB)
                Case &HBB51, &HBB52 : Return (&H50, &HBB)
                Case &HBB35, &HBB39, &HBB3D : Return (&H31, &HBB)
                Case &HBB36, &HBB3A, &HBB3E : Return (&H32, &HBB)
                Case &HBB37, &HBB3B, &HBB3F : Return (&H33, &HBB)
                Case &HBB38, &HBB3C, &HBB40 : Return (&H34, &HBB)
                ' For example, an unlisted pid 0x1234 gives (0x34, 0x12).
                Case Else : Return (CByte(pid And &HFF), CByte((pid >> 8) And &HFF))
            End Select
        End Function

    End Class
End Namespace
