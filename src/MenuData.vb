''' <summary>
''' Holds program-wide state that other modules set and read: the connected machine's identity
''' strings, save, load and flash flags, menu and message tables, controller address buffers,
''' fetch-group bounds, menu-section names, adjustment values and popup text. It declares no
''' procedures. In the code shown, GetCurveSaveFile writes MachineCodeMpart and MachineCodeVpart
''' into a curve file's header, and ReadTheGetCurveFile puts its error text in FrmMessagePopupText.
''' </summary>
Module MenuData
    Public MachineCode As String
    ''' <summary>
    ''' GetCurveSaveFile writes this after "PGT=", and ReadTheGetCurveFile reads such a line back
    ''' only when it begins "PGT=M", so this value is expected to begin with M; the V part is read
    ''' back the same way through "PGT=V".
    ''' </summary>
    Public MachineCodeMpart As String
    Public MachineCodeVpart As String
    Public OFFLINEmpartmissing As Boolean
    Public MachineStuckInBoot As Boolean
    Public MachineStuckInBootReported As Boolean
    Public BootEntryDelay As Integer
    Public BootExitDelay As Integer

    Public PGTCOMMSMODE As Boolean
    Public PGTfullfilename As String
    Public ApplicationName As String
    Public ApplicationVersion As String
    Public PGTfileisbad As Boolean
    Public DataFilePath As String = ""
    Public MenuLineNumber As Long
    Public MelneVioDebug As Boolean = False
    Public MelneVioDebugAccessLevel As Integer

    Public SAVEpending As Boolean = False
    Public SAVEfilename As String
    Public PreSaveEveryMenuNumber As Integer
    Public FileSequenceNumber As Integer
    Public QSAVEtriggered As Boolean = False

    Public LOADhasfinished As Boolean = False
    Public LOADfilepath As String
    Public LOADfilename As String
    Public LOADdragdropflag As Boolean = False

    Public ClipboardTextPending As String = ""
    Public PGFLASHdragdropflag As Boolean = False
    Public PGFLASHfilename As String
    Public PGFLASHfiledate As Date
    Public PGFLASHstate As Integer
    Public PGFLASHaddr As Integer
    Public PGFLASHtimedelay As Integer
    Public PGFLASHmostrecentfilenameforthisM As String
    Public PGFLASHmostrecentfiledate As Date
    Public PGFLASHwithcontrol As Boolean
    Public SAVEwithcontrol As Boolean

    Public LOADwithcontrol As Boolean
    Public LOADwithRestore As Boolean

    Public ChooseOFFLINEmode As Integer = 0
    Public OFFLINEmode As Integer = 0

    ''' <summary>
    ''' VB array declarations give the upper index, not the size, so MenuItems holds 2001 entries,
    ''' indexed 0 to 2000.
    ''' </summary>
    Public Const MaximumMenus As Integer = 2000
    Public MenuItems(MaximumMenus) As ShortMenuItem

    ''' <summary>
    ''' An upper bound of 65535 gives 65536 slots, one for every unsigned 16-bit message number;
    ''' MenuMessagesNew runs parallel to MenuMessages by index.
    ''' </summary>
    Public Const MaximumMessages As Integer = 65535
    Public MenuMessages(MaximumMessages) As String
    Public MenuMessagesNew(MaximumMessages) As Boolean
    Public MenuMessageIsInvalid As Boolean = False
    Public MenuMessageIsInvalid2 As Boolean = False
    Public FetchMissingMessage As Integer

    ''' <summary>
    ''' AddrValue, AddrUpdated and AddrIsAdjustable are parallel arrays over addresses 0 to 10099;
    ''' the values are held as signed 16-bit Short.
    ''' </summary>
    Public Const MaxAddresses As Integer = 10099
    Public AddrValue(MaxAddresses) As Short
    Public AddrUpdated(MaxAddresses) As Boolean
    Public AddrIsAdjustable(MaxAddresses) As Boolean

    ''' <summary>
    ''' Indices 0 to 100 give 101 groups; the three group arrays run in parallel by group index.
    ''' </summary>
    Public Const MaxGroups As Integer = 100
    Public MinFetchInGroup(MaxGroups) As Integer
    Public MaxFetchInGroup(MaxGroups) As Integer
    Public OriginalMaxFetchInGroup(MaxGroups) As Integer
    Public CurrentFetchCount As Integer
    Public FetchGroup As Integer
    Public FetchState As Integer
    Public LastFetchAddr As Integer
    Public FetchCurrent As Boolean
    Public Const MAXFETCHONEREAD As Integer = 50

    Public HELPLOGstartaddr As Integer
    Public HELPLOGactualsize As Integer
    ''' <summary>
    ''' HELPLOGvalue has 33 slots, indices 0 to 32.
    ''' </summary>
    Public Const MAXHELPLOG As Integer = 32
    Public HELPLOGvalue(MAXHELPLOG) As Integer
    Public LogAddrFirst As Integer
    Public LogAddrLast As Integer
    Public SerialAddr As Integer
    Public CalDateAddr As Integer

    Public ControllerSoftwareName As String
    Public ControllerSoftwareVersionName As String
    Public ControllerSoftwareDisplayed As Boolean
    Public MenuBuildDate As String

    Public MinMaxSectionFound As Boolean = False
    Public MinMaxSectionMissingWarning As Boolean = False
    Public MinMaxSectionNeedsToBeCreated As Boolean = False
    Public MinMaxSectionIsDifferent As Boolean = False
    Public MinMaxSectionDifferenceDescription As String
    Public MinMaxSectionDifferenceCount As Integer

    ''' <summary>
    ''' MENUSECTIONSCOUNT is the highest section index, not the number of sections: MenuSections
    ''' lists nine names at indices 0 to 8, and MenuSectionStart and MenuSectionEnd have the same
    ''' nine slots.
    ''' </summary>
    Public Const MENUSECTIONSCOUNT As Integer = 8
    Public MenuSections() As String = {"DIAGNOSTICS", "ADJUSTMENTS", "LOG", "SETUPS", "CALIBRATIONS", "HELP", "DEBUG", "SERIAL NUMBER", "HELPMESSAGES"}
    Public MenuSectionStart(MENUSECTIONSCOUNT) As Integer
    Public MenuSectionEnd(MENUSECTIONSCOUNT) As Integer

    Public ActiveTree As TreeView
    Public ActiveTreeFlag As Boolean
    Public ActiveSerialNumberFlag As Boolean

    Public MenuFetchState As Integer
    Public MenuNumber As Integer
    Public HighestMenuNumber As Integer
    Public MenuFetchName As String
    ''' <summary>
    ''' Two beyond the last section index gives 11 entries, indices 0 to 10; MostRecentNodeSet runs
    ''' in parallel.
    ''' </summary>
    Public MostRecentNode(MENUSECTIONSCOUNT + 2) As TreeNode
    Public MostRecentNodeSet(MENUSECTIONSCOUNT + 2) As Boolean

    Public AddrModel As Integer
    Public AddrCustomer As Integer
    Public AddrStandard As Integer

    Public FetchAllChangeable As Boolean = False
    Public FetchAllChangeablePending As Boolean = False
    Public FetchAllChangeableDone As Boolean = False
    Public FetchNeededByModelDump As Integer = 0
    Public FetchElapsedTimer As Long

    Public ControllerMenuChecksum As Integer
    Public FileMenuChecksum As Integer

    Public ChartImage As Bitmap
    Public ChartImageCopy As Boolean = False

    ''' <summary>
    ''' Nine entries, indices 0 to 8.
    ''' </summary>
    Public BitMask(8) As Integer

    Public AdjustmentState As String
    Public AdjustmentFirstKeypress As Boolean
    Public AdjustmentChangeIndex As Integer
    Public AdjustmentItemName As String
    Public AdjustmentValueCurrent As Integer
    Public AdjustmentValueMin As Integer
    Public AdjustmentValueMax As Integer
    Public AdjustmentValueDecimals As Integer
    Public AdjustmentScaleTrick As Integer
    Public AdjustmentValueNew As Integer
    Public AdjustmentChangeDebugMessage As String

    Public MachineFlashCode As Integer = 0
    Public MachineHelpCode As Integer = 0
    Public MachineHelpMessage As String = ""
    Public MachineHelpChanged As Boolean = False

    Public MachineMsgPrefix As Integer
    Public MachineMsgFetchThis As Integer
    Public MachineMsgFetchLast As Integer
    Public MachineMsgFetchPending As Boolean
    Public MachineMsgFetchDone As Boolean

    Public FrmMessagePopupText As String = ""
    Public FrmMessagePopupOK As Integer = 0
    Public RefetchMenusFlag As Integer = 0
    Public FrmMessagePopupDueToRefetch As Boolean = False
    Public PopupX As Integer = 0
    Public PopupY As Integer = 0

    Public AccessLevelChanged As Boolean = False
    Public AccessLevelChangeFailed As Boolean = False
    Public AccessLevel As Integer = 3
    Public NeedToClearAllTrees As Boolean = False
End Module
