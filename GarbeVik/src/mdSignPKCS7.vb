Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Pkcs
Imports System.Text

Module mdSignPKCS7
    Public myApp As New clsMyAppParent

    ''' <summary>
    ''' Returns True only if the Base64 PKCS#7 is a valid detached signature over the UTF-8 bytes of
    ''' strData by a certificate that chains to a trusted root. Decode sits outside the Try, so bad
    ''' Base64 or malformed data throws instead of returning False.
    ''' </summary>
    Public Function Verify_Sign_PKCS7(ByVal strData As String, ByVal PKCS7_Base64 As String) As Boolean
        Dim byte_strData() As Byte = System.Text.Encoding.UTF8.GetBytes(strData)
        Dim byte_PKCS7() As Byte = Convert.FromBase64String(PKCS7_Base64)

        Dim objContent As New System.Security.Cryptography.Pkcs.ContentInfo(byte_strData)
        Dim SignPKCS7 As New System.Security.Cryptography.Pkcs.SignedCms(objContent, True)

        ' Goi ham de giai ma chu ky
        SignPKCS7.Decode(byte_PKCS7)

        Try
            ' Validate chu ky, and the signer's certificate chain and trust
            SignPKCS7.CheckSignature(False)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only the serial number of the passed certificate is used. Signing uses the first
    ''' CurrentUser\My certificate with that serial. On success it returns True with the wrapped
    ''' Base64 signature in strDataOut. On failure it returns False with the message in strDataOut.
    ''' </summary>
    Public Function Sign_PKCS7(ByVal strData As String, ByVal Certificate As X509Certificate2, ByRef strDataOut As String) As Boolean
        Dim strSignature As String
        Dim selectedSignature As Byte()
        Try
            If Certificate Is Nothing Then
                Sign_PKCS7 = False
                strDataOut = "Không có file cert"
                Exit Function
            Else
                Certificate = mdSignPKCS7.FindCertificate(StoreLocation.CurrentUser,
                                 StoreName.My,
                                 X509FindType.FindBySerialNumber, Certificate.SerialNumber)

            End If
            ' Create the content object that is signed.
            Dim strData_Encoding() As Byte = System.Text.Encoding.UTF8.GetBytes(strData)
            Dim Content As New ContentInfo(strData_Encoding)

            ' Create the signed CMS with detached signature.
            Dim selectedSignedCms As New SignedCms(Content, True)

            ' Create the CmsSigner for the selected certificate.
            Dim selectedSigner As New CmsSigner(Certificate)
            ' Puts the signer's chain certificates into the encoded signature.
            selectedSigner.IncludeOption = X509IncludeOption.WholeChain

            ' Generate the signature.
            selectedSignedCms.ComputeSignature(selectedSigner, False)

            ' Encode the bytes and return a string representation.
            selectedSignature = selectedSignedCms.Encode()
            strSignature = Convert.ToBase64String(selectedSignature)
            selectedSignedCms = Nothing
            selectedSigner = Nothing
            Content = Nothing
            Sign_PKCS7 = True
            strDataOut = ChuanChuKyVNACCS(strSignature)
        Catch ex As Exception
            Certificate = Nothing
            mdErrorLog.WriteToErrorLog(ex.Message, ex.StackTrace, "Sign_PKCS7")
            Sign_PKCS7 = False
            strDataOut = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' validOnly is False, so expired or untrusted certificates also match. Returns the first match
    ''' or Nothing, and the store is closed even on exceptions.
    ''' </summary>
    Public Function FindCertificate(ByVal location As StoreLocation,
                               ByVal name As StoreName,
                               ByVal findType As X509FindType,
                               ByVal findValue As String) As X509Certificate2

        Dim store As New X509Store(name, location)

        Try
            store.Open(OpenFlags.ReadOnly)

            Dim certificates As X509Certificate2Collection =
                store.Certificates.Find(findType, findValue, False)

            If certificates.Count > 0 Then
                Return certificates(0)
            Else
                Return Nothing
            End If
        Finally
            store.Close()
        End Try
    End Function
    ''' <summary>
    ''' Breaks the signature into 76-character lines, each ending with CRLF. 200 characters give
    ''' lines of 76, 76 and 48. Empty input gives a single CRLF.
    ''' </summary>
    Function ChuanChuKyVNACCS(ByVal strSign As String) As String
        Dim strSign_VNACCS As String = ""
        Dim i As Integer = 0
        While i + 76 < Len(strSign)
            strSign_VNACCS = strSign_VNACCS & strSign.Substring(i, 76) & vbCrLf
            i += 76
        End While
        strSign_VNACCS = strSign_VNACCS & strSign.Substring(i, Len(strSign) - i) & vbCrLf
        Return strSign_VNACCS
    End Function
End Module
