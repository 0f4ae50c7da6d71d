Namespace Hardware
    Public NotInheritable Class ButtonBitmask
        Private ReadOnly _bitCount As Integer
        Private ReadOnly _last As Byte()
        Public ButtonChanged As Action(Of Integer, Boolean)

        Public Sub New(byteLength As Integer)
            If byteLength <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(byteLength))
            _bitCount = byteLength * 8
            _last = New Byte(byteLength - 1) {}
        End Sub
        Public ReadOnly Property BitCount As Integer
            Get
                Return _bitCount
            End Get
        End Property
        Public Sub Update(maskBytes As Byte(), offset As Integer, length As Integer)
            ' Bytes beyond the mask size are ignored. offset + length must lie within maskBytes.
            For i = 0 To Math.Min(length, _last.Length) - 1
                Dim cur = maskBytes(offset + i)
                Dim prev = _last(i)
                If cur = prev Then Continue For

                Dim diff = CByte(cur Xor prev)
                For bit = 0 To 7
                    Dim mask = CByte(1 << bit)
                    If (diff And mask) = 0 Then Continue For
                    ' The index is byte × 8 + bit, so byte 2 bit 3 gives 19. Events for a byte run
                    ' from the lowest bit up, before _last is updated.
                    ButtonChanged?.Invoke(i * 8 + bit, (cur And mask) <> 0)
                Next
                _last(i) = cur
            Next
        End Sub

        Public Sub Reset()
            ' After a reset, the next update reports every set bit as a press, since all bits are
            ' compared with zero.
            Array.Clear(_last)
        End Sub

        Public Function IsSet(index As Integer) As Boolean
            If index < 0 OrElse index >= _bitCount Then Return False
            Dim byteIndex = index \ 8
            Dim bit = index Mod 8
            Return (_last(byteIndex) And CByte(1 << bit)) <> 0
        End Function

    End Class
End Namespace
