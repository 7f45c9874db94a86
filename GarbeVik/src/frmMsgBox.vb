' Shows a custom message box whose caller sets Message, StyleMessage, DefaultCommand and
' optionally maxLine before the form loads, then reads ResultMessage after it closes. On Load the
' form hides every button and icon, resizes the label, form and button panel from the longest line
' and the line count, shows the icon and buttons for the style, and centres itself. On Shown,
' SetDefaultCommand picks the button that Enter triggers and gives it focus. Each button click
' stores a DialogResult value in ResultMessage and closes the form.
Imports DialogResult = System.Windows.Forms.DialogResult
Imports System.Security.Cryptography

Public Class frmMsgBox
    Public Message As String = ""
    ''' <summary>
    ''' Holds the DialogResult value of the clicked button, and stays 0 if the form closes without a
    ''' button click.
    ''' </summary>
    Public ResultMessage As Long
    Public StyleMessage As Long
    Public DefaultCommand As Long
    ''' <summary>
    ''' Number of message lines the designed height fits; each line beyond it adds 13 pixels in
    ''' Load.
    ''' </summary>
    Public maxLine As Integer = 4

    Private Sub frmMsgBox_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated

    End Sub
    Private Sub frmMsgBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim MaxLeng As Long
        Dim i As Long, frmAppWidth As Long, frmAppHeight As Integer
        Dim arrMessage() As String
        ' Mono keeps the outer size when the designer sets ControlBox and FormBorderStyle after
        ' ClientSize, which cuts off the button row; the designed client area is set again here.
        ClientSize = New System.Drawing.Size(306, 94)
        'Fill parameters received in form frmMsgBox into the message box

        lblMsg.Text = Message

        'Hide all components
        cmdOK.Visible = False
        cmdYes.Visible = False
        cmdNo.Visible = False
        cmdCancel.Visible = False

        Pic_info.Visible = False
        Pic_Question.Visible = False

        'Get Max length (by line)
        arrMessage = Message.Split(vbNewLine)
        MaxLeng = 0
        For i = 0 To arrMessage.Length - 1 Step 1
            If MaxLeng < arrMessage(i).Length Then
                MaxLeng = arrMessage(i).Length
            End If
        Next

        ' For short messages the label, form and panel are halved, so a 320-pixel form becomes 160
        ' wide; the Yes/No and Yes/No/Cancel styles are then raised to 220 and 320 so their
        ' buttons still fit.
        If MaxLeng <= 15 Then
            'Chiều rộng nhỏ hơn
            lblMsg.Width = lblMsg.Width - lblMsg.Width / 2
            Width = Width - Width / 2
            Panel1.Width = Panel1.Width - Panel1.Width / 2
            'Fit to button
            If StyleMessage = vbYesNo Then
                If Width < 220 Then
                    Width = 220
                    Panel1.Width = 220
                End If
            End If
            If StyleMessage = vbYesNoCancel Then
                If Me.Width < 320 Then
                    Me.Width = 320
                    Panel1.Width = 320
                End If
            End If
        Else
            'Plus the extra length to display the message

            ' _____________Changing X-axis_____________
            frmAppWidth = (MaxLeng - 15) * 6

            lblMsg.Width = lblMsg.Width - lblMsg.Width / 2 + frmAppWidth
            Width = Width - Width / 2 + frmAppWidth
            Panel1.Width = Panel1.Width - Panel1.Width / 2 + frmAppWidth

        End If

        'Changing Y-axis (Depend on the line)

        If arrMessage.Length > maxLine Then
            ' With 7 lines and maxLine 4, 3*13 = 39 pixels are added to the form and label. The
            ' icons move down by Math.Round(19.5) = 20 to stay mid-text, and the panel moves down
            ' 39 to stay below it.
            frmAppHeight = (arrMessage.Length - maxLine) * 13
            Me.Height = Me.Height + frmAppHeight
            lblMsg.Height += frmAppHeight
            Pic_info.Location = New System.Drawing.Point(Pic_info.Location.X, Pic_info.Location.Y + Math.Round(frmAppHeight / 2))
            Pic_Question.Location = New System.Drawing.Point(Pic_Question.Location.X, Pic_Question.Location.Y + Math.Round(frmAppHeight / 2))
            Panel1.Location = New System.Drawing.Point(Panel1.Location.X, Panel1.Location.Y + frmAppHeight)
        End If

        'Display the buttons and the icons based on Style Message
        If StyleMessage = vbOKOnly Then
            Pic_info.Visible = True
            cmdOK.Visible = True
            ' Centres the single OK button in the panel.
            cmdOK.Left = (Panel1.Width - cmdOK.Width) / 2
        ElseIf StyleMessage = vbYesNo Then
            Pic_Question.Visible = True
            cmdYes.Visible = True
            cmdNo.Visible = True

            ' The pair is centred by its total button width, and No is placed 7 pixels to the
            ' right of Yes.
            cmdYes.Left = (Panel1.Width - cmdYes.Width * 2) / 2
            cmdNo.Left = cmdYes.Left + cmdYes.Width + 7

        ElseIf StyleMessage = vbYesNoCancel Then
            Pic_Question.Visible = True
            cmdYes.Visible = True
            cmdNo.Visible = True
            cmdCancel.Visible = True

            ' The three buttons are positioned the same way, each 7 pixels after the previous one.
            cmdYes.Left = (Panel1.Width - cmdYes.Width * 3) / 2
            cmdNo.Left = cmdYes.Left + cmdYes.Width + 7
            cmdCancel.Left = cmdNo.Left + cmdNo.Width + 7
        End If

        'Display msgbox at the center of screen
        Me.Left = (My.Computer.Screen.Bounds.Width - Me.Width) / 2
        Me.Top = (My.Computer.Screen.Bounds.Height - Me.Height) / 2

    End Sub
    ''' <summary>
    ''' Each click handler stores the matching DialogResult value before closing, because the caller
    ''' reads ResultMessage only after the form is gone.
    ''' </summary>
    Private Sub cmdYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdYes.Click
        ResultMessage = DialogResult.Yes
        Me.Close()
    End Sub
    Private Sub cmdNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNo.Click
        ResultMessage = DialogResult.No
        Me.Close()
    End Sub
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ResultMessage = DialogResult.Cancel
        Me.Close()
    End Sub
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ResultMessage = DialogResult.OK
        Me.Close()
    End Sub
    ''' <summary>
    ''' Sets AcceptButton so Enter triggers the chosen button. An unrecognised DefaultCommand falls
    ''' back to Yes, and a style other than the three handled sets no default.
    ''' </summary>
    Private Sub SetDefaultCommand()
        Select Case StyleMessage
            'OK Only
            Case vbOKOnly
                Me.AcceptButton = cmdOK
                cmdOK.Focus()

                'YesNo
            Case vbYesNo
                If DefaultCommand = vbDefaultButton1 Then
                    Me.AcceptButton = cmdYes
                    cmdYes.Focus()
                ElseIf DefaultCommand = vbDefaultButton2 Then
                    Me.AcceptButton = cmdNo
                    cmdNo.Focus()
                Else
                    Me.AcceptButton = cmdYes
                    cmdYes.Focus()
                End If

                'Yes No Cancel
            Case vbYesNoCancel
                If DefaultCommand = vbDefaultButton1 Then
                    Me.AcceptButton = cmdYes
                    cmdYes.Focus()
                ElseIf DefaultCommand = vbDefaultButton2 Then
                    Me.AcceptButton = cmdNo
                    cmdNo.Focus()
                ElseIf DefaultCommand = vbDefaultButton3 Then
                    Me.AcceptButton = cmdCancel
                    cmdCancel.Focus()
                Else
                    Me.AcceptButton = cmdYes
                    cmdYes.Focus()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs on Shown rather than Load because the buttons can take focus only once the form is
    ''' displayed.
    ''' </summary>
    Private Sub frmMsgBox_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        SetDefaultCommand()
    End Sub
End Class
