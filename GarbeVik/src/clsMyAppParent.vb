Imports System.Drawing.Text

''' <summary>
''' Font of the library's dialogs: CheckFont settles it once, from the fonts installed on the
''' machine, and SetFontTitleForm gives it to a form.
''' </summary>
Public Class clsMyAppParent
    Private fontForm As Font

    Public Sub CheckFont()
        If Not fontForm Is Nothing Then Exit Sub

        Dim FontName As String = ""
        Dim installed As New InstalledFontCollection
        ' Tahoma first, as on Windows; then fonts that carry Vietnamese on other machines.
        For Each name As String In New String() {"Tahoma", "Arial", "Liberation Sans", "DejaVu Sans"}
            For Each family As FontFamily In installed.Families
                If String.Compare(family.Name, name, True) = 0 Then
                    FontName = family.Name
                    Exit For
                End If
            Next
            If FontName <> "" Then Exit For
        Next
        If FontName = "" Then FontName = SystemFonts.DefaultFont.FontFamily.Name

        fontForm = New Font(FontName, 8.25!)
    End Sub

    ''' <param name="isTitleChange">the library always passes False: only the form's font is set</param>
    Public Sub SetFontTitleForm(ByVal frm As Form, ByVal isTitleChange As Boolean)
        frm.Font = fontForm
    End Sub
End Class
