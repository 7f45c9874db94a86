Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' GarbeVik as the gateway calls it, with the test certificates that setup puts into CurrentUser\My.
''' </summary>
Public Class clsSignTests

    ''' <summary>
    ''' Returns the first certificate in CurrentUser\My that has a private key, so every test signs
    ''' with the same key; the Finally closes the store even when Return leaves from inside the
    ''' loop.
    ''' </summary>
    Private Shared Function StoreCertificate() As X509Certificate2
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)
        Try
            For Each cert As X509Certificate2 In store.Certificates
                If cert.HasPrivateKey Then Return cert
            Next
        Finally
            store.Close()
        End Try
        ' Reached only when no certificate in the store has a key.
        Throw New InvalidOperationException("no certificate with a key in CurrentUser\My: run setup.sh")
    End Function

    ''' <summary>
    ''' A detached PKCS#7 over "HEADER|DETAILS|SUMMARY", made with openssl by a self-made certificate
    ''' that is in no trusted store.
    ''' </summary>
    Private Const SelfMadeSignature As String =
        "MIIDnAYJKoZIhvcNAQcCoIIDjTCCA4kCAQExDTALBglghkgBZQMEAgEwCwYJKoZIhvcNAQcBoIICYjCCAl4wggHHoAMCAQICFBQu" &
        "ekQjOBdjDGJJanl5RAoefBw8MA0GCSqGSIb3DQEBCwUAMEExEjAQBgNVBAMMCVNlbGYgTWFkZTEeMBwGCgmSJomT8ixkAQEMDk1T" &
        "VDowMTAxMjM0NTY3MQswCQYDVQQGEwJWTjAeFw0yNjEyMTUyMDU1NTRaFw0zNjEyMTIyMDU1NTRaMEExEjAQBgNVBAMMCVNlbGYg" &
        "TWFkZTEeMBwGCgmSJomT8ixkAQEMDk1TVDowMTAxMjM0NTY3MQswCQYDVQQGEwJWTjCBnzANBgkqhkiG9w0BAQEFAAOBjQAwgYkC" &
        "gYEAx0ARY9p5ZXe8S2jQk4JQstjaJPNHu37R1VzgLk98yiML8plRe/WSvH0pDa9R5q/ToNdrk7PQCJr+XDYcAI23PWsuYpMLZuVb" &
        "5MH9kKJCwNNLjWpwFRqI4YEzFXgOhT9J2KPzI0YyLTuxF8e1Bh4EH6k0SzBJklduNywa87vgTPUCAwEAAaNTMFEwHQYDVR0OBBYE" &
        "FHpoQguSQYwO9yAsRKAgn6uvRrk2MB8GA1UdIwQYMBaAFHpoQguSQYwO9yAsRKAgn6uvRrk2MA8GA1UdEwEB/wQFMAMBAf8wDQYJ" &
        "KoZIhvcNAQELBQADgYEAmxzjf627sdoRo9ZQDiBGTfAzkx9w0lW3bBinyFDg4I4oS56/eufpxq0QB7lHvsuk9lqiJVLOVloKFp0I" &
        "wHcZewVDIJ2DfUX1/ekP+Na3gRQY5h81oGYZWOvCuz2Dq3hoUMNAAzXKETCkyzV0kCX2lNc/72h5kzzl1MHOO0U+aioxggEAMIH9" &
        "AgEBMFkwQTESMBAGA1UEAwwJU2VsZiBNYWRlMR4wHAYKCZImiZPyLGQBAQwOTVNUOjAxMDEyMzQ1NjcxCzAJBgNVBAYTAlZOAhQU" &
        "LnpEIzgXYwxiSWp5eUQKHnwcPDALBglghkgBZQMEAgEwDQYJKoZIhvcNAQEBBQAEgYCc2mHFYGYilI70oM4TWJBJ9L8XmM5mzCJa" &
        "z7MzJxEXARQkIGTCtDHT3JosbI8inJuWKgyA287ErEHXJODHuX5jKmWRvdXfP/Sbjhb2uDGXX8UNRcdmdfnada+2VQ0tWzuo59XO" &
        "YtU3EmSyt8y3t0DWREfO5IgUoMTGGRYIszzAEg=="

    <Fact>
    Public Sub Sign_GivesAPkcs7ThatVerifiesOnlyForTheSameText()
        Dim signed As String = ""
        ' Sign reports success through its Boolean and hands the Base64 PKCS#7 back in its ByRef
        ' argument.
        Assert.True(clsSign.Sign("HEADER|DETAILS|SUMMARY", StoreCertificate(), signed))

        Assert.True(clsSign.Verify_Sign("HEADER|DETAILS|SUMMARY", signed))
        ' A single changed character must fail, so the signature covers the exact text.
        Assert.False(clsSign.Verify_Sign("HEADER|DETAILS|SUMMARX", signed))
        ' The text matches, but the signer's certificate is in no trusted store, so the test
        ' expects Verify_Sign to refuse it.
        Assert.False(clsSign.Verify_Sign("HEADER|DETAILS|SUMMARY", SelfMadeSignature))
        ' The Base64 output is expected in lines of at most 76 characters, separated by CrLf.
        For Each line As String In signed.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Assert.True(line.Length <= 76)
        Next
    End Sub

    <Fact>
    Public Sub Sign_RefusesNoCertificateAndACertificateWhoseKeyIsNotInTheStore()
        Dim signed As String = ""
        Assert.False(clsSign.Sign("EDI", Nothing, signed))
        ' With no certificate, Sign fails without throwing and puts this message into the output
        ' argument.
        Assert.Equal("Không có file cert", signed)

        ' The same certificate under another serial number: the store holds no key for it.
        Dim raw() As Byte = StoreCertificate().RawData
        ' GetSerialNumber gives the bytes least significant first, so they are reversed to match
        ' their order inside RawData.
        Dim serial() As Byte = StoreCertificate().GetSerialNumber()
        Array.Reverse(serial)
        Dim at As Integer = 0
        ' Scans RawData for the serial's first occurrence.
        While Not raw.Skip(at).Take(serial.Length).SequenceEqual(serial)
            at += 1
        End While
        ' Flipping the low bit of the serial's last byte gives a certificate that matches nothing
        ' in the store.
        raw(at + serial.Length - 1) = raw(at + serial.Length - 1) Xor CByte(1)
        Dim log As String = Path.Combine(Environment.CurrentDirectory, "GARBEVIKLOG.txt")
        ' The log is deleted first so the next assertion can only see an entry written by this
        ' call.
        File.Delete(log)

        Assert.False(clsSign.Sign("EDI", New X509Certificate2(raw), signed))
        ' A failed Sign is expected to append an entry with this title to GARBEVIKLOG.txt in the
        ' current directory.
        Assert.Contains("#Title: Sign_PKCS7", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub SignCongKyPhanTan_WrapsTheTextAndItsSignatureInTheBoundary()
        Dim envelope As String = ""
        ' With an explicit boundary, the envelope is fully predictable apart from the signature
        ' itself.
        Assert.True(New clsSign().SignCongKyPhanTan("HEADER|DETAILS", StoreCertificate(), envelope, "b0undary"))

        Dim head As String = "--b0undary" & vbCrLf & "HEADER|DETAILS" & vbCrLf & "--b0undary" & vbCrLf &
            "Content-Type: application/x-pkcs7-signature; name=""smime.p7s""" & vbCrLf &
            "Content-Transfer-Encoding: base64" & vbCrLf &
            "Content-Disposition: attachment; filename=""smime.p7s""" & vbCrLf & vbCrLf
        Dim tail As String = vbCrLf & "--b0undary--" & vbCrLf & vbCrLf
        Assert.StartsWith(head, envelope)
        Assert.EndsWith(tail, envelope)
        ' The PKCS#7 is whatever lies between the fixed head and tail, and it must verify on its
        ' own.
        Dim pkcs7 As String = envelope.Substring(head.Length, envelope.Length - head.Length - tail.Length)
        Assert.True(clsSign.Verify_Sign("HEADER|DETAILS", pkcs7))
        ' Wrapping the same signature with clsEDI_Parent must give the identical string, so
        ' SignCongKyPhanTan is Sign followed by EDI_Envelop_Sign.
        Assert.Equal(envelope, New clsEDI_Parent().EDI_Envelop_Sign("HEADER|DETAILS", pkcs7, "b0undary"))

        Assert.True(New clsSign().SignCongKyPhanTan("HEADER|DETAILS", StoreCertificate(), envelope))
        ' Without a boundary, one is generated as four dashes and 32 lowercase hex digits, which
        ' gives the 36 characters checked next.
        Dim boundary As String = Regex.Match(envelope, "^--(----[0-9a-f]{32})\r\n").Groups(1).Value
        Assert.Equal(36, boundary.Length)
        Assert.EndsWith(vbCrLf & "--" & boundary & "--" & vbCrLf & vbCrLf, envelope)
    End Sub

    <Fact>
    Public Sub EDI_Create_Field_PadsCutsAndAlignsByType()
        ' Type an is padded with spaces or cut on the right to the width, and every field ends in
        ' CrLf.
        Assert.Equal("ab   " & vbCrLf, EDI_Create_Field("ab", 5, EDI_Type.an))
        Assert.Equal("abc" & vbCrLf, EDI_Create_Field("abcdef", 3, EDI_Type.an))
        ' Type v allows three UTF-8 bytes per position: "Hà" takes 3 bytes, and 12 spaces fill the
        ' 15 bytes that width 5 allows.
        Assert.Equal("Hà" & New String(" "c, 12) & vbCrLf, EDI_Create_Field("Hà", 5, EDI_Type.v))
        Assert.Equal("ABCDEFGHI" & vbCrLf, EDI_Create_Field("ABCDEFGHIJ", 3, EDI_Type.v))
        ' Width 3 allows 9 bytes, and each of these letters takes 2; "ĐàĐà" uses 8, and a fifth
        ' letter would make 10, so it is cut there.
        Assert.Equal("ĐàĐà" & vbCrLf, EDI_Create_Field("ĐàĐàĐà", 3, EDI_Type.v))
        ' Type n drops trailing zeros and the decimal point, then right-aligns: "100.00" becomes
        ' "100", padded to 6.
        Assert.Equal("   100" & vbCrLf, EDI_Create_Field("100.00", 6, EDI_Type.n))
        Assert.Equal("   1.5" & vbCrLf, EDI_Create_Field("1.50", 6, EDI_Type.n))
        Assert.Equal("1234" & vbCrLf, EDI_Create_Field("1234567", 4, EDI_Type.n))
        Assert.Equal("  20261215" & vbCrLf, EDI_Create_Field("20261215", 10, EDI_Type.d))
        ' Type d is right-aligned but never cut when the date is longer than the width.
        Assert.Equal("20261215" & vbCrLf, EDI_Create_Field("20261215", 4, EDI_Type.d))
    End Sub

    <Fact>
    Public Sub ChuanChuKyVNACCS_BreaksTheSignatureInto76CharacterLines()
        Dim lines() As String = ChuanChuKyVNACCS(New String("A"c, 200)).Split(New String() {vbCrLf}, StringSplitOptions.None)

        ' 200 characters become 76 + 76 + 48, and the closing CrLf leaves an empty last element.
        Assert.Equal(New Integer() {76, 76, 48, 0}, lines.Select(Function(l) l.Length).ToArray())
        ' Empty input still gives a lone CrLf.
        Assert.Equal(vbCrLf, ChuanChuKyVNACCS(""))
    End Sub

    ''' <summary>
    ''' Shows the box and clicks one of its buttons from another thread, as a user would, once it
    ''' has checked that the whole button lies in the box's client area. The message is short, as the
    ''' box widens itself to fit its buttons only for messages of up to 15 characters.
    ''' </summary>
    Private Shared Function Answer(style As Long, button As String) As Long
        Dim inside As Boolean
        ' MsgBox blocks this thread until it is closed, so only another thread can click.
        Dim clicker As New Thread(
            Sub()
                ' Clicks once the box is on screen with the button showing.
                Dim box As Form = Nothing
                Dim target As Button = Nothing
                Do
                    Thread.Sleep(100)
                    ' Polls every 100 ms until a frmMsgBox is open and the named button, searched
                    ' through nested controls, is visible.
                    box = Application.OpenForms.OfType(Of frmMsgBox)().FirstOrDefault()
                    If box IsNot Nothing Then target = CType(box.Controls.Find(button, True)(0), Button)
                Loop Until target IsNot Nothing AndAlso CBool(box.Invoke(New Func(Of Boolean)(Function() target.Visible)))
                inside = CBool(box.Invoke(New Func(Of Boolean)(
                    Function() box.ClientRectangle.Contains(box.RectangleToClient(target.RectangleToScreen(target.ClientRectangle))))))
                box.Invoke(New Action(AddressOf target.PerformClick))
            End Sub)
        clicker.Start()
        Answer = clsSign.MsgBox("Ký tờ khai?", style)
        ' Join makes sure inside has been written before the assertion reads it.
        clicker.Join()
        Assert.True(inside, button & " lies outside the box's client area")
    End Function

    <Fact>
    Public Sub MsgBox_AnswersTheButtonThatIsClicked()
        Assert.Equal(CLng(DialogResult.OK), Answer(0, "cmdOK"))
        ' For style 4 the expected answer is DialogResult.No once cmdNo is clicked, given as a
        ' Long.
        Assert.Equal(CLng(DialogResult.No), Answer(4, "cmdNo"))
        Assert.Equal(CLng(DialogResult.Cancel), Answer(3, "cmdCancel"))
    End Sub
End Class
