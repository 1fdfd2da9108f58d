' Draws an on-screen keyboard for an attached edit control. The user moves a highlight over the
' keys with the arrow keys and types the highlighted key with Enter. The constructor picks five
' rows of characters by language; MapCalculate turns them into key rectangles in uMap, and
' DrawControl paints them into the bitmap bmpControl and copies it to the screen. Each event
' handler first stores a MODEPAINT value in paintMode and appends it to aPaintMode, then paints at
' once through CreateGraphics or calls Invalidate so OnPaint does it. A form timer blinks the
' highlighted key, and OnEnterKey briefly hands focus to the edit control to deliver the key, then
' takes focus back.
Option Explicit On

Imports System.Drawing
Imports System.Threading

''' <summary>
''' Inherits Control directly and paints everything itself. m_Ctl must be a clsEditMobile for
''' positioning and Enter to work, because both cast it with CType and the cast throws for any other
''' control type.
''' </summary>
Public Class clsSipMobile
    Inherits System.Windows.Forms.Control

#Region "Declarations"
#Region " MemberVariables"
    ''' <summary>
    ''' Frame settings; DrawControl reads them on every full redraw, and the property setters below
    ''' repaint immediately after storing a new value.
    ''' </summary>
    Private m_FrameColor As System.Drawing.Color = SystemColors.WindowFrame
    Private m_blnFrame As Boolean = False
    Private m_intFrameWidth As Integer = 1
    Private m_blnFrame3D As Boolean = False
    ''' <summary>
    ''' Edit control the keyboard serves; when set, DrawControl places the keyboard next to it on
    ''' each rebuild and OnEnterKey sends the typed keys to it.
    ''' </summary>
    Private m_Ctl As Control = Nothing
    ''' <summary>
    ''' One string per keyboard row, filled by New. Characters with codes 0 to 32 become function
    ''' keys through MapAscii2Type and the rest are typed as themselves. MapCalculate rewrites each
    ''' string to upper or lower case in place.
    ''' </summary>
    Private m_astrLines() As String

#End Region
#Region "MemberObjects"
    ''' <summary>
    ''' Raised from DrawControl only when Enter or Escape is the key just released; no other key
    ''' raises it.
    ''' </summary>
    Public Event KeyPressed As KeyPressedEventHandler
#End Region

#Region "DataType"
    Delegate Sub KeyPressedEventHandler(ByVal sender As Object, ByVal key As Keys)
    ''' <summary>
    ''' Meaning and geometry of one key: ch is its character, des its caption for function keys, and
    ''' x, y, w, h its rectangle relative to the frame inset, since DrawKey adds xMap and yMap.
    ''' </summary>
    Private Structure UDT_KEY
        Public ch As Char
        Public type As eCHARTYPE
        Public des As String
        Public x As Integer
        Public y As Integer
        Public w As Integer
        Public h As Integer
    End Structure
    ''' <summary>
    ''' keysnonstandard counts the function keys in the row; MapCalculate divides the row's leftover
    ''' width among them.
    ''' </summary>
    Private Structure UDT_ROW
        Public key() As UDT_KEY
        Public keysnonstandard As Integer
    End Structure

    ''' <summary>
    ''' Key layouts, chosen by the language (LNGG) passed to New; the *_LAT layouts serve the
    ''' languages that share them. Languages not named here get the Italian layout.
    ''' </summary>
    Private Enum eSETKEY
        ITALIANO = LNGG.IT
        INGLESE_LAT = LNGG.EN
        FRANCESE = LNGG.FR
        ESPANA = LNGG.ES
        PORTOGHESE = LNGG.PR
        BELGIO = LNGG.NL
        REPCECA = LNGG.CZ
        SLOVAKIA = LNGG.SL
        SLOVAKIA_LAT = LNGG.CR
        GRECO = LNGG.GR
        UNGHERIA = LNGG.HU
        POLONIA = LNGG.PL
        SVEZIA = LNGG.SW
        FINLANDIA = LNGG.FI
        NORVEGIA = LNGG.NO
        DANIMARCA = LNGG.DA
        RUSSIAN_LAT = LNGG.BG
        RUSSIAN = LNGG.RU
        KOREANO = LNGG.KO
        FRANCESE_LAT = LNGG.CA
    End Enum

    ''' <summary>
    ''' Kind of key; every kind except standard is drawn with a caption or an arrow and handled
    ''' specially by OnEnterKey.
    ''' </summary>
    Private Enum eCHARTYPE
        standard
        NUMERIC
        BACKSPACE
        TAB
        CAPSLOCK
        SHIFT
        ENTER
        CTRL
        DOWN
        UP
        RIGHT
        LEFT
        SPACE
    End Enum

    ''' <summary>
    ''' False means the next RESIZE paint must reposition the control and rebuild uMap. Leave,
    ''' OnEnterKey and ResetCtrl clear it to force that, and DrawControl sets it again after
    ''' rebuilding.
    ''' </summary>
    Private ctlReady As Boolean = False
    ''' <summary>
    ''' Drawing offset of the key grid, set to the frame width on each rebuild.
    ''' </summary>
    Private xMap As Integer = 0
    Private yMap As Integer = 0
    ''' <summary>
    ''' Caps Lock state read at each rebuild; it decides whether MapCalculate upper- or lower-cases
    ''' the rows.
    ''' </summary>
    Private blnCaps As Boolean = False

    ''' <summary>
    ''' Off-screen image of the whole control, recreated at client size by OnResize. Every full
    ''' redraw draws into it and then copies it out with one DrawImage call.
    ''' </summary>
    Private bmpControl As Bitmap
    Private grBmpControl As Graphics
    Private grControl As Graphics


    ''' <summary>
    ''' Whether a physical key is held. OnKeyDown sees DOWN when a key auto-repeats, and then moves
    ''' the highlight without waiting for key up.
    ''' </summary>
    Private Enum eSTATUSKEY
        none
        DOWN
        UP
    End Enum
    Private sKey As eSTATUSKEY = eSTATUSKEY.none
    Private eKey As Keys
    Private eChar As Char
    Private eMouseX As Integer
    Private eMouseY As Integer

    ''' <summary>
    ''' Previous key released and the milliseconds between the last two key releases, taken from
    ''' Environment.TickCount in OnKeyUp; -1 marks no previous key.
    ''' </summary>
    Private eKeyPrec As Keys = CType(-1, Keys)
    Private eCharPrec As Char
    Private tUp As Integer
    Private tiUp As Integer = -1
    ''' <summary>
    ''' Key rows built by MapCalculate. The array starts as one empty row, and DrawControl draws
    ''' keys only once it holds more than one row.
    ''' </summary>
    Private uMap() As UDT_ROW
    ''' <summary>
    ''' Row (iMapY) and column (iMapX) of the highlighted key; both are -1 until the first rebuild
    ''' sets them to 0.
    ''' </summary>
    Private iMapX As Integer
    Private iMapY As Integer

    ''' <summary>
    ''' Reason for the latest paint. DrawControl branches on paintMode to draw only the caret key,
    ''' move the highlight, or redraw everything.
    ''' </summary>
    Private Enum MODEPAINT
        none
        RESIZE
        LAYOUT
        LAYOUT_FRAME
        LAYOUT_3D
        LAYOUT_FRAMEWIDTH
        LAYOUT_FRAMECOL
        FOCUS
        LOSTFOCUS
        VALUECHANGED
        KEYDOWN
        KEYPRESS
        KEYUP
        CLICKCARET
        CARET
    End Enum
    Private paintMode As MODEPAINT = MODEPAINT.none
    ''' <summary>
    ''' History of every paint reason, grown by one with ReDim Preserve at each request and never
    ''' trimmed; OnPaint only asks whether RESIZE ever occurred.
    ''' </summary>
    Private aPaintMode() As MODEPAINT
    Private idxPM As Integer = -1
    Private tDown As Integer = -1
