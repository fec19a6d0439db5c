<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmHELPLOG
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmHELPLOG))
        Me.cmdButtonOK = New System.Windows.Forms.Button()
        Me.LstHelpLog = New System.Windows.Forms.ListBox()
        Me.cmdButtonClear = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdButtonOK
        '
        Me.cmdButtonOK.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdButtonOK.Location = New System.Drawing.Point(605, 379)
        Me.cmdButtonOK.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdButtonOK.Name = "cmdButtonOK"
        Me.cmdButtonOK.Size = New System.Drawing.Size(160, 58)
        Me.cmdButtonOK.TabIndex = 2
        Me.cmdButtonOK.Text = "OK"
        Me.cmdButtonOK.UseVisualStyleBackColor = True
        '
        'LstHelpLog
        '
        Me.LstHelpLog.FormattingEnabled = True
        Me.LstHelpLog.ItemHeight = 25
        Me.LstHelpLog.Location = New System.Drawing.Point(12, 12)
        Me.LstHelpLog.Name = "LstHelpLog"
        Me.LstHelpLog.Size = New System.Drawing.Size(776, 354)
        Me.LstHelpLog.TabIndex = 3
        '
        'cmdButtonClear
        '
        Me.cmdButtonClear.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdButtonClear.Location = New System.Drawing.Point(35, 379)
        Me.cmdButtonClear.Margin = New System.Windows.Forms.Padding(4)
        Me.cmdButtonClear.Name = "cmdButtonClear"
        Me.cmdButtonClear.Size = New System.Drawing.Size(160, 58)
        Me.cmdButtonClear.TabIndex = 4
        Me.cmdButtonClear.Text = "CLEAR"
        Me.cmdButtonClear.UseVisualStyleBackColor = True
        '
        'FrmHELPLOG
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.cmdButtonClear)
        Me.Controls.Add(Me.LstHelpLog)
        Me.Controls.Add(Me.cmdButtonOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmHELPLOG"
        Me.Text = "LOGGED HELP"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents cmdButtonOK As Button
    Friend WithEvents LstHelpLog As ListBox
    Friend WithEvents cmdButtonClear As Button
End Class
