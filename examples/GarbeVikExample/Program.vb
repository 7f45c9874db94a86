Imports GarbeVik

''' <summary>
''' Signs the text on the command line with a test certificate from CurrentUser\My, checks the
''' signature, wraps it in the EDI envelope and shows the result in GarbeVik's message box.
''' </summary>
Module Program
    <STAThread>
    Sub Main(ByVal args() As String)
        Dim text As String = If(args.Length > 0, args(0), "HEADER|DETAILS|SUMMARY")
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)
        Dim cert As X509Certificate2 = Nothing
        For Each c As X509Certificate2 In store.Certificates
            If c.HasPrivateKey Then cert = c : Exit For
        Next
        store.Close()
        If cert Is Nothing Then
            Console.WriteLine("No certificate with a key in CurrentUser\My: run setup.sh")
            Exit Sub
        End If

        Dim pkcs7 As String = ""
        Dim signed As Boolean = clsSign.Sign(text, cert, pkcs7)
        Console.WriteLine("Signed with " & cert.Subject & ": " & signed)
        Console.WriteLine(pkcs7)
        Dim verified As Boolean = signed AndAlso clsSign.Verify_Sign(text, pkcs7)
        Console.WriteLine("Verify_Sign: " & verified)

        Dim envelope As String = ""
        Call New clsSign().SignCongKyPhanTan(text, cert, envelope)
        Console.WriteLine(envelope)

        clsSign.MsgBox("Ký " & If(verified, "thành công", "không thành công") & ": " & text)
    End Sub
End Module
