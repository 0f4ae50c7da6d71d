Imports System.Globalization

Namespace Hardware
    ''' <summary>
    ''' Sorties du PAP3 MCP : afficheurs 7 segments, LED et solénoïde A/T.
    ''' <para>
    ''' LED et solénoïde passent par le rapport de commande de
    ''' <see cref="CaptainBacklight.SendChannel"/> : les LED ont les ids 3 à 19 (après les canaux
    ''' 0 à 2), le solénoïde l'id <see cref="AtSolenoidId"/>, valeur 1 ou 0.
    ''' </para>
    ''' <para>
    ''' Une trame d'affichage est adressée comme ce rapport : octet 0 = 0x02, octets 1-2 =
    ''' destination du PAP3, octets 3-4 = 0, octet 5 = 0x44 ('D'), octet 6 = nombre de chiffres
    ''' (24), puis un octet par chiffre (segments a à g sur les bits 0 à 6, point décimal sur le
    ''' bit 7), dans l'ordre : SPD (4), HDG (3), ALT (5), V/S (drapeau "A"/"8" puis signe et
    ''' valeur sur 5), CRS CAPT (3), CRS FO (3).
    ''' </para>
    ''' </summary>
    Public NotInheritable Class PapMcpOutput
        Private Const AtSolenoidId As Byte = 20
        Private Const DigitCount As Integer = 24

        Private Const SegDash As Byte = &H40
        Private Const SegA As Byte = &H77
        Private Shared ReadOnly SegDigits As Byte() = {&H3F, &H6, &H5B, &H4F, &H66, &H6D, &H7D, &H7, &H7F, &H6F}

        Private ReadOnly _hid As IFlightInterface

        Public Sub New(hid As IFlightInterface)
            If hid Is Nothing Then Throw New ArgumentNullException(NameOf(hid))
            _hid = hid
        End Sub

        ''' <summary>Efface les afficheurs avant la première trame.</summary>
        Public Sub InitializeDisplay()
            SendDigits(New Byte(DigitCount - 1) {})
        End Sub

        Public Sub SendDisplay(data As McpDisplayData)
            Dim digits As New List(Of Byte)(DigitCount)
            Dim spd = If(data.SpdMach,
                         data.Speed.ToString("F" & data.MachDigits, CultureInfo.InvariantCulture).TrimStart("0"c),
                         CInt(data.Speed).ToString(CultureInfo.InvariantCulture))
            digits.AddRange(Window(spd, 4, data.SpeedVisible, data))
            digits.AddRange(Window(data.Heading.ToString("D3"), 3, data.HeadingVisible, data))
            digits.AddRange(Window(data.Altitude.ToString(CultureInfo.InvariantCulture), 5, data.AltitudeVisible, data))
            digits.Add(If(data.DigitA, SegA, CByte(0)) Or If(data.Digit8, SegDigits(8), CByte(0)))
            Dim vs = CInt(data.VerticalSpeed)
            digits.AddRange(Window(If(vs < 0, "-", "") & Math.Abs(vs).ToString(CultureInfo.InvariantCulture), 5, data.VerticalSpeedVisible, data))
            digits.AddRange(Window(data.CrsCapt.ToString("D3"), 3, data.ShowCourse, data))
            digits.AddRange(Window(data.CrsFo.ToString("D3"), 3, data.ShowCourse, data))
            Dim frame = digits.ToArray()
            If data.DisplayTest Then Array.Fill(frame, CByte(&HFF))
            If Not data.DisplayEnabled Then Array.Clear(frame)
            SendDigits(frame)
        End Sub

        ''' <summary>
        ''' Une fenêtre de <paramref name="width"/> chiffres, texte aligné à droite ; masquée, elle
        ''' est vide, ou en tirets si ShowDashesWhenInactive.
        ''' </summary>
        Private Shared Function Window(text As String, width As Integer, visible As Boolean, data As McpDisplayData) As Byte()
            Dim cells = New Byte(width - 1) {}
            If Not visible Then
                If data.ShowDashesWhenInactive Then Array.Fill(cells, SegDash)
                Return cells
            End If
            Dim codes As New List(Of Byte)()
            For Each ch In text
                If ch = "."c Then
                    If codes.Count = 0 Then codes.Add(0)
                    codes(codes.Count - 1) = codes(codes.Count - 1) Or CByte(&H80)
                Else
                    codes.Add(If(ch = "-"c, SegDash, SegDigits(AscW(ch) - AscW("0"c))))
                End If
            Next
            Dim skip = Math.Max(0, codes.Count - width)
            For i = skip To codes.Count - 1
                cells(width - (codes.Count - i)) = codes(i)
            Next
            Return cells
        End Function

        Private Sub SendDigits(digits As Byte())
            Dim dst = CaptainBacklight.DestinationFor(WinCtrlIds.PapMcpProductId)
            Dim report = New Byte(7 + DigitCount - 1) {}
            report(0) = &H2
            report(1) = dst.Item1
            report(2) = dst.Item2
            report(5) = &H44
            report(6) = DigitCount
            digits.CopyTo(report, 7)
            _hid.SendReport(report)
        End Sub

        Public Sub SetLed(led As Byte, [on] As Boolean)
            CaptainBacklight.SendChannel(_hid, WinCtrlIds.PapMcpProductId, led, If([on], CByte(1), CByte(0)))
        End Sub

        Public Sub SetAtSolenoid([on] As Boolean)
            SetLed(AtSolenoidId, [on])
        End Sub

        ''' <summary>Efface les afficheurs, éteint toutes les LED et relâche le solénoïde.</summary>
        Public Sub TurnOff()
            InitializeDisplay()
            For led As Byte = 3 To 19
                SetLed(led, False)
            Next
            SetAtSolenoid(False)
        End Sub
    End Class
End Namespace
