''' <summary>
''' Holds the program-wide settings shared by every form and control: screen size, default grid and
''' item limits, font sizes, option bit flags, input length limits, toggle layout fractions, alarm
''' states, timeouts and colours, plus one parsing helper. Members of a Module are in scope
''' everywhere without qualification, so other code reads these by bare name. The colour and
''' character-size entries are variables rather than constants, so code can change them at run time.
''' </summary>
Module Globals
    ' Constants ===========================================================================
    Public Const LCD_WIDTH = 1024
    Public Const LCD_HEIGHT = 600

    ''' <summary>
    ''' The default grid of 2 columns by 4 rows gives 8 cells, well under the MAX_NUM_ITEMS limit of
    ''' 64.
    ''' </summary>
    Public Const DEFAULT_NUM_COLUMNS = 2
    Public Const DEFAULT_NUM_ROWS = 4

    Public Const MAX_NUM_ITEMS = 64
    Public Const ITEM_SPACING = 4

    Public Const TITLE_FONTSIZE_BIG = 32 : Public Const TITLE_FONTSIZE_SMALL = 16
    Public Const VALUE_FONTSIZE_BIG = 32 : Public Const VALUE_FONTSIZE_SMALL = 24
    Public Const UNITS_FONTSIZE_BIG = 32 : Public Const UNITS_FONTSIZE_SMALL = 16

    Public Const BIG_TOP_OFFSET = 0.4
    Public Const SMALL_TOP_OFFSET = 0.6
    Public Const UNITS_WIDTH = 0.2

    ''' <summary>
    ''' Each flag is a distinct power of two, so flags combine with Or and are tested with And; for
    ''' example FLAG_SHOW_TITLE Or FLAG_SHOW_UNITS is &amp;H5, and (&amp;H5 And FLAG_SHOW_VALUE) is
    ''' 0.
    ''' </summary>
    Public Const FLAG_SHOW_TITLE = &H1
    Public Const FLAG_SHOW_VALUE = &H2
    Public Const FLAG_SHOW_UNITS = &H4
    Public Const FLAG_ALLOW_EMPTY = &H8
    Public Const FLAG_SHOW_CANCEL = &H10
    Public Const FLAG_IS_DOUBLE = &H20
    Public Const FLAG_DISALLOW_RESETVALUE = &H40
    Public Const FLAG_PIN_MODE = &H80
    Public Const FLAG_PIN_VISIBLE = &H100
    Public Const FLAG_BLANK_EDIT = &H200
    Public Const FLAG_BLANK_TOP_ROW = &H400

    Public Const MAX_LEN_ALPHA = 25
    Public Const MAX_LEN_NUMBER = 18
    Public Const MAX_LEN_PIN = 10

    Public Const GAUGE_HIHI = 95
    Public Const GAUGE_HI = 80

    Public Const REPORT_FONTSIZE = 16

    Public Const QRCODE_DEFAULT_PPB = 4

    ''' <summary>
    ''' Toggle style numbers start at 100, so TOGGLE_STYLE_START equals TOGGLE_STYLE_A and style B
    ''' follows as 101.
    ''' </summary>
    Public Const TOGGLE_STYLE_START = 100

    Public Const TOGGLE_STYLE_A = 100

    ''' <summary>
    ''' Style A parts are fractions of a 1 by 1 area: A1 takes the left 0.3 at full height, and A2
    ''' and A3 split the remaining 0.7 into top and bottom halves, so the three parts tile the area
    ''' exactly.
    ''' </summary>
    Public Const TOGGLE_A1_LEFT = 0
    Public Const TOGGLE_A1_TOP = 0
    Public Const TOGGLE_A1_WIDTH = 0.3
    Public Const TOGGLE_A1_HEIGHT = 1

    Public Const TOGGLE_A2_LEFT = 0.3
    Public Const TOGGLE_A2_TOP = 0
    Public Const TOGGLE_A2_WIDTH = 0.7
    Public Const TOGGLE_A2_HEIGHT = 0.5

    Public Const TOGGLE_A3_LEFT = 0.3
    Public Const TOGGLE_A3_TOP = 0.5
    Public Const TOGGLE_A3_WIDTH = 0.7
    Public Const TOGGLE_A3_HEIGHT = 0.5

    Public Const TOGGLE_STYLE_B = 101

    ''' <summary>
    ''' Style B puts B1 across the full width of the top half, then splits the bottom half into B2
    ''' (left 0.4) and B3 (right 0.6).
    ''' </summary>
    Public Const TOGGLE_B1_LEFT = 0
    Public Const TOGGLE_B1_TOP = 0
    Public Const TOGGLE_B1_WIDTH = 1
    Public Const TOGGLE_B1_HEIGHT = 0.5

    Public Const TOGGLE_B2_LEFT = 0
    Public Const TOGGLE_B2_TOP = 0.5
    Public Const TOGGLE_B2_WIDTH = 0.4
    Public Const TOGGLE_B2_HEIGHT = 0.5

    Public Const TOGGLE_B3_LEFT = 0.4
    Public Const TOGGLE_B3_TOP = 0.5
    Public Const TOGGLE_B3_WIDTH = 0.6
    Public Const TOGGLE_B3_HEIGHT = 0.5

    Public Const REPORT_BUTTON_WIDTH = 64
    Public Const REPORT_BUTTON_HEIGHT = 64
    Public Const REPORT_BUTTON_FONTSIZE = 14

    Public Const ALARMS_PER_PAGE = 8
    Public Const ALARMS_TEXTSIZE_DATE = 16
    Public Const ALARMS_TEXTSIZE = 24

    Public Const ALARMS_DATE_OFFSET = 25
    Public Const ALARMS_DATE_WIDTH = 0.255

    Public Const ALARM_STATE_ACCEPT_ALL = -1
    Public Const ALARM_STATE_CLEAR = 0
    Public Const ALARM_STATE_SET = 1
    Public Const ALARM_STATE_UNACC = 2
    ''' <summary>
    ''' Bitwise, 3 is SET (1) Or UNACC (2), and ACCEPT_ALL (-1) lies outside the 0 to 3 range of the
    ''' other states.
    ''' </summary>
    Public Const ALARM_STATE_SET_UNACC = 3

    ' 1 hour
    Public Const BACKLIGHT_TIMEOUT = 3600000

    ''' <summary>
    ''' Uses the same unit as BACKLIGHT_TIMEOUT, where 3600000 is one hour in milliseconds, so this
    ''' value is two seconds.
    ''' </summary>
    Public Const KEYPRESS_IGNORE_TIMEOUT = 2000
    ' =====================================================================================


    ' Colours =============================================================================
    Public TOGGLE_OFF_BGCOL = Color.LightGray
    Public TOGGLE_OFF_FGCOL = Color.Gray

    Public TOGGLE_ON_BGCOL = Color.Lime
    Public TOGGLE_ON_FGCOL = Color.Black

    Public LIVE_REPORT_CHAR_WIDTH As Double = 13
    Public LIVE_REPORT_CHAR_HEIGHT As Double = 23

    Public LIST_NORMAL_BG_COL = Color.LightGray
    Public LIST_NORMAL_FG_COL = Color.Black

    Public LIST_HIGHLIGHT_BG_COL = Color.Gray
    Public LIST_HIGHLIGHT_FG_COL = Color.White

    Public ALARM_STATE_BGCOL = Color.LightGray
    Public ALARM_STATE_ACCEPT_ALL_FGCOL = Color.FromArgb(36, 107, 178)
    Public ALARM_STATE_CLEAR_FGCOL = Color.Green
    Public ALARM_STATE_SET_FGCOL = Color.FromArgb(255, 153, 51)
    Public ALARM_STATE_UNACC_FGCOL = Color.Red
    ' =====================================================================================

    ' Subs ================================================================================
    Function TryParse(ByVal val As String, ByRef var As Integer) As Boolean
        ' Returns True and stores the number only when Integer.Parse succeeds; on any exception,
        ' such as Nothing, "abc" or "3000000000" (beyond Integer range), the assignment never
        ' happens, so var keeps its old value.
        Try
            var = Integer.Parse(val)
            TryParse = True
        Catch
            TryParse = False
        End Try
    End Function
    ' =====================================================================================
End Module
