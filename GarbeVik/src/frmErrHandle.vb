''' <summary>
''' Builds a readable error report in a text box when the form loads: the title, an optional extra
''' message, the exception message and its stack trace, each part separated by a rule line. Callers
''' set ex, and optionally title and msgError, before showing the form; msgError is cleared when the
''' form closes.
''' </summary>
Public Class frmErrHandle

    Public ex As Exception
    Public msgError As String
    Public title As String

    Private Sub C1Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub


    Private Sub frmErrHandle_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Clearing msgError on close keeps a reused instance from showing the previous extra
        ' message unless a new one is set.
        msgError = ""
    End Sub

    Private Sub frmErrHandle_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' With no exception set, the text box keeps its design-time text, even if title or
        ' msgError were assigned.
        If Not ex Is Nothing Then
            Me.txtErrorDescription.Text = ""
            Me.txtErrorDescription.Text = title & vbNewLine & "===================================================" & vbNewLine
            If Not msgError = "" Then
                Me.txtErrorDescription.Text = Me.txtErrorDescription.Text & msgError & vbNewLine & "===================================================" & vbNewLine
            End If
            Me.txtErrorDescription.Text = Me.txtErrorDescription.Text & ex.Message
            Me.txtErrorDescription.Text = Me.txtErrorDescription.Text & vbNewLine & "===================================================" & vbNewLine
            Me.txtErrorDescription.Text = Me.txtErrorDescription.Text & ex.StackTrace
            ' Placing the caret at the start with nothing selected keeps the report unhighlighted
            ' and scrolled to the top.
            txtErrorDescription.Select(0, 0)

        End If

    End Sub

    Private Sub cmdDong_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDong.Click
        Me.Close()
    End Sub
    Private Sub cmdGuiLoi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGuiLoi.Click

    End Sub

End Class
