Imports System.Globalization

''' <summary>
''' Textes bilingues de l'interface : le français sous une culture d'interface française,
''' l'anglais partout ailleurs.
''' </summary>
Public Module Lang
    Public Function L(fr As String, en As String) As String
        Return If(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "fr", fr, en)
    End Function
End Module
