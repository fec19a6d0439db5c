''' <summary>
''' Shows Message in a dialog and offers three rate buttons only when PGTquickview reports QuickLog
''' support. The caller sets Message, X and Y before showing the form and reads ButtonChoice after
''' it closes. ButtonChoice holds the clicked button's caption, or is empty when the user declines.
''' </summary>
Public Class FrmQuickLog

    Public Message As String = ""
    Public X As Integer = 0
    Public Y As Integer = 0
    Public ButtonChoice As String = ""

    Private Sub FrmQuickLog_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' The position applies only when both coordinates are positive, so leaving either at 0
        ' keeps the default placement.
        If X > 0 And Y > 0 Then Me.Location = New Point(X, Y)

        'check if QuickLog is Supported
        If PGTquickview.QuickLogIsSupported Then
            txtMessageBox.Text = Message & vbCrLf & vbCrLf & "DO YOU WANT TO LOG THIS DATA?"
        Else
            txtMessageBox.Text = Message & vbCrLf & vbCrLf & "THIS CONTROLLER DOESN'T SUPPORT ELMEBEX QUICKLOG"
        End If

        'Show sample rate selection buttons based on QuickLog Support
        If PGTquickview.QuickLogIsSupported Then
            cmdButtonFast.Visible = True
            cmdButtonMedium.Visible = True
            cmdButtonSlow.Visible = True
        Else
            cmdButtonFast.Visible = False
            cmdButtonMedium.Visible = False
            cmdButtonSlow.Visible = False
        End If
        ButtonChoice = "" 'reset choice var
        ' Setting TopMost and then clearing it brings the form to the front once without pinning
        ' it there.
        Me.TopMost = True
        Me.TopMost = False
    End Sub

    Private Sub cmdButtonRate_Click(sender As Object, e As EventArgs) Handles cmdButtonFast.Click, cmdButtonMedium.Click, cmdButtonSlow.Click

        Dim clickedButton As Button = CType(sender, Button)
        ' Callers receive the caption itself, so renaming a button changes the value they get.
        ButtonChoice = clickedButton.Text
        Me.Close()
    End Sub

    Private Sub cmdButtonNo_Click(sender As Object, e As EventArgs) Handles cmdButtonNo.Click

        ButtonChoice = ""
        Me.Close()
    End Sub

    Private Sub cmdButton_KeyDown(sender As Object, e As KeyEventArgs) Handles cmdButtonFast.KeyDown, cmdButtonMedium.KeyDown, cmdButtonSlow.KeyDown, cmdButtonNo.KeyDown
        ' Escape on any button counts as declining.
        If e.KeyCode = Keys.Escape Then
            ButtonChoice = ""
            Me.Close()
        End If
    End Sub

End Class
