<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmLoad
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmLoad))
        Me.LstLoad = New System.Windows.Forms.ListBox()
        Me.cmdLoadOK = New System.Windows.Forms.Button()
        Me.cmdLoadCancel = New System.Windows.Forms.Button()
        Me.cmdCopyLoad = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LstLoad
        '
        Me.LstLoad.Font = New System.Drawing.Font("Courier New", 10.125!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LstLoad.FormattingEnabled = True
        Me.LstLoad.ItemHeight = 30
        Me.LstLoad.Location = New System.Drawing.Point(12, 12)
        Me.LstLoad.Margin = New System.Windows.Forms.Padding(4)
        Me.LstLoad.Name = "LstLoad"
        Me.LstLoad.Size = New System.Drawing.Size(1390, 304)
        Me.LstLoad.TabIndex = 0
        '
        'cmdLoadOK
        '
        Me.cmdLoadOK.Location = New System.Drawing.Point(438, 400)
        Me.cmdLoadOK.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdLoadOK.Name = "cmdLoadOK"
        Me.cmdLoadOK.Size = New System.Drawing.Size(156, 37)
        Me.cmdLoadOK.TabIndex = 1
        Me.cmdLoadOK.Text = "LOAD"
        Me.cmdLoadOK.UseVisualStyleBackColor = True
        '
        'cmdLoadCancel
        '
        Me.cmdLoadCancel.Location = New System.Drawing.Point(800, 400)
        Me.cmdLoadCancel.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdLoadCancel.Name = "cmdLoadCancel"
        Me.cmdLoadCancel.Size = New System.Drawing.Size(156, 37)
        Me.cmdLoadCancel.TabIndex = 2
        Me.cmdLoadCancel.Text = "CANCEL"
        Me.cmdLoadCancel.UseVisualStyleBackColor = True
        '
        'cmdCopyLoad
        '
        Me.cmdCopyLoad.Location = New System.Drawing.Point(1310, 326)
        Me.cmdCopyLoad.Margin = New System.Windows.Forms.Padding(6)
        Me.cmdCopyLoad.Name = "cmdCopyLoad"
        Me.cmdCopyLoad.Size = New System.Drawing.Size(90, 42)
        Me.cmdCopyLoad.TabIndex = 17
        Me.cmdCopyLoad.Text = "COPY"
        Me.cmdCopyLoad.UseVisualStyleBackColor = True
        '
        'FrmLoad
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1415, 450)
        Me.Controls.Add(Me.cmdCopyLoad)
        Me.Controls.Add(Me.cmdLoadCancel)
        Me.Controls.Add(Me.cmdLoadOK)
        Me.Controls.Add(Me.LstLoad)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmLoad"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "LOAD"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents LstLoad As ListBox
    Friend WithEvents cmdLoadOK As Button
    Friend WithEvents cmdLoadCancel As Button
    Friend WithEvents cmdCopyLoad As Button
End Class
