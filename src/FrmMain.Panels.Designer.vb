Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblHelp As Label
    Friend WithEvents lblMachineCode As Label
    Friend WithEvents lblDataName As Label
    Friend WithEvents lblDebugState As Label
    Friend WithEvents cmdGetCurve As Button
    Friend WithEvents FolderBrowserDialog1 As FolderBrowserDialog
    Friend WithEvents cmdHide As Button
    Public WithEvents PanelNewAdjustment As Panel
    Friend WithEvents AdjustmentLblHeading As Label
    Friend WithEvents AdjustmentLblDebug As Label
    Friend WithEvents AdjustmenttxtNew As TextBox
    Friend WithEvents AdjustmentVScrollNew As VScrollBar
    Friend WithEvents AdjustmentcmdButtonOK As Button
    Friend WithEvents AdjustmentcmdButtonCancel As Button
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Public WithEvents PanelNewMachine As Panel
    Friend WithEvents MachineLblHeading As Label
    Friend WithEvents MachineLblDebug As Label
    Friend WithEvents MachinecmdButtonOK As Button
    Friend WithEvents MachinecmdButtonCancel As Button
    Friend WithEvents MachinelstMachine As ListBox
    Friend WithEvents PanelPopupMessage As Panel
    Friend WithEvents LblPopupMessage As Label
    Friend WithEvents txtPopupMessage As TextBox
    Friend WithEvents cmdPopupMessageOK As Button
    Friend WithEvents cmdPopupMessageNo As Button
    Friend WithEvents cmdPopupMessageYes As Button
    Friend WithEvents PanelNoComms As Panel
    Friend WithEvents TextBoxNoComms As TextBox
    Friend WithEvents LabelNoComms As Label
    Friend WithEvents NoCommsButtonGoOffline As Button
    Friend WithEvents UserTreeView2 As TreeView
End Class
