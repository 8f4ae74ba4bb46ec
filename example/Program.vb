' The library's example: chooses a certificate and signs a PDF, printing each call's answer on a line.
Module Program
    Sub Main(ByVal args As String())
        ' Seven arguments fill indices 0 to 6 of the pfx form; any other mode is taken as the
        ' store form, whose page is at index 7, so it needs eight.
        If args.Length < 7 OrElse (args(1) <> "pfx" AndAlso args.Length < 8) Then
            Console.WriteLine("usage: LICENCE pfx FILE.pfx PASSWORD IN.pdf OUT.pdf PAGE | LICENCE store NAME EMAIL SERIAL IN.pdf OUT.pdf PAGE")
            Return
        End If
        Dim signer As New Gen3CDSign.Gen3CDSign()
        ' The licence string goes in before any other call, and with any other string every call
        ' answers -1.
        signer.InitData(args(0))
        If args(1) = "pfx" Then
            Console.WriteLine(signer.SelectCertificate1(args(2), args(3)))
            Console.WriteLine(signer.SignDoc1(args(4), args(5), CInt(args(6)), "Signature1", 50, 50, 250, 120, False))
        Else
            Console.WriteLine(signer.SelectCertificate2(args(2), args(3), args(4)))
            Console.WriteLine(signer.SignDoc2(args(5), args(6), CInt(args(7)), "Signature1", 50, 50, 250, 120, False))
        End If
    End Sub
End Module
