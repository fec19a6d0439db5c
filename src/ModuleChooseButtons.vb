''' <summary>
''' Holds the nine choose buttons of FrmEZCALMAXchoose in order, so array position i - 1 is button i
''' and ButtonClick(i).
''' </summary>
Module ModuleChooseButtons
    'max 9 EZCAL MAX connected. 
    Public EZCALMAXbuttons() As Button = {FrmEZCALMAXchoose.ChooseButton1, FrmEZCALMAXchoose.ChooseButton2, _
    FrmEZCALMAXchoose.ChooseButton3, FrmEZCALMAXchoose.ChooseButton4, FrmEZCALMAXchoose.ChooseButton5, _
    FrmEZCALMAXchoose.ChooseButton6, FrmEZCALMAXchoose.ChooseButton7, FrmEZCALMAXchoose.ChooseButton8, _
    FrmEZCALMAXchoose.ChooseButton9}
End Module