#End Region

#Region "Constants"
    ''' <summary>
    ''' Milliseconds between caret blinks, also the pause OnEnterKey waits after focusing the edit
    ''' control.
    ''' </summary>
    Private Const INTERVAL_BLINK As Integer = 500
#End Region

    ''' <summary>
    ''' How DrawKey colours a key: LAYOUT for the full redraw, REGULAR for a plain key, REVERSE for
    ''' the white-on-black highlight.
    ''' </summary>
    Private Enum eMODEBLINK
        LAYOUT
        REGULAR
        REVERSE
    End Enum
    ''' <summary>
    ''' blnBlinkOn lets the timer blink the caret only while focused; blnBlinkOnOff chooses reversed
    ''' or plain for the next tick.
    ''' </summary>
    Private blnBlinkOn As Boolean = False
    Private blnBlinkOnOff As Boolean
    Private brBackColor As SolidBrush = Nothing
    ''' <summary>
    ''' Set by the on-screen Shift key. The next non-Shift key typed toggles Caps Lock back, so
    ''' Shift applies to one key only.
    ''' </summary>
    Private blnShiftKey As Boolean

#Region "Debug"
    ''' <summary>
    ''' Debug categories passed to DebugString, which returns at once.
    ''' </summary>
    Public Enum eMODEDBG
        EVENTIPROPRIETA
        SCROLLING
    End Enum

    Private Structure DBGPAINTS
        Public p As MODEPAINT
        Public col As Color
        Public R As Byte
        Public G As Byte
        Public B As Byte
    End Structure
    ''' <summary>
    ''' Shared brushes and pens for DrawKey, created once per control instead of at every key drawn.
    ''' </summary>
    Private brColorBlue As New SolidBrush(Color.Blue)
    Private brColorBlack As New SolidBrush(Color.Black)
    Private brColorRed As New SolidBrush(Color.Red)
    Private brColorLightGray As New SolidBrush(Color.LightGray)
    Private brColorDimGray As New SolidBrush(Color.DimGray)
    Private brColorWhite As New SolidBrush(Color.White)
    Private peColorBlue As New Pen(Color.Blue)
    Private peColorWhite As New Pen(Color.White)
    Private peColorBlack As New Pen(Color.Black)
    Private peColorLightGray As New Pen(Color.LightGray)
    Private peColorDimGray As New Pen(Color.DimGray)

    Private modedbg As eMODEDBG = eMODEDBG.EVENTIPROPRIETA
    Private col As Color
    Private aDbg() As DBGPAINTS
    Private idxDbg As Integer = -1
