Public Class clsSign

    ''' <summary>
    ''' edit
    ''' </summary>
    Public Shared Function Verify_Sign(ByVal strData As String, ByVal PKCS7_Base64 As String) As Boolean

        Return Verify_Sign_PKCS7(strData, PKCS7_Base64)

    End Function

    ''' <summary>
    ''' edit
    ''' </summary>
    ''' <param name="strDataOut">string base64 chuoi PKCS7 </param>
    Public Shared Function Sign(ByVal strData As String, ByVal Certificate As System.Security.Cryptography.X509Certificates.X509Certificate2, ByRef strDataOut As String) As Boolean

        Return Sign_PKCS7(strData, Certificate, strDataOut)

    End Function

    ''' <summary>
    ''' function dinh nghia lai messagebox cua vb; messagebox toiu uu hon
    ''' </summary>
    Public Shared Function MsgBox(ByVal Message As String, Optional ByVal StyleMessage As Long = vbOKOnly, Optional ByVal DefaultCommand As Long = vbDefaultButton1) As Long

        Dim frmMsg As New frmMsgBox
        frmMsg.Message = Message
        frmMsg.StyleMessage = StyleMessage
        frmMsg.DefaultCommand = DefaultCommand

        ' SetTitleFont runs before ShowDialog because the modal call blocks until the box closes.
        SetTitleFont(frmMsg, False)

        frmMsg.ShowDialog()

        ' ResultMessage is read only after the modal dialog has closed; a modal form is not
        ' disposed when it closes, so it is disposed here.
        MsgBox = frmMsg.ResultMessage
        frmMsg.Dispose()

    End Function

    ''' <summary>
    ''' function SetTitleFont
    ''' </summary>
    ''' <param name="frm">form thay doi gia tri font cua tieu de form</param>
    Public Shared Sub SetTitleFont(ByVal frm As Form, Optional ByVal isTitleChange As Boolean = False)

        myApp.CheckFont()
        myApp.SetFontTitleForm(frm, False)

    End Sub

    ''' <summary>
    ''' dung de ky cong ky, bo sung them doan ma EDI Envelope
    ''' </summary>
    ''' <param name="strData">chuoi du lieu EDI</param>
    ''' <param name="Certificate">ky so cua merchant trong he thong trang tai EDI</param>
    ''' <param name="strDataOut">ket qua tra ve: chuoi PKCS7</param>
    ''' <param name="boundary">chuoi EDI Enveling (co the bo trong dung default)</param>
    Public Function SignCongKyPhanTan(ByVal strData As String, ByVal Certificate As System.Security.Cryptography.X509Certificates.X509Certificate2, ByRef strDataOut As String, Optional ByVal boundary As String = "") As Boolean

        Dim boundary_split As String = ""
        If boundary = "" Then
            ' Default boundary is four dashes plus the GUID's 32 hex digits in lower case: 36
            ' characters, new on every call.
            boundary_split = "----" & CreateMessageID().ToLower.Replace("-", "")
        Else
            boundary_split = boundary
        End If

        Dim ret As Boolean
        ' Signing runs first because the envelope below takes the base64 PKCS#7 left in
        ' strDataOut.
        ret = Sign_PKCS7(strData, Certificate, strDataOut)  'ky cua day dc de la strDataOut

        ' strDataOut is replaced by the envelope whatever ret is, so callers must check the return
        ' value.
        strDataOut = EDI_Envelop_Sign(strData, strDataOut, boundary_split)

        Return ret
    End Function

    ''' <param name="strEDI">chuoi EDI: HEADER,DETAILS,SUMMARY</param>
    ''' <param name="sign_PKCS7_Base64">chuoi PKCS7</param>
    ''' <param name="boundary_split">chuoi boundary dung de Envelop EDI va signPKCS7</param>
    Function EDI_Envelop_Sign(ByVal strEDI As String, ByVal sign_PKCS7_Base64 As String, ByVal boundary_split As String) As String
        Dim multiPartSign As String = createMultiPart_PKCS7(sign_PKCS7_Base64, boundary_split)

        ' Layout is the opening boundary, then the EDI text, then the signature part, which ends
        ' with the closing boundary.
        Return "--" + boundary_split + vbNewLine + _
                     strEDI + vbNewLine + _
                    multiPartSign
    End Function

    Function createMultiPart_PKCS7(ByVal strPKCS7_Base64 As String, ByVal Boundary_Split As String) As String
        Dim str1 As String = ""

        Dim str_ContentType, str_ContentTransfer, str_ContentDisposition As String
        ' smime.p7s and application/x-pkcs7-signature are the usual S/MIME labels for a signature
        ' part.
        str_ContentType = "Content-Type: application/x-pkcs7-signature; name=""smime.p7s"""
        str_ContentTransfer = "Content-Transfer-Encoding: base64"
        str_ContentDisposition = "Content-Disposition: attachment; filename=""smime.p7s"""

        ' Length covers the two leading dashes, so a 36-character boundary gives 38.
        str1 = str1 + EDI_Create_Field("--" & Boundary_Split, Len(Boundary_Split) + 2, EDI_Type.an) 'len dung de xuong dong vi z=13, t=10
        str1 = str1 + EDI_Create_Field(str_ContentType, Len(str_ContentType), EDI_Type.an)
        str1 = str1 + EDI_Create_Field(str_ContentTransfer, Len(str_ContentTransfer), EDI_Type.an)
        str1 = str1 + EDI_Create_Field(str_ContentDisposition, Len(str_ContentDisposition), EDI_Type.an)
        ' An extra CRLF follows the header fields, before the base64 body.
        str1 = str1 & EDI_Create_Field_Delimiter()

        str1 = str1 + EDI_Create_Field(strPKCS7_Base64, Len(strPKCS7_Base64), EDI_Type.an)

        ' The closing marker has dashes on both sides, so 36 + 4 = 40.
        str1 = str1 + EDI_Create_Field("--" & Boundary_Split & "--", Len(Boundary_Split) + 4, EDI_Type.an) 'len dung de xuong dong vi z=13, t=10
        str1 = str1 & EDI_Create_Field_Delimiter()

        Return str1
    End Function

    ''' <summary>
    ''' binh thuong duoc dinh dang la "\r\n"
    ''' </summary>
    Function EDI_Create_Field_Delimiter()

        Return vbCrLf

    End Function

    ''' <summary>
    ''' chuoi create GUID base64
    ''' </summary>
    Function CreateMessageID() As String

        Return CreateGUID()

    End Function

    Function CreateGUID() As String

        Dim strTempID As String = ""
        Do While strTempID = ""
            ' Guid.ToString never returns an empty string, so the loop body runs once.
            strTempID = System.Guid.NewGuid.ToString.ToUpper
        Loop

        Return strTempID
    End Function

End Class
