Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' État de licence de ce poste : Licensed seulement pour une clé (fichier license.key du
''' profil) que LicenseCodec.Decode vérifie avec la clé publique du produit, qui nomme ce poste
''' (son MachineCode, ou "*") et qui n'a pas expiré ; Trial sinon.
''' </summary>
Public NotInheritable Class LicenseManager
    Private Const KeyFileName As String = "license.key"

    ''' <summary>
    ''' Aucune clé de signature n'accompagne ces sources : la clé publique reste vide, donc
    ''' Decode refuse toute clé et l'état est toujours Trial.
    ''' </summary>
    Private Const PublicKeyPem As String = ""

    ''' <summary>Code stable de ce poste (empreinte de son nom), celui qu'une clé doit nommer.</summary>
    Public ReadOnly Property MachineCode As String

    Public ReadOnly Property State As LicenseState

    Public Sub New()
        MachineCode = Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(Environment.MachineName.ToUpperInvariant())), 0, 8)
        State = Evaluate()
    End Sub

    Private Function Evaluate() As LicenseState
        Dim path = IO.Path.Combine(FlightConfig.ConfigDir, KeyFileName)
        If Not File.Exists(path) Then Return LicenseState.Trial
        Dim info = LicenseCodec.Decode(File.ReadAllText(path), PublicKeyPem)
        If info Is Nothing Then Return LicenseState.Trial
        If info.MachineCode <> "*" AndAlso Not String.Equals(info.MachineCode, MachineCode, StringComparison.OrdinalIgnoreCase) Then Return LicenseState.Trial
        If info.ExpiresOn.HasValue AndAlso info.ExpiresOn.Value < Date.UtcNow Then Return LicenseState.Trial
        Return LicenseState.Licensed
    End Function
End Class