#End Region
#End Region

    ''' <summary>
    ''' Clears key, blink and timing state and rereads Caps Lock before a rebuild. DrawControl calls
    ''' it and then sets ctlReady back to True, so the False here is transient. The back-colour
    ''' brush is recreated so keys pick up a changed BackColor.
    ''' </summary>
    Private Sub ResetCtrl()
        ' blnCaps is True only when the value returned for Keys.CapsLock is exactly 1.
        blnCaps = IIf(modCe.GetKeyState(Keys.CapsLock) = 1, True, False)
        sKey = eSTATUSKEY.none
        ctlReady = False
        tiUp = -1
        tDown = -1
        blnBlinkOn = False


        idxDbg = -1
        eKeyPrec = CType(-1, Keys)
        brBackColor = New SolidBrush(BackColor)
    End Sub


#Region "Costruttori"
    ''' <summary>
    ''' setKeys is compared with eSETKEY, whose values are the LNGG codes; the default -1 or any
    ''' unlisted code takes the Case Else layout. Every case fills exactly five rows. Rows 0 to 3
    ''' start with a function key code (0 for 123, Tab, 1 for Caps, 2 for Shift), row 0 ends with
    ''' Backspace, row 3 ends with Enter, and row 4 is Left, Space, Right (Chr(6), space, Chr(7)).
    ''' </summary>
    Public Sub New(Optional ByVal setKeys As Integer = -1)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "New")

        ' The blink timer starts disabled; OnGotFocus enables it.
        Me.tmr = New System.Windows.Forms.Timer()
        tmr.Interval = INTERVAL_BLINK
        tmr.Enabled = False
        Me.blnCaps = False
        Select Case setKeys
            Case eSETKEY.FRANCESE
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?ß" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "qwertyuiopüµç"
                i += 1
                m_astrLines(i) = Chr(1) & "asdfghjklöä@"
                i += 1
                m_astrLines(i) = Chr(2) & "zxcvbnm,.-_" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
            Case eSETKEY.RUSSIAN, eSETKEY.RUSSIAN_LAT
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "ЙЦУКЕНГШЩЗХЪ^"
                i += 1
                m_astrLines(i) = Chr(1) & "ФЫВАПРОЛДЖЗ\@"
                i += 1
                m_astrLines(i) = Chr(2) & "ЯЧСМИТЬБЮ,-" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
            Case eSETKEY.ITALIANO
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?Əĺ" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "qwertyuiopèéìşç"
                i += 1
                m_astrLines(i) = Chr(1) & "asdfghjklòöàùü@"
                i += 1
                m_astrLines(i) = Chr(2) & "zxcvbnm,.-_ğ" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
            Case eSETKEY.ESPANA, eSETKEY.INGLESE_LAT
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "qwertyuiopèéì"
                i += 1
                m_astrLines(i) = Chr(1) & "asdfghjklñç@"
                i += 1
                m_astrLines(i) = Chr(2) & "zxcvbnm,.-_" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
            Case eSETKEY.PORTOGHESE
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?ì@" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "qwertyuiopèéêú"
                i += 1
                m_astrLines(i) = Chr(1) & "asdfghjklñçòóôõ"
                i += 1
                m_astrLines(i) = Chr(2) & "zxcvbnm,.-_àáâã" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
            Case eSETKEY.GRECO
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "·ςΕΡΤΥΘΙΟΠèéì"
                i += 1
                m_astrLines(i) = Chr(1) & "ΑΣΔΦΓΗΞΚΛòàù@"
                i += 1
                m_astrLines(i) = Chr(2) & "ΖΧΨΩΒΝΜ,.-_" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
            Case eSETKEY.SLOVAKIA, eSETKEY.SLOVAKIA_LAT
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "QWERTZUIOPŠĐ÷x"
                i += 1
                m_astrLines(i) = Chr(1) & "ASDFGHJKLČĆŽŁß"
                i += 1
                m_astrLines(i) = Chr(2) & "YXCVBNM,.-_@" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
            Case eSETKEY.REPCECA
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "QWERTZUIOPěščř"
                i += 1
                m_astrLines(i) = Chr(1) & "ASDFGHJKLžỳáíé"
                i += 1
                m_astrLines(i) = Chr(2) & "YXCVBNM,.-_@" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
            Case eSETKEY.UNGHERIA
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?@" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "QWERTZUIOPŐÖÚÜ"
                i += 1
                m_astrLines(i) = Chr(1) & "ASDFGHJKLÉÁŰßÓ"
                i += 1
                m_astrLines(i) = Chr(2) & "ÍYXCVBNM÷x,.-_" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
            Case eSETKEY.POLONIA
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?@" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "QWERTZUIOPńćżć"
                i += 1
                m_astrLines(i) = Chr(1) & "ASDFGHJKLśęźóąß"
                i += 1
                m_astrLines(i) = Chr(2) & "YXCVBNM÷.,-_" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
            Case eSETKEY.DANIMARCA
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?@" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "QWERTYUIOPă"
                i += 1
                m_astrLines(i) = Chr(1) & "ASDFGHJKLøæ’"
                i += 1
                m_astrLines(i) = Chr(2) & "ZXCVBNM.,-_" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
            Case eSETKEY.SVEZIA
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?@" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "QWERTYUIOPă"""
                i += 1
                m_astrLines(i) = Chr(1) & "ASDFGHJKLÖÄ’"
                i += 1
                m_astrLines(i) = Chr(2) & "ZXCVBNM.,-_" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
            Case eSETKEY.NORVEGIA
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?@" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "QWERTYUIOP^"""
                i += 1
                m_astrLines(i) = Chr(1) & "ASDFGHJKLé'"
                i += 1
                m_astrLines(i) = Chr(2) & "ZXCVBNM.,-_" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
            Case eSETKEY.FINLANDIA
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?@" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "QWERTYUIOP""*"
                i += 1
                m_astrLines(i) = Chr(1) & "ASDFGHJKL+’"
                i += 1
                m_astrLines(i) = Chr(2) & "ZXCVBNM.,-_" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
            Case eSETKEY.BELGIO, eSETKEY.FRANCESE_LAT
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?@" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "AZERTYUIOPçì""^"
                i += 1
                m_astrLines(i) = Chr(1) & "QSDFGHJKLMùèéà"
                i += 1
                m_astrLines(i) = Chr(2) & "WZXCVBN?.,-_" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
            Case eSETKEY.KOREANO
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?@" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "ㅂㅈㄷㄱㅅㅛㅕㅑㅐㅔ[{]}"
                i += 1
                m_astrLines(i) = Chr(1) & "ㅁㄴㅇㄹㅎㅗㅓㅏㅣ;:'\"
                i += 1
                m_astrLines(i) = Chr(2) & "\ㅋㅌㅊㅍㅠㅜㅡ,<.>/?" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
            ' Layout for -1 and for any code without its own case above.
            Case Else
                ReDim m_astrLines(4)
                Dim i As Integer = 0
                m_astrLines(i) = vbNullChar & "1234567890=?" & vbBack
                i += 1
                m_astrLines(i) = vbTab & "qwertyuiopèéì"
                i += 1
                m_astrLines(i) = Chr(1) & "asdfghjklòàù@"
                i += 1
                m_astrLines(i) = Chr(2) & "zxcvbnm,.-_" & vbCr
                i += 1
                m_astrLines(i) = Chr(6) & " " & Chr(7)
                i += 1
        End Select
        ' One empty row: DrawControl tests uMap.Length > 1, so no keys are drawn before
        ' MapCalculate runs.
        ReDim uMap(0)
        iMapX = -1
        iMapY = -1
    End Sub
#End Region

#Region "Proprietà"
    ''' <summary>
    ''' Changing Ctl does not repaint. The keyboard moves next to the new control only at the next
    ''' rebuild, which needs ctlReady False and a RESIZE paint.
    ''' </summary>
    Public Property Ctl() As Control
        Get
            Return Me.m_Ctl
        End Get
        Set(ByVal Value As Control)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P Ctl")
            Me.m_Ctl = Value
        End Set
    End Property
    ''' <summary>
    ''' Each frame setter stores the value, records its paint mode and redraws at once through
    ''' CreateGraphics. None of these modes has its own branch in DrawControl, so each gives a full
    ''' redraw.
    ''' </summary>
    Public Property Frame3D() As Boolean
        Get
            Return Me.m_blnFrame3D
        End Get
        Set(ByVal Value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P Frame3D")
            Me.m_blnFrame3D = Value

            paintMode = MODEPAINT.LAYOUT_3D

            idxPM += 1
            ReDim Preserve aPaintMode(idxPM)
            aPaintMode(idxPM) = paintMode
            ' Needs bmpControl from OnResize, because the full redraw draws into it.
            grControl = CreateGraphics()
            Me.DrawControl(grControl, paintMode)
            grControl.Dispose()
        End Set
    End Property
    ''' <summary>
    ''' Turning the flat frame on or off repaints immediately; DrawFrame then insets the frame by
    ''' half its pen width.
    ''' </summary>
    Public Property Frame() As Boolean
        Get
            Return Me.m_blnFrame
        End Get
        Set(ByVal Value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P Frame")
            Me.m_blnFrame = Value

            paintMode = MODEPAINT.LAYOUT_FRAME

            idxPM += 1
            ReDim Preserve aPaintMode(idxPM)
            aPaintMode(idxPM) = paintMode
            grControl = CreateGraphics()
            Me.DrawControl(grControl, paintMode)
            grControl.Dispose()
        End Set
    End Property
    ''' <summary>
    ''' Key geometry and the xMap/yMap offset keep the width from the last rebuild, so a new value
    ''' changes only the frame until the layout is rebuilt.
    ''' </summary>
    Public Property FrameWidth() As Integer
        Get
            Return Me.m_intFrameWidth
        End Get
        Set(ByVal Value As Integer)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P FrameWidth")
            Me.m_intFrameWidth = Value
            paintMode = MODEPAINT.LAYOUT_FRAMEWIDTH

            idxPM += 1
            ReDim Preserve aPaintMode(idxPM)
            aPaintMode(idxPM) = paintMode
            grControl = CreateGraphics()
            Me.DrawControl(grControl, paintMode)
            grControl.Dispose()
        End Set
    End Property
    ''' <summary>
    ''' The colour also draws the arrow keys, since DrawKey strokes them with a FrameColor pen.
    ''' </summary>
    Public Property FrameColor() As System.Drawing.Color
        Get
            Return Me.m_FrameColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P FrameColor")
            Me.m_FrameColor = Value
            paintMode = MODEPAINT.LAYOUT_FRAMECOL

            idxPM += 1
            ReDim Preserve aPaintMode(idxPM)
            aPaintMode(idxPM) = paintMode
            grControl = CreateGraphics()
            Me.DrawControl(grControl, paintMode)
            grControl.Dispose()
        End Set
    End Property
#End Region

#Region "Overrides"

    ''' <summary>
    ''' Only replaces the bitmap and records RESIZE. The layout is rebuilt later by DrawControl, and
    ''' only while ctlReady is False.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnResize")

        bmpControl = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
        paintMode = MODEPAINT.RESIZE
        idxPM += 1
        ReDim Preserve aPaintMode(idxPM)
        aPaintMode(idxPM) = paintMode

        MyBase.OnResize(e)
    End Sub

    Protected Overrides Sub OnGotFocus( _
        ByVal e As System.EventArgs)
        ' Lets pending messages run before the focus repaint is queued.
        Application.DoEvents()
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnGotFocus")

        paintMode = MODEPAINT.FOCUS
        idxPM += 1
        ReDim Preserve aPaintMode(idxPM)
        aPaintMode(idxPM) = paintMode

        MyBase.OnGotFocus(e)

        ' The full repaint switches key backgrounds from light gray to BackColor, then the timer
        ' starts blinking the highlighted key.
        Me.Invalidate()
        Me.blnBlinkOn = True
        tmr.Enabled = True
    End Sub

    Protected Overrides Sub OnLostFocus( _
        ByVal e As System.EventArgs)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnLostFocus")

        ' Blinking stops before the repaint, so the timer cannot draw a caret over the unfocused
        ' layout.
        Me.blnBlinkOn = False
        tmr.Enabled = False
        MyBase.OnLostFocus(e)
        paintMode = MODEPAINT.lostfocus
        idxPM += 1
        ReDim Preserve aPaintMode(idxPM)
        aPaintMode(idxPM) = paintMode

        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown( _
        ByVal e As System.Windows.Forms.MouseEventArgs)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnMouseDown")

        ' A first left click only takes focus. Clicks while focused give a full redraw, because
        ' CLICKCARET has no own branch in DrawControl.
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If Not Me.Focused Then
                'VA A FOCUS
                Me.Capture = True
                Me.Focus() 'GOTFOCUS
            Else
                eMouseX = e.X
                eMouseY = e.Y
                paintMode = MODEPAINT.CLICKCARET
                idxPM += 1
                ReDim Preserve aPaintMode(idxPM)
                aPaintMode(idxPM) = paintMode
                grControl = CreateGraphics()
                Me.DrawControl(grControl, paintMode)
                grControl.Dispose()
            End If

        End If
        MyBase.OnMouseDown(e)

    End Sub

    Protected Overrides Sub OnMouseUp( _
        ByVal e As System.Windows.Forms.MouseEventArgs)

        ' Releases the capture taken by the first click in OnMouseDown.
        Me.Capture = False
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnTextChanged( _
          ByVal e As System.EventArgs)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnTextChanged")

        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnKeyDown( _
    ByVal e As System.Windows.Forms.KeyEventArgs)

        ' Blinking pauses while a key is held; OnKeyUp re-enables it.
        tmr.Enabled = False
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnKeyDown")

        ' A second KeyDown before KeyUp is auto-repeat. For Left or Right, each repeat moves the
        ' highlight through the KEYUP branch of DrawControl, reached via OnPaint.
        If sKey = eSTATUSKEY.DOWN AndAlso (e.KeyCode = Keys.Right Or e.KeyCode = Keys.Left) Then
            eKey = e.KeyCode
            paintMode = MODEPAINT.KEYUP
            idxPM += 1
            ReDim Preserve aPaintMode(idxPM)
            aPaintMode(idxPM) = paintMode
            Me.Invalidate()
        Else
            Select Case e.KeyCode
                Case Keys.Up, Keys.Down
                    ' nop
                Case Keys.Enter
                    ' Enter types the highlighted key, but only when an edit control is attached.
                    If Not IsNothing(m_Ctl) Then
                        Me.OnEnterKey()
                    End If
            End Select
        End If
        sKey = eSTATUSKEY.DOWN
    End Sub

    Protected Overrides Sub OnKeyPress( _
    ByVal e As System.Windows.Forms.KeyPressEventArgs)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnKeyPress " & e.KeyChar)
        eChar = e.KeyChar

        ' Control characters are swallowed here. Keys.Up and Keys.Down are 38 and 40, the codes of
        ' '&' and '(', so those two characters are swallowed as well.
        If Asc(eChar) = Keys.Back Then
            Exit Sub
        Else
            If Asc(eChar) = Keys.Escape Then
                Exit Sub
            ElseIf Asc(eChar) = Keys.Enter Then
                Exit Sub
            ElseIf Asc(eChar) = Keys.Tab Then
                Exit Sub
            ElseIf Asc(eChar) = Keys.Up Then
                Exit Sub
            ElseIf Asc(eChar) = Keys.Down Then
                Exit Sub
            End If

            ' Other characters reach KeyPress handlers and cause an immediate full redraw, because
            ' KEYPRESS has no own branch in DrawControl.
            MyBase.OnKeyPress(e)

            paintMode = MODEPAINT.KEYPRESS

            idxPM += 1
            ReDim Preserve aPaintMode(idxPM)
            aPaintMode(idxPM) = paintMode

            grControl = Me.CreateGraphics
            Me.DrawControl(grControl, paintMode)
            grControl.Dispose()
        End If
    End Sub

    Protected Overrides Sub OnKeyUp( _
    ByVal e As System.Windows.Forms.KeyEventArgs)

        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnKeyUp")

        ' Example: releases at TickCount 10000 and 10300 leave tiUp = 300. The first release
        ' measures from the tUp set during the rebuild.
        eKeyPrec = eKey
        tiUp = Environment.TickCount - tUp
        eKey = e.KeyCode
        tUp = Environment.TickCount

        Select Case e.KeyCode
            Case Else
                paintMode = MODEPAINT.KEYUP
                idxPM += 1
                ReDim Preserve aPaintMode(idxPM)
                aPaintMode(idxPM) = paintMode
        End Select

        ' Drawn synchronously, so the highlight moves, or Enter and Escape raise KeyPressed,
        ' within this call.
        grControl = Me.CreateGraphics
        Me.DrawControl(grControl, paintMode)
        grControl.Dispose()

        sKey = eSTATUSKEY.UP
        ' Blinking resumes after the release.
        tmr.Enabled = True
    End Sub

    ''' <summary>
    ''' The background is not erased; DrawControl covers the whole client area from bmpControl.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground( _
    ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub

    Protected Overrides Sub OnPaint( _
   ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Passes RESIZE as the alternate mode once any resize has been recorded, so a paint after
        ' Leave rebuilds the layout; paintMode still chooses what is drawn.
        Dim alterPaintMode As MODEPAINT = MODEPAINT.none
        If Array.IndexOf(aPaintMode, MODEPAINT.RESIZE) <> -1 Then
            alterPaintMode = MODEPAINT.RESIZE
        End If

        DebugString(eMODEDBG.EVENTIPROPRIETA, 1, paintMode.ToString)
        DrawControl(e.Graphics(), alterPaintMode)
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Makes the next paint reposition and rebuild the keyboard, and drops a pending one-shot
    ''' Shift.
    ''' </summary>
    Public Sub Leave()
        Me.ctlReady = False
        blnShiftKey = False
    End Sub
    ''' <summary>
    ''' Acts on the highlighted key. Standard keys go to the edit control through KeypressExternal.
    ''' Left, Right, Backspace and Space are sent as virtual keys 0x25, 0x27, 0x08 and 0x20 with
    ''' keybd_event, as a press and then a release flagged 0x2. Shift and Caps toggle Caps Lock
    ''' (0x14) and rebuild the map. Numeric, Tab, Enter, Ctrl, Up and Down return without doing
    ''' anything.
    ''' </summary>
    Private Sub OnEnterKey()
        Dim blnMobile As Boolean
        Dim blnStandard As Boolean = False
        Dim vk As UShort
        Select Case uMap(iMapY).key(iMapX).type
            Case eCHARTYPE.standard
                blnStandard = True
            Case eCHARTYPE.LEFT
                vk = &H25
            Case eCHARTYPE.RIGHT
                vk = &H27
            Case eCHARTYPE.BACKSPACE
                vk = &H8
            Case eCHARTYPE.SPACE
                vk = &H20
            Case eCHARTYPE.SHIFT
                blnShiftKey = True
                ' Toggling Caps Lock changes what the Caps Lock read returns, so the rebuild draws
                ' letters in the other case.
                modCe.keybd_event(&H14, 0, 0, 0)
                Application.DoEvents()
                modCe.keybd_event(&H14, 0, &H2, 0)
                Application.DoEvents()
                ' The rebuild resets the highlight to row 0, column 0, so its position is saved
                ' here and restored afterwards.
                Dim iX As Integer = Me.iMapX
                Dim iY As Integer = Me.iMapY
                ' Clearing ctlReady while paintMode is RESIZE makes DrawControl rebuild uMap in
                ' the new case.
                ctlReady = False
                Me.paintMode = MODEPAINT.RESIZE
                idxPM += 1
                ReDim Preserve aPaintMode(idxPM)
                aPaintMode(idxPM) = paintMode
                grControl = Me.CreateGraphics()
                Me.DrawControl(grControl, paintMode)
                grControl.Dispose()
                vk = 0
                Me.iMapX = iX
                Me.iMapY = iY
            Case eCHARTYPE.CAPSLOCK
                modCe.keybd_event(&H14, 0, 0, 0)
                Application.DoEvents()
                modCe.keybd_event(&H14, 0, &H2, 0)
                Application.DoEvents()
                Dim iX As Integer = Me.iMapX
                Dim iY As Integer = Me.iMapY
                ctlReady = False
                Me.paintMode = MODEPAINT.RESIZE
                idxPM += 1
                ReDim Preserve aPaintMode(idxPM)
                aPaintMode(idxPM) = paintMode
                grControl = Me.CreateGraphics()
                Me.DrawControl(grControl, paintMode)
                grControl.Dispose()
                vk = 0
                Me.iMapX = iX
                Me.iMapY = iY
            Case eCHARTYPE.NUMERIC, eCHARTYPE.TAB, eCHARTYPE.ENTER, eCHARTYPE.CTRL,
                 eCHARTYPE.DOWN, eCHARTYPE.UP
                Exit Sub
            Case Else
                Exit Sub
        End Select
        ' Mobile is switched off for the hand-over and restored at the end. Focus moves to the
        ' edit control so the keystroke lands there, and the thread waits INTERVAL_BLINK (500 ms)
        ' before sending it.
        blnMobile = CType(Me.m_Ctl, clsEditMobile).Mobile
        CType(Me.m_Ctl, clsEditMobile).Mobile = False
        Application.DoEvents()
        Me.m_Ctl.Focus()
        Application.DoEvents()
        Thread.Sleep(INTERVAL_BLINK)
        If blnStandard Then
            CType(Me.m_Ctl, clsEditMobile).KeypressExternal(uMap(iMapY).key(iMapX).ch)
        Else
            modCe.keybd_event(CType(vk, Byte), 0, 0, 0)
            Application.DoEvents()
            modCe.keybd_event(CType(vk, Byte), 0, &H2, 0)
            Application.DoEvents()
        End If
        ' One-shot Shift: after any other key is typed, Caps Lock is toggled back and the map
        ' rebuilt, with the highlight kept in place.
        If (uMap(iMapY).key(iMapX).type <> eCHARTYPE.SHIFT) And blnShiftKey Then
            blnShiftKey = False
            modCe.keybd_event(&H14, 0, 0, 0)
            Application.DoEvents()
            modCe.keybd_event(&H14, 0, &H2, 0)
            Application.DoEvents()
            Dim iX As Integer = Me.iMapX
            Dim iY As Integer = Me.iMapY
            ctlReady = False
            Me.paintMode = MODEPAINT.RESIZE
            idxPM += 1
            ReDim Preserve aPaintMode(idxPM)
            aPaintMode(idxPM) = paintMode
            grControl = Me.CreateGraphics()
            Me.DrawControl(grControl, paintMode)
            grControl.Dispose()
            vk = 0
            Me.iMapX = iX
            Me.iMapY = iY
        End If
        ' Focus returns to the keyboard, and the edit control is told the keyboard is showing
        ' again.
        CType(Me.m_Ctl, clsEditMobile).Mobile = blnMobile
        Me.Focus()
        Application.DoEvents()
        CType(Me.m_Ctl, clsEditMobile).SIP = True
    End Sub
    ''' <summary>
    ''' The pen is centred on the rectangle edge, so the rectangle is moved in by half the pen width
    ''' and shrunk by the full width to keep the stroke inside. Example: width 3 gives X = Y =
    ''' CInt(1.5) = 2 and a rectangle 3 pixels narrower and shorter. rc is ByRef, so the caller's
    ''' rectangle changes.
    ''' </summary>
    Private Sub DrawFrame(ByRef rc As Rectangle)
        Dim pn As Pen
        pn = New Pen(Me.m_FrameColor)
        pn.Width = Me.m_intFrameWidth

        rc.X = CInt(Me.m_intFrameWidth / 2)
        rc.Y = CInt(Me.m_intFrameWidth / 2)
        rc.Width = rc.Width - Me.m_intFrameWidth
        rc.Height = rc.Height - Me.m_intFrameWidth

        grBmpControl.DrawRectangle(pn, rc)

        pn.Dispose()
    End Sub
    ''' <summary>
    ''' Draws a two-pixel bevel on the client edges: gray top and left with black bottom and right
    ''' outside, white top and left with gray bottom and right inside. Lines start at 0,0 whatever
    ''' rc.X and rc.Y hold; only the size is used, reduced by 1 through ByRef so the last row and
    ''' column fall on the bitmap.
    ''' </summary>
    Private Sub DrawFrame3D(ByRef rc As Rectangle)
        Dim pn As Pen
        pn = New Pen(Me.m_FrameColor)
        pn.Width = 1
        rc.Width = rc.Width - 1
        rc.Height = rc.Height - 1

        pn.Color = Color.Gray
        grBmpControl.DrawLine(pn, 0, 0, rc.Width, 0)
        grBmpControl.DrawLine(pn, 0, 0, 0, rc.Height)
        pn.Color = Color.Black
        grBmpControl.DrawLine(pn, 0, rc.Height, rc.Width, rc.Height)
        grBmpControl.DrawLine(pn, rc.Width, 0, rc.Width, rc.Height)
        pn.Color = Color.White
        grBmpControl.DrawLine(pn, 1, 1, rc.Width - 1, 1)
        grBmpControl.DrawLine(pn, 1, 1, 1, rc.Height - 1)

        pn.Color = Color.Gray
        grBmpControl.DrawLine(pn, 1, rc.Height - 1, rc.Width - 1, rc.Height - 1)
        grBmpControl.DrawLine(pn, rc.Width - 1, 1, rc.Width - 1, rc.Height - 1)

        pn.Dispose()
    End Sub

    ''' <summary>
    ''' Describes a character as a key. Codes 0 to 9, 13 and 32 get a function type and caption; any
    ''' other code stays standard with the character as caption. The caption length later sets the
    ''' key width.
    ''' </summary>
    Private Function MapAscii2Type(ByVal intascii As Integer) As UDT_KEY
        MapAscii2Type.type = eCHARTYPE.standard
        MapAscii2Type.x = 0
        MapAscii2Type.y = 0
        MapAscii2Type.w = 0
        MapAscii2Type.h = 0
        MapAscii2Type.ch = Chr(intascii)
        MapAscii2Type.des = CStr(Chr(intascii))

        Select Case intascii
            Case 0
                MapAscii2Type.type = eCHARTYPE.NUMERIC
                MapAscii2Type.des = "123"
            Case 1
                ' CAP LOCK
                MapAscii2Type.type = eCHARTYPE.CAPSLOCK
                MapAscii2Type.des = "CAP"
            Case 2
                ' SHIFT
                MapAscii2Type.type = eCHARTYPE.SHIFT
                MapAscii2Type.des = "Shift"

            Case 3
                ' ctrl
                MapAscii2Type.type = eCHARTYPE.CTRL
                MapAscii2Type.des = "Ctrl"

            Case 4
                ' d
                MapAscii2Type.type = eCHARTYPE.DOWN
                MapAscii2Type.des = "d"
            Case 5
                ' u
                MapAscii2Type.type = eCHARTYPE.UP
                MapAscii2Type.des = "u"
            Case 6
                ' l
                MapAscii2Type.type = eCHARTYPE.LEFT
                MapAscii2Type.des = "l"
            Case 7
                ' r
                MapAscii2Type.type = eCHARTYPE.RIGHT
                MapAscii2Type.des = "r"


            Case 8
                ' Back
                MapAscii2Type.type = eCHARTYPE.BACKSPACE
                MapAscii2Type.des = "Bk"
            Case 9
                ' Tab
                MapAscii2Type.type = eCHARTYPE.TAB
                MapAscii2Type.des = "Tab"
            Case 13
                ' Return - Invio
                MapAscii2Type.type = eCHARTYPE.ENTER
                MapAscii2Type.des = "Cr"
            Case 32
                ' Space
                MapAscii2Type.type = eCHARTYPE.SPACE
                MapAscii2Type.des = "S p a c e"
        End Select

    End Function
    ''' <summary>
    ''' Rebuilds uMap from m_astrLines in three passes: it creates the keys, sizes and places them
    ''' from the widest row, then widens the function keys of shorter rows. A standard key is one
    ''' unit; a function key is half its caption length, rounded to even, and at least 1. So Shift
    ''' (5 letters) is 2 units, Tab is 2, Bk is 1, S p a c e (9) is 4, and l is 1.
    ''' </summary>
    Private Sub MapCalculate()
        Dim intSpaceCharacters_maxRw As Integer
        Dim iCnt As Integer
        Dim w_uKey As Integer
        Dim iRws As Integer
        Dim w_uchar As Char
        Dim intAsciiCode As Integer
        Dim intKeyLogicWidth As Integer
        Dim w_KeyPhysicalHeight As Integer
        Dim intRows As Integer
        Dim intExtraWidth As Integer
        Dim w_x As Integer
        Dim w_y As Integer

        blnCaps = IIf(modCe.GetKeyState(Keys.CapsLock) = 1, True, False)
        For iRws = 0 To m_astrLines.Length - 1
            w_uKey = -1
            ' The case conversion is written back into m_astrLines, so the strings stay converted;
            ' function key codes are not affected by it.
            m_astrLines(iRws) = CStr(IIf(blnCaps, m_astrLines(iRws).ToUpper, m_astrLines(iRws).ToLower))

            'redim per numero di righe
            ReDim Preserve uMap(iRws)
            For Each w_uchar In m_astrLines(iRws)
                w_uKey += 1

                ReDim Preserve uMap(iRws).key(w_uKey)
                uMap(iRws).key(w_uKey).ch = w_uchar
                intAsciiCode = Asc(uMap(iRws).key(w_uKey).ch)
                ' Codes up to 32 (Keys.Space) are function keys; they take their caption from
                ' MapAscii2Type and count toward keysnonstandard.
                If intAsciiCode <= Keys.Space Then
                    uMap(iRws).key(w_uKey).type = MapAscii2Type(intAsciiCode).type
                    uMap(iRws).key(w_uKey).des = MapAscii2Type(intAsciiCode).des
                    uMap(iRws).keysnonstandard += 1
                End If
            Next
        Next


        '-------------------------------------------
        'DETERMINO LA LARGHEZZA DELLA COLONNA
        'trovo FISICAMENTE la riga con il max LOGICAMENTE TOTALE di colonne
        intSpaceCharacters_maxRw = 0
        ' The row with the most key units sets the unit width for every row.
        For iRws = 0 To uMap.Length - 1 'indice di riga
            iCnt = 0
            For w_uKey = 0 To uMap(iRws).key.Length - 1 'indice di colonna
                If uMap(iRws).key(w_uKey).type = eCHARTYPE.standard Then
                    iCnt += 1
                Else
                    iCnt += IIf(uMap(iRws).key(w_uKey).des.Length / 2 = 0, 1, uMap(iRws).key(w_uKey).des.Length / 2)
                End If
            Next
            If iCnt > intSpaceCharacters_maxRw Then
                intSpaceCharacters_maxRw = iCnt
            End If
        Next

        ' Rows share the inner height equally. For example, Height 100 with FrameWidth 1 gives
        ' (100 - 2) / 5 = 19.6, stored as 20.
        w_KeyPhysicalHeight = Me.Height - (FrameWidth * 2)
        w_KeyPhysicalHeight = w_KeyPhysicalHeight / uMap.Length

        ' Usable width is the width less both frame sides and 4 pixels. For example, Width 240
        ' with FrameWidth 1 gives 234; with at most 20 units, each unit is 234 / 20 = 11.7, stored
        ' as 12.
        intRows = Me.Width - (FrameWidth * 2) - 4
        intKeyLogicWidth = intRows / intSpaceCharacters_maxRw
        For iRws = 0 To uMap.Length - 1 'indice di riga
            w_y = iRws * w_KeyPhysicalHeight
            'qua ricalcolo larghezza di tutti i tasti

            w_x = 0
            For w_uKey = 0 To uMap(iRws).key.Length - 1 'indice di colonna
                iCnt = 0
                If uMap(iRws).key(w_uKey).type = eCHARTYPE.standard Then
                    iCnt = 1
                Else
                    iCnt = uMap(iRws).key(w_uKey).des.Length / 2
                    iCnt = CInt(IIf(iCnt = 0, 1, iCnt))
                End If
                uMap(iRws).key(w_uKey).w = CInt((iCnt * intKeyLogicWidth))
                uMap(iRws).key(w_uKey).h = w_KeyPhysicalHeight
                uMap(iRws).key(w_uKey).x = w_x
                uMap(iRws).key(w_uKey).y = w_y
                w_x += uMap(iRws).key(w_uKey).w
            Next
        Next

        ' Rows that end short of the usable width share the gap among their function keys. With a
        ' unit of 12, row 4 is 1 + 4 + 1 units = 72 pixels, so (234 - 72) / 3 = 54 extra pixels go
        ' to each of Left, Space and Right.
        intRows = Me.Width - (FrameWidth * 2) - 4
        For iRws = 0 To uMap.Length - 1 'indice di riga
            w_uKey = uMap(iRws).key.Length - 1
            intAsciiCode = uMap(iRws).key(w_uKey).x + uMap(iRws).key(w_uKey).w
            If intAsciiCode < intRows - 1 Then
                intExtraWidth = CInt((intRows - intAsciiCode) / uMap(iRws).keysnonstandard)
                w_x = 0
                For w_uKey = 0 To uMap(iRws).key.Length - 1 'indice di colonna
                    If uMap(iRws).key(w_uKey).type = eCHARTYPE.standard Then
                        iCnt = 1
                    Else
                        iCnt = uMap(iRws).key(w_uKey).des.Length / 2
                        iCnt = CInt(IIf(iCnt = 0, 1, iCnt))
                    End If
                    uMap(iRws).key(w_uKey).w = CInt((iCnt * intKeyLogicWidth))
                    If uMap(iRws).key(w_uKey).type <> eCHARTYPE.standard Then
                        uMap(iRws).key(w_uKey).w += intExtraWidth
                    End If
                    uMap(iRws).key(w_uKey).x = w_x
                    w_x += uMap(iRws).key(w_uKey).w
                Next
            End If
        Next

    End Sub
    ''' <summary>
    ''' Returns the index of the first key in the row whose right edge lies beyond x, or the last
    ''' key when none does. Up and Down pass the centre of the old key, so the highlight lands on
    ''' the key above or below that point.
    ''' </summary>
    Private Function FindVertical(ByVal x As Integer, ByVal row As Integer) As Integer
        Dim z As Integer = uMap(row).key.Length - 1
        Dim zz As Integer = -1
        Dim idxKey As Integer
        For idxKey = 0 To uMap(row).key.Length - 1
            If (uMap(row).key(idxKey).x + uMap(row).key(idxKey).w) > x Then
                zz = idxKey
                Exit For
            End If
        Next
        If zz > -1 Then
            z = zz
        End If
        Return z
    End Function
    ''' <summary>
    ''' A RESIZE in paintMode or altPaintMode while ctlReady is False first repositions the control
    ''' next to m_Ctl and rebuilds the map. CARET and the arrow cases of KEYUP redraw one or two
    ''' keys and return. Every other path, including Enter and Escape after KeyPressed is raised,
    ''' repaints the whole control from bmpControl.
    ''' </summary>
    Private Sub DrawControl(ByVal gr As Graphics, ByVal altPaintMode As MODEPAINT)
        Dim blnCalc As Boolean
        Dim n, x, y As Integer
        If (paintMode = MODEPAINT.RESIZE Or altPaintMode = MODEPAINT.RESIZE) AndAlso Not ctlReady Then
            Me.ResetCtrl()
            If Not IsNothing(m_Ctl) Then
                ' Centres the keyboard on the edit control, then keeps it inside 320 pixels.
                ' Example: an edit control at Left 200 with Width 100 and a keyboard Width of 240
                ' give x = 130, whose right edge 370 passes 320, so x becomes 320 - 240 - 1 = 79.
                x = CInt(m_Ctl.Left - ((Me.Width - m_Ctl.Width) / 2))
                If x + Me.Width > 320 Then
                    x += Me.Width - 320
                    x = CInt(m_Ctl.Left - ((Me.Width - m_Ctl.Width) / 2) - x - 1)
                End If
                Me.Left = x
                If Me.Left < 1 Then
                    Me.Left = 1
                End If
                ' The keyboard goes 5 pixels below the edit control when that control's bottom is
                ' above y 120, otherwise 5 pixels above it.
                If Me.m_Ctl.Top + Me.m_Ctl.Height < 120 Then
                    Me.Top = Me.m_Ctl.Top + Me.m_Ctl.Height + 5
                Else
                    Me.Top = Me.m_Ctl.Top - Me.Height - 5
                End If

                ' Tells the edit control that the keyboard is showing.
                CType(Me.m_Ctl, clsEditMobile).SIP = True
            End If
            MapCalculate()
            xMap = Me.m_intFrameWidth
            yMap = Me.m_intFrameWidth

            Me.iMapX = 0
            Me.iMapY = 0

            ' Key-release timing starts from the rebuild.
            tUp = Environment.TickCount

            Me.ctlReady = True
        End If
        blnCalc = True
        Select Case paintMode
            Case MODEPAINT.VALUECHANGED
            Case MODEPAINT.CLICKCARET

            Case MODEPAINT.CARET
                ' Each caret tick alternates the highlighted key between reversed and plain,
                ' without a full redraw.
                If blnBlinkOnOff Then
                    Me.DrawKey(gr, Me.iMapY, Me.iMapX, eMODEBLINK.REVERSE)
                Else
                    Me.DrawKey(gr, Me.iMapY, Me.iMapX, eMODEBLINK.REGULAR)
                End If

                blnBlinkOnOff = Not blnBlinkOnOff
                Exit Sub

            ' Arrow releases move the highlight: the old key is redrawn plain and the new one
            ' reversed. Left and Right wrap to the previous or next row, and from the last row to
            ' the first; for example, Right on the last key of row 4 goes to row 0, key 0.
            Case MODEPAINT.KEYUP
                Select Case eKey
                    Case Keys.Left
                        DrawKey(gr, Me.iMapY, Me.iMapX, eMODEBLINK.REGULAR)
                        Me.iMapX -= 1
                        If Me.iMapX < 0 Then
                            Me.iMapY -= 1
                            If Me.iMapY < 0 Then Me.iMapY = uMap.Length - 1
                            Me.iMapX = uMap(Me.iMapY).key.Length - 1
                        End If
                        DrawKey(gr, Me.iMapY, Me.iMapX, eMODEBLINK.REVERSE)
                        ' With the phase False, the next caret tick draws the new key plain,
                        ' continuing the blink from its reversed state.
                        Me.blnBlinkOnOff = False
                        Exit Sub
                    Case Keys.Right
                        DrawKey(gr, Me.iMapY, Me.iMapX, eMODEBLINK.REGULAR)
                        Me.iMapX += 1
                        If Me.iMapX = uMap(Me.iMapY).key.Length Then
                            Me.iMapX = 0
                            Me.iMapY += 1
                            If Me.iMapY = uMap.Length Then
                                Me.iMapY = 0
                            End If
                        End If
                        DrawKey(gr, Me.iMapY, Me.iMapX, eMODEBLINK.REVERSE)
                        Me.blnBlinkOnOff = False
                        Exit Sub
                    Case Keys.Up
                        ' Up and Down wrap between the first and last row and pick the key under
                        ' the horizontal centre of the old key.
                        n = CInt(Me.uMap(Me.iMapY).key(Me.iMapX).x + (Me.uMap(Me.iMapY).key(Me.iMapX).w / 2))
                        DrawKey(gr, Me.iMapY, Me.iMapX, eMODEBLINK.REGULAR)
                        Me.iMapY -= 1
                        If Me.iMapY < 0 Then Me.iMapY = uMap.Length - 1
                        Me.iMapX = FindVertical(n, CInt(Me.iMapY))
                        DrawKey(gr, Me.iMapY, Me.iMapX, eMODEBLINK.REVERSE)
                        Me.blnBlinkOnOff = False
                        Exit Sub
                    Case Keys.Down
                        n = CInt(Me.uMap(Me.iMapY).key(Me.iMapX).x + (Me.uMap(Me.iMapY).key(Me.iMapX).w / 2))
                        DrawKey(gr, Me.iMapY, Me.iMapX, eMODEBLINK.REGULAR)
                        Me.iMapY += 1
                        If Me.iMapY = uMap.Length Then Me.iMapY = 0
                        Me.iMapX = FindVertical(n, Me.iMapY)
                        DrawKey(gr, Me.iMapY, iMapX, eMODEBLINK.REVERSE)
                        Me.blnBlinkOnOff = False
                        Exit Sub
                    ' Enter and Escape leave the highlight in place and fall through to the full
                    ' redraw after notifying listeners.
                    Case Keys.Enter
                        RaiseEvent KeyPressed(Me, Keys.Enter)
                    Case Keys.Escape
                        RaiseEvent KeyPressed(Me, Keys.Escape)
                End Select

        End Select

        ' blnCalc is always True here, so every path that reaches this point repaints fully.
        If blnCalc Then
            grBmpControl = Graphics.FromImage(bmpControl)
            Dim rcCtl As Rectangle = Me.ClientRectangle
            ' An unfocused keyboard is drawn on light gray.
            grBmpControl.FillRectangle(IIf(Me.Focused(), New SolidBrush(Me.BackColor), brColorLightGray), rcCtl)
            If Me.m_blnFrame Then
                Me.DrawFrame(rcCtl)
            End If
            If Me.m_blnFrame3D Then
                Me.DrawFrame3D(rcCtl)
                rcCtl.Y = -1
            End If

            ' Keys are skipped until MapCalculate has built more than the initial empty row.
            If uMap.Length > 1 Then
                For n = 0 To uMap.Length - 1
                    For y = 0 To uMap(n).key.Length - 1
                        DrawKey(grbmpControl, n, y, eMODEBLINK.LAYOUT)

                    Next

                Next
            End If
            gr.DrawImage(bmpControl, 0, 0)
            grBmpControl.Dispose()

            ' Makes the timer tick almost at once. tmr_Elapsed then restores the 500 ms interval,
            ' so blinking restarts right after a full redraw.
            tmr.Interval = 1
        End If
    End Sub
    ''' <summary>
    ''' Draws key idx of row r into gr in the colours chosen by come, offset by xMap and yMap.
    ''' Standard keys show their character, arrow keys a five-point polyline in FrameColor, Space
    ''' nothing, and other function keys their caption in blue, or white when reversed.
    ''' </summary>
    Private Sub DrawKey(ByVal gr As Graphics, ByVal r As Integer, ByVal idx As Integer, ByVal come As eMODEBLINK)
        Dim blnDisegno As Boolean
        Dim fSB As StringFormat = New StringFormat()
        Dim cSB As SolidBrush = Nothing
        Dim cSBF As SolidBrush = Nothing
        Dim pnSB As Pen = Nothing
        Dim s, w As Single
        Dim p As Integer, h As Integer
        Dim pn As Point()
        Dim num As Integer
        Dim str As String
        Dim rc As Rectangle

        Select Case come
            Case eMODEBLINK.LAYOUT
                pnSB = peColorDimGray
                cSBF = brColorBlack
                cSB = IIf(Focused, brBackColor, brColorLightGray)
            Case eMODEBLINK.REGULAR
                pnSB = peColorDimGray
                cSBF = Me.brColorBlack
                cSB = Me.brBackColor
            Case eMODEBLINK.REVERSE
                pnSB = peColorWhite
                cSBF = Me.brColorWhite
                cSB = Me.brColorBlack
        End Select
        fSB.Alignment = StringAlignment.Center
        fSB.LineAlignment = StringAlignment.Center

        ' s and w hold the key's left and top, p and h its width and height.
        s = Me.uMap(r).key(idx).x
        w = Me.uMap(r).key(idx).y
        p = CInt(Me.uMap(r).key(idx).w)
        h = CInt(Me.uMap(r).key(idx).h)
        str = ""
        s = xMap + s
        w = yMap + w

        blnDisegno = False
        pn = Nothing

        Select Case Me.uMap(r).key(idx).type
            Case eCHARTYPE.standard
                str = CStr(uMap(r).key(idx).ch)
            Case eCHARTYPE.SPACE
            Case eCHARTYPE.RIGHT
                blnDisegno = True
                ' Right arrow: a shaft from one third to two thirds of the width along the middle,
                ' then a head drawn back through the tip with points 2 pixels above and 3 below
                ' the centre line.
                ReDim pn(4)
                num = 0
                pn(num).X = CInt(s + (p / 3))
                pn(num).Y = CInt(w + (h / 2))
                num += 1
                pn(num).X = CInt(s + (2 * p / 3))
                pn(num).Y = CInt(w + (h / 2))
                num += 1
                pn(num).X = CInt(s + (p / 2))
                pn(num).Y = CInt(w + (h / 2) - 2)
                num += 1
                pn(num).X = CInt(s + (2 * p / 3))
                pn(num).Y = CInt(w + (h / 2))
                num += 1
                pn(num).X = CInt(s + (p / 2))
                pn(num).Y = CInt(w + (h / 2) + 3)
                num += 1
            ' Left arrow: the mirror of the right arrow, with its tip at one third of the width.
            Case eCHARTYPE.LEFT
                blnDisegno = True
                ReDim pn(4)
                num = 0
                pn(num).X = CInt(s + (2 * p / 3))
                pn(num).Y = CInt(w + (h / 2))
                num += 1
                pn(num).X = CInt(s + (1 * p / 3))
                pn(num).Y = CInt(w + (h / 2))
                num += 1
                pn(num).X = CInt(s + (p / 2))
                pn(num).Y = CInt(w + (h / 2) + 3)
                num += 1
                pn(num).X = CInt(s + (1 * p / 3))
                pn(num).Y = CInt(w + (h / 2))
                num += 1
                pn(num).X = CInt(s + (p / 2))
                pn(num).Y = CInt(w + (h / 2) - 2)
                num += 1
            ' Down arrow: a vertical shaft at mid width from a quarter to three quarters of the
            ' height, with head points 3 pixels to either side at mid height.
            Case eCHARTYPE.DOWN
                blnDisegno = True
                ReDim pn(4)
                num = 0
                pn(num).X = CInt(s + (p / 2))
                pn(num).Y = CInt(w + (h / 4))
                num += 1
                pn(num).X = pn(num - 1).X
                pn(num).Y = CInt(pn(num - 1).Y + (h / 2))
                num += 1
                pn(num).X = pn(num - 1).X - 3
                pn(num).Y = CInt(w + (h / 2))

                num += 1
                pn(num).X = pn(num - 2).X
                pn(num).Y = pn(num - 2).Y
                num += 1
                pn(num).X = pn(num - 1).X + 3
                pn(num).Y = CInt(w + (h / 2))

                num += 1
            ' Up arrow: the same shape flipped, with its tip at a quarter of the height.
            Case eCHARTYPE.UP
                blnDisegno = True
                ReDim pn(4)
                num = 0
                pn(num).X = CInt(s + (p / 2))
                pn(num).Y = CInt(w + (3 * h / 4))
                num += 1
                pn(num).X = pn(num - 1).X
                pn(num).Y = CInt(pn(num - 1).Y - (h / 2))
                num += 1
                pn(num).X = pn(num - 1).X - 3
                pn(num).Y = CInt(w + (h / 2))

                num += 1
                pn(num).X = pn(num - 2).X
                pn(num).Y = pn(num - 2).Y
                num += 1
                pn(num).X = pn(num - 1).X + 3
                pn(num).Y = CInt(w + (h / 2))

                num += 1
            Case Else
                str = Me.uMap(r).key(idx).des
                cSBF = IIf(come = eMODEBLINK.REVERSE, cSBF, Me.brColorBlue)
        End Select

        ' Fill and border cover the whole key rectangle; the text is centred 1 pixel right of and
        ' below its middle.
        rc = New Rectangle(s, w, p, h)
        gr.FillRectangle(cSB, rc)
        gr.DrawRectangle(pnSB, rc)


        If Not blnDisegno Then
            gr.DrawString(str, Me.Font, cSBF, 1 + s + (p / 2), 1 + w + (h / 2), fSB)
        Else
            Dim pcfr As New Pen(Me.m_FrameColor)
            gr.DrawLines(pcfr, pn)
        End If
    End Sub
    ''' <summary>
    ''' Each tick restores the 500 ms interval, which DrawControl sets to 1 after a full redraw.
    ''' While blinking is on, the tick also asks OnPaint for a CARET paint.
    ''' </summary>
    Private Sub tmr_Elapsed( _
          ByVal sender As System.Object, _
          ByVal e As System.EventArgs) Handles tmr.Tick

        If tmr.Interval <> INTERVAL_BLINK Then
            tmr.Interval = INTERVAL_BLINK
        End If
        If blnBlinkOn Then
            Me.paintMode = MODEPAINT.CARET
            idxPM += 1
            ReDim Preserve aPaintMode(idxPM)
            aPaintMode(idxPM) = paintMode
            Me.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Returns at once, so every DebugString call in this class has no effect.
    ''' </summary>
    Private Sub DebugString(ByVal quale As eMODEDBG, ByVal dove As Integer, ByVal strMsg As String)
        Exit Sub
    End Sub

#End Region
End Class
