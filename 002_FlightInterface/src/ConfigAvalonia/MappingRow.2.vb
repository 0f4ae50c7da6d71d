Namespace ConfigAvalonia
    ''' <summary>Ligne du tableau de mappings (bouton » commande).</summary>
    Public NotInheritable Class MappingRow
        ''' <summary>
        ''' String properties start as empty strings, so a new row holds no Nothing values until
        ''' assigned.
        ''' </summary>
        Public Property Device As String = ""
        Public Property Pid As String = ""
        Public Property Index As Integer
        Public Property OnPress As String = ""
        Public Property OnRelease As String = ""
        Public Property Repeat As String = ""
        Public Property Binding As ButtonBinding
    End Class
End Namespace
