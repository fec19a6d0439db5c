''' <summary>
''' Shows and controls the small PGFLASH progress window: initialization fills the title and first
''' list line from PGFLASHfilename, messages are added to the list elsewhere, Copy collects the list
''' for the clipboard, and Cancel or closing only hides the window after Cancel calls PGFLASHfinish.
''' </summary>
Public Class FrmPGFLASH
    Public Sub FrmPGFLASHinitialize()
        LstPGFLASH.Items.Clear()
        ' Both branches set the same title; only the first list line differs, with PGFLASHVERIFY
        ' when PGFLASHwithcontrol is set.
        If PGFLASHwithcontrol Then
            LstPGFLASH.Items.Add("PGFLASHVERIFY " & PGFLASHfilename)
            Me.Text = "PGFLASH " & FrmFileOpen.SplitFilename(PGFLASHfilename)
        Else
            LstPGFLASH.Items.Add("PGFLASH " & PGFLASHfilename)
            Me.Text = "PGFLASH " & FrmFileOpen.SplitFilename(PGFLASHfilename)
        End If
        Me.cmdCancel.Text = "CANCEL"

    End Sub

    Private Sub FrmPGFLASH_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        FrmPGFLASHinitialize()
        ' A saved position is applied only when both coordinates are positive.
        If PopupX > 0 And PopupY > 0 Then Me.Location = New Point(PopupX, PopupY)
        ' Setting TopMost on then off brings the window to the front without keeping it above
        ' other windows.
        Me.TopMost = True
        Me.TopMost = False
    End Sub

    Private Sub cmdCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCopy.Click
        Dim item As String
        Dim fileitem As String
        fileitem = ""
        ' Each line gets a trailing CRLF, including the last; the text is left in
        ' ClipboardTextPending.
        For Each item In LstPGFLASH.Items
            fileitem &= item & vbCrLf
        Next
        ClipboardTextPending = fileitem
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' go ahead and send PGFLASHFINISH which cancels what is going on
        PGFLASHfinish()
        Me.Hide()
    End Sub

    Private Sub FrmPGFLASH_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Me.Hide()
    End Sub

End Class
