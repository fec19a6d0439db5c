''' <summary>
''' Gathers FrmFileOpen's ten recent-file buttons and their ten context menus into parallel arrays,
''' so that index i in one refers to the same slot as index i in the other.
''' </summary>
Module ModuleButtons
    Public RecentButtons As Button() = {FrmFileOpen.Button1, FrmFileOpen.Button2, FrmFileOpen.Button3, FrmFileOpen.Button4, FrmFileOpen.Button5, FrmFileOpen.Button6, FrmFileOpen.Button7, FrmFileOpen.Button8, FrmFileOpen.Button9, FrmFileOpen.Button10}
    Public RecentButtonMenus As ContextMenuStrip() = {FrmFileOpen.ContextMenuStrip1, FrmFileOpen.ContextMenuStrip2, FrmFileOpen.ContextMenuStrip3, FrmFileOpen.ContextMenuStrip4, FrmFileOpen.ContextMenuStrip5, FrmFileOpen.ContextMenuStrip6, FrmFileOpen.ContextMenuStrip7, FrmFileOpen.ContextMenuStrip8, FrmFileOpen.ContextMenuStrip9, FrmFileOpen.ContextMenuStrip10}
End Module
