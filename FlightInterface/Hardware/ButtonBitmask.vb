Namespace Hardware
    ''' <summary>
    ''' Detects which bits of a button bit mask changed between two reports, and flags whether each
    ''' changed bit is now set.
    ''' <para>
    ''' This class compares a new report with the previously seen one byte by byte; for each byte
    ''' whose value changed, the XOR gives the changed bits (possibly several at once) and the new
    ''' state of each of those bits comes straight from this byte. The class does not know which
    ''' button each bit corresponds to: it calls <see cref="ButtonChanged"/> once per detected
    ''' change, with the bit position.
    ''' </para>
    ''' </summary>
    Public NotInheritable Class ButtonBitmask
        ''' <summary>Number of bits tracked (= number of handled buttons).</summary>
        Private ReadOnly _bitCount As Integer

        ''' <summary>Last known state of each byte of the mask.</summary>
        Private ReadOnly _last As Byte()

        ''' <summary>
        ''' Called once per detected change, with the bit index (0-based) and its new state
        ''' (<c>True</c> = 1 = button pressed).
        ''' </summary>
        Public ButtonChanged As Action(Of Integer, Boolean)

        ''' <summary>
        ''' Creates a button analysis over a bit mask of <paramref name="byteLength"/> bytes
        ''' (= <c>byteLength * 8</c> buttons). All buttons start at off (0).
        ''' </summary>
        Public Sub New(byteLength As Integer)
            ' A zero or negative length is rejected, so _last always holds at least one byte and
            ' BitCount is at least 8.
            If byteLength <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(byteLength))
            _bitCount = byteLength * 8
            _last = New Byte(byteLength - 1) {}
        End Sub

        ''' <summary>Number of bits tracked (= number of handled buttons).</summary>
        Public ReadOnly Property BitCount As Integer
            Get
                Return _bitCount
            End Get
        End Property

        ''' <summary>
        ''' Compares the mask bytes (<paramref name="length"/> bytes starting at
        ''' <paramref name="offset"/> in <paramref name="maskBytes"/>) with the known state, and
        ''' calls <see cref="ButtonChanged"/> for each bit whose value changed.
        ''' </summary>
        Public Sub Update(maskBytes As Byte(), offset As Integer, length As Integer)
            ' Only the overlap is compared. Bytes beyond _last.Length are ignored, and when length
            ' is shorter, the remaining tracked bytes keep their old state.
            Dim count = Math.Min(length, _last.Length)
            For i = 0 To count - 1
                Dim value = maskBytes(offset + i)
                Dim previous = _last(i)
                ' An unchanged byte raises nothing and skips the bit loop entirely.
                If value = previous Then Continue For
                ' Example: previous &H05 and new &H06 give changed &H03, so bit 0 is reported
                ' released and bit 1 pressed.
                Dim changed = value Xor previous
                ' Each set bit of 'changed' is a button that changed state in this byte;
                ' its new state is the corresponding bit of 'value'.
                For b = 0 To 7
                    Dim m = CByte(1 << b)
                    If (changed And m) <> 0 Then
                        ' Bits are numbered from the lowest bit of each byte. For example, byte 2,
                        ' bit 1 gives index 17.
                        Dim index = i * 8 + b
                        Dim pressed = (value And m) <> 0
                        If ButtonChanged IsNot Nothing Then
                            ' Callbacks run before _last(i) is stored, so IsSet inside a callback
                            ' still returns the old state for the bits of this byte.
                            ButtonChanged.Invoke(index, pressed)
                        End If
                    End If
                Next
                ' The byte is stored only after all its bits are reported. If a callback throws,
                ' the byte is not stored, and its changes are reported again on the next Update.
                _last(i) = value
            Next
        End Sub

        ''' <summary>Clears the known state (all buttons back to off).</summary>
        Public Sub Reset()
            ' After Reset, the next Update reports every set bit as a press.
            Array.Clear(_last, 0, _last.Length)
        End Sub

        ''' <summary>Returns the known state of the bit at <paramref name="index"/> (0-based).</summary>
        Public Function IsSet(index As Integer) As Boolean
            ' An out-of-range index returns False rather than throwing.
            If index < 0 OrElse index >= _bitCount Then Return False
            Dim byteIndex = index \ 8
            ' Example: index 10 reads bit 2 of byte 1.
            Dim bit = CByte(1 << (index Mod 8))
            Return (_last(byteIndex) And bit) <> 0
        End Function
    End Class
End Namespace
