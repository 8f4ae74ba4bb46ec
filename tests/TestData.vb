' Makes the tests' certificate, its PFX file and a two-page PDF once, and checks a signed output.
Module TestData
    Public Const Licence As String = "DARETOCRACKME!"
    Public Const Password As String = "secret"
    Public Const SignerName As String = "Test Signer"
    Public Const SignerEmail As String = "signer@example.org"
    ''' <summary>
    ''' Module fields initialize in the order written: WritePfx and WritePdf use Folder, and Cert
    ''' reads the file that PfxFile names, so moving these lines breaks them.
    ''' </summary>
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName
    Public ReadOnly PfxFile As String = WritePfx()
    ''' <summary>
    ''' Cert is loaded from the same PFX, so its serial and key are the ones the signing calls find.
    ''' </summary>
    Public ReadOnly Cert As X509Certificate2 = X509CertificateLoader.LoadPkcs12FromFile(PfxFile, Password, X509KeyStorageFlags.Exportable)
    Public ReadOnly InputPdf As String = WritePdf()

    Private Function WritePfx() As String
        Dim file As String = Path.Combine(Folder, "signer.pfx")
        Using rsa As RSA = RSA.Create(2048)
            ' The CN and E parts carry the name and email that SelectCertificate2 is given, and
            ' AssertSigned checks the CN.
            Dim request As New CertificateRequest("CN=" & SignerName & ", E=" & SignerEmail, rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            ' Starting a day back makes the certificate already valid when the tests run.
            Using made As X509Certificate2 = request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddDays(30))
                System.IO.File.WriteAllBytes(file, made.Export(X509ContentType.Pfx, Password))
            End Using
        End Using
        Return file
    End Function

    Private Function WritePdf() As String
        Dim file As String = Path.Combine(Folder, "in.pdf")
        Dim doc As New Document()
        PdfWriter.GetInstance(doc, New FileStream(file, FileMode.Create))
        doc.Open()
        doc.Add(New Paragraph("Page one"))
        ' The second page is the one that the -1 case in PfxPathTests expects to be signed.
        doc.NewPage()
        doc.Add(New Paragraph("Page two"))
        doc.Close()
        Return file
    End Function

    Public Function NewSigner() As Gen3CDSign
        Dim signer As New Gen3CDSign()
        ' Every signer must get InitData with the licence before its other calls.
        signer.InitData(Licence)
        Return signer
    End Function

    Public Function NewOutput() As String
        ' A fresh GUID name keeps each signed output from overwriting another.
        Return Path.Combine(Folder, Guid.NewGuid().ToString() & ".pdf")
    End Function

    ' The field's signature verifies, its signer is the test certificate, and it stands on the page given.
    Public Sub AssertSigned(ByVal output As String, ByVal field As String, ByVal page As Integer)
        Dim fields As AcroFields = New PdfReader(output).AcroFields
        Dim pkcs7 As PdfPkcs7 = fields.VerifySignature(field)
        Assert.True(pkcs7.Verify())
        Assert.Equal(SignerName, PdfPkcs7.GetSubjectFields(pkcs7.SigningCertificate).GetField("CN"))
        ' The first value of the field's first position is its page number.
        Assert.Equal(page, CInt(fields.GetFieldPositions(field)(0)))
    End Sub
End Module
