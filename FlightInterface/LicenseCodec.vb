' Builds and checks signed license strings. Encode serializes a LicenseInfo to UTF-8 JSON, signs
' those exact bytes with an ECDSA private key over SHA-256, and joins the prefix, the base64url
' JSON, a dot and the base64url signature. Decode reverses this, verifying the signature with the
' public key before it deserializes anything, and returns Nothing on any failure.
Imports System.Security.Cryptography
Imports System.Text.Json

Public Class LicenseInfo
    <Text.Json.Serialization.JsonPropertyName("v")> Public Property Version As Integer = 1
    <Text.Json.Serialization.JsonPropertyName("id")> Public Property Id As String = ""
    <Text.Json.Serialization.JsonPropertyName("product")> Public Property Product As String = LicenseCodec.ProductName
    <Text.Json.Serialization.JsonPropertyName("name")> Public Property CustomerName As String = ""
    <Text.Json.Serialization.JsonPropertyName("email")> Public Property Email As String = ""
    <Text.Json.Serialization.JsonPropertyName("machine")> Public Property MachineCode As String = "*"
    <Text.Json.Serialization.JsonPropertyName("issued")> Public Property IssuedOn As Date
    <Text.Json.Serialization.JsonPropertyName("expires")> Public Property ExpiresOn As Date?
End Class

Public Module LicenseCodec

    Public Const ProductName As String = "FlightInterface"
    Private Const Prefix As String = "FLI1-"

    Public Function Encode(info As LicenseInfo, privateKeyPem As String) As String
        Dim json As Byte() = JsonSerializer.SerializeToUtf8Bytes(info)
        Using ec As ECDsa = ECDsa.Create()
            ec.ImportFromPem(privateKeyPem)
            ' The fixed-field format concatenates r and s at the curve's field size, and Decode
            ' verifies with the same format.
            Dim sig As Byte() = ec.SignData(json, HashAlgorithmName.SHA256, DSASignatureFormat.IeeeP1363FixedFieldConcatenation)
            Return Prefix & ToBase64Url(json) & "." & ToBase64Url(sig)
        End Using
    End Function

    '''<summary>Returns the license info if text decodes, verifies and represents FlightInterface; otherwise Nothing.</summary>
    Public Function Decode(text As String, publicKeyPem As String) As LicenseInfo
        ' Stripping whitespace lets keys pasted with line breaks still parse, and a Nothing input
        ' becomes empty and fails the prefix check.
        Dim body As String = System.Text.RegularExpressions.Regex.Replace(If(text, ""), "\s", "")
        If Not body.StartsWith(Prefix, StringComparison.Ordinal) Then Return Nothing
        ' The base64url alphabet has no dots, so a well-formed key splits into exactly two parts.
        Dim parts As String() = body.Substring(Prefix.Length).Split("."c)
        If parts.Length <> 2 Then Return Nothing
        Try
            Dim json As Byte() = FromBase64Url(parts(0))
            Dim sig As Byte() = FromBase64Url(parts(1))
            Using ec As ECDsa = ECDsa.Create()
                ec.ImportFromPem(publicKeyPem)
                If Not ec.VerifyData(json, sig, HashAlgorithmName.SHA256, DSASignatureFormat.IeeeP1363FixedFieldConcatenation) Then Return Nothing
            End Using
            Dim info As LicenseInfo = JsonSerializer.Deserialize(Of LicenseInfo)(json)
            ' This rejects a correctly signed license whose product field names something else.
            If info Is Nothing OrElse info.Product <> ProductName Then Return Nothing
            Return info
        Catch
            Return Nothing
        End Try
    End Function

    Private Function ToBase64Url(bytes As Byte()) As String
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    Private Function FromBase64Url(text As String) As Byte()
        Dim s As String = text.Replace("-"c, "+"c).Replace("_"c, "/"c)
        ' Restores the padding: one byte encodes to "xx==" and is trimmed to 2 chars, so remainder
        ' 2 adds "==" and remainder 3 adds "=".
        Select Case s.Length Mod 4
            Case 2 : s &= "=="
            Case 3 : s &= "="
        End Select
        Return Convert.FromBase64String(s)
    End Function

End Module
