''' <summary>
''' Builds a signed multipart body. EDI_Envelop_Sign puts an opening boundary line before the EDI
''' text and appends a detached PKCS#7 signature part built by createMultiPart_PKCS7. That part is
''' assembled from header, blank-line, base64 and closing-boundary fields, each passed to
''' EDI_Create_Field with a length equal to its own text.
''' </summary>
Public Class clsEDI_Parent

    Public Function EDI_Envelop_Sign(ByVal strEDI As String, ByVal sign_PKCS7_Base64 As String, ByVal boundary_split As String) As String
        Dim strSignPart As String

        strSignPart = createMultiPart_PKCS7(sign_PKCS7_Base64, boundary_split)
        ' Two CRLFs separate the caller's EDI text from the opening boundary and from the
        ' signature part.
        EDI_Envelop_Sign = "--" & boundary_split & vbCrLf & strEDI & vbCrLf & strSignPart
        Exit Function

    End Function

    Public Function createMultiPart_PKCS7(ByVal strPKCS7_Base64 As String, ByVal Boundary_Split As String) As String
        Dim strEDI As String
        Dim strDisposition, strEncoding, strContentType As String

        strEDI = ""
        strContentType = "Content-Type: application/x-pkcs7-signature; name=""smime.p7s"""
        strEncoding = "Content-Transfer-Encoding: base64"
        strDisposition = "Content-Disposition: attachment; filename=""smime.p7s"""

        ' The extra 2 in the length covers the leading "--".
        strEDI = strEDI & EDI_Create_Field("--" & Boundary_Split, Len(Boundary_Split) + 2, EDI_Type.an)
        strEDI = strEDI & EDI_Create_Field(strContentType, Len(strContentType), EDI_Type.an)
        strEDI = strEDI & EDI_Create_Field(strEncoding, Len(strEncoding), EDI_Type.an)
        strEDI = strEDI & EDI_Create_Field(strDisposition, Len(strDisposition), EDI_Type.an)
        ' The blank line ends the part headers before the base64 body.
        strEDI = strEDI & EDI_Create_Field_Delimiter()
        strEDI = strEDI & EDI_Create_Field(strPKCS7_Base64, Len(strPKCS7_Base64), EDI_Type.an)
        ' The extra 4 counts both "--" markers, so boundary "abc" gives "--abc--" with length 7.
        strEDI = strEDI & EDI_Create_Field("--" & Boundary_Split & "--", Len(Boundary_Split) + 4, EDI_Type.an)
        strEDI = strEDI & EDI_Create_Field_Delimiter()

        createMultiPart_PKCS7 = strEDI

    End Function

    Function EDI_Create_Field_Delimiter()

        EDI_Create_Field_Delimiter = vbCrLf
    End Function

End Class
