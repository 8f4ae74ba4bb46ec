' SelectCertificate2 and SignDoc2: signing with the test certificate put into the current user's store.
Public Class StorePathTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the constructor adds Cert to the store before
    ''' every test and Dispose removes it after.
    ''' </summary>
    Private ReadOnly store As New X509Store(StoreName.My, StoreLocation.CurrentUser)

    Public Sub New()
        ' ReadWrite is needed for the Add and Remove calls.
        store.Open(OpenFlags.ReadWrite)
        store.Add(Cert)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        store.Remove(Cert)
        store.Dispose()
    End Sub

    <Fact>
    Public Sub SignDoc2SignsWithTheStoreCertificate()
        Dim signer As Gen3CDSign = NewSigner()
        Assert.Equal("1", signer.SelectCertificate2(SignerName, SignerEmail, Cert.SerialNumber))
        Dim output As String = NewOutput()
        Assert.Equal("1", signer.SignDoc2(InputPdf, output, 1, "Sig2", 50, 50, 250, 120, False))
        AssertSigned(output, "Sig2", 1)
    End Sub

    <Fact>
    Public Sub UnknownSerialAnswersMinusTwo()
        Dim signer As Gen3CDSign = NewSigner()
        ' No store certificate has serial 01, so selection answers -2 and SignDoc2 has nothing
        ' selected.
        Assert.Equal("-2", signer.SelectCertificate2(SignerName, SignerEmail, "01"))
        Assert.Equal("Certificate is not selected or invalid.", signer.SignDoc2(InputPdf, NewOutput(), 1, "Sig2", 50, 50, 250, 120, False))
    End Sub
End Class
