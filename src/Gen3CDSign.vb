Imports System
Imports System.Collections
Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports Org.BouncyCastle.Asn1.IsisMtt.X509
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.X509
Imports iTextSharp.text
Imports iTextSharp.text.pdf
''' <summary>
''' Exposes two ways for COM clients to add a visible digital signature to a PDF with iTextSharp:
''' path 1 signs with a private key read from a PFX file, and path 2 signs with a certificate from
''' the current user's Windows store. InitData must run first, because every public method returns
''' "-1" until it has stored the expected licence string. A SelectCertificate method fills the
''' shared fields for its path and sets that path's CertSel flag. The matching SignDoc method checks
''' this flag before writing anything. Results come back as strings: "1" for success, negative codes
''' for selection failures, and exception messages from signing.
''' </summary>
<ComClass(Gen3CDSign.ClassId, Gen3CDSign.InterfaceId, Gen3CDSign.EventsId)> _
Public Class Gen3CDSign
#Region "COM GUIDs"

    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "4774e399-a8a0-4257-95b3-4601253d79f6"
    Public Const InterfaceId As String = "2edbc7ac-db7f-436e-a018-c5ab9eb53c1e"
    Public Const EventsId As String = "cf2e0bd3-3e63-4936-b868-e2039f941f4c"

#End Region
    Dim LicInf As String
    ''' <summary>
    ''' CertSel1 becomes True only after akp1 and chain1 have both been filled by
    ''' SelectCertificate1.
    ''' </summary>
    Dim CertSel1 As Boolean
    Dim akp1 As Org.BouncyCastle.Crypto.AsymmetricKeyParameter
    Dim chain1() As Org.BouncyCastle.X509.X509Certificate
    ''' <summary>
    ''' State for the store-based path: chain2 holds only the signer's certificate in BouncyCastle
    ''' form, while card2 keeps the Windows certificate whose private key SignMsg uses.
    ''' </summary>
    Dim CertSel2 As Boolean
    Dim chain2() As Org.BouncyCastle.X509.X509Certificate
    Dim card2 As System.Security.Cryptography.X509Certificates.X509Certificate2
    ''' <summary>
    ''' Calling this again discards any selected certificates, so a new selection is needed before
    ''' signing.
    ''' </summary>
    Public Sub InitData(ByVal InitInf As String)
        LicInf = InitInf
        CertSel1 = False
        akp1 = Nothing
        chain1 = Nothing
        CertSel2 = False
        chain2 = Nothing
        card2 = Nothing
    End Sub
    Public Function SignDoc1(ByVal inputPDF As String, ByVal OutputPDF As String, ByVal PageNo As Integer, ByVal FldName As String, ByVal X1pos As Integer, ByVal Y1Pos As Integer, ByVal X2pos As Integer, ByVal Y2Pos As Integer, LastFlag As Boolean) As String
        If (LicInf <> "DARETOCRACKME!") Then Return "-1"
        If (CertSel1 = False) Then Return "Certificate is not selected or invalid."
        Dim fout As FileStream = Nothing
        Try
            Dim reader As PdfReader = New PdfReader(inputPDF)
            ' When LastFlag is set and PageNo equals the page count, nothing is written and "LAST
            ' PAGE" is returned instead of a signature.
            If (PageNo = reader.NumberOfPages) And LastFlag Then Return "LAST PAGE"
            Dim tempDir As String = System.IO.Path.GetTempPath()
            fout = New FileStream(OutputPDF, FileMode.Create, FileAccess.Write)
            ' Append mode (the final True) writes the signature as an incremental update, so
            ' signatures already in the input stay intact; the temp directory lets iText buffer
            ' the output in a file rather than in memory.
            Dim stamper As PdfStamper = PdfStamper.CreateSignature(reader, fout, "\"c, tempDir, True)
            Dim appearance As PdfSignatureAppearance = stamper.SignatureAppearance
            ' The rectangle is given by two corners in PDF user space; PageNo -1 selects the last
            ' page, e.g. page 12 of a 12-page file.
            appearance.SetVisibleSignature(New Rectangle(X1pos, Y1Pos, X2pos, Y2Pos), IIf((PageNo = -1), stamper.Reader.NumberOfPages, PageNo), FldName)
            appearance.SetCrypto(akp1, chain1, Nothing, PdfSignatureAppearance.WincerSigned)
            appearance.SignDate = DateTime.Now
            appearance.Render = PdfSignatureAppearance.SignatureRender.NameAndDescription
            ' The actual signing is done by the Close() method.
            stamper.Close()
        Catch ex As Exception
            ' Any failure, such as an unreadable input or a locked output file, returns the
            ' exception text instead of "1".
            Return ex.Message
        Finally
            If fout IsNot Nothing Then fout.Close()
        End Try
        Return "1"
    End Function
    Public Function SelectCertificate1(ByVal CertFl As String, ByVal CertPwd As String) As String
        Dim Rstr As String = ""
        If (LicInf <> "DARETOCRACKME!") Then Return "-1"
        CertSel1 = False
        Dim alias1 As String = ""
        Dim ks As Pkcs12Store
        Try
            ' **** Reading the PFX file ****
            ks = New Pkcs12StoreBuilder().Build()
            ' A wrong password or a missing file throws here and ends in "-3", with CertSel1 still
            ' False.
            ks.Load(New FileStream(CertFl, FileMode.Open, FileAccess.Read), CertPwd.ToCharArray())
            Dim aliases As System.Collections.IEnumerator = ks.Aliases.GetEnumerator()
            ' Takes the first alias that holds a private key; if none does, alias1 is left on the
            ' last alias seen.
            Do While aliases.MoveNext()
                alias1 = aliases.Current
                If ks.IsKeyEntry(alias1) Then
                    Exit Do
                End If
            Loop
            akp1 = ks.GetKey(alias1).Key
            Dim ce() As X509CertificateEntry = ks.GetCertificateChain(alias1)
            ' The entries are copied into plain certificates because SetCrypto takes an
            ' X509Certificate array.
            chain1 = New Org.BouncyCastle.X509.X509Certificate(ce.Length - 1) {}
            Dim k As Integer
            For k = 0 To ce.Length - 1
                chain1(k) = ce(k).Certificate
            Next
            Rstr = "1"
            CertSel1 = True
        Catch ex As Exception
            Rstr = "-3"
        End Try
        Return Rstr
    End Function
    Public Function SignDoc2(ByVal inputPDF As String, ByVal OutputPDF As String, ByVal PageNo As Integer, ByVal FldName As String, ByVal X1pos As Integer, ByVal Y1Pos As Integer, ByVal X2pos As Integer, ByVal Y2Pos As Integer, LastFlag As Boolean) As String
        If (LicInf <> "DARETOCRACKME!") Then Return "-1"
        If (CertSel2 = False) Then Return "Certificate is not selected or invalid."
        Dim fout As FileStream = Nothing
        Try
            Dim reader As iTextSharp.text.pdf.PdfReader = New iTextSharp.text.pdf.PdfReader(inputPDF)
            If (PageNo = reader.NumberOfPages) And LastFlag Then Return "LAST PAGE"
            Dim tempDir As String = System.IO.Path.GetTempPath()
            fout = New FileStream(OutputPDF, FileMode.Create, FileAccess.Write)
            Dim stamper As PdfStamper = PdfStamper.CreateSignature(reader, fout, "\"c, tempDir, True)
            Dim appearance As PdfSignatureAppearance = stamper.SignatureAppearance
            appearance.SetVisibleSignature(New Rectangle(X1pos, Y1Pos, X2pos, Y2Pos), IIf((PageNo = -1), stamper.Reader.NumberOfPages, PageNo), FldName)
            ' Only the certificate is passed; the key stays in the Windows store, so the signature
            ' bytes are produced below by SignMsg rather than by iText.
            appearance.SetCrypto(Nothing, chain2, Nothing, Nothing)
            appearance.SignDate = DateTime.Now
            appearance.Render = PdfSignatureAppearance.SignatureRender.NameAndDescription
            ' The adbe.pkcs7.sha1 format signs a PKCS#7 whose content is the SHA-1 hash of the
            ' signed byte ranges, which is why the hash is handed to SignMsg as attached content.
            Dim dic As PdfSignature = New PdfSignature(PdfName.AdobePpkms, PdfName.AdbePkcs7Sha1)
            dic.Date = New PdfDate(appearance.SignDate)
            dic.Name = PdfPKCS7.GetSubjectFields(chain2(0)).GetField("CN")
            ' Reason, location and contact are copied only when set; otherwise they are left out
            ' of the dictionary.
            If (appearance.Reason <> "") Then dic.Reason = appearance.Reason
            If (appearance.Location <> "") Then dic.Location = appearance.Location
            If (appearance.Contact <> "") Then dic.Contact = appearance.Contact
            appearance.CryptoDictionary = dic
            Dim exclusionSizes As NullValueDictionary(Of PdfName, Integer) = New NullValueDictionary(Of PdfName, Integer)()
            ' 8002 reserves room for 4000 signature bytes written as 8000 hex digits plus the two
            ' angle brackets; it must match the 4000-byte outc below.
            exclusionSizes(PdfName.CONTENTS) = 8002
            ' PreClose writes the document with that placeholder and exposes the remaining bytes
            ' through RangeStream; it must come after CryptoDictionary is set and before Close.
            appearance.PreClose(exclusionSizes)
            Dim bytesRead As Integer = 0
            Dim buffer() As Byte = New Byte(8191) {}
            Dim hasher As HashAlgorithm = New SHA1CryptoServiceProvider()
            Dim rangeStream As Stream = appearance.RangeStream
            ' Feeds every byte outside the placeholder to SHA-1 in 8 KB chunks until Read returns
            ' 0.
            While True
                bytesRead = rangeStream.Read(buffer, 0, buffer.Length)
                If (bytesRead > 0) Then
                    hasher.TransformBlock(buffer, 0, bytesRead, buffer, 0)
                Else
                    Exit While
                End If
            End While
            ' The empty final block completes the hash; hasher.Hash is only valid after this call.
            hasher.TransformFinalBlock(buffer, 0, 0)
            Dim sig As Byte() = SignMsg(hasher.Hash, card2, False)
            Dim dic2 As PdfDictionary = New PdfDictionary()
            Dim outc As Byte() = New Byte(3999) {}
            ' The signature is left-aligned in a zeroed 4000-byte buffer so it fills the reserved
            ' space exactly; a signature longer than 4000 bytes makes Array.Copy throw, and the
            ' method returns that message.
            Array.Copy(sig, 0, outc, 0, sig.Length)
            dic2.Put(PdfName.CONTENTS, (New PdfString(outc)).SetHexWriting(True))
            ' Close writes the hex signature into the placeholder and finishes the output file.
            appearance.Close(dic2)
        Catch ex As Exception
            Return ex.Message
        Finally
            If fout IsNot Nothing Then fout.Close()
        End Try
        Return "1"
    End Function
    Public Function SelectCertificate2(ByVal Nm As String, ByVal emal As String, ByVal sno As String) As String
        Dim found As Integer
        If (LicInf <> "DARETOCRACKME!") Then Return "-1"
        CertSel2 = False
        Try
            card2 = Nothing
            ' Reads the current user's personal store; the fetched collection is still used after
            ' the store is closed.
            Dim store As X509Store = New X509Store(System.Security.Cryptography.X509Certificates.StoreName.My, StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadOnly)
            Dim FoundCertificates As System.Security.Cryptography.X509Certificates.X509Certificate2Collection = store.Certificates
            store.Close()
            found = 0
        ' card2 doubles as the loop variable, so after a loop without a match it still holds the
        ' last certificate visited, and the check below clears it. All three values must match
        ' exactly as strings.
        For Each card2 In FoundCertificates
            If (card2.GetNameInfo(System.Security.Cryptography.X509Certificates.X509NameType.SimpleName, False) = Nm) And _
                (card2.GetNameInfo(System.Security.Cryptography.X509Certificates.X509NameType.EmailName, False) = emal) And _
                (card2.SerialNumber = sno) Then
                found = 1
                Exit For
            End If
        Next
            If (found = 0) Then card2 = Nothing
            ' An empty store or no match returns "-2" with CertSel2 still False.
            If (card2 Is Nothing) Then Return "-2"
            ' The BouncyCastle parser outputs certificates instead of certificate entries. That's fine in this case.
            Dim certParser As New Org.BouncyCastle.X509.X509CertificateParser
            ' Only the end certificate is converted, which gives iText the signer's name and
            ' certificate without any issuers.
            ReDim chain2(0)
            chain2(0) = certParser.ReadCertificate(card2.RawData)
            CertSel2 = True
            Return "1"
        Catch ex As Exception
            Return ("-3")
        End Try
    End Function
    ''' <summary>
    ''' Wraps msg in a CMS SignedData signed with signercert's private key; with detached False, msg
    ''' itself is embedded in the encoded message.
    ''' </summary>
    Private Function SignMsg(ByVal msg As Byte(), ByVal signercert As X509Certificate2, ByVal detached As Boolean) As Byte()
        Dim content As New ContentInfo(msg)
        Dim signedMessage As New SignedCms(content, detached)
        Dim signer As New CmsSigner(signercert)
        ' Only the signer's own certificate is embedded, not its issuers.
        signer.IncludeOption = X509IncludeOption.EndCertOnly
        ' This OID selects SHA-1, matching the adbe.pkcs7.sha1 format declared in SignDoc2.
        signer.DigestAlgorithm = New Oid("1.3.14.3.2.26")
        ' Passing False for the silent argument lets Windows show prompts, such as a PIN dialog
        ' for a smart-card key.
        signedMessage.ComputeSignature(signer, False)
        Return signedMessage.Encode()
    End Function

End Class
