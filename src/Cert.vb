Imports System.IO
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.X509

''' <summary>
''' The signer's private key and certificate chain (signer first, then its issuer), read from a
''' PKCS#12 file (.pfx or .p12).
''' </summary>
Class Cert

    Public Akp As AsymmetricKeyParameter
    Public Chain As X509Certificate()

    Sub New(path As String, password As String)
        Dim store As Pkcs12Store = New Pkcs12StoreBuilder().Build()
        Using stream As New FileStream(path, FileMode.Open, FileAccess.Read)
            store.Load(stream, password.ToCharArray())
        End Using
        For Each name As String In store.Aliases
            If store.IsKeyEntry(name) Then
                Akp = store.GetKey(name).Key
                Chain = store.GetCertificateChain(name).Select(Function(entry) entry.Certificate).ToArray()
                Exit For
            End If
        Next
    End Sub

End Class
