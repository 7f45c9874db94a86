' Builds fixed-width EDI text fields, each ending in CRLF. EDI_Create_Field pads or cuts the value
' by type: an by character count and left-aligned; v by UTF-8 byte count against FieldLen*3 and
' left-aligned; n with trailing decimal zeros removed, then right-aligned; d right-aligned and
' never cut. LengField supplies the byte counts for v, and format_EDI_Number with
' format_EDI_Number2 supply the trimmed numbers for n.
Imports System.Text

Module mdEDI_Function
    Public Enum EDI_Type
        an = 1
        n = 2
        v = 3
        d = 4
    End Enum
    Public Function EDI_Create_Field(ByVal FieldValue As String, ByVal FieldLen As Long, ByVal FieldType As EDI_Type) As String
        Dim Output As String = ""

        Dim NumberTemp As String
        If (FieldType = EDI_Type.an) Then
            ' For example, "AB" with FieldLen 5 gives "AB   ", and "ABCDEFG" gives "ABCDE".
            If Len(FieldValue) < FieldLen Then
                Output = String.Format("{0,-" & CStr(FieldLen) & "}", FieldValue)
            ElseIf Len(FieldValue) = FieldLen Then
                Output = FieldValue
            Else ' Neu do dai ky tu > so ky tu qui dinh => Cat bot do dai ky tu so voi qui dinh
                Output = FieldValue.Substring(0, FieldLen)
            End If
        ElseIf FieldType = EDI_Type.v Then
            ' The pad width is the character length plus the missing bytes, so that spaces bring
            ' the byte total to FieldLen*3. For "Hà" (3 bytes) with FieldLen 2, the width is 2+3 =
            ' 5, giving "Hà   " at 6 bytes.
            If LengField(FieldValue) < (FieldLen * 3) Then
                Output = String.Format("{0,-" & CStr(FieldValue.Length + ((FieldLen * 3) - LengField(FieldValue))) & "}", FieldValue)
            ElseIf LengField(FieldValue) = (FieldLen * 3) Then
                Output = FieldValue
            Else
                ' Cut to FieldLen * 3 characters, then further while multi-byte characters pass FieldLen * 3 bytes.
                Output = FieldValue.Substring(0, Math.Min(FieldValue.Length, FieldLen * 3))
                Do While LengField(Output) > (FieldLen * 3)
                    Output = Output.Substring(0, Output.Length - 1)
                Loop
            End If
        ElseIf FieldType = EDI_Type.n Then
            ' "12.500" becomes "12.5", and with FieldLen 6 it is right-aligned to "  12.5".
            NumberTemp = format_EDI_Number(FieldValue)
            If Len(NumberTemp) <= FieldLen Then
                Output = String.Format("{0," & CStr(FieldLen) & "}", NumberTemp)
            ElseIf Len(NumberTemp) = FieldLen Then
                Output = NumberTemp
            Else
                ' Keeps the leftmost FieldLen characters, so "123456.78" with FieldLen 5 becomes
                ' "12345".
                NumberTemp = NumberTemp.Substring(0, FieldLen)
                Output = String.Format("{0," & CStr(FieldLen) & "}", NumberTemp)
            End If

        ElseIf FieldType = EDI_Type.d Then
            ' Dates are right-aligned only, so a value longer than FieldLen passes through at full
            ' length.
            Output = String.Format("{0," & CStr(FieldLen) & "}", FieldValue)

        End If

        Output = Output & vbCrLf

        Return Output
    End Function
    Public Function LengField(ByVal fieldValue As String) As Long
        Return Encoding.UTF8.GetByteCount(fieldValue)
    End Function
    Public Function format_EDI_Number(ByVal myValue As String) As String
        ' Trims only when a dot appears after the first character, so ".50" and "100" are returned
        ' unchanged.
        If myValue.IndexOf(".") > 0 Then
            Return (format_EDI_Number2(myValue))
        Else
            Return myValue
        End If

    End Function

    Public Function format_EDI_Number2(ByVal value As String)
        Dim flg As Boolean = False
        Dim TextOut As String
        Dim Letter As String
        TextOut = value

        If TextOut.IndexOf(".") > 0 Then
            ' neu co
            While Not flg
                Letter = Right(TextOut, 1)

                If Letter = "0" Then
                    TextOut = Left(TextOut, Len(TextOut) - Len(Letter))
                    flg = False
                Else
                    flg = True
                End If
            End While
            Letter = Right(TextOut, 1)
            If Letter = "." Then
                TextOut = Left(TextOut, Len(TextOut) - Len(Letter))
            End If
        End If
        Return TextOut

    End Function

End Module
