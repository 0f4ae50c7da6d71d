Namespace ConfigAvalonia
    ''' <summary>One row of the button mapping grid.</summary>
    Public NotInheritable Class MappingRow
        Public Property Device As String = ""
        Public Property Pid As String = ""
        Public Property Index As Integer
        Public Property OnPress As String = ""
        Public Property OnRelease As String = ""
        Public Property Repeat As String = ""
        ''' <summary>
        ''' Binding stays Nothing unless set. The string properties start empty, so the grid never
        ''' shows Nothing for them.
        ''' </summary>
        Public Property Binding As ButtonBinding
    End Class
End Namespace
