' Shows a help log kept as a circular buffer of message numbers in AddrValue, and lets the user
' clear it. Load finds the zero slot that marks the end of the log, then reads forward with
' wraparound and lists the text for each number. Clear zeroes every slot, writing AddrValue
' directly when offline or otherwise raising the shared NeedToChange flags and waiting for another
' thread to lower them. It then calls Load again to refresh the list.
Imports System.Threading

Public Class FrmHELPLOG

    Public X As Integer = 0, Y As Integer = 0
    Private Sub FrmHELPLOG_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The caller sets X and Y before showing the form, and they apply only when both are
        ' positive.
        If X > 0 And Y > 0 Then Me.Location = New Point(X, Y)
        LstHelpLog.Items.Clear()
        If HELPLOGstartaddr = 0 Or HELPLOGactualsize = 0 Or Not HelpLogFetched Then
            LstHelpLog.Items.Add("NO LOGGED HELP")
        Else
            'find the empty slot that ends the log
            Dim k As Integer
            ' The loop stops before the first slot, so if none of the others is zero, k ends at
            ' the first slot.
            For k = HELPLOGstartaddr + HELPLOGactualsize - 1 To HELPLOGstartaddr + 1 Step -1
                If AddrValue(k) = 0 Then Exit For
            Next
            ' If every slot is in use, reading starts at the first slot.
            If AddrValue(k) <> 0 Then k = HELPLOGstartaddr - 1
            Dim j As Integer
            Dim LogIsEmpty As Integer = 1
            ' Example with start 100, size 4 and values 5,0,7,8: k is 101, so the list shows 7, 8,
            ' then wraps to 5 and stops at 101.
            For j = 0 To HELPLOGactualsize - 1
                k += 1
                If k = HELPLOGstartaddr + HELPLOGactualsize Then k = HELPLOGstartaddr
                Dim msgnum = AddrValue(k)
                If msgnum = 0 Or j > HELPLOGactualsize Then Exit For
                LogIsEmpty = 0
                Dim msg = GetAMessage(msgnum + 33024)
                ' The message is requested again while its text still starts with MSG#.
                While msg.StartsWith("MSG#")
                    msg = GetAMessage(msgnum + 33024)
                End While
                LstHelpLog.Items.Add(msg)
            Next
            If LogIsEmpty > 0 Then LstHelpLog.Items.Add("HELPLOG IS EMPTY")
            ' Setting TopMost and then clearing it brings the form to the front without keeping it
            ' on top.
            Me.TopMost = True
            Me.TopMost = False
        End If
    End Sub

    Private Sub cmdButtonOK_Click(sender As Object, e As EventArgs) Handles cmdButtonOK.Click
        Me.Close()
    End Sub

    Private Sub cmdButtonClear_Click(sender As Object, e As EventArgs) Handles cmdButtonClear.Click
        'clear all messages
        For k = HELPLOGstartaddr To HELPLOGstartaddr + HELPLOGactualsize - 1
            NeedToChangeValueAddr = k
            NeedToChangeValueLength = 1
            NeedToChangeValueValue = 0
            NeedToChangeValueHex = False

            If OFFLINEmode Then
                If NeedToChangeValueLength = 1 Then
                    AddrValue(NeedToChangeValueAddr) = NeedToChangeValueValue
                    AddrUpdated(NeedToChangeValueAddr) = True
                End If
            Else
                NeedToChangeAValue = True
                ' This waits until another thread lowers the flag, and it stops early if
                ' LoadHasFailed is set.
                While Volatile.Read(NeedToChangeAValue)
                    If Volatile.Read(LoadHasFailed) Then
                        NeedToChangeAValue = False
                        MsgBox("FAILURE CLEARING LOGGED HELP @" + k.ToString)
                        Exit Sub
                    End If
                End While
            End If
        Next
        'now refresh the display
        FrmHELPLOG_Load(sender, e)
    End Sub

    Private Sub HELPLOG_KeyDown(sender As Object, e As KeyEventArgs) Handles cmdButtonOK.KeyDown, LstHelpLog.KeyDown
        If (e.KeyCode = Keys.Escape) Then
            Me.Close()
        End If
    End Sub
End Class
