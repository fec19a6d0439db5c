Partial Friend Class FrmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents cmdSetups As Button
    Friend WithEvents cmdCalibrations As Button
    Friend WithEvents cmdDebug As Button
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents BackgroundWorkerCOMMS As System.ComponentModel.BackgroundWorker
    Friend WithEvents TreeViewMainDiags As TreeView
    Friend WithEvents TreeViewMainAdj As TreeView
    Friend WithEvents TreeViewMainSetups As TreeView
    Friend WithEvents TreeViewMainCals As TreeView
    Friend WithEvents TreeViewMainDebug As TreeView
    Friend WithEvents UserTreeView1 As TreeView
    Friend WithEvents cmdEZcalENTER As Button
    Friend WithEvents cmdEZcalRight As Button
    Friend WithEvents cmdEZcalLeft As Button
    Friend WithEvents cmdEZcalDown As Button
    Friend WithEvents cmdEZcalUp As Button
    Friend WithEvents cmdEZcalESC As Button
    Friend WithEvents Panel1 As Panel
    Friend WithEvents lblBottomLine As Label
    Friend WithEvents lblTopLine As Label
    Friend WithEvents cmdButtonLoad As Button
    Friend WithEvents cmdButtonSave As Button
    Friend WithEvents cmdButtonQuickView1 As Button
    Friend WithEvents cmdButtonQuickView2 As Button
    Friend WithEvents BackgroundWorkerPopup As System.ComponentModel.BackgroundWorker
    Friend WithEvents cmdAccessLevel As Button
    Friend WithEvents cmdButtonPGFLASH As Button
    Friend WithEvents lblEzcalHeading As Label
    Friend WithEvents PanelStatus As Panel
    Friend WithEvents lblSpeed As Label
End Class
