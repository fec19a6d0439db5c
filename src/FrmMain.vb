' This partial form class holds the main window's designer cleanup, its menu and button controls,
' and a large set of public and shared state fields. The constructor builds the controls by
' calling InitializeComponent. Shared fields belong to the type rather than to one window.
' Instance fields such as the display line texts, the state machine variables and the counters
' start at their declared values when the form is created.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices.Marshal
Imports System
Imports System.Timers
Imports System.Array
Imports System.ComponentModel
Imports System.Threading
Imports System.Runtime.InteropServices.ComTypes

Partial Friend Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Required designer variable.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    ''' <param name="Disposing">true if managed resources should be disposed; otherwise, false.</param>
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' The designer container is disposed only when Disposing is true. On a call with Disposing
        ' false, only the base class cleanup runs.
        If Disposing Then
            If components IsNot Nothing Then components.Dispose()
        End If
        ' Base disposal runs in both cases, after the component container has been released.
        MyBase.Dispose(Disposing)
    End Sub
    Public ToolTip1 As ToolTip
    Friend WithEvents SpeedToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents KToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents KToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents KToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents cmdProgramDebug As Button
    Friend WithEvents cmdDiagnostics As Button
    Friend WithEvents cmdAdjustments As Button

    'Variables that are Global to the program
    Public Shared PauseAllCommunications As Boolean = False
    ''' <summary>
    ''' Both list box fields are read from the default instances of FrmDebug and FrmPGFLASH when
    ''' this form is constructed. They then refer to the controls of those instances as they exist
    ''' at that moment.
    ''' </summary>
    Public DebugList As ListBox = FrmDebug.lstDebug
    Public FrmDebugIsVisible As Boolean = False
    Public PGFLASHlist As ListBox = FrmPGFLASH.LstPGFLASH
    Public PopupMessage As String
    Public ExpandedTreesHasChanged As Boolean
    Public OriginalSelectedTree As String
    Public DebugKeyWasPressed As String = ""
    Private Const WindowNormalWidth As Integer = 1143
    ''' <summary>
    ''' Both heights are 848 plus 35, which is 883, so only the width differs between the normal and
    ''' small window sizes.
    ''' </summary>
    Private Const WindowNormalHeight As Integer = 848 + 35
    Private Const WindowSmallWidth As Integer = 334
    Private Const WindowSmallHeight As Integer = 848 + 35

    ''' <summary>
    ''' Each button flag is a distinct power of two, so several presses can share one Integer. For
    ''' example, ENTER plus Up gives 9, and (9 And 8) &lt;&gt; 0 detects Up.
    ''' </summary>
    Const ButtonsPressedENTER As Integer = 1
    Const ButtonsPressedRight As Integer = 2
    Const ButtonsPressedDown As Integer = 4
    Const ButtonsPressedUp As Integer = 8
    Const ButtonsPressedLeft As Integer = 16
    Private DevicePathName As String ' A String to hold the path information.

    Private DeviceDetected As Boolean   ' Status flag

    Public TopLineText1 As String
    Public TopLineText2 As String
    Public BotLineText1 As String
    Public BotLineText2 As String
    Public RunningFlag As Boolean = False

    ' State machine variables
    Public TimeCalibrationState As Integer
    Public TimeCalibrationValue As Integer
    Public CommandsSubState As Integer = 0
    Public CommandsLineNumber As Integer = 0
    Public CommandsLastError As Integer = 0
    Public CommandsDebugFlag As Boolean = False

    'Interrupt counters
    Public HeartbeatCounter1ms As Integer = 0
    Public TimeSincePower1ms As Integer = 0

    'Inter-process communication variables
    Public ShutdownTheProgram As Boolean = False

    Private StartupSelectEZcalMaxIndex As Integer
    Private UpdateAllViewsState As Integer = 0
    Private DragDropSourceName As String

    ''' <summary>
    ''' These shared fields are common to every FrmMain instance, so the timer, stopwatch and
    ''' silence counters are not duplicated per window.
    ''' </summary>
    Private Shared tmrHeartbeat As System.Timers.Timer
    Public Shared ElapsedTimer As System.Diagnostics.Stopwatch
    Public Shared SecondsOfSilence As Integer
    Public Shared SilenceReported As Integer
    Public Shared SilenceSuspended As Boolean
    Public Shared CommsIsWorking As Boolean
    Public PauseCommunicationsDueToResize As Boolean
    Public UpdateElapsedTimer As Long
    Private EZcalPanelDrag As Boolean = False
    Private PanelStartLocation As Point
    Private MouseStartLocation As Point
    Private PGFLASHcolorreported As Boolean = False

    Public LOGGEDHELPstate As Integer = 0
    Public LOGGEDHELPsubstate As Integer = 0
    Public ChangeIndex As Integer = -1
    Public WhoTriggeredTheChange As TreeView
    Friend FrmMy As FrmMain
    ''' <summary>
    ''' The characters run in value order, so the character at index n is the hex digit for n. For
    ''' example, index 11 gives "B".
    ''' </summary>
    Public HexDigit As String = "0123456789ABCDEF"

    Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

End Class
