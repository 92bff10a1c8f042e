' Signs an existing PDF with iTextSharp and writes the result to a new file, with optional
' document metadata, a visible signature box with image and text, and password encryption. A
' constructor fixes the input and output paths and the key material. Sign reads myCert, SignTSA
' reads myCertTSA, and both read metadata, so the chosen constructor must supply what the later
' call needs. Sign leaves building the signature to iTextSharp on close, using the filter chosen
' by SigningMethod. SignTSA reserves space for the signature, hashes the byte ranges itself, and
' builds a PKCS#7 container with a BouncyCastle digest, optional OCSP data and an optional
' timestamp before writing it into that space.
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.exceptions
Imports iTextSharp.text.pdf
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

Class PDFSigner

    ''' <summary>
    ''' The paths are used as given: the input is opened by PdfReader and the output is created or
    ''' overwritten with FileMode.Create when a signing method runs, not in the constructor.
    ''' </summary>
    Dim inputPDF As String = ""
    Dim outputPDF As String = ""

    ''' <summary>
    ''' Key pair and chain read only by Sign; set only by the constructors that take a Cert.
    ''' </summary>
    Dim myCert As Cert
    ''' <summary>
    ''' Read only by SignTSA, for the key, the chain, the OCSP lookup and the optional timestamp
    ''' client Tsc; set only by the constructor that takes a CertTSA.
    ''' </summary>
    Dim myCertTSA As CertTSA
    ''' <summary>
    ''' Supplies both the Info dictionary and the XMP stream written by each signing method; set
    ''' only by the constructors that take a MetaData.
    ''' </summary>
    Dim metadata As MetaData

    Sub New(input As String, output As String)
        inputPDF = input
        outputPDF = output
    End Sub

    Sub New(input As String, output As String, cert As Cert)
        inputPDF = input
        outputPDF = output
        myCert = cert
    End Sub

    Sub New(input As String, output As String, md As MetaData)
        inputPDF = input
        outputPDF = output
        metadata = md
    End Sub

    Sub New(input As String, output As String, cert As Cert, md As MetaData)
        inputPDF = input
        outputPDF = output
        myCert = cert
        metadata = md
    End Sub

    Sub New(input As String, output As String, cert As CertTSA, md As MetaData)
        inputPDF = input
        outputPDF = output
        myCertTSA = cert
        metadata = md
    End Sub

    ''' <summary>
    ''' Left, Top, Width and Height are in PDF user-space units from the page's lower-left corner,
    ''' and SignOnPage is 1-based. Reason, contact and location are written only when their matching
    ''' ...Others flag is true. strOpenPassword is used only when OpenPassword is set, and the user
    ''' and owner passwords only when EncryptPassword is set and AllowMultipleSignature is not.
    ''' </summary>
    Public Sub Sign(SigReason As String, SigContact As String, SigLocation As String, Left As Integer, Top As Integer, Width As Integer, Height As Integer, SignOnPage As Integer, SignFieldName As String, VisibleSignature As Boolean, LocationOthers As Boolean, SigningReasonOthers As Boolean, SigningContactOthers As Boolean, strUserpwd As String, strOwnerPassword As String, strOpenPassword As String)
        Dim reader As PdfReader
        ' Passwords become bytes through ASCII encoding, so any character outside ASCII is
        ' replaced by '?'; for example "pässword" is sent as "p?ssword".
        If OpenPassword = True Then
            Dim openpass As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(strOpenPassword)
            reader = New PdfReader(inputPDF, openpass)
        Else
            reader = New PdfReader(inputPDF)
        End If

        Dim stamper As PdfStamper
        ' True opens the output in append mode, writing an incremental update after the original
        ' bytes so earlier signatures still cover unchanged data; False rewrites the whole file.
        ' The null character keeps the input's PDF version.
        If AllowMultipleSignature = True Then
            stamper = PdfStamper.CreateSignature(reader, New FileStream(outputPDF, FileMode.Create, FileAccess.Write), vbNullChar, Nothing, True)
        Else
            stamper = PdfStamper.CreateSignature(reader, New FileStream(outputPDF, FileMode.Create, FileAccess.Write), vbNullChar, Nothing, False)
        End If
        ' Both metadata members are called directly, so metadata must have been set by the
        ' constructor used.
        stamper.MoreInfo = metadata.getMetaData()
        stamper.XmpMetadata = metadata.getStreamedMetaData()
        Dim appearance As PdfSignatureAppearance = stamper.SignatureAppearance

        ' The three checks are independent; a SigningMethod other than SELF, VERI or WIN calls no
        ' SetCrypto, so the appearance gets no key or filter.
        If SigningMethod = "SELF" Then
            appearance.SetCrypto(myCert.Akp, myCert.Chain, Nothing, PdfSignatureAppearance.SelfSigned)
        End If

        If SigningMethod = "VERI" Then
            appearance.SetCrypto(myCert.Akp, myCert.Chain, Nothing, PdfSignatureAppearance.VerisignSigned)
        End If

        If SigningMethod = "WIN" Then
            appearance.SetCrypto(myCert.Akp, myCert.Chain, Nothing, PdfSignatureAppearance.WincerSigned)
        End If
        If LocationOthers = True Then
            appearance.Location = SigLocation
        End If

        If SigningReasonOthers = True Then
            appearance.Reason = SigReason
        End If

        If SigningContactOthers = True Then
            appearance.Contact = SigContact
        End If
        ' Text-only rendering is the default; only the image branches below switch it to graphic
        ' plus description.
        appearance.Render = PdfSignatureAppearance.SignatureRender.Description

        If VisibleSignature = True Then
            If OwnImagePath = True Then
                If SignViewSplit = True Then

                    Dim signatureImage As Image = Image.GetInstance(ImagePath)
                    If CustomSignUsed = True Then
                        appearance.Layer2Text = CustomSignText
                    End If
                    appearance.Acro6Layers = True
                    appearance.SignatureGraphic = signatureImage
                    appearance.Render = PdfSignatureAppearance.SignatureRender.GraphicAndDescription
                    signatureImage = Nothing
                End If

                ' Runs after the split branch, so when both SignViewSplit and SignViewFull are set
                ' this block's Layer2Text and Render are the ones kept. It also sets the image as
                ' the appearance background in addition to the signature graphic.
                If SignViewFull = True Then
                    Dim pageSize As Rectangle
                    pageSize = stamper.Reader.GetPageSize(SignOnPage)

                    Dim signatureImage As Image = Image.GetInstance(ImagePath)
                    If CustomSignUsed = True Then
                        appearance.Layer2Text = CustomSignText
                    End If
                    appearance.Image = signatureImage
                    appearance.Acro6Layers = True
                    appearance.SignatureGraphic = signatureImage
                    appearance.Render = PdfSignatureAppearance.SignatureRender.GraphicAndDescription

                    signatureImage = Nothing
                    pageSize = Nothing
                End If

            End If
            ' iTextSharp's Rectangle takes the lower-left and upper-right corners, so Top is the
            ' lower edge: Left 100, Top 50, Width 200, Height 80 gives a box from (100, 50) to
            ' (300, 130).
            appearance.SetVisibleSignature(New Rectangle(Left, Top, Left + Width, Top + Height), SignOnPage, SignFieldName)
        End If

        ' Append mode cannot change encryption, so there the input's encryption stays.
        If EncryptPassword = True AndAlso AllowMultipleSignature = False Then
            ' PDFsecurity supplies the permission flags passed with each algorithm.
            Dim userpwd As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(strUserpwd)
            Dim ownerpwd As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(strOwnerPassword)

            ' The label must match one of these four strings exactly; any other value, including
            ' an empty one, falls through to AES-128.
            If PDFEncryptionHashAlgorithm = "40-bit ARC4 encryption" Then
                stamper.SetEncryption(userpwd, ownerpwd, PDFsecurity, PdfWriter.STANDARD_ENCRYPTION_40)
            ElseIf PDFEncryptionHashAlgorithm = "128-bit ARC4 encryption" Then
                stamper.SetEncryption(userpwd, ownerpwd, PDFsecurity, PdfWriter.STANDARD_ENCRYPTION_128)
            ElseIf PDFEncryptionHashAlgorithm = "128-bit AES encryption" Then
                stamper.SetEncryption(userpwd, ownerpwd, PDFsecurity, PdfWriter.ENCRYPTION_AES_128)
            ElseIf PDFEncryptionHashAlgorithm = "256-bit AES encryption" Then
                stamper.SetEncryption(userpwd, ownerpwd, PDFsecurity, PdfWriter.ENCRYPTION_AES_256)
            Else
                stamper.SetEncryption(userpwd, ownerpwd, PDFsecurity, PdfWriter.ENCRYPTION_AES_128)
            End If
            userpwd = Nothing
            ownerpwd = Nothing
        Else

            ' With EncryptPassword off, a non-append output is still encrypted with the chosen
            ' algorithm and PDFsecurity permissions, but no passwords are passed.
            If AllowMultipleSignature = False Then
                If PDFEncryptionHashAlgorithm = "40-bit ARC4 encryption" Then
                    stamper.SetEncryption(Nothing, Nothing, PDFsecurity, PdfWriter.STANDARD_ENCRYPTION_40)
                ElseIf PDFEncryptionHashAlgorithm = "128-bit ARC4 encryption" Then
                    stamper.SetEncryption(Nothing, Nothing, PDFsecurity, PdfWriter.STANDARD_ENCRYPTION_128)
                ElseIf PDFEncryptionHashAlgorithm = "128-bit AES encryption" Then
                    stamper.SetEncryption(Nothing, Nothing, PDFsecurity, PdfWriter.ENCRYPTION_AES_128)
                ElseIf PDFEncryptionHashAlgorithm = "256-bit AES encryption" Then
                    stamper.SetEncryption(Nothing, Nothing, PDFsecurity, PdfWriter.ENCRYPTION_AES_256)
                Else
                    stamper.SetEncryption(Nothing, Nothing, PDFsecurity, PdfWriter.ENCRYPTION_AES_128)
                End If
            End If

        End If

        ' In Sign, closing the stamper builds and embeds the signature from the SetCrypto settings
        ' and writes the output file.
        stamper.Close()

        ' Release memory resources

        stamper = Nothing
        appearance = Nothing
        reader = Nothing

    End Sub

    ''' <summary>
    ''' Takes the same parameters as Sign, with the same meanings, but signs with myCertTSA. It
    ''' assembles the signature container itself and sets ErrorSignTSA instead of throwing when the
    ''' timestamped encoding fails.
    ''' </summary>
    Public Sub SignTSA(SigReason As String, SigContact As String, SigLocation As String, Left As Integer, Top As Integer, Width As Integer, Height As Integer, SignOnPage As Integer, SignFieldName As String, VisibleSignature As Boolean, LocationOthers As Boolean, SigningReasonOthers As Boolean, SigningContactOthers As Boolean, strUserpwd As String, strOwnerPassword As String, strOpenPassword As String)
        Dim reader As PdfReader
        If OpenPassword = True Then
            Dim openpass As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(strOpenPassword)
            reader = New PdfReader(inputPDF, openpass)
        Else
            reader = New PdfReader(inputPDF)
        End If

        Dim stamper As PdfStamper
        If AllowMultipleSignature = True Then
            stamper = PdfStamper.CreateSignature(reader, New FileStream(outputPDF, FileMode.Create, FileAccess.Write), vbNullChar, Nothing, True)
        Else
            stamper = PdfStamper.CreateSignature(reader, New FileStream(outputPDF, FileMode.Create, FileAccess.Write), vbNullChar, Nothing, False)
        End If
        stamper.MoreInfo = metadata.getMetaData()
        stamper.XmpMetadata = metadata.getStreamedMetaData()
        Dim appearance As PdfSignatureAppearance = stamper.SignatureAppearance

        If SigningMethod = "SELF" Then
            appearance.SetCrypto(myCertTSA.Akp, myCertTSA.Chain, Nothing, PdfSignatureAppearance.SelfSigned)
        End If

        If SigningMethod = "VERI" Then
            appearance.SetCrypto(myCertTSA.Akp, myCertTSA.Chain, Nothing, PdfSignatureAppearance.VerisignSigned)
        End If

        If SigningMethod = "WIN" Then
            appearance.SetCrypto(myCertTSA.Akp, myCertTSA.Chain, Nothing, PdfSignatureAppearance.WincerSigned)
        End If
        If LocationOthers = True Then
            appearance.Location = SigLocation
        End If

        If SigningReasonOthers = True Then
            appearance.Reason = SigReason
        End If

        If SigningContactOthers = True Then
            appearance.Contact = SigContact
        End If
        appearance.Render = PdfSignatureAppearance.SignatureRender.Description

        If VisibleSignature = True Then
            If OwnImagePath = True Then
                If SignViewSplit = True Then

                    Dim signatureImage As Image = Image.GetInstance(ImagePath)
                    If CustomSignUsed = True Then
                        appearance.Layer2Text = CustomSignText
                    End If
                    appearance.Acro6Layers = True
                    appearance.SignatureGraphic = signatureImage
                    appearance.Render = PdfSignatureAppearance.SignatureRender.GraphicAndDescription
                    signatureImage = Nothing
                End If

                If SignViewFull = True Then
                    Dim pageSize As Rectangle
                    pageSize = stamper.Reader.GetPageSize(SignOnPage)

                    Dim signatureImage As Image = Image.GetInstance(ImagePath)
                    If CustomSignUsed = True Then
                        appearance.Layer2Text = CustomSignText
                    End If
                    appearance.Image = signatureImage
                    appearance.Acro6Layers = True
                    appearance.SignatureGraphic = signatureImage
                    appearance.Render = PdfSignatureAppearance.SignatureRender.GraphicAndDescription

                    signatureImage = Nothing
                    pageSize = Nothing
                End If

            End If
            appearance.SetVisibleSignature(New Rectangle(Left, Top, Left + Width, Top + Height), SignOnPage, SignFieldName)
        End If

        ' Encryption is applied before PreClose below, which writes the document around the
        ' signature placeholder.
        If EncryptPassword = True AndAlso AllowMultipleSignature = False Then
            Dim userpwd As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(strUserpwd)
            Dim ownerpwd As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(strOwnerPassword)

            If PDFEncryptionHashAlgorithm = "40-bit ARC4 encryption" Then
                stamper.SetEncryption(userpwd, ownerpwd, PDFsecurity, PdfWriter.STANDARD_ENCRYPTION_40)
            ElseIf PDFEncryptionHashAlgorithm = "128-bit ARC4 encryption" Then
                stamper.SetEncryption(userpwd, ownerpwd, PDFsecurity, PdfWriter.STANDARD_ENCRYPTION_128)
            ElseIf PDFEncryptionHashAlgorithm = "128-bit AES encryption" Then
                stamper.SetEncryption(userpwd, ownerpwd, PDFsecurity, PdfWriter.ENCRYPTION_AES_128)
            ElseIf PDFEncryptionHashAlgorithm = "256-bit AES encryption" Then
                stamper.SetEncryption(userpwd, ownerpwd, PDFsecurity, PdfWriter.ENCRYPTION_AES_256)
            Else
                stamper.SetEncryption(userpwd, ownerpwd, PDFsecurity, PdfWriter.ENCRYPTION_AES_128)
            End If
            userpwd = Nothing
            ownerpwd = Nothing
        Else

            If AllowMultipleSignature = False Then
                If PDFEncryptionHashAlgorithm = "40-bit ARC4 encryption" Then
                    stamper.SetEncryption(Nothing, Nothing, PDFsecurity, PdfWriter.STANDARD_ENCRYPTION_40)
                ElseIf PDFEncryptionHashAlgorithm = "128-bit ARC4 encryption" Then
                    stamper.SetEncryption(Nothing, Nothing, PDFsecurity, PdfWriter.STANDARD_ENCRYPTION_128)
                ElseIf PDFEncryptionHashAlgorithm = "128-bit AES encryption" Then
                    stamper.SetEncryption(Nothing, Nothing, PDFsecurity, PdfWriter.ENCRYPTION_AES_128)
                ElseIf PDFEncryptionHashAlgorithm = "256-bit AES encryption" Then
                    stamper.SetEncryption(Nothing, Nothing, PDFsecurity, PdfWriter.ENCRYPTION_AES_256)
                Else
                    stamper.SetEncryption(Nothing, Nothing, PDFsecurity, PdfWriter.ENCRYPTION_AES_128)
                End If
            End If

        End If

        'Configuration to have the signature correctly prepared to have the estimated size
        Dim dic As PdfSignature = New PdfSignature(PdfName.AdobePpklite, PdfName.AdbePkcs7Detached)
        ' The crypto dictionary uses the Adobe.PPKLite filter with the adbe.pkcs7.detached
        ' subfilter, so the signature is computed over the document bytes without embedding them.
        ' Reason, location and contact are copied from the appearance as already set.
        dic.Reason = appearance.Reason
        dic.Location = appearance.Location
        dic.Contact = appearance.Contact
        dic.Date = New PdfDate(appearance.SignDate) ' time-stamp will over-rule this
        appearance.CryptoDictionary = dic

        'Here the same estimated size is set
        'which is used during the signature process by using the PdfSignature.
        Dim estimatedSize As Integer = 15000
        ' CONTENTS is reserved as a hex string: two characters per byte plus the opening and
        ' closing angle brackets, so 15000 bytes reserve 15000 * 2 + 2 = 30002 characters.
        Dim exclusionSizes As New System.util.NullValueDictionary(Of PdfName, Integer)
        exclusionSizes(PdfName.CONTENTS) = estimatedSize * 2 + 2
        ' PreClose writes the document with that placeholder and fixes the byte ranges around it,
        ' which RangeStream then exposes.
        appearance.PreClose(exclusionSizes)
        exclusionSizes = Nothing

        ' This prepares the SignaturePKCS7 etc during the signature process.
        Dim pk As PdfPKCS7 = New PdfPKCS7(myCertTSA.Akp, myCertTSA.Chain, Nothing, DSHashAlgorithm, False)
        ' pk and messageDigest must use the same DSHashAlgorithm name, because the hash computed
        ' here is what pk places in the authenticated attributes it signs.
        Dim messageDigest As IDigest = DigestUtilities.GetDigest(DSHashAlgorithm)
        Dim rangeStream As Stream = appearance.RangeStream
        Dim buf(8191) As Byte
        Dim bytesread As Integer

        ' Read returns 0 at end of stream.
        bytesread = rangeStream.Read(buf, 0, buf.Length)
        ' Feeds RangeStream, which yields every document byte except the CONTENTS placeholder,
        ' into the digest in 8192-byte chunks.
        Do While bytesread > 0
            messageDigest.BlockUpdate(buf, 0, bytesread)
            bytesread = rangeStream.Read(buf, 0, buf.Length)
        Loop
        ' The buffer is sized by the digest, for example 32 bytes for SHA-256.
        Dim hash(messageDigest.GetDigestSize() - 1) As Byte
        messageDigest.DoFinal(hash, 0)
        ' The same local time goes into the authenticated attributes and into both GetEncodedPKCS7
        ' calls, so the signed attributes and the encoded container agree on it.
        Dim tsasigntime As DateTime = DateTime.Now
        Dim ocspBytes As Byte()

        'Get the OCSP response bytes for the signing certificate
        ocspBytes = Nothing
        ' The OCSP request needs the issuer certificate, so the chain must hold the signer at
        ' index 0 and its issuer at index 1. With a shorter chain, or when the certificate names
        ' no OCSP URL, ocspBytes stays Nothing and no revocation data is included.
        If myCertTSA.Chain.Length >= 2 Then
            Dim url As String = PdfPKCS7.GetOCSPURL(myCertTSA.Chain(0))
            If url IsNot Nothing AndAlso url.Length > 0 Then
                Dim ocspClient As OcspClientBouncyCastle = New OcspClientBouncyCastle(myCertTSA.Chain(0), myCertTSA.Chain(1), url)
                ocspBytes = ocspClient.GetEncoded()
            End If
        End If

        ' These attribute bytes carry the document hash, the signing time and any OCSP data, and
        ' they are what the private key signs through Update.
        Dim authAttributeBytes As Byte() = pk.GetAuthenticatedAttributeBytes(hash, tsasigntime, ocspBytes)
        pk.Update(authAttributeBytes, 0, authAttributeBytes.Length)

        ' Allocated at the reserved size and zero-filled; the encoded container is copied to its
        ' start and trailing zeros fill the rest of the placeholder.
        Dim paddedSignature = New Byte(estimatedSize - 1) {}
        If myCertTSA.Tsc IsNot Nothing Then
            Try
                ' gets the encoded PKCS7 signature with timestamp
                ' If you want to use or set ocspBytes pass them to the method, if not just leave as is Nothing
                Dim encodedPKCS7 As Byte() = pk.GetEncodedPKCS7(hash, tsasigntime, myCertTSA.Tsc, ocspBytes)

                ' This check is inside the Try, so an oversized signature is reported by the same
                ' catch as a timestamp failure and does not propagate.
                If estimatedSize < encodedPKCS7.Length Then
                    Throw New Exception("Not enough space for signature")
                End If
                Array.Copy(encodedPKCS7, 0, paddedSignature, 0, encodedPKCS7.Length)
                encodedPKCS7 = Nothing
            Catch ex As Exception

                ' The failure is recorded in ErrorSignTSA and shown to the user, and execution
                ' then continues to the Close calls below.
                ErrorSignTSA = True
                MsgBox("Timestamp server not working, try a different timestamp URL.", MsgBoxStyle.Critical)

            End Try

        Else

            ' Without a timestamp server no token is added; the signing time and the OCSP
            '   bytes must still be the ones signed above

            Dim encodedDefaultPKCS7 As Byte() = pk.GetEncodedPKCS7(hash, tsasigntime, Nothing, ocspBytes)
            ' Here the size check is outside any Try, so an oversized signature throws to the
            ' caller before the document is closed.
            If estimatedSize < encodedDefaultPKCS7.Length Then
                Throw New Exception("Not enough space for signature")
            End If
            Array.Copy(encodedDefaultPKCS7, 0, paddedSignature, 0, encodedDefaultPKCS7.Length)
            encodedDefaultPKCS7 = Nothing

        End If

        Dim update As PdfDictionary = New PdfDictionary
        ' Hex writing matches the space reserved by PreClose: the padded 15000 bytes encode to
        ' 30000 hex digits plus the two brackets.
        update.Put(PdfName.CONTENTS, New PdfString(paddedSignature).SetHexWriting(True))
        ' Close writes this CONTENTS value into the reserved space and completes the output; the
        ' stamper is closed after it.
        appearance.Close(update)
        stamper.Close()

        ' Release memory resources
        authAttributeBytes = Nothing
        paddedSignature = Nothing
        ocspBytes = Nothing
        hash = Nothing
        tsasigntime = Nothing
        buf = Nothing
        bytesread = Nothing
        rangeStream = Nothing
        messageDigest = Nothing
        pk = Nothing
        estimatedSize = Nothing

        dic = Nothing
        update = Nothing
        stamper = Nothing
        appearance = Nothing
        reader = Nothing

    End Sub

End Class
