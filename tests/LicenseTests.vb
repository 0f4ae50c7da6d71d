Imports System.IO
Imports System.Security.Cryptography
Imports Xunit

Public Class LicenseTests
    Public Sub New()
        TestEnv.Reset()
    End Sub

    Private Shared Function Sign(info As LicenseInfo, ec As ECDsa) As String
        ' Signs with the given key's private PEM, so a test can produce a validly encoded key from
        ' a signer other than the program's.
        Return LicenseCodec.Encode(info, ec.ExportECPrivateKeyPem())
    End Function

    <Fact>
    Public Sub State_IsTrial_WithoutKey_AndForAKeyOfAnotherSigner()
        ' Without a license.key file, the state is Trial.
        Assert.Equal(LicenseState.Trial, New LicenseManager().State)

        Using foreign = ECDsa.Create(ECCurve.NamedCurves.nistP256)
            ' The MachineCode is "*" so the key is not bound to one machine, which leaves the
            ' foreign signature as the only reason for it to be refused.
            Dim key = Sign(New LicenseInfo With {.Id = "1", .MachineCode = "*", .IssuedOn = Date.UtcNow}, foreign)
            Directory.CreateDirectory(FlightConfig.ConfigDir)
            File.WriteAllText(Path.Combine(FlightConfig.ConfigDir, "license.key"), key)
            Dim license As New LicenseManager()
            Assert.Equal(LicenseState.Trial, license.State)
            ' Two separate managers on the same machine are expected to compute the same machine
            ' code.
            Assert.Equal(license.MachineCode, New LicenseManager().MachineCode)
        End Using
    End Sub

    <Fact>
    Public Sub Decode_RefusesTamperedBody_AndOtherProduct()
        Using ec = ECDsa.Create(ECCurve.NamedCurves.nistP256)
            Dim pub = ec.ExportSubjectPublicKeyInfoPem()
            Dim key = Sign(New LicenseInfo With {.Id = "42", .CustomerName = "A"}, ec)
            Assert.Equal("42", LicenseCodec.Decode(key, pub).Id)

            Dim parts = key.Split("."c)
            ' The signature part is kept, and the second-to-last character of the body is swapped
            ' for "A" or "B", whichever differs from it, so the body no longer matches its
            ' signature.
            Dim tampered = parts(0).Substring(0, parts(0).Length - 2) & If(parts(0).EndsWith("A"), "B", "A") & parts(0).Last() & "." & parts(1)
            Assert.Null(LicenseCodec.Decode(tampered, pub))
            ' A key signed with the correct key but naming another product is also refused, so
            ' Decode checks the product as well as the signature.
            Assert.Null(LicenseCodec.Decode(Sign(New LicenseInfo With {.Product = "Other"}, ec), pub))
        End Using
    End Sub
End Class
