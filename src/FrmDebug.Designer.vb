<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmDebug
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmDebug))
        Me.txtCOMMAND = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtDATA = New System.Windows.Forms.TextBox()
        Me.cmdTXRX = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtRX = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtDecode = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtTX = New System.Windows.Forms.TextBox()
        Me.lstDebug = New System.Windows.Forms.ListBox()
        Me.cmdRead = New System.Windows.Forms.Button()
        Me.cmdWrite = New System.Windows.Forms.Button()
        Me.lblFetchStatus = New System.Windows.Forms.Label()
        Me.cmdCopyDebug = New System.Windows.Forms.Button()
        Me.cmdClearDebug = New System.Windows.Forms.Button()
        Me.cmdBackup = New System.Windows.Forms.Button()
        Me.cmdRestore = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txtCOMMAND
        '
        Me.txtCOMMAND.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCOMMAND.Location = New System.Drawing.Point(156, 38)
        Me.txtCOMMAND.Margin = New System.Windows.Forms.Padding(4)
        Me.txtCOMMAND.Name = "txtCOMMAND"
        Me.txtCOMMAND.Size = New System.Drawing.Size(82, 44)
        Me.txtCOMMAND.TabIndex = 0
        Me.txtCOMMAND.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(16, 38)
        Me.Label1.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 36)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "CMD"
        Me.Label1.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(16, 117)
        Me.Label2.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(91, 36)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "DATA"
        Me.Label2.Visible = False
        '
        'txtDATA
        '
        Me.txtDATA.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDATA.Location = New System.Drawing.Point(156, 113)
        Me.txtDATA.Margin = New System.Windows.Forms.Padding(4)
        Me.txtDATA.Name = "txtDATA"
        Me.txtDATA.Size = New System.Drawing.Size(500, 44)
        Me.txtDATA.TabIndex = 3
        Me.txtDATA.Visible = False
        '
        'cmdTXRX
        '
        Me.cmdTXRX.Location = New System.Drawing.Point(252, 23)
        Me.cmdTXRX.Margin = New System.Windows.Forms.Padding(6)
        Me.cmdTXRX.Name = "cmdTXRX"
        Me.cmdTXRX.Size = New System.Drawing.Size(120, 77)
        Me.cmdTXRX.TabIndex = 5
        Me.cmdTXRX.Text = "TX/RX"
        Me.cmdTXRX.UseVisualStyleBackColor = True
        Me.cmdTXRX.Visible = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(16, 312)
        Me.Label3.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(72, 36)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "RX:"
        Me.Label3.Visible = False
        '
        'txtRX
        '
        Me.txtRX.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRX.Location = New System.Drawing.Point(156, 308)
        Me.txtRX.Margin = New System.Windows.Forms.Padding(4)
        Me.txtRX.Name = "txtRX"
        Me.txtRX.Size = New System.Drawing.Size(500, 44)
        Me.txtRX.TabIndex = 7
        Me.txtRX.Visible = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(16, 373)
        Me.Label4.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(129, 36)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "DECODE"
        Me.Label4.Visible = False
        '
        'txtDecode
        '
        Me.txtDecode.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDecode.Location = New System.Drawing.Point(156, 371)
        Me.txtDecode.Margin = New System.Windows.Forms.Padding(4)
        Me.txtDecode.Name = "txtDecode"
        Me.txtDecode.Size = New System.Drawing.Size(500, 44)
        Me.txtDecode.TabIndex = 9
        Me.txtDecode.Visible = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(16, 202)
        Me.Label5.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(72, 36)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "TX:"
        Me.Label5.Visible = False
        '
        'txtTX
        '
        Me.txtTX.Enabled = False
        Me.txtTX.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTX.Location = New System.Drawing.Point(156, 192)
        Me.txtTX.Margin = New System.Windows.Forms.Padding(4)
        Me.txtTX.Name = "txtTX"
        Me.txtTX.Size = New System.Drawing.Size(500, 44)
        Me.txtTX.TabIndex = 11
        Me.txtTX.Visible = False
        '
        'lstDebug
        '
        Me.lstDebug.Font = New System.Drawing.Font("Courier New", 10.125!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstDebug.FormattingEnabled = True
        Me.lstDebug.HorizontalScrollbar = True
        Me.lstDebug.ItemHeight = 30
        Me.lstDebug.Location = New System.Drawing.Point(12, 454)
        Me.lstDebug.Margin = New System.Windows.Forms.Padding(4)
        Me.lstDebug.Name = "lstDebug"
        Me.lstDebug.ScrollAlwaysVisible = True
        Me.lstDebug.Size = New System.Drawing.Size(650, 454)
        Me.lstDebug.TabIndex = 12
        '
        'cmdRead
        '
        Me.cmdRead.Location = New System.Drawing.Point(408, 23)
        Me.cmdRead.Margin = New System.Windows.Forms.Padding(6)
        Me.cmdRead.Name = "cmdRead"
        Me.cmdRead.Size = New System.Drawing.Size(120, 77)
        Me.cmdRead.TabIndex = 13
        Me.cmdRead.Text = "READ"
        Me.cmdRead.UseVisualStyleBackColor = True
        Me.cmdRead.Visible = False
        '
        'cmdWrite
        '
        Me.cmdWrite.Location = New System.Drawing.Point(540, 23)
        Me.cmdWrite.Margin = New System.Windows.Forms.Padding(6)
        Me.cmdWrite.Name = "cmdWrite"
        Me.cmdWrite.Size = New System.Drawing.Size(120, 77)
        Me.cmdWrite.TabIndex = 14
        Me.cmdWrite.Text = "WRITE"
        Me.cmdWrite.UseVisualStyleBackColor = True
        Me.cmdWrite.Visible = False
        '
        'lblFetchStatus
        '
        Me.lblFetchStatus.Font = New System.Drawing.Font("Courier New", 7.875!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFetchStatus.Location = New System.Drawing.Point(10, 981)
        Me.lblFetchStatus.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.lblFetchStatus.Name = "lblFetchStatus"
        Me.lblFetchStatus.Size = New System.Drawing.Size(560, 35)
        Me.lblFetchStatus.TabIndex = 15
        '
        'cmdCopyDebug
        '
        Me.cmdCopyDebug.Location = New System.Drawing.Point(584, 973)
        Me.cmdCopyDebug.Margin = New System.Windows.Forms.Padding(6)
        Me.cmdCopyDebug.Name = "cmdCopyDebug"
        Me.cmdCopyDebug.Size = New System.Drawing.Size(90, 42)
        Me.cmdCopyDebug.TabIndex = 16
        Me.cmdCopyDebug.Text = "COPY"
        Me.cmdCopyDebug.UseVisualStyleBackColor = True
        '
        'cmdClearDebug
        '
        Me.cmdClearDebug.Location = New System.Drawing.Point(452, 974)
        Me.cmdClearDebug.Margin = New System.Windows.Forms.Padding(6)
        Me.cmdClearDebug.Name = "cmdClearDebug"
        Me.cmdClearDebug.Size = New System.Drawing.Size(120, 42)
        Me.cmdClearDebug.TabIndex = 17
        Me.cmdClearDebug.Text = "CLEAR"
        Me.cmdClearDebug.UseVisualStyleBackColor = True
        '
        'cmdBackup
        '
        Me.cmdBackup.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdBackup.Location = New System.Drawing.Point(686, 23)
        Me.cmdBackup.Margin = New System.Windows.Forms.Padding(6)
        Me.cmdBackup.Name = "cmdBackup"
        Me.cmdBackup.Size = New System.Drawing.Size(120, 77)
        Me.cmdBackup.TabIndex = 18
        Me.cmdBackup.Text = "BACKUP"
        Me.cmdBackup.UseVisualStyleBackColor = True
        Me.cmdBackup.Visible = False
        '
        'cmdRestore
        '
        Me.cmdRestore.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRestore.Location = New System.Drawing.Point(818, 23)
        Me.cmdRestore.Margin = New System.Windows.Forms.Padding(6)
        Me.cmdRestore.Name = "cmdRestore"
        Me.cmdRestore.Size = New System.Drawing.Size(125, 77)
        Me.cmdRestore.TabIndex = 19
        Me.cmdRestore.Text = "RESTORE"
        Me.cmdRestore.UseVisualStyleBackColor = True
        Me.cmdRestore.Visible = False
        '
        'FrmDebug
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1045, 1017)
        Me.Controls.Add(Me.cmdRestore)
        Me.Controls.Add(Me.cmdBackup)
        Me.Controls.Add(Me.cmdClearDebug)
        Me.Controls.Add(Me.cmdCopyDebug)
        Me.Controls.Add(Me.lblFetchStatus)
        Me.Controls.Add(Me.cmdWrite)
        Me.Controls.Add(Me.cmdRead)
        Me.Controls.Add(Me.lstDebug)
        Me.Controls.Add(Me.txtTX)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtDecode)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtRX)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cmdTXRX)
        Me.Controls.Add(Me.txtDATA)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtCOMMAND)
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmDebug"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "EZPGT TRICKS and DEBUG"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtCOMMAND As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents txtDATA As TextBox
    Friend WithEvents cmdTXRX As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents txtRX As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents txtDecode As TextBox
    Friend WithEvents Label5 As Label
    Friend WithEvents txtTX As TextBox
    Friend WithEvents lstDebug As ListBox
    Friend WithEvents cmdRead As Button
    Friend WithEvents cmdWrite As Button
    Friend WithEvents lblFetchStatus As Label
    Friend WithEvents cmdCopyDebug As Button
    Friend WithEvents cmdClearDebug As Button
    Friend WithEvents cmdBackup As Button
    Friend WithEvents cmdRestore As Button
End Class
