Namespace Hardware

    Public Module ReportLayout
    ''' <summary>
    ''' Finds the offset of a mask field
    ''' inside an HID output report.
    '''
    ''' Handles both cases:
    ''' - Your manual buffer (includes report ID)
    ''' - Windows full report (report ID added automatically)
    '''
    ''' Returns -1 if the layout is invalid.
    ''' </summary>
    Public Function MaskOffset(
        report As Byte(),
        reportId As Integer,
        maskOffsetWithId As Integer,
        maskLength As Integer
    ) As Integer

        If report Is Nothing OrElse report.Length = 0 Then
            Return -1
        End If

        ' A first byte equal to reportId is taken to mean the buffer carries the ID, so the offset
        ' is used unchanged.
        If report(0) = reportId AndAlso report.Length >= maskOffsetWithId + maskLength Then
            Return maskOffsetWithId
        End If

        ' Otherwise the ID byte is treated as absent, so offset 5 becomes 4 and the report needs 4
        ' + maskLength bytes.
        Dim deviceOffset As Integer = Math.Max(0, maskOffsetWithId - 1)

        If report.Length >= deviceOffset + maskLength Then
            Return deviceOffset
        End If

        If report.Length >= maskOffsetWithId + maskLength Then
            Return maskOffsetWithId
        End If

        Return -1
    End Function

End Module

End Namespace
