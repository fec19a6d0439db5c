' Lets the user pick one of several connected devices, or COM ports, from a column of buttons. On
' load it shows one button per entry counted by EZcalComms.EZCALMAXindex, labelled with a path
' name in PGTCOMMSMODE or a USB version otherwise. The buttons come from the shared array in
' ModuleChooseButtons. A click stores that button's number in EZcalComms.EZCALMAXselected, and
' Escape closes the form.
Imports System.Threading   'for threading

Public Class FrmEZCALMAXchoose
    Private Sub FrmEZCALMAXchoose_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If PGTCOMMSMODE Then
            Text = "CHOOSE COM PORT"
        Else
            Text = "CHOOSE EZCAL MAX"
        End If
        ' Starting from a fixed base keeps the size from growing on repeated loads; with 3 entries
        ' the form ends at 65 + 3 × 40 = 185.
        Height = 65      'reset form height each time form is activated
        ' The count is 1-based but the arrays are 0-based, hence i - 1; a count of 0 shows no
        ' buttons.
        For i As Integer = 1 To EZcalComms.EZCALMAXindex
            If PGTCOMMSMODE Then
                EZCALMAXbuttons(i - 1).Text = EZcalComms.EZCALMAXpathname(i - 1)
            Else
                EZCALMAXbuttons(i - 1).Text = EZcalComms.EZCALMAXusbversion(i - 1).ToString
            End If
            EZCALMAXbuttons(i - 1).Visible = True     'show button
            Height = Height + 40      'increase form size as buttons are displayed
        Next
        ' Setting and clearing TopMost raises the form without leaving it pinned above other
        ' windows.
        TopMost = True          'attempt to bring form to top
        TopMost = False
    End Sub

    Private Sub ChooseButton1_Click(sender As Object, e As EventArgs) Handles ChooseButton1.Click
        ButtonClick(1)
    End Sub

    Private Sub ChooseButton2_Click(sender As Object, e As EventArgs) Handles ChooseButton2.Click
        ButtonClick(2)
    End Sub
    Private Sub ChooseButton3_Click(sender As Object, e As EventArgs) Handles ChooseButton3.Click
        ButtonClick(3)
    End Sub
    Private Sub ChooseButton4_Click(sender As Object, e As EventArgs) Handles ChooseButton4.Click
        ButtonClick(4)
    End Sub
    Private Sub ChooseButton5_Click(sender As Object, e As EventArgs) Handles ChooseButton5.Click
        ButtonClick(5)
    End Sub
    Private Sub ChooseButton6_Click(sender As Object, e As EventArgs) Handles ChooseButton6.Click
        ButtonClick(6)
    End Sub

    Private Sub ChooseButton7_Click(sender As Object, e As EventArgs) Handles ChooseButton7.Click
        ButtonClick(7)
    End Sub

    Private Sub ChooseButton8_Click(sender As Object, e As EventArgs) Handles ChooseButton8.Click
        ButtonClick(8)
    End Sub

    Private Sub ChooseButton9_Click(sender As Object, e As EventArgs) Handles ChooseButton9.Click
        ButtonClick(9)
    End Sub

    ''' <summary>
    ''' Stores the 1-based button number, so button 1 matches array entry 0; nothing else happens
    ''' here.
    ''' </summary>
    Private Sub ButtonClick(index As Integer)          'user selected an EZCAL MAX to use
        EZcalComms.EZCALMAXselected = index
    End Sub

    Private Sub ChooseButton_KeyDown(sender As Object, e As KeyEventArgs) Handles ChooseButton1.KeyDown, ChooseButton2.KeyDown, ChooseButton3.KeyDown, ChooseButton4.KeyDown, ChooseButton5.KeyDown, ChooseButton6.KeyDown, ChooseButton7.KeyDown, ChooseButton8.KeyDown, ChooseButton9.KeyDown
        ' Escape closes the form without changing EZCALMAXselected.
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

End Class
