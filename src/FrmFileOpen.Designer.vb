<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmFileOpen
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmFileOpen))
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.ButtonNewFile = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.Button2 = New System.Windows.Forms.Button()
        Me.ContextMenuStrip2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.Button3 = New System.Windows.Forms.Button()
        Me.ContextMenuStrip3 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.Button4 = New System.Windows.Forms.Button()
        Me.ContextMenuStrip4 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.Button5 = New System.Windows.Forms.Button()
        Me.ContextMenuStrip5 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.Button6 = New System.Windows.Forms.Button()
        Me.ContextMenuStrip6 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.Button7 = New System.Windows.Forms.Button()
        Me.ContextMenuStrip7 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.Button8 = New System.Windows.Forms.Button()
        Me.ContextMenuStrip8 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.Button9 = New System.Windows.Forms.Button()
        Me.ContextMenuStrip9 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.Button10 = New System.Windows.Forms.Button()
        Me.ContextMenuStrip10 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ckSequence = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'ButtonNewFile
        '
        Me.ButtonNewFile.BackColor = System.Drawing.Color.LightGray
        Me.ButtonNewFile.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonNewFile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonNewFile.Location = New System.Drawing.Point(46, 23)
        Me.ButtonNewFile.Margin = New System.Windows.Forms.Padding(6)
        Me.ButtonNewFile.Name = "ButtonNewFile"
        Me.ButtonNewFile.Size = New System.Drawing.Size(662, 63)
        Me.ButtonNewFile.TabIndex = 19
        Me.ButtonNewFile.Text = "?"
        Me.ButtonNewFile.UseVisualStyleBackColor = False
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.LightGray
        Me.Button1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.Location = New System.Drawing.Point(46, 100)
        Me.Button1.Margin = New System.Windows.Forms.Padding(6)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(662, 63)
        Me.Button1.TabIndex = 20
        Me.Button1.Text = "?"
        Me.Button1.UseVisualStyleBackColor = False
        Me.Button1.Visible = False
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(61, 4)
        '
        'Button2
        '
        Me.Button2.BackColor = System.Drawing.Color.LightGray
        Me.Button2.ContextMenuStrip = Me.ContextMenuStrip2
        Me.Button2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button2.Location = New System.Drawing.Point(46, 177)
        Me.Button2.Margin = New System.Windows.Forms.Padding(6)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(662, 63)
        Me.Button2.TabIndex = 21
        Me.Button2.Text = "?"
        Me.Button2.UseVisualStyleBackColor = False
        Me.Button2.Visible = False
        '
        'ContextMenuStrip2
        '
        Me.ContextMenuStrip2.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.ContextMenuStrip2.Name = "ContextMenuStrip2"
        Me.ContextMenuStrip2.Size = New System.Drawing.Size(61, 4)
        '
        'Button3
        '
        Me.Button3.BackColor = System.Drawing.Color.LightGray
        Me.Button3.ContextMenuStrip = Me.ContextMenuStrip3
        Me.Button3.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button3.Location = New System.Drawing.Point(46, 254)
        Me.Button3.Margin = New System.Windows.Forms.Padding(6)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(662, 63)
        Me.Button3.TabIndex = 22
        Me.Button3.Text = "?"
        Me.Button3.UseVisualStyleBackColor = False
        Me.Button3.Visible = False
        '
        'ContextMenuStrip3
        '
        Me.ContextMenuStrip3.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.ContextMenuStrip3.Name = "ContextMenuStrip3"
        Me.ContextMenuStrip3.Size = New System.Drawing.Size(61, 4)
        '
        'Button4
        '
        Me.Button4.BackColor = System.Drawing.Color.LightGray
        Me.Button4.ContextMenuStrip = Me.ContextMenuStrip4
        Me.Button4.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button4.Location = New System.Drawing.Point(46, 331)
        Me.Button4.Margin = New System.Windows.Forms.Padding(6)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(662, 63)
        Me.Button4.TabIndex = 23
        Me.Button4.Text = "?"
        Me.Button4.UseVisualStyleBackColor = False
        Me.Button4.Visible = False
        '
        'ContextMenuStrip4
        '
        Me.ContextMenuStrip4.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.ContextMenuStrip4.Name = "ContextMenuStrip4"
        Me.ContextMenuStrip4.Size = New System.Drawing.Size(61, 4)
        '
        'Button5
        '
        Me.Button5.BackColor = System.Drawing.Color.LightGray
        Me.Button5.ContextMenuStrip = Me.ContextMenuStrip5
        Me.Button5.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button5.Location = New System.Drawing.Point(46, 408)
        Me.Button5.Margin = New System.Windows.Forms.Padding(6)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(662, 63)
        Me.Button5.TabIndex = 24
        Me.Button5.Text = "?"
        Me.Button5.UseVisualStyleBackColor = False
        Me.Button5.Visible = False
        '
        'ContextMenuStrip5
        '
        Me.ContextMenuStrip5.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.ContextMenuStrip5.Name = "ContextMenuStrip5"
        Me.ContextMenuStrip5.Size = New System.Drawing.Size(61, 4)
        '
        'Button6
        '
        Me.Button6.BackColor = System.Drawing.Color.LightGray
        Me.Button6.ContextMenuStrip = Me.ContextMenuStrip6
        Me.Button6.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button6.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button6.Location = New System.Drawing.Point(46, 485)
        Me.Button6.Margin = New System.Windows.Forms.Padding(6)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(662, 63)
        Me.Button6.TabIndex = 25
        Me.Button6.Text = "?"
        Me.Button6.UseVisualStyleBackColor = False
        Me.Button6.Visible = False
        '
        'ContextMenuStrip6
        '
        Me.ContextMenuStrip6.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.ContextMenuStrip6.Name = "ContextMenuStrip6"
        Me.ContextMenuStrip6.Size = New System.Drawing.Size(61, 4)
        '
        'Button7
        '
        Me.Button7.BackColor = System.Drawing.Color.LightGray
        Me.Button7.ContextMenuStrip = Me.ContextMenuStrip7
        Me.Button7.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button7.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button7.Location = New System.Drawing.Point(46, 562)
        Me.Button7.Margin = New System.Windows.Forms.Padding(6)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(662, 63)
        Me.Button7.TabIndex = 26
        Me.Button7.Text = "?"
        Me.Button7.UseVisualStyleBackColor = False
        Me.Button7.Visible = False
        '
        'ContextMenuStrip7
        '
        Me.ContextMenuStrip7.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.ContextMenuStrip7.Name = "ContextMenuStrip7"
        Me.ContextMenuStrip7.Size = New System.Drawing.Size(61, 4)
        '
        'Button8
        '
        Me.Button8.BackColor = System.Drawing.Color.LightGray
        Me.Button8.ContextMenuStrip = Me.ContextMenuStrip8
        Me.Button8.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button8.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button8.Location = New System.Drawing.Point(46, 638)
        Me.Button8.Margin = New System.Windows.Forms.Padding(6)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(662, 63)
        Me.Button8.TabIndex = 27
        Me.Button8.Text = "?"
        Me.Button8.UseVisualStyleBackColor = False
        Me.Button8.Visible = False
        '
        'ContextMenuStrip8
        '
        Me.ContextMenuStrip8.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.ContextMenuStrip8.Name = "ContextMenuStrip8"
        Me.ContextMenuStrip8.Size = New System.Drawing.Size(61, 4)
        '
        'Button9
        '
        Me.Button9.BackColor = System.Drawing.Color.LightGray
        Me.Button9.ContextMenuStrip = Me.ContextMenuStrip9
        Me.Button9.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button9.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button9.Location = New System.Drawing.Point(46, 715)
        Me.Button9.Margin = New System.Windows.Forms.Padding(6)
        Me.Button9.Name = "Button9"
        Me.Button9.Size = New System.Drawing.Size(662, 63)
        Me.Button9.TabIndex = 28
        Me.Button9.Text = "?"
        Me.Button9.UseVisualStyleBackColor = False
        Me.Button9.Visible = False
        '
        'ContextMenuStrip9
        '
        Me.ContextMenuStrip9.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.ContextMenuStrip9.Name = "ContextMenuStrip9"
        Me.ContextMenuStrip9.Size = New System.Drawing.Size(61, 4)
        '
        'Button10
        '
        Me.Button10.BackColor = System.Drawing.Color.LightGray
        Me.Button10.ContextMenuStrip = Me.ContextMenuStrip10
        Me.Button10.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button10.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button10.Location = New System.Drawing.Point(46, 792)
        Me.Button10.Margin = New System.Windows.Forms.Padding(6)
        Me.Button10.Name = "Button10"
        Me.Button10.Size = New System.Drawing.Size(662, 63)
        Me.Button10.TabIndex = 29
        Me.Button10.Text = "?"
        Me.Button10.UseVisualStyleBackColor = False
        Me.Button10.Visible = False
        '
        'ContextMenuStrip10
        '
        Me.ContextMenuStrip10.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.ContextMenuStrip10.Name = "ContextMenuStrip10"
        Me.ContextMenuStrip10.Size = New System.Drawing.Size(61, 4)
        '
        'ckSequence
        '
        Me.ckSequence.AutoSize = True
        Me.ckSequence.Location = New System.Drawing.Point(46, 809)
        Me.ckSequence.Name = "ckSequence"
        Me.ckSequence.Size = New System.Drawing.Size(321, 29)
        Me.ckSequence.TabIndex = 30
        Me.ckSequence.Text = "USE SEQUENCE NUMBERS"
        Me.ckSequence.UseVisualStyleBackColor = True
        Me.ckSequence.Visible = False
        '
        'FrmFileOpen
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(774, 867)
        Me.Controls.Add(Me.ckSequence)
        Me.Controls.Add(Me.Button10)
        Me.Controls.Add(Me.Button9)
        Me.Controls.Add(Me.Button8)
        Me.Controls.Add(Me.Button7)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.ButtonNewFile)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmFileOpen"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "FrmFileOpen"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ButtonNewFile As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents Button10 As System.Windows.Forms.Button
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents ContextMenuStrip2 As ContextMenuStrip
    Friend WithEvents ContextMenuStrip3 As ContextMenuStrip
    Friend WithEvents ContextMenuStrip4 As ContextMenuStrip
    Friend WithEvents ContextMenuStrip5 As ContextMenuStrip
    Friend WithEvents ContextMenuStrip6 As ContextMenuStrip
    Friend WithEvents ContextMenuStrip7 As ContextMenuStrip
    Friend WithEvents ContextMenuStrip8 As ContextMenuStrip
    Friend WithEvents ContextMenuStrip9 As ContextMenuStrip
    Friend WithEvents ContextMenuStrip10 As ContextMenuStrip
    Friend WithEvents ckSequence As System.Windows.Forms.CheckBox
End Class
