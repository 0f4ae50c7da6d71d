Imports FlightInterface.SimAdapters

''' <summary>
''' Affectation explicite d'un bouton matériel aux commandes à envoyer :
''' une action à l'appui (OnPress), une au relâchement (OnRelease), et une
''' répétition optionnelle tant que le bouton est tenu.
''' </summary>
Public NotInheritable Class ButtonBinding
    Public Property OnPress As Cmd?

    Public Property OnRelease As Cmd?

    ' Répétition tant que le bouton est tenu : à False, le comportement
    ' discret reste inchangé.
    Public Property AutoRepeat As Boolean

    Public Property RepeatDelayMs As Integer = 500

    Public Property RepeatIntervalMs As Integer = 100

    ''' <summary>True quand aucune commande n'est affectée : l'entrée est alors
    ''' purgée plutôt qu'enregistrée.</summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' AutoRepeat and the delays are ignored here, so a binding with repeat settings but no
            ' command still counts as empty.
            Return Not OnPress.HasValue AndAlso Not OnRelease.HasValue
        End Get
    End Property

    Public Function ActionFor(pressed As Boolean) As Cmd?
        ' Returns Nothing when no command is set for that edge.
        Return If(pressed, OnPress, OnRelease)
    End Function

    ''' <summary>
    ''' Every member is a value type, so the copy shares no state with the original.
    ''' </summary>
    Public Function Clone() As ButtonBinding
        Return New ButtonBinding With {
            .OnPress = OnPress,
            .OnRelease = OnRelease,
            .AutoRepeat = AutoRepeat,
            .RepeatDelayMs = RepeatDelayMs,
            .RepeatIntervalMs = RepeatIntervalMs
        }
    End Function
End Class
