Namespace Hardware

    ''' <summary>
    ''' Represents a single character cell in the CDU display buffer.
    ''' </summary>
    Public Structure CduCell
        ''' <summary>
        ''' The character to display.
        ''' Defaults to a space character.
        ''' </summary>
        Public Symbol As Char

        ''' <summary>
        ''' The color of the displayed character.
        ''' Defaults to White.
        ''' </summary>
        Public Color As CduColor

        ''' <summary>
        ''' Indicates whether the character should be displayed
        ''' using the smaller font.
        ''' </summary>
        Public Small As Boolean

        ''' <summary>
        ''' Indicates whether the character background
        ''' should be rendered inverted.
        ''' </summary>
        Public Inverted As Boolean

        ''' <summary>
        ''' An empty cell (blank space) used for padding or clearing.
        ''' </summary>
        Public Shared ReadOnly Empty As New CduCell() With {
            .Symbol = " "c,
            .Color = CduColor.White
        }

    End Structure

End Namespace
