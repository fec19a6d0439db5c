Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdDiagnostics = New System.Windows.Forms.Button()
        Me.SpeedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.KToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.KToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.KToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmdSetups = New System.Windows.Forms.Button()
        Me.cmdProgramDebug = New System.Windows.Forms.Button()
        Me.cmdAdjustments = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.BackgroundWorkerCOMMS = New System.ComponentModel.BackgroundWorker()
        Me.cmdDebug = New System.Windows.Forms.Button()
        Me.TreeViewMainDiags = New System.Windows.Forms.TreeView()
        Me.UserTreeView1 = New System.Windows.Forms.TreeView()
        Me.cmdCalibrations = New System.Windows.Forms.Button()
        Me.UserTreeView2 = New System.Windows.Forms.TreeView()
        Me.TreeViewMainAdj = New System.Windows.Forms.TreeView()
        Me.TreeViewMainSetups = New System.Windows.Forms.TreeView()
        Me.TreeViewMainCals = New System.Windows.Forms.TreeView()
        Me.TreeViewMainDebug = New System.Windows.Forms.TreeView()
        Me.cmdEZcalENTER = New System.Windows.Forms.Button()
        Me.cmdEZcalRight = New System.Windows.Forms.Button()
        Me.cmdEZcalLeft = New System.Windows.Forms.Button()
        Me.cmdEZcalDown = New System.Windows.Forms.Button()
        Me.cmdEZcalUp = New System.Windows.Forms.Button()
        Me.cmdEZcalESC = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblEzcalHeading = New System.Windows.Forms.Label()
        Me.lblBottomLine = New System.Windows.Forms.Label()
        Me.lblTopLine = New System.Windows.Forms.Label()
        Me.cmdButtonLoad = New System.Windows.Forms.Button()
        Me.cmdButtonSave = New System.Windows.Forms.Button()
        Me.cmdButtonQuickView1 = New System.Windows.Forms.Button()
        Me.cmdButtonQuickView2 = New System.Windows.Forms.Button()
        Me.BackgroundWorkerPopup = New System.ComponentModel.BackgroundWorker()
        Me.cmdAccessLevel = New System.Windows.Forms.Button()
        Me.cmdButtonPGFLASH = New System.Windows.Forms.Button()
        Me.PanelStatus = New System.Windows.Forms.Panel()
        Me.lblDebugState = New System.Windows.Forms.Label()
        Me.lblDataName = New System.Windows.Forms.Label()
        Me.lblSpeed = New System.Windows.Forms.Label()
        Me.lblHelp = New System.Windows.Forms.Label()
        Me.lblMachineCode = New System.Windows.Forms.Label()
        Me.cmdGetCurve = New System.Windows.Forms.Button()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.cmdHide = New System.Windows.Forms.Button()
        Me.PanelNewAdjustment = New System.Windows.Forms.Panel()
        Me.AdjustmentLblHeading = New System.Windows.Forms.Label()
        Me.AdjustmentLblDebug = New System.Windows.Forms.Label()
        Me.AdjustmenttxtNew = New System.Windows.Forms.TextBox()
        Me.AdjustmentVScrollNew = New System.Windows.Forms.VScrollBar()
        Me.AdjustmentcmdButtonOK = New System.Windows.Forms.Button()
        Me.AdjustmentcmdButtonCancel = New System.Windows.Forms.Button()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.PanelNewMachine = New System.Windows.Forms.Panel()
        Me.MachineLblDebug = New System.Windows.Forms.Label()
        Me.MachinecmdButtonOK = New System.Windows.Forms.Button()
        Me.MachinecmdButtonCancel = New System.Windows.Forms.Button()
        Me.MachinelstMachine = New System.Windows.Forms.ListBox()
        Me.MachineLblHeading = New System.Windows.Forms.Label()
        Me.PanelNoComms = New System.Windows.Forms.Panel()
        Me.TextBoxNoComms = New System.Windows.Forms.TextBox()
        Me.LabelNoComms = New System.Windows.Forms.Label()
        Me.NoCommsButtonGoOffline = New System.Windows.Forms.Button()
        Me.PanelPopupMessage = New System.Windows.Forms.Panel()
        Me.cmdPopupMessageNo = New System.Windows.Forms.Button()
        Me.cmdPopupMessageYes = New System.Windows.Forms.Button()
        Me.cmdPopupMessageOK = New System.Windows.Forms.Button()
        Me.txtPopupMessage = New System.Windows.Forms.TextBox()
        Me.LblPopupMessage = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        Me.PanelStatus.SuspendLayout()
        Me.PanelNewAdjustment.SuspendLayout()
        Me.PanelNewMachine.SuspendLayout()
        Me.PanelNoComms.SuspendLayout()
        Me.PanelPopupMessage.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdDiagnostics
        '
        Me.cmdDiagnostics.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDiagnostics.Location = New System.Drawing.Point(12, 5)
        Me.cmdDiagnostics.Name = "cmdDiagnostics"
        Me.cmdDiagnostics.Size = New System.Drawing.Size(55, 33)
        Me.cmdDiagnostics.TabIndex = 11
        Me.cmdDiagnostics.Text = "DIAGS"
        '
        'SpeedToolStripMenuItem
        '
        Me.SpeedToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.KToolStripMenuItem, Me.KToolStripMenuItem1, Me.KToolStripMenuItem2})
        Me.SpeedToolStripMenuItem.Name = "SpeedToolStripMenuItem"
        Me.SpeedToolStripMenuItem.Size = New System.Drawing.Size(106, 22)
        Me.SpeedToolStripMenuItem.Text = "Speed"
        '
        'KToolStripMenuItem
        '
        Me.KToolStripMenuItem.Name = "KToolStripMenuItem"
        Me.KToolStripMenuItem.Size = New System.Drawing.Size(99, 22)
        Me.KToolStripMenuItem.Text = "50K"
        '
        'KToolStripMenuItem1
        '
        Me.KToolStripMenuItem1.Name = "KToolStripMenuItem1"
        Me.KToolStripMenuItem1.Size = New System.Drawing.Size(99, 22)
        Me.KToolStripMenuItem1.Text = "125K"
        '
        'KToolStripMenuItem2
        '
        Me.KToolStripMenuItem2.Name = "KToolStripMenuItem2"
        Me.KToolStripMenuItem2.Size = New System.Drawing.Size(99, 22)
        Me.KToolStripMenuItem2.Text = "250K"
        '
        'cmdSetups
        '
        Me.cmdSetups.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSetups.Location = New System.Drawing.Point(134, 5)
        Me.cmdSetups.Name = "cmdSetups"
        Me.cmdSetups.Size = New System.Drawing.Size(55, 33)
        Me.cmdSetups.TabIndex = 14
        Me.cmdSetups.Text = "SETUPS"
        '
        'cmdProgramDebug
        '
        Me.cmdProgramDebug.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdProgramDebug.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdProgramDebug.Location = New System.Drawing.Point(1065, 5)
        Me.cmdProgramDebug.Name = "cmdProgramDebug"
        Me.cmdProgramDebug.Size = New System.Drawing.Size(55, 33)
        Me.cmdProgramDebug.TabIndex = 15
        Me.cmdProgramDebug.Text = "TRICKS"
        '
        'cmdAdjustments
        '
        Me.cmdAdjustments.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAdjustments.Location = New System.Drawing.Point(73, 5)
        Me.cmdAdjustments.Name = "cmdAdjustments"
        Me.cmdAdjustments.Size = New System.Drawing.Size(55, 33)
        Me.cmdAdjustments.TabIndex = 16
        Me.cmdAdjustments.Text = "ADJ."
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'BackgroundWorkerCOMMS
        '
        Me.BackgroundWorkerCOMMS.WorkerSupportsCancellation = True
        '
        'cmdDebug
        '
        Me.cmdDebug.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdDebug.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDebug.Location = New System.Drawing.Point(256, 5)
        Me.cmdDebug.Name = "cmdDebug"
        Me.cmdDebug.Size = New System.Drawing.Size(55, 33)
        Me.cmdDebug.TabIndex = 27
        Me.cmdDebug.Text = "DEBUG"
        '
        'TreeViewMainDiags
        '
        Me.TreeViewMainDiags.AllowDrop = True
        Me.TreeViewMainDiags.Font = New System.Drawing.Font("Courier New", 10.125!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TreeViewMainDiags.Location = New System.Drawing.Point(12, 51)
        Me.TreeViewMainDiags.Name = "TreeViewMainDiags"
        Me.TreeViewMainDiags.Size = New System.Drawing.Size(370, 783)
        Me.TreeViewMainDiags.TabIndex = 30
        '
        'UserTreeView1
        '
        Me.UserTreeView1.AllowDrop = True
        Me.UserTreeView1.Font = New System.Drawing.Font("Courier New", 10.125!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UserTreeView1.Location = New System.Drawing.Point(400, 51)
        Me.UserTreeView1.Name = "UserTreeView1"
        Me.UserTreeView1.Size = New System.Drawing.Size(325, 525)
        Me.UserTreeView1.TabIndex = 31
        '
        'cmdCalibrations
        '
        Me.cmdCalibrations.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCalibrations.Location = New System.Drawing.Point(195, 5)
        Me.cmdCalibrations.Name = "cmdCalibrations"
        Me.cmdCalibrations.Size = New System.Drawing.Size(55, 33)
        Me.cmdCalibrations.TabIndex = 32
        Me.cmdCalibrations.Text = "CALS"
        '
        'UserTreeView2
        '
        Me.UserTreeView2.AllowDrop = True
        Me.UserTreeView2.Font = New System.Drawing.Font("Courier New", 10.125!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UserTreeView2.Location = New System.Drawing.Point(740, 51)
        Me.UserTreeView2.Name = "UserTreeView2"
        Me.UserTreeView2.Size = New System.Drawing.Size(325, 525)
        Me.UserTreeView2.TabIndex = 33
        '
        'TreeViewMainAdj
        '
        Me.TreeViewMainAdj.AllowDrop = True
        Me.TreeViewMainAdj.Font = New System.Drawing.Font("Courier New", 10.125!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TreeViewMainAdj.Location = New System.Drawing.Point(12, 51)
        Me.TreeViewMainAdj.Name = "TreeViewMainAdj"
        Me.TreeViewMainAdj.Size = New System.Drawing.Size(370, 783)
        Me.TreeViewMainAdj.TabIndex = 34
        '
        'TreeViewMainSetups
        '
        Me.TreeViewMainSetups.AllowDrop = True
        Me.TreeViewMainSetups.Font = New System.Drawing.Font("Courier New", 10.125!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TreeViewMainSetups.Location = New System.Drawing.Point(12, 51)
        Me.TreeViewMainSetups.Name = "TreeViewMainSetups"
        Me.TreeViewMainSetups.Size = New System.Drawing.Size(370, 783)
        Me.TreeViewMainSetups.TabIndex = 35
        '
        'TreeViewMainCals
        '
        Me.TreeViewMainCals.AllowDrop = True
        Me.TreeViewMainCals.Font = New System.Drawing.Font("Courier New", 10.125!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TreeViewMainCals.Location = New System.Drawing.Point(12, 51)
        Me.TreeViewMainCals.Name = "TreeViewMainCals"
        Me.TreeViewMainCals.Size = New System.Drawing.Size(370, 783)
        Me.TreeViewMainCals.TabIndex = 36
        '
        'TreeViewMainDebug
        '
        Me.TreeViewMainDebug.AllowDrop = True
        Me.TreeViewMainDebug.Font = New System.Drawing.Font("Courier New", 10.125!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TreeViewMainDebug.Location = New System.Drawing.Point(12, 51)
        Me.TreeViewMainDebug.Name = "TreeViewMainDebug"
        Me.TreeViewMainDebug.Size = New System.Drawing.Size(370, 783)
        Me.TreeViewMainDebug.TabIndex = 37
        '
        'cmdEZcalENTER
        '
        Me.cmdEZcalENTER.BackColor = System.Drawing.Color.LightGray
        Me.cmdEZcalENTER.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdEZcalENTER.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdEZcalENTER.Location = New System.Drawing.Point(114, 76)
        Me.cmdEZcalENTER.Name = "cmdEZcalENTER"
        Me.cmdEZcalENTER.Size = New System.Drawing.Size(60, 30)
        Me.cmdEZcalENTER.TabIndex = 44
        Me.cmdEZcalENTER.Text = "ENTER"
        Me.cmdEZcalENTER.UseVisualStyleBackColor = False
        '
        'cmdEZcalRight
        '
        Me.cmdEZcalRight.BackColor = System.Drawing.Color.LightGray
        Me.cmdEZcalRight.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdEZcalRight.Location = New System.Drawing.Point(114, 112)
        Me.cmdEZcalRight.Name = "cmdEZcalRight"
        Me.cmdEZcalRight.Size = New System.Drawing.Size(60, 30)
        Me.cmdEZcalRight.TabIndex = 43
        Me.cmdEZcalRight.Text = "RIGHT"
        Me.cmdEZcalRight.UseVisualStyleBackColor = False
        '
        'cmdEZcalLeft
        '
        Me.cmdEZcalLeft.BackColor = System.Drawing.Color.LightGray
        Me.cmdEZcalLeft.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdEZcalLeft.Location = New System.Drawing.Point(-1, 112)
        Me.cmdEZcalLeft.Name = "cmdEZcalLeft"
        Me.cmdEZcalLeft.Size = New System.Drawing.Size(60, 30)
        Me.cmdEZcalLeft.TabIndex = 42
        Me.cmdEZcalLeft.Text = "LEFT"
        Me.cmdEZcalLeft.UseVisualStyleBackColor = False
        '
        'cmdEZcalDown
        '
        Me.cmdEZcalDown.BackColor = System.Drawing.Color.LightGray
        Me.cmdEZcalDown.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdEZcalDown.Location = New System.Drawing.Point(62, 133)
        Me.cmdEZcalDown.Name = "cmdEZcalDown"
        Me.cmdEZcalDown.Size = New System.Drawing.Size(49, 30)
        Me.cmdEZcalDown.TabIndex = 41
        Me.cmdEZcalDown.Text = "DOWN"
        Me.cmdEZcalDown.UseVisualStyleBackColor = False
        '
        'cmdEZcalUp
        '
        Me.cmdEZcalUp.BackColor = System.Drawing.Color.LightGray
        Me.cmdEZcalUp.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdEZcalUp.Location = New System.Drawing.Point(62, 97)
        Me.cmdEZcalUp.Name = "cmdEZcalUp"
        Me.cmdEZcalUp.Size = New System.Drawing.Size(49, 30)
        Me.cmdEZcalUp.TabIndex = 40
        Me.cmdEZcalUp.Text = "UP"
        Me.cmdEZcalUp.UseVisualStyleBackColor = False
        '
        'cmdEZcalESC
        '
        Me.cmdEZcalESC.BackColor = System.Drawing.Color.LightGray
        Me.cmdEZcalESC.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdEZcalESC.Location = New System.Drawing.Point(-1, 76)
        Me.cmdEZcalESC.Name = "cmdEZcalESC"
        Me.cmdEZcalESC.Size = New System.Drawing.Size(60, 30)
        Me.cmdEZcalESC.TabIndex = 39
        Me.cmdEZcalESC.Text = "ESC"
        Me.cmdEZcalESC.UseVisualStyleBackColor = False
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.lblEzcalHeading)
        Me.Panel1.Controls.Add(Me.cmdEZcalENTER)
        Me.Panel1.Controls.Add(Me.lblBottomLine)
        Me.Panel1.Controls.Add(Me.cmdEZcalRight)
        Me.Panel1.Controls.Add(Me.lblTopLine)
        Me.Panel1.Controls.Add(Me.cmdEZcalLeft)
        Me.Panel1.Controls.Add(Me.cmdEZcalDown)
        Me.Panel1.Controls.Add(Me.cmdEZcalESC)
        Me.Panel1.Controls.Add(Me.cmdEZcalUp)
        Me.Panel1.Location = New System.Drawing.Point(945, 639)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(175, 170)
        Me.Panel1.TabIndex = 38
        Me.Panel1.Visible = False
        '
        'lblEzcalHeading
        '
        Me.lblEzcalHeading.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEzcalHeading.Location = New System.Drawing.Point(3, 7)
        Me.lblEzcalHeading.Name = "lblEzcalHeading"
        Me.lblEzcalHeading.Size = New System.Drawing.Size(168, 18)
        Me.lblEzcalHeading.TabIndex = 45
        Me.lblEzcalHeading.Text = "?"
        Me.lblEzcalHeading.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblBottomLine
        '
        Me.lblBottomLine.AutoSize = True
        Me.lblBottomLine.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBottomLine.Location = New System.Drawing.Point(5, 50)
        Me.lblBottomLine.Name = "lblBottomLine"
        Me.lblBottomLine.Size = New System.Drawing.Size(168, 18)
        Me.lblBottomLine.TabIndex = 1
        Me.lblBottomLine.Text = "????????????????"
        '
        'lblTopLine
        '
        Me.lblTopLine.AutoSize = True
        Me.lblTopLine.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTopLine.Location = New System.Drawing.Point(5, 25)
        Me.lblTopLine.Name = "lblTopLine"
        Me.lblTopLine.Size = New System.Drawing.Size(168, 18)
        Me.lblTopLine.TabIndex = 0
        Me.lblTopLine.Text = "????????????????"
        '
        'cmdButtonLoad
        '
        Me.cmdButtonLoad.AllowDrop = True
        Me.cmdButtonLoad.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdButtonLoad.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdButtonLoad.Location = New System.Drawing.Point(870, 5)
        Me.cmdButtonLoad.Name = "cmdButtonLoad"
        Me.cmdButtonLoad.Size = New System.Drawing.Size(55, 33)
        Me.cmdButtonLoad.TabIndex = 41
        Me.cmdButtonLoad.Text = "LOAD"
        '
        'cmdButtonSave
        '
        Me.cmdButtonSave.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdButtonSave.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdButtonSave.Location = New System.Drawing.Point(816, 5)
        Me.cmdButtonSave.Name = "cmdButtonSave"
        Me.cmdButtonSave.Size = New System.Drawing.Size(55, 33)
        Me.cmdButtonSave.TabIndex = 42
        Me.cmdButtonSave.Text = "SAVE"
        '
        'cmdButtonQuickView1
        '
        Me.cmdButtonQuickView1.AllowDrop = True
        Me.cmdButtonQuickView1.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdButtonQuickView1.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdButtonQuickView1.Location = New System.Drawing.Point(385, 5)
        Me.cmdButtonQuickView1.Name = "cmdButtonQuickView1"
        Me.cmdButtonQuickView1.Size = New System.Drawing.Size(80, 33)
        Me.cmdButtonQuickView1.TabIndex = 43
        Me.cmdButtonQuickView1.Text = "QUICKVIEW1"
        '
        'cmdButtonQuickView2
        '
        Me.cmdButtonQuickView2.AllowDrop = True
        Me.cmdButtonQuickView2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdButtonQuickView2.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdButtonQuickView2.Location = New System.Drawing.Point(475, 5)
        Me.cmdButtonQuickView2.Name = "cmdButtonQuickView2"
        Me.cmdButtonQuickView2.Size = New System.Drawing.Size(80, 33)
        Me.cmdButtonQuickView2.TabIndex = 44
        Me.cmdButtonQuickView2.Text = "QUICKVIEW2"
        '
        'BackgroundWorkerPopup
        '
        Me.BackgroundWorkerPopup.WorkerSupportsCancellation = True
        '
        'cmdAccessLevel
        '
        Me.cmdAccessLevel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdAccessLevel.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdAccessLevel.Location = New System.Drawing.Point(730, 5)
        Me.cmdAccessLevel.Name = "cmdAccessLevel"
        Me.cmdAccessLevel.Size = New System.Drawing.Size(80, 33)
        Me.cmdAccessLevel.TabIndex = 47
        Me.cmdAccessLevel.Text = "LEVEL ?"
        '
        'cmdButtonPGFLASH
        '
        Me.cmdButtonPGFLASH.AllowDrop = True
        Me.cmdButtonPGFLASH.BackColor = System.Drawing.SystemColors.Control
        Me.cmdButtonPGFLASH.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdButtonPGFLASH.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdButtonPGFLASH.Location = New System.Drawing.Point(997, 5)
        Me.cmdButtonPGFLASH.Name = "cmdButtonPGFLASH"
        Me.cmdButtonPGFLASH.Size = New System.Drawing.Size(62, 33)
        Me.cmdButtonPGFLASH.TabIndex = 48
        Me.cmdButtonPGFLASH.Text = "PGFLASH"
        Me.cmdButtonPGFLASH.UseVisualStyleBackColor = False
        '
        'PanelStatus
        '
        Me.PanelStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PanelStatus.Controls.Add(Me.lblDebugState)
        Me.PanelStatus.Controls.Add(Me.lblDataName)
        Me.PanelStatus.Controls.Add(Me.lblSpeed)
        Me.PanelStatus.Controls.Add(Me.lblHelp)
        Me.PanelStatus.Controls.Add(Me.lblMachineCode)
        Me.PanelStatus.Location = New System.Drawing.Point(2, 815)
        Me.PanelStatus.Name = "PanelStatus"
        Me.PanelStatus.Size = New System.Drawing.Size(1122, 25)
        Me.PanelStatus.TabIndex = 49
        '
        'lblDebugState
        '
        Me.lblDebugState.Location = New System.Drawing.Point(789, 5)
        Me.lblDebugState.Name = "lblDebugState"
        Me.lblDebugState.Size = New System.Drawing.Size(250, 13)
        Me.lblDebugState.TabIndex = 5
        Me.lblDebugState.Text = "STATE:"
        Me.lblDebugState.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDataName
        '
        Me.lblDataName.Location = New System.Drawing.Point(1044, 5)
        Me.lblDataName.Name = "lblDataName"
        Me.lblDataName.Size = New System.Drawing.Size(70, 13)
        Me.lblDataName.TabIndex = 4
        Me.lblDataName.Text = "DEFAULT"
        Me.lblDataName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblSpeed
        '
        Me.lblSpeed.Location = New System.Drawing.Point(599, 5)
        Me.lblSpeed.Name = "lblSpeed"
        Me.lblSpeed.Size = New System.Drawing.Size(180, 13)
        Me.lblSpeed.TabIndex = 3
        Me.lblSpeed.Text = "SPEED:?"
        Me.lblSpeed.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblHelp
        '
        Me.lblHelp.Location = New System.Drawing.Point(93, 5)
        Me.lblHelp.Name = "lblHelp"
        Me.lblHelp.Size = New System.Drawing.Size(500, 13)
        Me.lblHelp.TabIndex = 2
        Me.lblHelp.Text = "HELP:1234567890123456789012345678901234567890123456789012345678901234567890"
        Me.lblHelp.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblMachineCode
        '
        Me.lblMachineCode.Location = New System.Drawing.Point(7, 5)
        Me.lblMachineCode.Name = "lblMachineCode"
        Me.lblMachineCode.Size = New System.Drawing.Size(80, 13)
        Me.lblMachineCode.TabIndex = 1
        Me.lblMachineCode.Text = "M2345V678"
        Me.lblMachineCode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdGetCurve
        '
        Me.cmdGetCurve.AllowDrop = True
        Me.cmdGetCurve.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdGetCurve.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdGetCurve.Location = New System.Drawing.Point(935, 5)
        Me.cmdGetCurve.Name = "cmdGetCurve"
        Me.cmdGetCurve.Size = New System.Drawing.Size(55, 33)
        Me.cmdGetCurve.TabIndex = 50
        Me.cmdGetCurve.Text = "CURVE"
        '
        'cmdHide
        '
        Me.cmdHide.BackColor = System.Drawing.SystemColors.ControlDark
        Me.cmdHide.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdHide.Font = New System.Drawing.Font("Arial", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdHide.Location = New System.Drawing.Point(317, 5)
        Me.cmdHide.Name = "cmdHide"
        Me.cmdHide.Size = New System.Drawing.Size(42, 33)
        Me.cmdHide.TabIndex = 51
        Me.cmdHide.Text = "HIDE"
        Me.cmdHide.UseVisualStyleBackColor = False
        '
        'PanelNewAdjustment
        '
        Me.PanelNewAdjustment.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PanelNewAdjustment.Controls.Add(Me.AdjustmentLblHeading)
        Me.PanelNewAdjustment.Controls.Add(Me.AdjustmentLblDebug)
        Me.PanelNewAdjustment.Controls.Add(Me.AdjustmenttxtNew)
        Me.PanelNewAdjustment.Controls.Add(Me.AdjustmentVScrollNew)
        Me.PanelNewAdjustment.Controls.Add(Me.AdjustmentcmdButtonOK)
        Me.PanelNewAdjustment.Controls.Add(Me.AdjustmentcmdButtonCancel)
        Me.PanelNewAdjustment.Location = New System.Drawing.Point(87, 246)
        Me.PanelNewAdjustment.Name = "PanelNewAdjustment"
        Me.PanelNewAdjustment.Size = New System.Drawing.Size(282, 277)
        Me.PanelNewAdjustment.TabIndex = 52
        Me.PanelNewAdjustment.Visible = False
        '
        'AdjustmentLblHeading
        '
        Me.AdjustmentLblHeading.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.AdjustmentLblHeading.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AdjustmentLblHeading.Location = New System.Drawing.Point(3, 0)
        Me.AdjustmentLblHeading.Name = "AdjustmentLblHeading"
        Me.AdjustmentLblHeading.Size = New System.Drawing.Size(272, 38)
        Me.AdjustmentLblHeading.TabIndex = 11
        Me.AdjustmentLblHeading.Text = "Change ..."
        Me.AdjustmentLblHeading.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AdjustmentLblDebug
        '
        Me.AdjustmentLblDebug.Location = New System.Drawing.Point(173, 232)
        Me.AdjustmentLblDebug.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.AdjustmentLblDebug.Name = "AdjustmentLblDebug"
        Me.AdjustmentLblDebug.Size = New System.Drawing.Size(59, 22)
        Me.AdjustmentLblDebug.TabIndex = 10
        '
        'AdjustmenttxtNew
        '
        Me.AdjustmenttxtNew.Enabled = False
        Me.AdjustmenttxtNew.Location = New System.Drawing.Point(156, 101)
        Me.AdjustmenttxtNew.Name = "AdjustmenttxtNew"
        Me.AdjustmenttxtNew.Size = New System.Drawing.Size(100, 20)
        Me.AdjustmenttxtNew.TabIndex = 7
        Me.AdjustmenttxtNew.Text = "NEWVALUE"
        '
        'AdjustmentVScrollNew
        '
        Me.AdjustmentVScrollNew.Location = New System.Drawing.Point(23, 48)
        Me.AdjustmentVScrollNew.Name = "AdjustmentVScrollNew"
        Me.AdjustmentVScrollNew.Size = New System.Drawing.Size(111, 208)
        Me.AdjustmentVScrollNew.TabIndex = 6
        '
        'AdjustmentcmdButtonOK
        '
        Me.AdjustmentcmdButtonOK.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.AdjustmentcmdButtonOK.Location = New System.Drawing.Point(176, 139)
        Me.AdjustmentcmdButtonOK.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.AdjustmentcmdButtonOK.Name = "AdjustmentcmdButtonOK"
        Me.AdjustmentcmdButtonOK.Size = New System.Drawing.Size(59, 22)
        Me.AdjustmentcmdButtonOK.TabIndex = 8
        Me.AdjustmentcmdButtonOK.Text = "OK"
        Me.AdjustmentcmdButtonOK.UseVisualStyleBackColor = True
        '
        'AdjustmentcmdButtonCancel
        '
        Me.AdjustmentcmdButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.AdjustmentcmdButtonCancel.Location = New System.Drawing.Point(176, 181)
        Me.AdjustmentcmdButtonCancel.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.AdjustmentcmdButtonCancel.Name = "AdjustmentcmdButtonCancel"
        Me.AdjustmentcmdButtonCancel.Size = New System.Drawing.Size(59, 22)
        Me.AdjustmentcmdButtonCancel.TabIndex = 9
        Me.AdjustmentcmdButtonCancel.Text = "CANCEL"
        Me.AdjustmentcmdButtonCancel.UseVisualStyleBackColor = True
        '
        'PanelNewMachine
        '
        Me.PanelNewMachine.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PanelNewMachine.Controls.Add(Me.MachineLblDebug)
        Me.PanelNewMachine.Controls.Add(Me.MachinecmdButtonOK)
        Me.PanelNewMachine.Controls.Add(Me.MachinecmdButtonCancel)
        Me.PanelNewMachine.Controls.Add(Me.MachinelstMachine)
        Me.PanelNewMachine.Controls.Add(Me.MachineLblHeading)
        Me.PanelNewMachine.Location = New System.Drawing.Point(29, 227)
        Me.PanelNewMachine.Name = "PanelNewMachine"
        Me.PanelNewMachine.Size = New System.Drawing.Size(426, 335)
        Me.PanelNewMachine.TabIndex = 53
        Me.PanelNewMachine.Visible = False
        '
        'MachineLblDebug
        '
        Me.MachineLblDebug.Location = New System.Drawing.Point(2, 281)
        Me.MachineLblDebug.Name = "MachineLblDebug"
        Me.MachineLblDebug.Size = New System.Drawing.Size(118, 42)
        Me.MachineLblDebug.TabIndex = 15
        '
        'MachinecmdButtonOK
        '
        Me.MachinecmdButtonOK.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.MachinecmdButtonOK.Location = New System.Drawing.Point(157, 281)
        Me.MachinecmdButtonOK.Margin = New System.Windows.Forms.Padding(5)
        Me.MachinecmdButtonOK.Name = "MachinecmdButtonOK"
        Me.MachinecmdButtonOK.Size = New System.Drawing.Size(118, 42)
        Me.MachinecmdButtonOK.TabIndex = 14
        Me.MachinecmdButtonOK.Text = "OK"
        Me.MachinecmdButtonOK.UseVisualStyleBackColor = True
        '
        'MachinecmdButtonCancel
        '
        Me.MachinecmdButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.MachinecmdButtonCancel.Location = New System.Drawing.Point(296, 281)
        Me.MachinecmdButtonCancel.Margin = New System.Windows.Forms.Padding(5)
        Me.MachinecmdButtonCancel.Name = "MachinecmdButtonCancel"
        Me.MachinecmdButtonCancel.Size = New System.Drawing.Size(118, 42)
        Me.MachinecmdButtonCancel.TabIndex = 13
        Me.MachinecmdButtonCancel.Text = "CANCEL"
        Me.MachinecmdButtonCancel.UseVisualStyleBackColor = True
        '
        'MachinelstMachine
        '
        Me.MachinelstMachine.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MachinelstMachine.FormattingEnabled = True
        Me.MachinelstMachine.ItemHeight = 16
        Me.MachinelstMachine.Location = New System.Drawing.Point(6, 27)
        Me.MachinelstMachine.Margin = New System.Windows.Forms.Padding(5)
        Me.MachinelstMachine.Name = "MachinelstMachine"
        Me.MachinelstMachine.Size = New System.Drawing.Size(408, 148)
        Me.MachinelstMachine.TabIndex = 12
        '
        'MachineLblHeading
        '
        Me.MachineLblHeading.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.MachineLblHeading.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MachineLblHeading.Location = New System.Drawing.Point(3, 0)
        Me.MachineLblHeading.Name = "MachineLblHeading"
        Me.MachineLblHeading.Size = New System.Drawing.Size(418, 22)
        Me.MachineLblHeading.TabIndex = 11
        Me.MachineLblHeading.Text = "Change ..."
        Me.MachineLblHeading.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PanelNoComms
        '
        Me.PanelNoComms.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PanelNoComms.Controls.Add(Me.TextBoxNoComms)
        Me.PanelNoComms.Controls.Add(Me.LabelNoComms)
        Me.PanelNoComms.Controls.Add(Me.NoCommsButtonGoOffline)
        Me.PanelNoComms.Location = New System.Drawing.Point(165, 97)
        Me.PanelNoComms.Name = "PanelNoComms"
        Me.PanelNoComms.Size = New System.Drawing.Size(598, 151)
        Me.PanelNoComms.TabIndex = 55
        Me.PanelNoComms.Visible = False
        '
        'TextBoxNoComms
        '
        Me.TextBoxNoComms.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBoxNoComms.CausesValidation = False
        Me.TextBoxNoComms.Enabled = False
        Me.TextBoxNoComms.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBoxNoComms.Location = New System.Drawing.Point(6, 25)
        Me.TextBoxNoComms.Multiline = True
        Me.TextBoxNoComms.Name = "TextBoxNoComms"
        Me.TextBoxNoComms.Size = New System.Drawing.Size(587, 80)
        Me.TextBoxNoComms.TabIndex = 13
        Me.TextBoxNoComms.TabStop = False
        Me.TextBoxNoComms.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'LabelNoComms
        '
        Me.LabelNoComms.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.LabelNoComms.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelNoComms.Location = New System.Drawing.Point(3, 0)
        Me.LabelNoComms.Name = "LabelNoComms"
        Me.LabelNoComms.Size = New System.Drawing.Size(594, 22)
        Me.LabelNoComms.TabIndex = 12
        Me.LabelNoComms.Text = "EZPGT COMMUNICATIONS"
        Me.LabelNoComms.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'NoCommsButtonGoOffline
        '
        Me.NoCommsButtonGoOffline.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NoCommsButtonGoOffline.Location = New System.Drawing.Point(240, 110)
        Me.NoCommsButtonGoOffline.Margin = New System.Windows.Forms.Padding(2)
        Me.NoCommsButtonGoOffline.Name = "NoCommsButtonGoOffline"
        Me.NoCommsButtonGoOffline.Size = New System.Drawing.Size(120, 30)
        Me.NoCommsButtonGoOffline.TabIndex = 16
        Me.NoCommsButtonGoOffline.Text = "GO OFFLINE"
        Me.NoCommsButtonGoOffline.UseVisualStyleBackColor = True
        '
        'PanelPopupMessage
        '
        Me.PanelPopupMessage.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PanelPopupMessage.Controls.Add(Me.cmdPopupMessageNo)
        Me.PanelPopupMessage.Controls.Add(Me.cmdPopupMessageYes)
        Me.PanelPopupMessage.Controls.Add(Me.cmdPopupMessageOK)
        Me.PanelPopupMessage.Controls.Add(Me.txtPopupMessage)
        Me.PanelPopupMessage.Controls.Add(Me.LblPopupMessage)
        Me.PanelPopupMessage.Location = New System.Drawing.Point(274, 188)
        Me.PanelPopupMessage.Name = "PanelPopupMessage"
        Me.PanelPopupMessage.Size = New System.Drawing.Size(456, 180)
        Me.PanelPopupMessage.TabIndex = 54
        Me.PanelPopupMessage.Visible = False
        '
        'cmdPopupMessageNo
        '
        Me.cmdPopupMessageNo.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdPopupMessageNo.Location = New System.Drawing.Point(270, 143)
        Me.cmdPopupMessageNo.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdPopupMessageNo.Name = "cmdPopupMessageNo"
        Me.cmdPopupMessageNo.Size = New System.Drawing.Size(80, 30)
        Me.cmdPopupMessageNo.TabIndex = 16
        Me.cmdPopupMessageNo.Text = "NO"
        Me.cmdPopupMessageNo.UseVisualStyleBackColor = True
        Me.cmdPopupMessageNo.Visible = False
        '
        'cmdPopupMessageYes
        '
        Me.cmdPopupMessageYes.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdPopupMessageYes.Location = New System.Drawing.Point(102, 143)
        Me.cmdPopupMessageYes.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdPopupMessageYes.Name = "cmdPopupMessageYes"
        Me.cmdPopupMessageYes.Size = New System.Drawing.Size(80, 30)
        Me.cmdPopupMessageYes.TabIndex = 15
        Me.cmdPopupMessageYes.Text = "YES"
        Me.cmdPopupMessageYes.UseVisualStyleBackColor = True
        Me.cmdPopupMessageYes.Visible = False
        '
        'cmdPopupMessageOK
        '
        Me.cmdPopupMessageOK.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdPopupMessageOK.Location = New System.Drawing.Point(186, 143)
        Me.cmdPopupMessageOK.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdPopupMessageOK.Name = "cmdPopupMessageOK"
        Me.cmdPopupMessageOK.Size = New System.Drawing.Size(80, 30)
        Me.cmdPopupMessageOK.TabIndex = 14
        Me.cmdPopupMessageOK.Text = "OK"
        Me.cmdPopupMessageOK.UseVisualStyleBackColor = True
        '
        'txtPopupMessage
        '
        Me.txtPopupMessage.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtPopupMessage.CausesValidation = False
        Me.txtPopupMessage.Enabled = False
        Me.txtPopupMessage.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPopupMessage.Location = New System.Drawing.Point(43, 30)
        Me.txtPopupMessage.Multiline = True
        Me.txtPopupMessage.Name = "txtPopupMessage"
        Me.txtPopupMessage.Size = New System.Drawing.Size(376, 108)
        Me.txtPopupMessage.TabIndex = 13
        Me.txtPopupMessage.TabStop = False
        Me.txtPopupMessage.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'LblPopupMessage
        '
        Me.LblPopupMessage.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.LblPopupMessage.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblPopupMessage.Location = New System.Drawing.Point(3, 0)
        Me.LblPopupMessage.Name = "LblPopupMessage"
        Me.LblPopupMessage.Size = New System.Drawing.Size(450, 22)
        Me.LblPopupMessage.TabIndex = 12
        Me.LblPopupMessage.Text = "EZPGT INFORMATION"
        Me.LblPopupMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'FrmMain
        '
        Me.ClientSize = New System.Drawing.Size(1121, 843)
        Me.Controls.Add(Me.PanelPopupMessage)
        Me.Controls.Add(Me.PanelNoComms)
        Me.Controls.Add(Me.PanelNewMachine)
        Me.Controls.Add(Me.PanelNewAdjustment)
        Me.Controls.Add(Me.cmdHide)
        Me.Controls.Add(Me.cmdGetCurve)
        Me.Controls.Add(Me.PanelStatus)
        Me.Controls.Add(Me.cmdButtonPGFLASH)
        Me.Controls.Add(Me.cmdAccessLevel)
        Me.Controls.Add(Me.cmdButtonQuickView2)
        Me.Controls.Add(Me.cmdButtonQuickView1)
        Me.Controls.Add(Me.cmdButtonSave)
        Me.Controls.Add(Me.cmdButtonLoad)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.TreeViewMainDebug)
        Me.Controls.Add(Me.TreeViewMainCals)
        Me.Controls.Add(Me.TreeViewMainSetups)
        Me.Controls.Add(Me.TreeViewMainAdj)
        Me.Controls.Add(Me.cmdCalibrations)
        Me.Controls.Add(Me.TreeViewMainDiags)
        Me.Controls.Add(Me.cmdDebug)
        Me.Controls.Add(Me.cmdAdjustments)
        Me.Controls.Add(Me.cmdProgramDebug)
        Me.Controls.Add(Me.cmdSetups)
        Me.Controls.Add(Me.cmdDiagnostics)
        Me.Controls.Add(Me.UserTreeView1)
        Me.Controls.Add(Me.UserTreeView2)
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(10, 50)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(1147, 3000)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(675, 270)
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.PanelStatus.ResumeLayout(False)
        Me.PanelNewAdjustment.ResumeLayout(False)
        Me.PanelNewAdjustment.PerformLayout()
        Me.PanelNewMachine.ResumeLayout(False)
        Me.PanelNoComms.ResumeLayout(False)
        Me.PanelNoComms.PerformLayout()
        Me.PanelPopupMessage.ResumeLayout(False)
        Me.PanelPopupMessage.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
