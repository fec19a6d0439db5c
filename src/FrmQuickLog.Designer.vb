<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmQuickLog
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
        Me.cmdButtonNo = New System.Windows.Forms.Button()
        Me.cmdButtonFast = New System.Windows.Forms.Button()
        Me.txtMessageBox = New System.Windows.Forms.TextBox()
        Me.cmdButtonSlow = New System.Windows.Forms.Button()
        Me.cmdButtonMedium = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdButtonNo
        '
        Me.cmdButtonNo.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdButtonNo.Location = New System.Drawing.Point(616, 402)
        Me.cmdButtonNo.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdButtonNo.Name = "cmdButtonNo"
        Me.cmdButtonNo.Size = New System.Drawing.Size(160, 58)
        Me.cmdButtonNo.TabIndex = 8
        Me.cmdButtonNo.Text = "NO LOG"
        Me.cmdButtonNo.UseVisualStyleBackColor = True
        '
        'cmdButtonFast
        '
        Me.cmdButtonFast.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdButtonFast.Location = New System.Drawing.Point(24, 402)
        Me.cmdButtonFast.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdButtonFast.Name = "cmdButtonFast"
        Me.cmdButtonFast.Size = New System.Drawing.Size(160, 58)
        Me.cmdButtonFast.TabIndex = 7
        Me.cmdButtonFast.Text = "FAST"
        Me.cmdButtonFast.UseVisualStyleBackColor = True
        '
        'txtMessageBox
        '
        Me.txtMessageBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtMessageBox.CausesValidation = False
        Me.txtMessageBox.Enabled = False
        Me.txtMessageBox.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMessageBox.Location = New System.Drawing.Point(24, 26)
        Me.txtMessageBox.Margin = New System.Windows.Forms.Padding(6)
        Me.txtMessageBox.Multiline = True
        Me.txtMessageBox.Name = "txtMessageBox"
        Me.txtMessageBox.Size = New System.Drawing.Size(752, 349)
        Me.txtMessageBox.TabIndex = 6
        Me.txtMessageBox.TabStop = False
        Me.txtMessageBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'cmdButtonSlow
        '
        Me.cmdButtonSlow.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdButtonSlow.Location = New System.Drawing.Point(418, 402)
        Me.cmdButtonSlow.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdButtonSlow.Name = "cmdButtonSlow"
        Me.cmdButtonSlow.Size = New System.Drawing.Size(160, 58)
        Me.cmdButtonSlow.TabIndex = 5
        Me.cmdButtonSlow.Text = "SLOW"
        Me.cmdButtonSlow.UseVisualStyleBackColor = True
        '
        'cmdButtonMedium
        '
        Me.cmdButtonMedium.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdButtonMedium.Location = New System.Drawing.Point(221, 402)
        Me.cmdButtonMedium.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdButtonMedium.Name = "cmdButtonMedium"
        Me.cmdButtonMedium.Size = New System.Drawing.Size(160, 58)
        Me.cmdButtonMedium.TabIndex = 9
        Me.cmdButtonMedium.Text = "MEDIUM"
        Me.cmdButtonMedium.UseVisualStyleBackColor = True
        '
        'FrmQuickLog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 473)
        Me.Controls.Add(Me.cmdButtonMedium)
        Me.Controls.Add(Me.cmdButtonNo)
        Me.Controls.Add(Me.cmdButtonFast)
        Me.Controls.Add(Me.txtMessageBox)
        Me.Controls.Add(Me.cmdButtonSlow)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmQuickLog"
        Me.Text = "QUICKLOG"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmdButtonNo As Button
    Friend WithEvents cmdButtonFast As Button
    Friend WithEvents txtMessageBox As TextBox
    Friend WithEvents cmdButtonSlow As Button
    Friend WithEvents cmdButtonMedium As Button
End Class
