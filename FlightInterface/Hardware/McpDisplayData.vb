' Holds the MCP readout values (speed, heading, altitude, vertical speed and two courses) together
' with their visibility and display flags as one copyable value.
Namespace Hardware

    Public Structure McpDisplayData
        Public Speed As Single
        Public Heading As Integer
        Public Altitude As Integer
        Public VerticalSpeed As Single
        Public CrsCapt As Integer
        Public CrsFo As Integer
        Public SpeedVisible As Boolean
        Public HeadingVisible As Boolean
        Public AltitudeVisible As Boolean
        Public VerticalSpeedVisible As Boolean
        Public ShowCourse As Boolean
        Public SpdMach As Boolean
        Public MachDigits As Byte
        Public DigitA As Boolean
        Public Digit8 As Boolean
        Public DisplayEnabled As Boolean
        Public DisplayTest As Boolean
        Public ShowDashesWhenInactive As Boolean

        ''' <summary>
        ''' A bare New leaves every Boolean False and MachDigits 0, so this sets the four Visible
        ''' flags, ShowCourse and DisplayEnabled to True and MachDigits to 2; every number stays 0,
        ''' and SpdMach, DigitA, Digit8, DisplayTest and ShowDashesWhenInactive stay False.
        ''' </summary>
        Public Shared Function [Default]() As McpDisplayData
            Dim d As New McpDisplayData()
            d.MachDigits = 2
            d.SpeedVisible = True
            d.HeadingVisible = True
            d.AltitudeVisible = True
            d.VerticalSpeedVisible = True
            d.ShowCourse = True
            d.DisplayEnabled = True
            Return d
        End Function

    End Structure

End Namespace
