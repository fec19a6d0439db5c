<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmEZCALMAXchoose
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmEZCALMAXchoose))
        Me.ChooseButton1 = New System.Windows.Forms.Button()
        Me.ChooseButton2 = New System.Windows.Forms.Button()
        Me.ChooseButton3 = New System.Windows.Forms.Button()
        Me.ChooseButton4 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.Button9 = New System.Windows.Forms.Button()
        Me.ChooseButton5 = New System.Windows.Forms.Button()
        Me.ChooseButton6 = New System.Windows.Forms.Button()
        Me.ChooseButton7 = New System.Windows.Forms.Button()
        Me.ChooseButton8 = New System.Windows.Forms.Button()
        Me.ChooseButton9 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ChooseButton1
        '
        Me.ChooseButton1.BackColor = System.Drawing.Color.LightGray
        Me.ChooseButton1.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ChooseButton1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChooseButton1.Location = New System.Drawing.Point(51, 33)
        Me.ChooseButton1.Margin = New System.Windows.Forms.Padding(6)
        Me.ChooseButton1.Name = "ChooseButton1"
        Me.ChooseButton1.Size = New System.Drawing.Size(300, 63)
        Me.ChooseButton1.TabIndex = 20
        Me.ChooseButton1.Text = "?"
        Me.ChooseButton1.UseVisualStyleBackColor = False
        Me.ChooseButton1.Visible = False
        '
        'ChooseButton2
        '
        Me.ChooseButton2.BackColor = System.Drawing.Color.LightGray
        Me.ChooseButton2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ChooseButton2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChooseButton2.Location = New System.Drawing.Point(51, 111)
        Me.ChooseButton2.Margin = New System.Windows.Forms.Padding(6)
        Me.ChooseButton2.Name = "ChooseButton2"
        Me.ChooseButton2.Size = New System.Drawing.Size(300, 63)
        Me.ChooseButton2.TabIndex = 21
        Me.ChooseButton2.Text = "?"
        Me.ChooseButton2.UseVisualStyleBackColor = False
        Me.ChooseButton2.Visible = False
        '
        'ChooseButton3
        '
        Me.ChooseButton3.BackColor = System.Drawing.Color.LightGray
        Me.ChooseButton3.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ChooseButton3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChooseButton3.Location = New System.Drawing.Point(51, 187)
        Me.ChooseButton3.Margin = New System.Windows.Forms.Padding(6)
        Me.ChooseButton3.Name = "ChooseButton3"
        Me.ChooseButton3.Size = New System.Drawing.Size(300, 63)
        Me.ChooseButton3.TabIndex = 22
        Me.ChooseButton3.Text = "?"
        Me.ChooseButton3.UseVisualStyleBackColor = False
        Me.ChooseButton3.Visible = False
        '
        'ChooseButton4
        '
        Me.ChooseButton4.BackColor = System.Drawing.Color.LightGray
        Me.ChooseButton4.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ChooseButton4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChooseButton4.Location = New System.Drawing.Point(51, 264)
        Me.ChooseButton4.Margin = New System.Windows.Forms.Padding(6)
        Me.ChooseButton4.Name = "ChooseButton4"
        Me.ChooseButton4.Size = New System.Drawing.Size(300, 63)
        Me.ChooseButton4.TabIndex = 23
        Me.ChooseButton4.Text = "?"
        Me.ChooseButton4.UseVisualStyleBackColor = False
        Me.ChooseButton4.Visible = False
        '
        'Button5
        '
        Me.Button5.BackColor = System.Drawing.Color.LightGray
        Me.Button5.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button5.Location = New System.Drawing.Point(51, 341)
        Me.Button5.Margin = New System.Windows.Forms.Padding(6)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(200, 63)
        Me.Button5.TabIndex = 24
        Me.Button5.Text = "?"
        Me.Button5.UseVisualStyleBackColor = False
        Me.Button5.Visible = False
        '
        'Button6
        '
        Me.Button6.BackColor = System.Drawing.Color.LightGray
        Me.Button6.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button6.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button6.Location = New System.Drawing.Point(51, 418)
        Me.Button6.Margin = New System.Windows.Forms.Padding(6)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(200, 63)
        Me.Button6.TabIndex = 25
        Me.Button6.Text = "?"
        Me.Button6.UseVisualStyleBackColor = False
        Me.Button6.Visible = False
        '
        'Button7
        '
        Me.Button7.BackColor = System.Drawing.Color.LightGray
        Me.Button7.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button7.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button7.Location = New System.Drawing.Point(51, 495)
        Me.Button7.Margin = New System.Windows.Forms.Padding(6)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(200, 63)
        Me.Button7.TabIndex = 26
        Me.Button7.Text = "?"
        Me.Button7.UseVisualStyleBackColor = False
        Me.Button7.Visible = False
        '
        'Button8
        '
        Me.Button8.BackColor = System.Drawing.Color.LightGray
        Me.Button8.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button8.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button8.Location = New System.Drawing.Point(51, 571)
        Me.Button8.Margin = New System.Windows.Forms.Padding(6)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(200, 63)
        Me.Button8.TabIndex = 27
        Me.Button8.Text = "?"
        Me.Button8.UseVisualStyleBackColor = False
        Me.Button8.Visible = False
        '
        'Button9
        '
        Me.Button9.BackColor = System.Drawing.Color.LightGray
        Me.Button9.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button9.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button9.Location = New System.Drawing.Point(51, 648)
        Me.Button9.Margin = New System.Windows.Forms.Padding(6)
        Me.Button9.Name = "Button9"
        Me.Button9.Size = New System.Drawing.Size(200, 63)
        Me.Button9.TabIndex = 28
        Me.Button9.Text = "?"
        Me.Button9.UseVisualStyleBackColor = False
        Me.Button9.Visible = False
        '
        'ChooseButton5
        '
        Me.ChooseButton5.BackColor = System.Drawing.Color.LightGray
        Me.ChooseButton5.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ChooseButton5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChooseButton5.Location = New System.Drawing.Point(51, 339)
        Me.ChooseButton5.Margin = New System.Windows.Forms.Padding(6)
        Me.ChooseButton5.Name = "ChooseButton5"
        Me.ChooseButton5.Size = New System.Drawing.Size(300, 63)
        Me.ChooseButton5.TabIndex = 24
        Me.ChooseButton5.Text = "?"
        Me.ChooseButton5.UseVisualStyleBackColor = False
        Me.ChooseButton5.Visible = False
        '
        'ChooseButton6
        '
        Me.ChooseButton6.BackColor = System.Drawing.Color.LightGray
        Me.ChooseButton6.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ChooseButton6.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChooseButton6.Location = New System.Drawing.Point(51, 416)
        Me.ChooseButton6.Margin = New System.Windows.Forms.Padding(6)
        Me.ChooseButton6.Name = "ChooseButton6"
        Me.ChooseButton6.Size = New System.Drawing.Size(300, 63)
        Me.ChooseButton6.TabIndex = 25
        Me.ChooseButton6.Text = "?"
        Me.ChooseButton6.UseVisualStyleBackColor = False
        Me.ChooseButton6.Visible = False
        '
        'ChooseButton7
        '
        Me.ChooseButton7.BackColor = System.Drawing.Color.LightGray
        Me.ChooseButton7.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ChooseButton7.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChooseButton7.Location = New System.Drawing.Point(51, 493)
        Me.ChooseButton7.Margin = New System.Windows.Forms.Padding(6)
        Me.ChooseButton7.Name = "ChooseButton7"
        Me.ChooseButton7.Size = New System.Drawing.Size(300, 63)
        Me.ChooseButton7.TabIndex = 26
        Me.ChooseButton7.Text = "?"
        Me.ChooseButton7.UseVisualStyleBackColor = False
        Me.ChooseButton7.Visible = False
        '
        'ChooseButton8
        '
        Me.ChooseButton8.BackColor = System.Drawing.Color.LightGray
        Me.ChooseButton8.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ChooseButton8.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChooseButton8.Location = New System.Drawing.Point(51, 569)
        Me.ChooseButton8.Margin = New System.Windows.Forms.Padding(6)
        Me.ChooseButton8.Name = "ChooseButton8"
        Me.ChooseButton8.Size = New System.Drawing.Size(300, 63)
        Me.ChooseButton8.TabIndex = 27
        Me.ChooseButton8.Text = "?"
        Me.ChooseButton8.UseVisualStyleBackColor = False
        Me.ChooseButton8.Visible = False
        '
        'ChooseButton9
        '
        Me.ChooseButton9.BackColor = System.Drawing.Color.LightGray
        Me.ChooseButton9.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ChooseButton9.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ChooseButton9.Location = New System.Drawing.Point(51, 646)
        Me.ChooseButton9.Margin = New System.Windows.Forms.Padding(6)
        Me.ChooseButton9.Name = "ChooseButton9"
        Me.ChooseButton9.Size = New System.Drawing.Size(300, 63)
        Me.ChooseButton9.TabIndex = 28
        Me.ChooseButton9.Text = "?"
        Me.ChooseButton9.UseVisualStyleBackColor = False
        Me.ChooseButton9.Visible = False
        '
        'FrmEZCALMAXchoose
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(402, 735)
        Me.Controls.Add(Me.ChooseButton9)
        Me.Controls.Add(Me.ChooseButton8)
        Me.Controls.Add(Me.Button9)
        Me.Controls.Add(Me.ChooseButton7)
        Me.Controls.Add(Me.Button8)
        Me.Controls.Add(Me.ChooseButton6)
        Me.Controls.Add(Me.Button7)
        Me.Controls.Add(Me.ChooseButton5)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.ChooseButton4)
        Me.Controls.Add(Me.ChooseButton3)
        Me.Controls.Add(Me.ChooseButton2)
        Me.Controls.Add(Me.ChooseButton1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(400, 250)
        Me.Name = "FrmEZCALMAXchoose"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "     CHOOSE EZCAL MAX"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ChooseButton1 As System.Windows.Forms.Button
    Friend WithEvents ChooseButton2 As System.Windows.Forms.Button
    Friend WithEvents ChooseButton3 As System.Windows.Forms.Button
    Friend WithEvents ChooseButton4 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents ChooseButton5 As Button
    Friend WithEvents ChooseButton6 As Button
    Friend WithEvents ChooseButton7 As Button
    Friend WithEvents ChooseButton8 As Button
    Friend WithEvents ChooseButton9 As Button
End Class
