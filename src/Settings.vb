Imports System.IO

''' <summary>
''' The settings that PDFSigner reads, and the start of the program:
''' DigitalSigner INPUT.pdf OUTPUT.pdf Name=Value ...
''' </summary>
Module Settings

    Public OpenPassword, AllowMultipleSignature, OwnImagePath, SignViewSplit, SignViewFull, CustomSignUsed, EncryptPassword, ErrorSignTSA As Boolean
    ''' <summary>SELF, VERI or WIN.</summary>
    Public SigningMethod As String = "SELF"
    Public ImagePath, CustomSignText As String
    ''' <summary>One of the four encryption labels that PDFSigner knows.</summary>
    Public PDFEncryptionHashAlgorithm As String = "128-bit AES encryption"
    ''' <summary>The digest of the signature made by SignTSA.</summary>
    Public DSHashAlgorithm As String = "SHA-256"
    ''' <summary>Permission bits such as PdfWriter.AllowPrinting.</summary>
    Public PDFsecurity As Integer

    ''' <summary>
    ''' Signs with the Name=Value arguments (names in any case): the settings above, the signer's
    ''' PKCS#12 file, the metadata and the parameters of Sign. Any TSAUrl argument, even an empty
    ''' one, selects SignTSA. Returns 0 when signed, else 1 with the message on standard error.
    ''' </summary>
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: DigitalSigner INPUT.pdf OUTPUT.pdf [Name=Value ...]")
            Return 1
        End If
        Try
            Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each arg In args.Skip(2)
                Dim i = arg.IndexOf("="c)
                If i < 1 Then Throw New ArgumentException("Expected Name=Value: " & arg)
                values(arg.Substring(0, i)) = arg.Substring(i + 1)
            Next
            For Each field In GetType(Settings).GetFields()
                If values.ContainsKey(field.Name) Then field.SetValue(Nothing, Convert.ChangeType(values(field.Name), field.FieldType))
            Next
            ' The PDF library finds an image under Mono only by its full path.
            If ImagePath <> "" Then ImagePath = Path.GetFullPath(ImagePath)

            Dim Given = Function(name As String) If(values.ContainsKey(name), values(name), Nothing)
            Dim Text = Function(name As String) If(Given(name), "")
            Dim Number = Function(name As String, fallback As Integer) If(values.ContainsKey(name), Integer.Parse(values(name)), fallback)
            Dim Flag = Function(name As String) values.ContainsKey(name) AndAlso Boolean.Parse(values(name))

            Dim md As New MetaData With {.Title = Given("Title"), .Author = Given("Author"), .Subject = Given("Subject"), .Keywords = Given("Keywords")}
            Dim signer As PDFSigner
            Dim method As String = "Sign"
            If values.ContainsKey("TSAUrl") Then
                signer = New PDFSigner(args(0), args(1), New CertTSA(Text("CertFile"), Text("CertPassword"), Text("TSAUrl"), Text("TSAUser"), Text("TSAPassword")), md)
                method = "SignTSA"
            Else
                signer = New PDFSigner(args(0), args(1), New Cert(Text("CertFile"), Text("CertPassword")), md)
            End If
            CallByName(signer, method, CallType.Method, Text("SigReason"), Text("SigContact"), Text("SigLocation"),
                       Number("Left", 0), Number("Top", 0), Number("Width", 0), Number("Height", 0), Number("SignOnPage", 1),
                       Given("SignFieldName"), Flag("VisibleSignature"), Flag("LocationOthers"), Flag("SigningReasonOthers"),
                       Flag("SigningContactOthers"), Text("strUserpwd"), Text("strOwnerPassword"), Text("strOpenPassword"))
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
        Return If(ErrorSignTSA, 1, 0)
    End Function

End Module
