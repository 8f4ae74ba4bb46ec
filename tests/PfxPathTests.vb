' SelectCertificate1 and SignDoc1: signing with a certificate from a PFX file, and the licence gate.
Public Class PfxPathTests
    ''' <summary>
    ''' Each case pairs the page asked with the page expected: -1 on the two-page input lands on
    ''' page 2, the last.
    ''' </summary>
    <Theory>
    <InlineData(1, 1)>
    <InlineData(-1, 2)>
    Public Sub SignDoc1SignsOnThePageAsked(ByVal pageNo As Integer, ByVal page As Integer)
        Dim signer As Gen3CDSign = NewSigner()
        Assert.Equal("1", signer.SelectCertificate1(PfxFile, Password))
        Dim output As String = NewOutput()
        Assert.Equal("1", signer.SignDoc1(InputPdf, output, pageNo, "Sig1", 50, 50, 250, 120, False))
        AssertSigned(output, "Sig1", page)
    End Sub

    <Fact>
    Public Sub EveryCallAnswersMinusOneWithAnotherLicenceString()
        ' Built without NewSigner so that InitData gets a string other than the licence; every
        ' call then answers -1, including SelectCertificate2 with valid details.
        Dim signer As New Gen3CDSign()
        signer.InitData("another string")
        Assert.Equal("-1", signer.SelectCertificate1(PfxFile, Password))
        Assert.Equal("-1", signer.SignDoc1(InputPdf, NewOutput(), 1, "Sig1", 50, 50, 250, 120, False))
        Assert.Equal("-1", signer.SelectCertificate2(SignerName, SignerEmail, Cert.SerialNumber))
        Assert.Equal("-1", signer.SignDoc2(InputPdf, NewOutput(), 1, "Sig1", 50, 50, 250, 120, False))
    End Sub

    <Fact>
    Public Sub SignDoc1AnswersItsErrors()
        Dim signer As Gen3CDSign = NewSigner()
        ' Before any selection, SignDoc1 answers with a message rather than a code.
        Assert.Equal("Certificate is not selected or invalid.", signer.SignDoc1(InputPdf, NewOutput(), 1, "Sig1", 50, 50, 250, 120, False))
        Assert.Equal("-3", signer.SelectCertificate1(PfxFile, "wrong"))
        ' A failed selection, -3 for a wrong password, does not block a later correct one.
        Assert.Equal("1", signer.SelectCertificate1(PfxFile, Password))
        Assert.Equal("LAST PAGE", signer.SignDoc1(InputPdf, NewOutput(), 2, "Sig1", 50, 50, 250, 120, True))
        Dim missing As String = Path.Combine(Folder, "missing.pdf")
        ' The expected text comes from PdfReader's own exception for the missing file, so the test
        ' holds whatever the wording; it also shows that SignDoc1 answers with the message instead
        ' of throwing.
        Dim expected As String = Assert.ThrowsAny(Of Exception)(Function() New PdfReader(missing)).Message
        Assert.Equal(expected, signer.SignDoc1(missing, NewOutput(), 1, "Sig1", 50, 50, 250, 120, False))
    End Sub
End Class
