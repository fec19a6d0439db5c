' FullMenuItem holds a menu item's top and bottom message indexes, its four selection targets and
' its units, display, change, lookup and address codes; ShortMenuItem keeps those codes plus a
' name, parent, previous value and three flags.
Option Strict On
Option Explicit On
Public Structure FullMenuItem
    ''' <summary>
    ''' Dim inside a Structure declares a public field, so every member here is public.
    ''' </summary>
    Dim TopMessageIndex As Integer
    Dim BottomMessageIndex As Integer
    Dim SelectLeft As Integer
    Dim SelectRight As Integer
    Dim SelectEsc As Integer
    Dim SelectEnter As Integer
    Dim UnitsCode As String
    Dim SpecialCode As Integer
    Dim DisplayCode As Integer
    Dim ChangeCode As Integer
    Dim LookupPrefix As Integer
    Dim AddrStart As Integer
    Dim AddrLen As Integer
End Structure
Public Structure ShortMenuItem
    Dim ItemName As String
    Dim UnitsCode As String
    Dim SpecialCode As Integer
    Dim DisplayCode As Integer
    Dim ChangeCode As Integer
    Dim LookupPrefix As Integer
    Dim AddrStart As Integer
    Dim AddrLen As Integer
    Dim Parent As Integer
    Dim PreviousValue As Long
    Dim Visible As Boolean
    Dim InvalidDisplayMessage As Boolean
    Dim IsAdjustable As Boolean
End Structure
