Imports iTextSharp.text.pdf

''' <summary>
''' A Cert with the timestamp server that SignTSA asks; Tsc is Nothing when no TSA URL is given,
''' and SignTSA then signs without a timestamp.
''' </summary>
Class CertTSA
    Inherits Cert

    Public Tsc As ITsaClient

    Sub New(path As String, password As String, tsaUrl As String, tsaUser As String, tsaPassword As String)
        MyBase.New(path, password)
        If tsaUrl <> "" Then
            Tsc = New TsaClientBouncyCastle(tsaUrl, tsaUser, tsaPassword)
        End If
    End Sub

End Class
