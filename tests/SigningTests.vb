Imports System.IO
Imports System.Text
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports Xunit

''' <summary>
''' Each test runs the built program as a user does, on a PDF that it makes, and reads the output
''' with the PDF library. Run stubs/start first: it makes the certificates under stubs/pki/.
''' </summary>
Public Class SigningTests

    ''' <summary>
    ''' Climbs four folders from the test binaries' folder. Run makes this the working directory, so
    ''' relative arguments such as stubs/pki/signer.p12 and tests/sign.png resolve against it.
    ''' </summary>
    Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own
    ''' GUID-named folder, and the in.pdf and -signed files of different tests never collide.
    ''' </summary>
    ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "DigitalSigner.Tests", Guid.NewGuid().ToString())).FullName

    ''' <summary>Runs the program from the project's root; returns its exit code and standard error.</summary>
    Shared Function Run(ParamArray args As String()) As (Code As Integer, Errors As String)
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DigitalSigner.exe")
        ' Each argument is wrapped in double quotes, so a value with spaces, such as "Author=Ann
        ' Smith" or "Keywords=flat, rent", reaches Main as one argument.
        Dim start As New ProcessStartInfo("mono", String.Join(" ", {exe}.Concat(args).Select(Function(arg) """" & arg & """"))) With {
            .UseShellExecute = False, .RedirectStandardError = True, .WorkingDirectory = Root}
        Using program = Process.Start(start)
            ' Standard error is read to the end before WaitForExit, so a child that fills the pipe
            ' cannot block while the test waits for it to exit.
            Dim errors = program.StandardError.ReadToEnd()
            program.WaitForExit()
            Return (program.ExitCode, errors)
        End Using
    End Function

    ''' <summary>Signs input with the CA-issued test signer and the given settings; returns the output.</summary>
    Shared Function Sign(input As String, ParamArray settings As String()) As String
        ' Strips the extension and appends a suffix, so in.pdf becomes in-signed.pdf. Signing that
        ' file again gives in-signed-signed.pdf and leaves the first output intact.
        Dim output = Path.ChangeExtension(input, Nothing) & "-signed.pdf"
        ' The fixed certificate arguments come first. Main keeps the last value for each name, so
        ' a caller's CertFile=stubs/pki/self.p12 replaces signer.p12.
        Dim result = Run({input, output, "CertFile=stubs/pki/signer.p12", "CertPassword=secret"}.Concat(settings).ToArray())
        ' The program's standard error becomes the assertion message, so a failed run shows why it
        ' failed.
        Assert.True(result.Code = 0, result.Errors)
        Return output
    End Function

    ''' <summary>
    ''' Always writes the same in.pdf in Folder, one paragraph per page. With pages=2 the pages read
    ''' "Page 1" and "Page 2", so a visible signature can target page 2.
    ''' </summary>
    Function MakePdf(Optional pages As Integer = 1) As String
        Dim file = Path.Combine(Folder, "in.pdf")
        ' The stream is closed here, not left to the collector, so a second call may write the file again.
        Using stream As New FileStream(file, FileMode.Create)
            Dim document As New Document()
            PdfWriter.GetInstance(document, stream)
            document.Open()
            For page = 1 To pages
                document.NewPage()
                document.Add(New Paragraph("Page " & page))
            Next
            document.Close()
        End Using
        Return file
    End Function

    ''' <summary>
    ''' Produces a 128-bit ARC4 file with user and owner passwords that allows only printing.
    ''' SignsPasswordProtectedInput uses this output as its encrypted input.
    ''' </summary>
    Function SignEncrypted() As String
        Return Sign(MakePdf(), "EncryptPassword=True", "strUserpwd=user", "strOwnerPassword=owner",
                    "PDFEncryptionHashAlgorithm=128-bit ARC4 encryption", "PDFsecurity=" & PdfWriter.AllowPrinting)
    End Function

    ''' <summary>
    ''' Returns true when the signature's digest matches the bytes it covers.
    ''' </summary>
    Shared Function Verifies(fields As AcroFields, name As String) As Boolean
        Return fields.VerifySignature(name).Verify()
    End Function

    ''' <summary>
    ''' Runs once for each SigningMethod value. Each run must give one verifiable signature that
    ''' covers the whole file and carries the reason and location passed with the "Others" flags.
    ''' </summary>
    <Theory>
    <InlineData("SELF")>
    <InlineData("VERI")>
    <InlineData("WIN")>
    Sub SignsWithEachMethod(method As String)
        Dim output = Sign(MakePdf(), "SigningMethod=" & method, "SigReason=Approved", "SigningReasonOthers=True",
                          "SigContact=signer@example.org", "SigningContactOthers=True", "SigLocation=Office", "LocationOthers=True")
        Dim fields = New PdfReader(output).AcroFields
        Dim name = fields.GetSignatureNames().Single()
        Dim signature = fields.VerifySignature(name)
        Assert.True(signature.Verify())
        Assert.True(fields.SignatureCoversWholeDocument(name))
        Assert.Equal("Approved", signature.Reason)
        Assert.Equal("Office", signature.Location)
    End Sub

    <Fact>
    Sub PutsVisibleSignatureWithImageAndText()
        ' The rectangle comes from Left, Top, Width and Height: 100+200 gives 300 and 50+80 gives
        ' 130. GetFieldPositions reports page 2, then llx 100, lly 50, urx 300, ury 130.
        Dim output = Sign(MakePdf(2), "VisibleSignature=True", "Left=100", "Top=50", "Width=200", "Height=80", "SignOnPage=2",
                          "SignFieldName=Approval", "OwnImagePath=True", "ImagePath=tests/sign.png", "SignViewSplit=True",
                          "SignViewFull=True", "CustomSignUsed=True", "CustomSignText=Approved by the test")
        Dim fields = New PdfReader(output).AcroFields
        Assert.Equal({2.0F, 100.0F, 50.0F, 300.0F, 130.0F}, fields.GetFieldPositions("Approval"))
        Assert.True(Verifies(fields, "Approval"))
    End Sub

    <Fact>
    Sub EncryptsWithPasswordsAndPermissions()
        Dim output = SignEncrypted()
        ' A user password is set, so opening without one throws. With "user", the printing bit is
        ' set and the copy bit is clear.
        Assert.Throws(Of BadPasswordException)(Function() New PdfReader(output))
        Dim reader As New PdfReader(output, Encoding.ASCII.GetBytes("user"))
        Assert.Equal(PdfWriter.AllowPrinting, reader.Permissions And PdfWriter.AllowPrinting)
        Assert.Equal(0, reader.Permissions And PdfWriter.AllowCopy)
        Assert.True(Verifies(reader.AcroFields, reader.AcroFields.GetSignatureNames().Single()))

        ' Without EncryptPassword and outside append mode the permissions come with no password.
        Dim open As New PdfReader(Sign(MakePdf(), "PDFsecurity=" & PdfWriter.AllowCopy))
        ' The file is still encrypted but opens with no password, and its permissions hold only
        ' the copy bit.
        Assert.True(open.IsEncrypted())
        Assert.Equal(PdfWriter.AllowCopy, open.Permissions And PdfWriter.AllowCopy)
        Assert.Equal(0, open.Permissions And PdfWriter.AllowPrinting)
    End Sub

    <Fact>
    Sub SignsPasswordProtectedInput()
        ' Append mode keeps the input's encryption, even when EncryptPassword asks for it again.
        Dim output = Sign(SignEncrypted(), "OpenPassword=True", "strOpenPassword=owner", "AllowMultipleSignature=True",
                          "EncryptPassword=True", "strUserpwd=user", "strOwnerPassword=owner")
        ' The input's user password still guards the output, and the new signature sits beside the
        ' one made by SignEncrypted.
        Assert.Throws(Of BadPasswordException)(Function() New PdfReader(output))
        Dim fields = New PdfReader(output, Encoding.ASCII.GetBytes("user")).AcroFields
        Assert.Equal(2, fields.GetSignatureNames().Count)
        Assert.All(fields.GetSignatureNames(), Sub(name) Assert.True(Verifies(fields, name)))
    End Sub

    <Fact>
    Sub AppendsSecondSignature()
        ' AllowMultipleSignature on both runs makes the second signature an appended revision.
        Dim first = Sign(MakePdf(), "AllowMultipleSignature=True")
        Dim output = Sign(first, "AllowMultipleSignature=True", "VisibleSignature=True", "Width=100", "Height=50", "SignFieldName=Second")
        Dim fields = New PdfReader(output).AcroFields
        Dim firstName = New PdfReader(first).AcroFields.GetSignatureNames().Single()
        ' Names come back in signing order.
        Assert.Equal({firstName, "Second"}, fields.GetSignatureNames())
        Assert.True(Verifies(fields, firstName))
        ' The first signature still verifies but no longer covers the whole file, because the
        ' second revision follows it.
        Assert.False(fields.SignatureCoversWholeDocument(firstName))
        Assert.True(fields.SignatureCoversWholeDocument("Second"))
    End Sub

    <Fact>
    Sub WritesMetadata()
        ' Each value must reach both the info dictionary and the XMP packet. The XMP check is only
        ' a substring search of its text.
        Dim reader As New PdfReader(Sign(MakePdf(), "Title=Contract", "Author=Ann Smith", "Subject=Lease", "Keywords=flat, rent"))
        Dim xmp = Encoding.UTF8.GetString(reader.Metadata)
        For Each entry In {("Title", "Contract"), ("Author", "Ann Smith"), ("Subject", "Lease"), ("Keywords", "flat, rent")}
            Assert.Equal(entry.Item2, reader.Info(entry.Item1))
            Assert.Contains(entry.Item2, xmp)
        Next
    End Sub

    <Fact>
    Sub SignsWithTimestampAndOcsp()
        ' Needs the timestamp server from stubs/start listening on port 8889. The signature must
        ' carry a timestamp token, an OCSP response and a SHA-512 digest, which is reported as
        ' "SHA512".
        Dim fields = New PdfReader(Sign(MakePdf(), "TSAUrl=http://127.0.0.1:8889/", "DSHashAlgorithm=SHA-512")).AcroFields
        Dim name = fields.GetSignatureNames().Single()
        Dim signature = fields.VerifySignature(name)
        Assert.True(signature.Verify())
        Assert.True(fields.SignatureCoversWholeDocument(name))
        Assert.NotNull(signature.TimeStampToken)
        Assert.True(signature.VerifyTimestampImprint())
        Assert.NotNull(signature.Ocsp)
        Assert.Equal("SHA512", signature.GetHashAlgorithm())

        ' A chain of one holds no issuer to ask the responder with.
        fields = New PdfReader(Sign(MakePdf(), "TSAUrl=http://127.0.0.1:8889/", "CertFile=stubs/pki/self.p12")).AcroFields
        ' The later CertFile argument wins, so this run signs with self.p12.
        Assert.Null(fields.VerifySignature(fields.GetSignatureNames().Single()).Ocsp)
    End Sub

    <Fact>
    Sub SignsWithoutTimestampServer()
        ' An empty TSAUrl still selects SignTSA, which leaves Tsc as Nothing. The SHA-384 digest
        ' shows that SignTSA's DSHashAlgorithm was used, even though no timestamp is added.
        Dim fields = New PdfReader(Sign(MakePdf(), "TSAUrl=", "DSHashAlgorithm=SHA-384", "AllowMultipleSignature=True", "EncryptPassword=True")).AcroFields
        Dim signature = fields.VerifySignature(fields.GetSignatureNames().Single())
        Assert.True(signature.Verify())
        Assert.Null(signature.TimeStampToken)
        Assert.Equal("SHA384", signature.GetHashAlgorithm())
    End Sub

    <Fact>
    Sub ReportsFailuresInOneLine()
        Dim input = MakePdf()
        ' The wrong PKCS#12 password makes loading throw. Main prints the exception message and
        ' returns 1.
        Dim wrong = Run(input, input & ".out", "CertFile=stubs/pki/signer.p12", "CertPassword=wrong")
        Assert.Equal(1, wrong.Code)
        ' The message must fit on one line once the trailing newline is trimmed.
        Assert.Single(wrong.Errors.Trim().Split(ControlChars.Lf))
        ' With fewer than two arguments, Main prints the usage line and returns 1.
        Assert.Equal(1, Run(input).Code)
    End Sub

End Class
