' Implements a self-drawn single-line text box whose text is held as an array of per-character
' records with measured widths, plus one trailing slot whose x marks the end of the text. Key,
' mouse and property events store a paint mode, then call DrawControl directly or through
' Invalidate and OnPaint. DrawControl applies the edit to that array, works out which characters
' fit and scrolls, renders into an off-screen bitmap and places the caret. A form timer blinks the
' caret by swapping two small bitmaps and commits the pending character of the phone-keypad
' multi-tap mode. Edit geometry exists only after the first resize pass has run.
Imports System.Runtime.InteropServices

Public Class clsEditMobile
    Inherits Control

    ''' <summary>
    ''' Raised from DrawControl after a typed or multi-tap insert, an overwrite, a Backspace or a
    ''' Delete changes the text. Assigning Text does not raise it.
    ''' </summary>
    Public Event ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' A single UI-thread timer serves two jobs: each tick either commits a pending multi-tap
    ''' character or toggles the caret.
    ''' </summary>
    Friend WithEvents tmr As Windows.Forms.Timer

    ''' <summary>
    ''' Milliseconds between caret toggles. DrawControl sets the interval to 1 after each redraw,
    ''' and the next tick puts it back to this value.
    ''' </summary>
    Private Const INTERVAL_BLINK As Int32 = 500
    ''' <summary>
    ''' Milliseconds a pending multi-tap character may stay unconfirmed before the timer commits it.
    ''' Also the step time for cycling candidates while a digit key is held down.
    ''' </summary>
    Private Const INTERVAL_MOBILESEL As Int32 = 550
    ''' <summary>
    ''' Default for IntervalDeleteChar: two Left key releases closer together than this act as one
    ''' Delete.
    ''' </summary>
    Private Const INTERVAL_MOBILE2ARROWS As Int32 = 300
    ''' <summary>
    ''' Used only to measure the width of a masked character; masked characters are drawn as filled
    ''' circles, not as this glyph.
    ''' </summary>
    Private Const CHARCRYPTED As Char = "*"c

    Private m_saTextAlignHor As StringAlignment
    Private m_saTextAlignVer As StringAlignment
    ''' <summary>
    ''' Pixels kept free below the text; SetChar places each character's bottom edge this far above
    ''' the control's bottom.
    ''' </summary>
    Private m_TextBase As Integer
    ''' <summary>
    ''' Pixel offset of the text area from the control's left edge; every character x is relative to
    ''' it.
    ''' </summary>
    Private m_TextLeft As Integer
    Private m_CaretTop As Integer
    Private m_CaretLeft As Integer
    Private m_CaretWidth As Integer
    Private m_CaretHeight As Integer

    Private Declare Function SipGetInfo Lib "coredll.dll" (ByVal sipInfo As SIPINFO) As Boolean
    Private Declare Function SipSetInfo Lib "coredll.dll" (ByVal sipInfo As SIPINFO) As Boolean

    ''' <summary>
    ''' Called at the start of each RESIZE pass in DrawControl. It clears key, scroll and multi-tap
    ''' state and the SIP flag, but leaves the text array untouched. ctlReady stays False until that
    ''' pass finishes.
    ''' </summary>
    Private Sub ResetCtrl()
        '--------------------------------------------------------------------------------------------------------------
        ' RESET ad ogni ridimensionamento
        '--------------------------------------------------------------------------------------------------------------
        Me.sKey = eSTATUSKEY.none
        Me.m_TextBase = 2   ' non vero, meglio
        Me.m_TextLeft = 7
        Me.m_CaretWidth = 0

        Me.ctlReady = False
        Me.tiUp = -1

        Me.blnEditOutDx = False
        Me.blnEditOutSx = False

        Me.tDown = -1
        Me.chMobileSel = Nothing
        Me.blnMobileSelectedStart = False
        Me.blnMobileSelectedOn = False
        Me.idxDbg = -1

        ' -1 converted to Keys, so no real key matches the previous key until the first key
        ' release.
        Me.eKeyPrec = -1
        Me.iKeys = 0
        Me.iKeysPrec = -1
        Me.iiKeys = 0

        Me.m_SIP = False    '------------------------------------
    End Sub

    ''' <summary>
    ''' setKeys selects the multi-tap table, but every value falls to the one default table. The
    ''' timer starts disabled, and the text array starts with only its trailing end slot, so Text
    ''' reads as empty.
    ''' </summary>
    Sub New(Optional ByVal setKeys As Int32 = -1)
        m_FrameColor = SystemColors.WindowFrame
        m_blnFrame = False
        m_intFrameWidth = 1
        m_saTextAlignHor = StringAlignment.Near
        m_saTextAlignVer = StringAlignment.Center
        m_blnFrame3D = False

        m_NoEditabled = False

        m_Mobile = False
        m_Overwrite = False
        m_Numeric = False
        m_Crypted = False
        m_CharMask = ""
        m_MaxLen = 0
        m_IntervalDeleteChar = INTERVAL_MOBILE2ARROWS
        m_SIP = False
        m_NoTAB = False

        m_TextBase = 2  ' non vero, meglio
        m_TextLeft = 7
        m_CaretWidth = 0

        Me.ctlReady = False
        Me.sKey = eSTATUSKEY.none
        Me.tiUp = -1

        Me.blnEditOutDx = False
        Me.blnEditOutSx = False

        Me.paintMode = MODEPAINT.none
        Me.idxPM = -1
        Me.blnCaret = False
        Me.blnCaretOnOff = False
        Me.intCaretLeftSaved = 0
        Me.blnCaretNewBackground = True

        Me.tDown = -1
        Me.chMobileSel = Nothing
        Me.blnMobileSelectedStart = False
        Me.blnMobileSelectedOn = False
        Me.blnMobile2Arrows = False

        iKeysPrec = -1

        ' Brushes and pens are created once here and reused by every DrawControl call.
        brColorBlue = New SolidBrush(Color.Blue)
        brColorBlack = New SolidBrush(Color.Black)
        brColorRed = New SolidBrush(Color.Red)
        brColorLightGray = New SolidBrush(Color.LightGray)
        brColorDimGray = New SolidBrush(Color.DimGray)
        brColorWhite = New SolidBrush(Color.White)
        peColorBlue = New Pen(Color.Blue)
        peColorWhite = New Pen(Color.White)
        peColorBlack = New Pen(Color.Black)

        Me.modedbg = eMODEDBG.EVENTIPROPRIETA
        Me.idxDbg = -1
        ' DebugString has an empty body, so this and every other call to it does nothing.
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "New")

        '----------------------------------------------
        ' Data
        '----------------------------------------------
        Me.tmr = New Windows.Forms.Timer
        ' The timer stays off until focus, the SIP setter or a key release enables it.
        Me.tmr.Interval = INTERVAL_BLINK
        Me.tmr.Enabled = False

        ' Every key set starts from the table below; KeysMobile can change its keys.
        Select Case setKeys
            Case Else
                myKeys = New ArrayList
                ' Each string serves the digit key at its index. The first character is the digit
                ' itself and later presses cycle on: key 2 pressed three times shows '2', then
                ' 'a', then 'b', and after 'Ä' it wraps back to '2'.
                myKeys.Add("0 ;:_!?*#")
                myKeys.Add("1.,@-+()")
                myKeys.Add("2abcABCäÄ")
                myKeys.Add("3defDEF")
                myKeys.Add("4ghiGHI")
                myKeys.Add("5jklJKL")
                myKeys.Add("6mnoMNOöÖ")
                myKeys.Add("7pqrsPQRSß")
                myKeys.Add("8tuvTUVüÜ")
                myKeys.Add("9wxyzWXYZ")
        End Select

        iKeys = 0
        iiKeys = 0
        ' Computed once here: 10 entries and the length of the first string. Later changes through
        ' KeysMobile do not update them.
        iKeysLength = myKeys.ToArray.Length
        iiKeysLength = myKeys(iKeys).ToString.Length

        ' Invariant kept by all edit paths: uText has one slot more than the text. The last slot
        ' is not a character; its x marks where the caret sits after the final character. iText is
        ' the caret index, from 0 up to uText.Length - 1, and bText is the first visible index.
        uText = New UDT_TEXT(0) {}
        iText = 0
        bText = 0

        Me.mText = eMODEEDIT.SETTEXT

    End Sub

    ' Sequential, as the Compact Framework lays out a class: Marshal.SizeOf needs it.
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Private Class SIPINFO
        Public cbSize As Integer
        Public fdwFlags As Integer
        Public rcVisibleDesktop As RECT
        Public rcSipRect As RECT
        Public dwImDataSize As Integer
        Public pvImData As Integer

        Public Sub New()
            ' The platform's SIP calls read cbSize to learn the structure size, so it is filled
            ' from the marshalled size when the object is created.
            Me.cbSize = Marshal.SizeOf(GetType(SIPINFO))
        End Sub
    End Class
    Private Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    ''' <summary>
    ''' One record per character. x is relative to the text area and is set only by the layout pass;
    ''' y, w and h are set by SetChar when the character is measured; type selects how it is drawn.
    ''' </summary>
    Private Structure UDT_TEXT
        Public ch As Char
        Public type As eCHARTYPE
        Public chsel As Char
        Public x As Integer
        Public y As Integer
        Public w As Integer
        Public h As Integer
    End Structure

    ''' <summary>
    ''' Why a redraw was requested. DrawControl switches on it to decide which edit to apply before
    ''' repainting.
    ''' </summary>
    Private Enum MODEPAINT As Integer
        none = 0
        RESIZE = 1
        LAYOUT = 2
        LAYOUT_FRAME = 3
        LAYOUT_3D = 4
        LAYOUT_FRAMEWIDTH = 5
        LAYOUT_FRAMECOL = 6
        FOCUS = 7
        LOSTFOCUS = 8
        VALUECHANGED = 9
        KEYDOWN = 10
        KEYPRESS = 11
        KEYUP = 12
        CLICKCARET = 13
        CARET = 14
        MOBILESELECT = 15
        MOBILESELECTCHANGE = 16
        MOBILESET = 17
        MOBILESET_NOSPOSTAMENTO = 18
    End Enum

    ''' <summary>
    ''' EDITABLE is drawn in ForeColor, LOCKED (mask separators) in dim gray and skipped by the
    ''' caret, CRIPTED as a filled circle, and SELECTED white on black for a pending multi-tap
    ''' character.
    ''' </summary>
    Private Enum eCHARTYPE As Integer
        none = 0
        EDITABLE = 1
        LOCKED = 2
        CRIPTED = 3
        SELECTED = 4
    End Enum

    ''' <summary>
    ''' Derived by DrawControl from the paint mode. It decides how the visible window (bText and
    ''' nText) is recomputed and how the caret is pushed off locked characters.
    ''' </summary>
    Private Enum eMODEEDIT As Integer
        none = 0
        SETTEXT = 1
        SETTEXTMOBILE = 2
        OVERWRITE = 3
        INSERT = 4
        BACKSPACE = 5
        DELETE = 6
        RIGHT = 7
        LEFT = 8
        HOME = 9
        END_ = 10
        POS = 11
    End Enum

    ''' <summary>
    ''' DOWN lasts from KeyDown to KeyUp, so a second KeyDown while still DOWN is taken as key
    ''' autorepeat.
    ''' </summary>
    Private Enum eSTATUSKEY As Integer
        none = 0
        DOWN = 1
        UP = 2
    End Enum

    Private m_SIP As Boolean
    Public Property SIP() As Boolean
        Get
            Return m_SIP
        End Get
        Set(ByVal Value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P SIP")
            ' A non-editable control ignores this setter completely.
            If m_NoEditabled Then Return
            m_SIP = Value
            ' Pattern used throughout: the mode is stored and also appended to aPaintMode, growing
            ' it by one. OnPaint resets idxPM to -1, so the next append truncates the array back
            ' to one element. Until then OnPaint can still find every mode queued since its last
            ' run.
            Me.paintMode = MODEPAINT.LAYOUT : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
            Invalidate()
            ' Starts the caret in its visible phase and lets the timer begin blinking.
            blnCaret = True
            blnCaretOnOff = True
            Me.tmr.Enabled = True

        End Set
    End Property

    Private m_Mobile As Boolean
    Public Property Mobile() As Boolean
        Get
            Return m_Mobile
        End Get
        Set(ByVal Value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P Mobile")
            ' blnMobile2Arrows follows Mobile. It enables the rule in DrawControl that turns two
            ' quick Left releases into a Delete.
            m_Mobile = Value
            If m_Mobile Then
                blnMobile2Arrows = True
            Else
                blnMobile2Arrows = False
            End If
        End Set
    End Property

    Private m_NoEditabled As Boolean
    Public Property NoEditabled() As Boolean
        Get
            Return m_NoEditabled
        End Get
        Set(ByVal Value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P NoEditabled")
            m_NoEditabled = Value
        End Set
    End Property

    Private m_Numeric As Boolean
    Public Property Numeric() As Boolean
        Get
            Return m_Numeric
        End Get
        Set(ByVal Value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P Numeric")
            m_Numeric = Value
            ' Numeric and Mobile exclude each other. Turning Numeric on drops multi-tap and forces
            ' overwrite, and CaretSetup(True) redraws only the caret shape in its existing
            ' bitmaps.
            If m_Numeric Then
                If m_Mobile Then
                    m_Mobile = False
                    m_Overwrite = True
                    If ctlReady Then Caretsetup(True)
                End If
            End If
            If m_Mobile Then
                blnMobile2Arrows = True
            End If
            ' ctlReady becomes True only at the end of the first RESIZE pass, so the redraw here
            ' has edit geometry to work with.
            If ctlReady Then
                Me.paintMode = MODEPAINT.LAYOUT : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
                grControl = CreateGraphics()
                DrawControl(grControl, paintMode, "Numeric")
                grControl.Dispose()
            End If
        End Set
    End Property
    Private m_Crypted As Boolean
    Public Property Crypted() As Boolean
        Get
            Return m_Crypted
        End Get
        Set(ByVal Value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P Crypted")
            m_Crypted = Value
            If ctlReady Then
                Me.paintMode = MODEPAINT.LAYOUT : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
                grControl = CreateGraphics()
                ' Re-measures every editable or masked character. SetChar turns EDITABLE into
                ' CRIPTED while Crypted is on, so switching it off restores real glyph widths.
                ' Mask separators are re-marked LOCKED. The loop stops before the trailing end
                ' slot.
                For n As Integer = 0 To uText.Length - 2
                    If uText(n).type = eCHARTYPE.EDITABLE Or uText(n).type = eCHARTYPE.CRIPTED Then
                        SetChar(grControl, n, uText(n).ch, IIf(m_CharMask <> "" AndAlso IsCharMask(uText(n).ch), eCHARTYPE.LOCKED, eCHARTYPE.EDITABLE))
                    End If
                Next
                DrawControl(grControl, paintMode, "Crypted")
                grControl.Dispose()
            End If
        End Set
    End Property
    Private m_Overwrite As Boolean
    Public Property Overwrite() As Boolean
        Get
            Return m_Overwrite
        End Get
        Set(ByVal Value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P Overwrite")
            m_Overwrite = Value
            If ctlReady Then
                ' CaretSetup without an argument reallocates both caret bitmaps before drawing the
                ' insert or overwrite shape.
                CaretSetup()
            End If
        End Set
    End Property

    Private m_CharMask As String
    Public Property CharMask() As String
        Get
            Return m_CharMask
        End Get
        Set(ByVal Value As String)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P CharMask")
            m_CharMask = Value
            ' Only the cached text is cleared. The mask is merged at the next Text assignment, and
            ' the next RESIZE pass forces overwrite and sets MaxLen to the mask length.
            Me.sText = ""
        End Set
    End Property

    Private m_MaxLen As Integer
    Public Property MaxLen() As Integer
        Get
            Return m_MaxLen
        End Get
        Set(ByVal Value As Integer)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P MaxLen")
            ' Negative values are ignored; 0 means no limit, since every check first tests
            ' m_MaxLen > 0.
            If Value > -1 Then m_MaxLen = Value
        End Set
    End Property

    ''' <summary>
    ''' Default indexed property over the multi-tap table. Index is the digit key 0 to 9, and the
    ''' replacement string's first character is what the first press shows.
    ''' </summary>
    Default Public Property KeysMobile(ByVal Index As Integer) As String
        Get
            Return myKeys(Index)
        End Get
        Set(ByVal Value As String)
            myKeys(Index) = Value
        End Set

    End Property

    Private m_IntervalDeleteChar As Integer
    Public Property IntervalDeleteChar() As Integer
        Get
            Return m_IntervalDeleteChar
        End Get
        Set(ByVal Value As Integer)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P IntervalDeleteChar")
            ' Negative values are ignored; 0 makes the double-Left Delete impossible, since tiUp
            ' must be below it.
            If Value > -1 Then m_IntervalDeleteChar = Value
        End Set
    End Property

    Private m_blnFrame3D As Boolean
    Public Property Frame3D() As Boolean
        Get
            Return m_blnFrame3D
        End Get
        Set(ByVal Value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P Frame3D")
            m_blnFrame3D = Value
            ' Repaints at once with a layout mode. DrawControl applies no edit for layout modes
            ' and only redraws the bitmap with the new frame settings.
            Me.paintMode = MODEPAINT.LAYOUT_3D : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
            grControl = CreateGraphics()
            DrawControl(grControl, paintMode, "Frame3D")
            grControl.Dispose()
        End Set
    End Property

    Private m_blnFrame As Boolean
    Public Property Frame() As Boolean
        Get
            Return m_blnFrame
        End Get
        Set(ByVal Value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P Frame")
            m_blnFrame = Value
            Me.paintMode = MODEPAINT.LAYOUT_FRAME : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
            grControl = CreateGraphics()
            DrawControl(grControl, paintMode, "Frame")
            grControl.Dispose()
        End Set
    End Property
    Private m_intFrameWidth As Integer
    Public Property FrameWidth() As Integer
        Get
            Return m_intFrameWidth
        End Get
        Set(ByVal Value As Integer)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P FrameWidth")
            ' The new width is drawn at once, but the edit area size derived from it is recomputed
            ' only on the next resize.
            m_intFrameWidth = Value
            Me.paintMode = MODEPAINT.LAYOUT_FRAMEWIDTH : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
            grControl = CreateGraphics()
            DrawControl(grControl, paintMode, "FrameWidth")
            grControl.Dispose()
        End Set
    End Property

    Private m_FrameColor As Color
    Public Property FrameColor() As Color
        Get
            Return m_FrameColor
        End Get

        Set(ByVal Value As Color)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P FrameColor")
            m_FrameColor = Value
            Me.paintMode = MODEPAINT.LAYOUT_FRAMECOL : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
            grControl = CreateGraphics()
            DrawControl(grControl, paintMode, "FrameColor")
            grControl.Dispose()
        End Set
    End Property

    Private m_NoTAB As Boolean
    Public Property NoTab() As Boolean
        Get
            Return m_NoTAB
        End Get
        Set(ByVal Value As Boolean)
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "P TAB")
            m_NoTAB = Value
        End Set
    End Property

    Public Overrides Property Text() As String
        Get
            Dim sResult As String = ""
            ' Reads every record except the trailing end slot.
            For n As Integer = 0 To uText.Length - 2
                sResult &= uText(n).ch
            Next
            Return sResult
        End Get
        Set(ByVal Value As String)

            '-------------------------------------------------------------------------------------------
            ' sposto la mask
            '-------------------------------------------------------------------------------------------

            Me.sText = Value
            ' Merges the mask position by position. Where the mask has a separator (see
            ' IsCharMask) that character replaces the one in the value rather than shifting it,
            ' and a short value is padded with the rest of the mask. With mask "__/__", value
            ' "12345" becomes "12/45" and value "1" becomes "1_/__".
            If m_CharMask <> "" Then
                For n As Integer = 0 To m_CharMask.Length - 1
                    If n <= Len(Me.sText) - 1 Then
                        If IsCharMask(m_CharMask.Substring(n, 1)) Then
                            If Me.sText(n) <> m_CharMask.Substring(n, 1) Then
                                Me.sText = Me.sText.Remove(n, 1)
                                Me.sText = Me.sText.Insert(n, Me.m_CharMask.Substring(n, 1))
                            End If
                        End If
                    Else
                        Me.sText = Me.sText & Me.m_CharMask.Substring(n, 1)
                    End If
                Next
            End If

            '-------------------------------------------------------------------------------------------
            ' inserisce nella struct
            '-------------------------------------------------------------------------------------------

            Dim newLen As Int32 = 0

            ' VB compares a string with Nothing as with "", so an empty value also gives length 0.
            If Me.sText <> Nothing Then newLen = Me.sText.Length
            ' ReDim without Preserve gives newLen + 1 blank records, the extra one being the end
            ' slot. Types and widths are filled in by the VALUECHANGED pass of DrawControl, which
            ' re-reads each character from sText.
            ReDim uText(newLen)
            If newLen > 0 Then
                For n As Integer = 0 To uText.Length - 2
                    uText(n).ch = Me.sText(n)
                Next
            End If

            '-------------------------------------------------------------------------------------------
            '-------------------------------------------------------------------------------------------

            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnValueChanged")
            ' Drawn straight away rather than through Invalidate, so the new text is laid out and
            ' the caret moved before the setter returns.
            Me.paintMode = MODEPAINT.VALUECHANGED : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
            grControl = CreateGraphics()
            DrawControl(grControl, paintMode, "Text")
            grControl.Dispose()
        End Set

    End Property

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnResize")
        ' The off-screen bitmap always matches the client size. The RESIZE mode is only queued
        ' here, and geometry is computed on the next OnPaint, which finds RESIZE in the queue.
        If Not bmpControl Is Nothing Then bmpControl.Dispose()
        bmpControl = New Bitmap(ClientSize.Width, ClientSize.Height)
        Me.paintMode = MODEPAINT.RESIZE : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
        MyBase.OnResize(e)
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
        Application.DoEvents()
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnGotFocus")
        Me.paintMode = MODEPAINT.FOCUS : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
        MyBase.OnGotFocus(e)
        Invalidate()
        ' A non-editable control is repainted in its focused colour but gets no caret and no
        ' blinking.
        If m_NoEditabled Then Return
        blnCaret = True
        blnCaretOnOff = True
        Me.tmr.Enabled = True
        Application.DoEvents()
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnLostFocus")
        ' The timer stops before the caret flags are cleared, so no tick draws the caret after
        ' focus is gone. DrawControl then fills the background light gray because the control is
        ' not focused.
        Me.tmr.Enabled = False
        MyBase.OnLostFocus(e)
        blnCaret = False
        blnCaretOnOff = False
        Me.paintMode = MODEPAINT.LOSTFOCUS : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnMouseDown")
        If e.Button = MouseButtons.Left Then
            ' The first click only takes focus (capturing the mouse until release), without moving
            ' the caret. Later clicks store the position, and the CLICKCARET pass turns it into a
            ' caret index.
            If Not Focused Then
                Capture = True
                Focus()
            Else
                eMouseX = e.X
                eMouseY = e.Y
                Me.paintMode = MODEPAINT.CLICKCARET : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
                grControl = CreateGraphics()
                DrawControl(grControl, paintMode, "OnMouseDown")
                grControl.Dispose()
            End If
        End If
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        Capture = False
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnTextChanged")
        Invalidate()
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        Try
            ' Blinking and multi-tap commits pause while a key is held; OnKeyUp turns the timer
            ' back on.
            Me.tmr.Enabled = False
            DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnKeyDown")
            ' When not editable, only Up and Down get through, so the user can still move focus.
            If m_NoEditabled AndAlso (Not (e.KeyCode = Keys.Up) And Not (e.KeyCode = Keys.Down)) Then Return

            Dim blnRepeat As Boolean = False
            ' No KeyUp since the last KeyDown means the key is autorepeating. Repeated Left or
            ' Right moves the caret one step per repeat through the KEYUP path in OnPaint.
            If sKey = eSTATUSKEY.DOWN Then
                blnRepeat = True
                If e.KeyCode = Keys.Right Or e.KeyCode = Keys.Left Then
                    eKey = e.KeyCode
                    Me.paintMode = MODEPAINT.KEYUP : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
                    Invalidate()
                    Return
                End If
            End If

            ' Left or Right while a multi-tap character is pending commits it first. Left uses
            ' MOBILESET, which puts the caret after the character, and the Left release then steps
            ' back onto it. Right uses the variant that leaves the caret on the character, and the
            ' Right release then moves one step forward.
            If m_Mobile AndAlso Not blnRepeat AndAlso blnMobileSelectedOn AndAlso (e.KeyCode = Keys.Right Or e.KeyCode = Keys.Left) Then
                blnMobileSelectedOn = False
                blnMobileSelectedStart = False
                tDown = Environment.TickCount
                iKeysPrec = -1
                uText(iText).type = IIf(m_Crypted, eCHARTYPE.CRIPTED, eCHARTYPE.EDITABLE)
                uText(iText).w = IIf(m_Crypted, wCharCrypted.Width, uText(iText).w)
                Me.paintMode = IIf(e.KeyCode = Keys.Right, MODEPAINT.MOBILESET_NOSPOSTAMENTO, MODEPAINT.MOBILESET) : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
                grControl = CreateGraphics()
                DrawControl(grControl, paintMode, "OnKeyDown1")
                grControl.Dispose()
            End If

            Select Case e.KeyCode
                Case Keys.Up
                    ' Up and Down move focus to the previous or next tab stop unless NoTab is set.
                    If Not m_NoTAB Then Parent.SelectNextControl(Me, False, False, True, True)
                Case Keys.Down
                    If Not m_NoTAB Then Parent.SelectNextControl(Me, True, False, True, True)
                Case Keys.Insert
                    ' Insert toggles the mode and redraws only the caret shape, reusing the
                    ' existing caret bitmaps.
                    m_Overwrite = Not m_Overwrite
                    CaretSetup(True)
                Case Else
                    If m_Mobile Then
                        ' This compares the caret position, not the text length, with MaxLen. At
                        ' the limit any pending selection is dropped and the key does nothing
                        ' more.
                        If m_MaxLen > 0 AndAlso m_MaxLen = iText Then
                            blnMobileSelectedStart = False
                            blnMobileSelectedOn = False
                            iKeysPrec = -1
                            Return
                        End If
                        ' Keys.D0 to Keys.D9 are consecutive codes, so the difference is the digit
                        ' and the index into the key table.
                        If e.KeyCode >= Keys.D0 And e.KeyCode <= Keys.D9 Then
                            iKeys = e.KeyCode - Keys.D0
                            ' On the first KeyDown of a press there are three cases: nothing
                            ' pending starts a new selection; a different digit commits the
                            ' pending character (the caret moves past it) and starts a new one;
                            ' the same digit replaces the pending character with the next
                            ' candidate. Pressing 2, 2, 3 gives a committed 'a' followed by a
                            ' pending '3'.
                            If Not blnRepeat Then
                                tDown = Environment.TickCount
                                Dim pmNext As MODEPAINT
                                If iKeysPrec = -1 Then
                                    blnMobileSelectedStart = True
                                    iiKeys = 0
                                    chMobileSel = myKeys(iKeys).ToString.Substring(iiKeys, 1)
                                    pmNext = MODEPAINT.MOBILESELECT
                                    iKeysPrec = iKeys
                                ElseIf iKeys <> iKeysPrec Then
                                    blnMobileSelectedOn = False
                                    blnMobileSelectedStart = False
                                    uText(iText).type = IIf(m_Crypted, eCHARTYPE.CRIPTED, eCHARTYPE.EDITABLE)
                                    uText(iText).w = IIf(m_Crypted, wCharCrypted.Width, uText(iText).w)
                                    Me.paintMode = MODEPAINT.MOBILESET : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
                                    grControl = CreateGraphics()
                                    DrawControl(grControl, paintMode, "OnKeyDown2")
                                    grControl.Dispose()
                                    blnMobileSelectedStart = True
                                    iiKeys = 0
                                    chMobileSel = myKeys(iKeys).ToString.Substring(iiKeys, 1)
                                    pmNext = MODEPAINT.MOBILESELECT
                                    iKeysPrec = iKeys
                                Else
                                    blnMobileSelectedStart = True
                                    iiKeys += 1
                                    If iiKeys >= myKeys(iKeys).ToString.Length Then iiKeys = 0
                                    chMobileSel = myKeys(iKeys).ToString.Substring(iiKeys, 1)
                                    pmNext = MODEPAINT.MOBILESELECTCHANGE
                                    iKeysPrec = iKeys
                                End If
                                Me.paintMode = pmNext : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
                                grControl = CreateGraphics()
                                DrawControl(grControl, paintMode, "OnKeyDown3")
                                grControl.Dispose()
                            ElseIf Environment.TickCount - tDown > INTERVAL_MOBILESEL Then
                                tDown = Environment.TickCount
                                iiKeys += 1
                                If iiKeys >= myKeys(iKeys).ToString.Length Then iiKeys = 0
                                chMobileSel = myKeys(iKeys).ToString.Substring(iiKeys, 1)
                                blnMobileSelectedStart = True
                                Me.paintMode = MODEPAINT.MOBILESELECTCHANGE : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
                                grControl = CreateGraphics()
                                DrawControl(grControl, paintMode, "OnKeyDown4")
                                grControl.Dispose()
                            End If
                        End If
                    End If
            End Select
            ' Every exception in the handler is swallowed by the Catch.
            sKey = eSTATUSKEY.DOWN
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        If m_NoEditabled Then Return
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnKeyPress " & e.KeyChar)
        eChar = e.KeyChar
        ' Backspace, Escape, Enter and Tab are not inserted; Backspace is acted on from OnKeyUp
        ' instead. Codes 38 and 40 ('&' and '(') are discarded too.
        If Asc(eChar) = 8 Then Return
        If Asc(eChar) = 27 Then Return
        If Asc(eChar) = 13 Then Return
        If Asc(eChar) = 9 Then Return
        If Asc(eChar) = 38 Then Return
        If Asc(eChar) = 40 Then Return

        Dim blnProcess As Boolean = True
        ' In multi-tap mode digits come from KeyDown, so their KeyPress must not insert them a
        ' second time. Other characters are still inserted directly.
        If m_Mobile AndAlso (Asc(eChar) >= 48 And Asc(eChar) <= 57) Then blnProcess = False

        If blnProcess Then
            ' KeyPress handlers run before the character is drawn, but e.Handled is not consulted.
            MyBase.OnKeyPress(e)
            Me.paintMode = MODEPAINT.KEYPRESS : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
            grControl = CreateGraphics()
            DrawControl(grControl, paintMode, "OnKeyPress")
            grControl.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Inserts a character as if typed, without the NoEditabled, control-character and multi-tap
    ''' checks. The Numeric and MaxLen checks in DrawControl still apply.
    ''' </summary>
    Public Sub KeypressExternal(ByVal ch As Char)
        eChar = ch
        Me.paintMode = MODEPAINT.KEYPRESS : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
        grControl = CreateGraphics()
        DrawControl(grControl, paintMode, "OnKeypressExternal")
        grControl.Dispose()
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        If m_NoEditabled Then Return
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "OnKeyUp")
        ' tiUp is the time in milliseconds between this release and the previous one. With the
        ' default 300, Left released at 1000 and again at 1200 gives 200, and the KEYUP pass turns
        ' the second Left into a Delete.
        eKeyPrec = eKey
        tiUp = Environment.TickCount - tUp
        eKey = e.KeyCode
        tUp = Environment.TickCount

        Select Case e.KeyCode
            Case Keys.Up
            Case Keys.Down
            Case Else
                If m_Mobile Then
                    ' Releasing a digit that started or changed a selection leaves the character
                    ' pending, and the timer commits it INTERVAL_MOBILESEL after this release. Any
                    ' other release performs its edit through the KEYUP pass.
                    If blnMobileSelectedStart Then
                        blnMobileSelectedStart = False
                        tDown = Environment.TickCount
                        blnMobileSelectedOn = True
                    Else
                        Me.paintMode = MODEPAINT.KEYUP : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
                        grControl = CreateGraphics()
                        DrawControl(grControl, paintMode, "OnKeyUp1")
                        grControl.Dispose()
                    End If
                Else
                    Me.paintMode = MODEPAINT.KEYUP : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
                    grControl = CreateGraphics()
                    DrawControl(grControl, paintMode, "OnKeyUp2")
                    grControl.Dispose()
                End If
        End Select

        ' Marks the end of the press, so the next KeyDown is not taken as autorepeat.
        sKey = eSTATUSKEY.UP
        Me.tmr.Enabled = True
    End Sub

    ''' <summary>
    ''' Left empty because DrawControl fills the whole client area from its bitmap, so no separate
    ''' background erase is needed.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim pmAlt As MODEPAINT = MODEPAINT.none

        ' The loop only logs the queued modes. Resetting idxPM makes the next append truncate the
        ' array, but until then IndexOf still sees this batch.
        If idxPM > -1 Then
            For n As Integer = 0 To idxPM - 1
                DebugString(eMODEDBG.EVENTIPROPRIETA, 1, "*" & aPaintMode(n).ToString)
            Next
            idxPM = -1
        End If

        ' A resize anywhere in the queue forces the geometry pass, even if later events replaced
        ' paintMode.
        If Array.IndexOf(aPaintMode, MODEPAINT.RESIZE) <> -1 Then pmAlt = MODEPAINT.RESIZE
        ' A queued focus change outranks a caret-only repaint, and a queued text change outranks a
        ' plain resize, so the fuller redraw is done.
        If paintMode = MODEPAINT.CARET AndAlso Array.IndexOf(aPaintMode, MODEPAINT.FOCUS) <> -1 Then paintMode = MODEPAINT.FOCUS
        If paintMode = MODEPAINT.RESIZE AndAlso Array.IndexOf(aPaintMode, MODEPAINT.VALUECHANGED) <> -1 Then paintMode = MODEPAINT.VALUECHANGED

        DebugString(eMODEDBG.EVENTIPROPRIETA, 1, IIf(Not e.ClipRectangle.Width = 0, paintMode.ToString & e.ClipRectangle.Width, paintMode.ToString))

        ' A CARET mode repaints just the caret; every other mode goes through the full DrawControl
        ' path.
        If paintMode = MODEPAINT.CARET Then
            DrawCaret(e.Graphics)
        Else
            DrawControl(e.Graphics, pmAlt, "OnPaint")
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        DebugString(eMODEDBG.EVENTIPROPRIETA, 0, "Dispose")
        ' The timer is disposed first, so no tick can draw on a control being torn down.
        Me.tmr.Dispose()
        myKeys.Clear()
        MyBase.Dispose(disposing)
    End Sub

#Region "Variabili di Classe"

    ''' <summary>
    ''' False until the first RESIZE pass has set the edit area and caret bitmaps. Property setters
    ''' skip their redraws while it is False.
    ''' </summary>
    Private ctlReady As Boolean
    ''' <summary>
    ''' Off-screen image of the whole control. DrawControl paints it and copies it to the screen
    ''' with a single DrawImage.
    ''' </summary>
    Private bmpControl As Bitmap
    Private grBmpControl As Graphics
    ''' <summary>
    ''' Shared scratch surface. Each caller creates it with CreateGraphics, passes it to DrawControl
    ''' and disposes it straight away.
    ''' </summary>
    Private grControl As Graphics
    Private sKey As eSTATUSKEY
    ''' <summary>
    ''' Last released key. KEYUP turns it into an edit, and it may be rewritten to Delete by the
    ''' double-Left rule.
    ''' </summary>
    Private eKey As Keys
    Private eChar As Char

    Private eMouseX As Integer
    Private eMouseY As Integer

    Private eKeyPrec As Keys
    Private eCharPrec As Char

    ''' <summary>
    ''' Tick count of the last KeyUp; tiUp holds the gap between the last two KeyUps.
    ''' </summary>
    Private tUp As Int32
    Private tiUp As Int32

    Private uText() As UDT_TEXT
    Private iText As Int32
    Private bText As Int32
    ''' <summary>
    ''' Number of characters from bText that fully fit in the edit width, as counted by the last
    ''' layout pass.
    ''' </summary>
    Private nText As Int32
    ''' <summary>
    ''' Text from the last Text assignment after the mask merge; the VALUECHANGED pass reads
    ''' characters from it.
    ''' </summary>
    Private sText As String   ' 22/10/2010

    ''' <summary>
    ''' Edit rectangle in control pixels, set in the RESIZE pass; characters are drawn only when
    ''' they fit within wEdit.
    ''' </summary>
    Private xEdit As Int32
    Private yEdit As Int32
    Private wEdit As Int32
    Private hEdit As Int32
    ''' <summary>
    ''' Size of one masked character. Committed multi-tap characters take its width when Crypted is
    ''' on.
    ''' </summary>
    Private wCharCrypted As Size

    ''' <summary>
    ''' Strip to the right of the edit area, wStatus pixels wide, that holds the right overflow
    ''' triangle.
    ''' </summary>
    Private xStatus As Int32
    Private yStatus As Int32
    Private wStatus As Int32
    Private hStatus As Int32

    ''' <summary>
    ''' blnEditOutDx is True when text runs past the right edge of the edit area, and blnEditOutSx
    ''' when characters are scrolled off to the left. Each selects a blue triangle in DrawStatus.
    ''' </summary>
    Private blnEditOutDx As Boolean
    Private blnEditOutSx As Boolean

    Private mText As eMODEEDIT

    Private paintMode As MODEPAINT
    ''' <summary>
    ''' Queue of modes appended since the last OnPaint. idxPM is its last used index, or -1 when
    ''' reset.
    ''' </summary>
    Private aPaintMode() As MODEPAINT
    Private idxPM As Int32

    '---------------------------------------------------------------
    Private blnCaret As Boolean
    ''' <summary>
    ''' Blink phase: True means the next DrawCaret draws the caret; False means the caret is showing
    ''' and the next call restores the saved background.
    ''' </summary>
    Private blnCaretOnOff As Boolean
    ''' <summary>
    ''' Caret x at which bmpM was captured, so the saved pixels are restored only at the spot they
    ''' came from.
    ''' </summary>
    Private intCaretLeftSaved As Int32
    ''' <summary>
    ''' Set after every full redraw, because the pixels under the caret have changed and must be
    ''' captured again before the caret is drawn.
    ''' </summary>
    Private blnCaretNewBackground As Boolean
    Private bmpC As Bitmap  ' cursor
    Private bmpM As Bitmap  ' snapshot rettangolare prima
    '---------------------------------------------------------------

    Private tDown As Int32
    Private chMobileSel As Char
    ''' <summary>
    ''' Start is True from a digit KeyDown until its KeyUp; On is True after the release until the
    ''' character is committed.
    ''' </summary>
    Private blnMobileSelectedStart As Boolean
    Private blnMobileSelectedOn As Boolean
    ''' <summary>
    ''' Enables the double-Left Delete in the KEYUP pass; it follows the Mobile setting.
    ''' </summary>
    Private blnMobile2Arrows As Boolean

    Private myKeys As ArrayList

    Private iKeys As Int32
    ''' <summary>
    ''' Digit of the pending character, or -1 when nothing is pending; iiKeys is the candidate index
    ''' within that digit's string.
    ''' </summary>
    Private iKeysPrec As Int32
    Private iKeysLength As Int32
    Private iiKeys As Int32
    Private iiKeysLength As Int32

    Private brColorBlue As SolidBrush
    Private brColorBlack As SolidBrush
    Private brColorRed As SolidBrush
    Private brColorLightGray As SolidBrush
    Private brColorDimGray As SolidBrush
    Private brColorWhite As SolidBrush
    Private peColorBlue As Pen
    Private peColorWhite As Pen
    Private peColorBlack As Pen
#End Region

#Region "Debug"
    '------------------------------------------------------------
    ' DEBUG
    '-------------------------------------------------------------
    Public Enum eMODEDBG
        EVENTIPROPRIETA = 0
        SCROLLING = 1
    End Enum
    Private modedbg As eMODEDBG

    Private Structure DBGPAINTS
        Dim p As MODEPAINT
        Dim col As Color
        Dim R As Byte
        Dim G As Byte
        Dim B As Byte
    End Structure

    Private col As Color
    Private aDbg() As DBGPAINTS
    Private idxDbg As Int32

    Private Sub DebugString(ByVal quale As eMODEDBG, ByVal dove As Int32, ByVal strMsg As String)

    End Sub
#End Region

    ''' <summary>
    ''' Two-phase blink driven by the timer. The visible phase recaptures the background when the
    ''' control was redrawn, then draws bmpC. The hidden phase paints bmpM back if the caret has not
    ''' moved. If it has moved, it captures the new background and draws the caret at once without
    ''' changing phase, so the caret shows at its new place without waiting a blink.
    ''' </summary>
    Private Sub DrawCaret(ByVal gr As Graphics)
        Try
            If blnCaret Then
                If blnCaretOnOff Then
                    If blnCaretNewBackground Then
                        blnCaretNewBackground = False
                        Me.intCaretLeftSaved = Me.m_CaretLeft
                        CaretSaveBackground()
                    End If
                    gr.DrawImage(bmpC, Me.m_CaretLeft, Me.m_CaretTop)
                    blnCaretOnOff = Not blnCaretOnOff
                Else
                    If Me.m_CaretLeft = Me.intCaretLeftSaved Then
                        gr.DrawImage(bmpM, Me.m_CaretLeft, Me.m_CaretTop)
                        blnCaretOnOff = Not blnCaretOnOff
                    Else
                        Me.intCaretLeftSaved = Me.m_CaretLeft
                        CaretSaveBackground()
                        gr.DrawImage(bmpC, Me.m_CaretLeft, Me.m_CaretTop)
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    '- - - - - - METODI PRIVATI - - - - - -
    Private Sub DrawFrame(ByRef rc As Rectangle)
        Dim pen As New Pen(Me.m_FrameColor)
        pen.Width = m_intFrameWidth
        ' rc is ByRef, so the caller's rectangle shrinks too. The inset is half the pen width, so
        ' a wide pen stays inside the control. The Integer conversion uses banker's rounding: a
        ' width of 1 gives 0.5, which becomes 0, and a width of 3 gives 1.5, which becomes 2.
        rc.X = m_intFrameWidth / 2
        rc.Y = m_intFrameWidth / 2
        rc.Width = rc.Width - m_intFrameWidth
        rc.Height = rc.Height - m_intFrameWidth
        grBmpControl.DrawRectangle(pen, rc)
        pen.Dispose()
    End Sub

    ''' <summary>
    ''' DrawControl calls this without dbgcome, so the first block runs only when 0 is passed. The
    ''' overflow triangles are 5 pixels deep and start at 5/12 of the edit height: with hEdit 24 the
    ''' points sit 10, 15 and 20 pixels below yEdit.
    ''' </summary>
    Private Sub DrawStatus(ByRef rc As Rectangle, Optional ByVal dbgcome As Int32 = -1)
        '-----------------------------------
        Dim pen As New Pen(m_FrameColor)
        Dim pt() As Point
        Dim n As Int32
        Dim w As Integer

        '-----------------------------------
        ' arrow Esc
        '-----------------------------------
        If dbgcome = 0 Then
            Dim x As Single
            Dim y As Single

            ReDim pt(1)
            n = 0
            w = 2
            Dim zoom As Int32 = 2
            x = xStatus + wStatus / 2# + 1
            y = yStatus + hStatus / 2# - 3
            x = xStatus + wStatus / 2#
            y = yStatus + hStatus / 2# - (3 * zoom) + 1

            pt(n).X = x : pt(n).Y = y
            n += 1 : pt(n).X = pt(n - 1).X : pt(n).Y = pt(n - 1).Y - 2 * zoom
            n += 1
            pen.Width = 1 : pen.Color = Color.Blue : grBmpControl.DrawLines(pen, pt)

            pen.Width = 1
        End If

        '-----------------------------------
        ' triangle out left / right
        '-----------------------------------
        If blnEditOutSx Then
            w = 5
            ReDim pt(2)
            n = 0
            ' Left triangle: its base lies on the edit area's left edge and its tip points left
            ' into the m_TextLeft margin.
            pt(n).X = Me.xEdit : pt(n).Y = Me.yEdit + 5 * Me.hEdit / 12# : n += 1 : pt(n).X = pt(n - 1).X - w : pt(n).Y = pt(n - 1).Y + w : n += 1 : pt(n).X = pt(0).X : pt(n).Y = pt(n - 1).Y + w
            pen.Color = Color.Blue
            grBmpControl.FillPolygon(brColorBlue, pt)
        End If

        If blnEditOutDx Then
            w = 5
            ReDim pt(2)
            n = 0
            ' Right triangle: its base lies on the edit area's right edge and its tip points into
            ' the status strip.
            pt(n).X = Me.xEdit + Me.wEdit : pt(n).Y = Me.yEdit + 5 * Me.hEdit / 12# : n += 1 : pt(n).X = pt(n - 1).X + w : pt(n).Y = pt(n - 1).Y + w : n += 1 : pt(n).X = pt(0).X : pt(n).Y = pt(n - 1).Y + w
            pen.Color = Color.Blue
            grBmpControl.FillPolygon(brColorBlue, pt)
        End If
        pen.Dispose()
    End Sub

    ''' <summary>
    ''' Two-pixel sunken bevel: gray then white on the top and left, black then gray on the bottom
    ''' and right. It is drawn from the origin regardless of rc.X, and rc is ByRef, so the caller's
    ''' rectangle shrinks by one.
    ''' </summary>
    Private Sub DrawFrame3D(ByRef rc As Rectangle)
        Dim pen As New Pen(Me.m_FrameColor)
        pen.Width = 1
        rc.Width = rc.Width - 1
        rc.Height = rc.Height - 1
        pen.Color = Color.Gray
        grBmpControl.DrawLine(pen, 0, 0, rc.Width, 0)       ' top
        grBmpControl.DrawLine(pen, 0, 0, 0, rc.Height)      ' left
        pen.Color = Color.Black
        grBmpControl.DrawLine(pen, 0, rc.Height, rc.Width, rc.Height)   ' bottom
        grBmpControl.DrawLine(pen, rc.Width, 0, rc.Width, rc.Height)    ' right
        pen.Color = Color.White
        grBmpControl.DrawLine(pen, 1, 1, rc.Width - 1, 1)       ' top
        grBmpControl.DrawLine(pen, 1, 1, 1, rc.Height - 1)      ' left
        pen.Color = Color.Gray
        grBmpControl.DrawLine(pen, 1, rc.Height - 1, rc.Width - 1, rc.Height - 1)   ' bottom
        grBmpControl.DrawLine(pen, rc.Width - 1, 1, rc.Width - 1, rc.Height - 1)    ' right
        pen.Dispose()
    End Sub
    ''' <summary>
    ''' The caret is 3 pixels wide and spans the edit height. With blnSoloCaret False both caret
    ''' bitmaps are reallocated; True only repaints bmpC and needs them to exist already, which is
    ''' why the RESIZE pass calls this once without the argument first. Overwrite shows a hollow
    ''' box, insert two thin lines.
    ''' </summary>
    Private Sub CaretSetup(Optional ByVal blnSoloCaret As Boolean = False)

        Me.m_CaretWidth = 3
        Me.m_CaretTop = Me.yEdit : Me.m_CaretHeight = Me.hEdit
        If Not blnSoloCaret Then
            If Not Me.bmpM Is Nothing Then Me.bmpM.Dispose()
            If Not Me.bmpC Is Nothing Then Me.bmpC.Dispose()
            Me.bmpM = New Bitmap(m_CaretWidth, m_CaretHeight, Imaging.PixelFormat.Format24bppRgb)
            Me.bmpC = New Bitmap(m_CaretWidth, Me.m_CaretHeight, Imaging.PixelFormat.Format24bppRgb)
        End If
        Dim gr As Graphics = Graphics.FromImage(Me.bmpC)
        Dim rc As Rectangle = New Rectangle(0, 0, m_CaretWidth, m_CaretHeight)
        gr.FillRectangle(New SolidBrush(Me.BackColor), rc)
        If Me.Overwrite Then
            rc.Width -= 1 : rc.Height -= 1
            gr.DrawRectangle(Me.peColorBlue, rc)
            gr.DrawLine(Me.peColorWhite, 1, 1, 1, m_CaretHeight - 2)
        Else
            gr.DrawLine(peColorBlue, 0, 0, 0, Me.m_CaretHeight)
            gr.DrawLine(peColorBlue, 2, 0, 2, Me.m_CaretHeight)
        End If
        gr.Dispose()

    End Sub

    ''' <summary>
    ''' Copies the on-screen pixels under the caret into bmpM, which later erases the caret. It
    ''' returns early before CaretSetup has allocated the bitmaps. Each device context is released
    ''' before its Graphics is disposed, as GDI interop requires.
    ''' </summary>
    Private Sub CaretSaveBackground()
        If IsNothing(bmpM) Then Return
        Dim grCaret As Graphics = Graphics.FromImage(bmpM)
        Dim grControl As Graphics
        Dim dcWndCaret As IntPtr, dcWndControl As IntPtr
        dcWndCaret = grCaret.GetHdc
        grControl = Me.CreateGraphics()
        dcWndControl = grControl.GetHdc
        BitBlt(dcWndCaret, 0, 0, m_CaretWidth, m_CaretHeight, dcWndControl, Me.m_CaretLeft, Me.m_CaretTop, 13369376)   ' SRCCOPY 02/06/2011
        grControl.ReleaseHdc(dcWndControl)
        grCaret.ReleaseHdc(dcWndCaret)
        grControl.Dispose()
        grCaret.Dispose()
    End Sub

    ''' <summary>
    ''' MeasureString returns floating-point sizes, and storing them in the Size result rounds them,
    ''' so a width of 7.6 becomes 8.
    ''' </summary>
    Private Function MeasureDisplayStringWidthHeight(ByVal gr As Graphics, ByVal strText As String, ByVal f As Font) As Size
        Dim stringSize As New SizeF
        stringSize = gr.MeasureString(strText, f)
        MeasureDisplayStringWidthHeight.Height = stringSize.Height
        MeasureDisplayStringWidthHeight.Width = stringSize.Width
    End Function
    ''' <summary>
    ''' Measures by type and stores the character, its type, width, height and top y. The x position
    ''' is set later by the layout pass. EDITABLE is stored as CRIPTED while Crypted is on. The
    ''' character's bottom sits m_TextBase above the control's bottom: with Height 30, base 2 and h
    ''' 16, y is 12. A type of none leaves the size at zero.
    ''' </summary>
    Private Sub SetChar(ByVal g As Graphics, ByVal i As Integer, ByVal ch As Char, ByVal type As eCHARTYPE)
        Dim z As Size
        Select Case type
            Case eCHARTYPE.CRIPTED
                z = MeasureDisplayStringWidthHeight(g, CHARCRYPTED, Me.Font)
            Case eCHARTYPE.EDITABLE
                If m_Crypted Then
                    z = MeasureDisplayStringWidthHeight(g, CHARCRYPTED, Me.Font)
                    type = eCHARTYPE.CRIPTED
                Else
                    z = MeasureDisplayStringWidthHeight(g, ch, Me.Font)
                End If
            Case eCHARTYPE.LOCKED
                z = MeasureDisplayStringWidthHeight(g, ch, Me.Font)
            Case eCHARTYPE.SELECTED
                z = MeasureDisplayStringWidthHeight(g, ch, Me.Font)
        End Select

        Me.uText(i).ch = ch
        Me.uText(i).type = type
        Me.uText(i).w = z.Width : Me.uText(i).h = z.Height
        Me.uText(i).y = Me.Height - m_TextBase - Me.uText(i).h

    End Sub

    ''' <summary>
    ''' Lays out characters from bText, giving each an x relative to the text area and counting in n
    ''' those whose right edge stays under wEdit. At the first one that does not fit it sets out and
    ''' stops, so later characters keep their old x. The end slot gets the last right edge. With
    ''' widths 10 and wEdit 50 from bText 0, n is 4, out is True and the end slot x is 50.
    ''' </summary>
    Private Sub RicalcolaCaratteriInEdit(ByVal g As Graphics, ByRef n As Int32, ByRef [out] As Boolean)
        out = False : n = 0
        Dim iX As Int32 = 0
        For i As Int32 = Me.bText To Me.uText.Length - 2
            Me.uText(i).x = iX
            iX = Me.uText(i).x + Me.uText(i).w
            If iX < Me.wEdit Then
                n += 1
            Else
                out = True
                Exit For
            End If
        Next
        ' ultima x (indica fondo)
        Me.uText(Me.uText.Length - 1).x = iX

    End Sub
    ''' <summary>
    ''' Adds the widths of the characters between bText and the caret; out becomes True when they
    ''' fill the edit width, meaning the caret would be off the right edge. With widths 10 and wEdit
    ''' 50, iText 8 and bText 3 give 50 (out), while bText 4 gives 40 (fits).
    ''' </summary>
    Private Sub ComputaCaratteriInEditIndietro(ByRef n As Int32, ByRef [out] As Boolean)
        out = False : n = 0
        Dim iX As Int32 = 0
        For i As Int32 = iText - 1 To bText Step -1
            iX += uText(i).w
            n += 1
        Next
        If iX >= Me.wEdit Then out = True
    End Sub
    ''' <summary>
    ''' These separators stay fixed in a CharMask. They become LOCKED characters that editing keys
    ''' replace only with themselves and the caret steps over.
    ''' </summary>
    Private Function IsCharMask(ByVal ch As Char) As Boolean
        Dim bln As Boolean = False
        Select Case ch
            Case "."c, ","c
                bln = True
            Case "-"c
                bln = True
            Case ":"c
                bln = True
            Case "/"c, "\"c
                bln = True
        End Select
        Return bln
    End Function

    ''' <summary>
    ''' Single worker for every redraw. On a resize it first rebuilds geometry. It then applies the
    ''' edit selected by paintMode to uText and iText. If blnReady it repaints everything through
    ''' bmpControl, otherwise it just erases the caret. Finally it moves the caret off locked
    ''' characters and sets its x. Every exception is swallowed.
    ''' </summary>
    Private Sub DrawControl(ByVal gr As Graphics, ByVal altPaintMode As MODEPAINT, Optional ByVal sCallerDesk As String = "anonymous")
        Dim strFmt As New StringFormat()
        Dim blnKo As Boolean, blnReady As Boolean, blnAdjEdit As Boolean
        Dim n As Int32, m As Int32

        Dim charType As eCHARTYPE, eCharTypeNew As eCHARTYPE, br As Brush
        Dim rcChar As Rectangle, ch As Char, x As Single, y As Single
        Dim rcc As Rectangle

        Try

            '---------------------------------------------------------
            ' covering
            '---------------------------------------------------------

            If paintMode = MODEPAINT.RESIZE Or altPaintMode = MODEPAINT.RESIZE Then

                ResetCtrl()

                If m_CharMask <> "" Then
                    ' With a mask the text starts just inside the frame instead of at the default
                    ' margin.
                    m_TextLeft = m_intFrameWidth + 1  '01/10/2020
                End If

                wStatus = 5 '.04.2005
                ' With Width 100, frame width 1 and the default margin 7: wEdit is 100 - 7 - 5 - 2
                ' = 86. With Height 30 and base 2: hEdit is 30 - 2 - 2 = 26 and yEdit is 2.
                wEdit = Width - m_TextLeft - wStatus - 2 * m_intFrameWidth
                hEdit = Height - m_TextBase - (2 * m_intFrameWidth)

                xEdit = m_TextLeft : yEdit = Height - m_TextBase - hEdit
                CaretSetup()

                xStatus = xEdit + wEdit + 1 : yStatus = yEdit : hStatus = hEdit
                wCharCrypted = MeasureDisplayStringWidthHeight(gr, CHARCRYPTED, Me.Font)

                iText = 0
                bText = 0
                ' Only the caret and scroll state are reset; the text kept in uText survives the
                ' resize.
                Me.uText(0).x = 0

                Me.blnEditOutDx = False
                Me.tUp = Environment.TickCount

                If m_Mobile Then blnMobile2Arrows = True
                ' A mask forces overwrite and a maximum length equal to the mask, so the text
                ' keeps the mask's length; the caret goes back to the start.
                If m_CharMask <> "" Then
                    m_Overwrite = True
                    Me.m_MaxLen = m_CharMask.Length
                    Me.iText = 0
                    CaretSetup(True)
                End If

                ' Repeats the Numeric setter's rule for the case where Numeric was set before the
                ' control was ready.
                If m_Numeric Then
                    If m_Mobile Then
                        m_Mobile = False
                        m_Overwrite = True
                        CaretSetup(True)
                    End If
                End If
                ctlReady = True


            End If

            '---------------------------------------------------------
            ' edit new text
            '---------------------------------------------------------
            Me.mText = eMODEEDIT.none

            blnKo = False
            ' blnReady True repaints the whole control; False only moves the caret, used when the
            ' new caret position is already visible.
            blnReady = True


            Select Case paintMode

                Case MODEPAINT.VALUECHANGED
                    Me.mText = eMODEEDIT.SETTEXT

                    charType = eCHARTYPE.EDITABLE

                    ' A new text puts the caret after the last character and the window at the
                    ' start; the drawing pass then scrolls so the end is visible.
                    Me.iText = Me.uText.Length - 1 : Me.bText = 0 : Me.blnEditOutDx = False

                    For n = 0 To Me.uText.Length - 2
                        charType = eCHARTYPE.EDITABLE
                        If m_CharMask <> "" Then
                            If IsCharMask(uText(n).ch) Then
                                blnAdjEdit = True
                                charType = eCHARTYPE.LOCKED
                            End If
                        End If

                        ' Crypted overrides LOCKED, so mask separators are also shown as circles.
                        eCharTypeNew = IIf(m_Crypted, eCHARTYPE.CRIPTED, charType)

                        If Me.sText <> Nothing Then SetChar(gr, n, Me.sText.Substring(n, 1), eCharTypeNew)     '22/10/2010

                    Next

                    ' A mask or overwrite mode puts the caret on the first character instead of
                    ' after the last.
                    If m_CharMask <> "" Then
                        iText = 0
                    End If

                    If m_Overwrite Then iText = 0

                Case MODEPAINT.CLICKCARET

                    Me.mText = eMODEEDIT.POS

                    blnReady = False

                    ' The caret goes before the first character whose x lies right of the click,
                    ' or to the end if none does. With x 0, 10, 20, end 30 and m_TextLeft 7, a
                    ' click at 22 (15 in text coordinates) gives index 2, just after the clicked
                    ' character.
                    If uText.Length - 1 > 0 Then
                        iText = uText.Length - 1
                        For n = Me.bText To uText.Length - 1

                            If eMouseX - Me.m_TextLeft < uText(n).x Then
                                blnAdjEdit = True
                                iText = n
                                Exit For
                            End If

                        Next

                    End If

                Case MODEPAINT.KEYUP

                    ' 21/12/2010
                    If blnMobile2Arrows AndAlso eKey = Keys.Left AndAlso eKeyPrec = Keys.Left AndAlso tiUp < m_IntervalDeleteChar AndAlso paintMode <> MODEPAINT.MOBILESELECTCHANGE Then
                        eKey = Keys.Delete  ' simula Del
                    End If

                    Select Case eKey

                        Case Keys.Left
                            ' If the caret is on the first visible character and text is scrolled
                            ' off, the full redraw scrolls one back (see the LEFT case below);
                            ' otherwise only the caret moves.
                            If Me.iText > 0 Then
                                Me.mText = eMODEEDIT.LEFT
                                If Me.iText = Me.bText And Me.bText > 0 Then
                                    DebugString(eMODEDBG.SCROLLING, 0, "(" & Me.iText.ToString & ");[" & Me.bText.ToString & "," & Me.nText.ToString & "];" & Me.blnEditOutDx.ToString)
                                Else
                                    blnReady = False
                                End If
                                Me.iText = Me.iText - 1
                            Else
                                Return
                            End If
                        Case Keys.Right
                            Me.mText = eMODEEDIT.RIGHT

                            ' Scrolls only when text runs past the right edge and the caret is at
                            ' the last visible position; otherwise only the caret moves.
                            If Me.iText < Me.uText.Length - 1 Then
                                If Me.blnEditOutDx And Me.iText - Me.bText = Me.nText Then
                                    Me.iText += 1
                                    DebugString(eMODEDBG.SCROLLING, 0, "(" & Me.iText.ToString & ");[" & Me.bText.ToString & "," & Me.nText.ToString & "];" & Me.blnEditOutDx.ToString)
                                Else
                                    Me.iText += 1
                                    blnReady = False
                                End If
                            Else
                                Return
                            End If

                        Case Keys.Back
                            If Me.iText > 0 Then
                                Me.mText = eMODEEDIT.BACKSPACE

                                ' A locked separator before the caret is skipped, so the character
                                ' before it is cleared; with nothing before it, Backspace does
                                ' nothing.
                                If Me.uText(Me.iText - 1).type = eCHARTYPE.LOCKED Then
                                    If Me.iText - 2 >= 0 Then
                                        Me.iText -= 1
                                    Else
                                        Return
                                    End If
                                End If

                                ' With a mask the length stays fixed: the character is reset to
                                ' the mask's character at that index. With mask "__/__", text
                                ' "12/34" and the caret after '/', the result is "1_/34" with the
                                ' caret on index 1.
                                If m_CharMask <> "" Then
                                    Me.uText(Me.iText - 1).ch = m_CharMask.Substring(Me.iText - 1, 1)
                                    Me.iText -= 1
                                Else
                                    ' muove sx testo
                                    For i As Int32 = Me.iText To Me.uText.Length - 1
                                        Me.uText(i - 1) = Me.uText(i)
                                    Next
                                    Me.iText -= 1
                                    ReDim Preserve Me.uText(Me.uText.Length - 1 - 1)

                                End If
                                RaiseEvent ValueChanged(Me, EventArgs.Empty)
                            Else
                                Return
                            End If
                        Case Keys.Delete
                            If Me.iText < Me.uText.Length - 1 Then
                                Me.mText = eMODEEDIT.DELETE

                                ' Without a mask the following records, end slot included, shift
                                ' left and the array shrinks by one. With a mask the character
                                ' under the caret is reset to the mask character and the caret
                                ' stays put.
                                If m_CharMask = "" Then
                                    ' muove sx testo
                                    For n = Me.iText To Me.uText.Length - 2
                                        Me.uText(n) = Me.uText(n + 1)
                                    Next
                                    ReDim Preserve Me.uText(Me.uText.Length - 1 - 1)
                                Else
                                    Me.uText(Me.iText).ch = m_CharMask.Substring(Me.iText, 1)
                                End If

                                RaiseEvent ValueChanged(Me, EventArgs.Empty)
                            Else
                                Return
                            End If
                        ' Home and End only record the move here; the drawing pass sets the caret
                        ' and the scroll.
                        Case Keys.Home
                            If Me.iText <> 0 Then
                                Me.mText = eMODEEDIT.HOME
                            Else
                                Return
                            End If
                        Case Keys.End
                            If Me.iText < Me.uText.Length - 1 Then
                                Me.mText = eMODEEDIT.END_
                            Else
                                Return
                            End If
                    End Select

                ' The pending character's type was already reset by the caller; this pass only
                ' redraws it as committed.
                Case MODEPAINT.MOBILESET, MODEPAINT.MOBILESET_NOSPOSTAMENTO
                    Me.mText = eMODEEDIT.SETTEXTMOBILE

                Case MODEPAINT.MOBILESELECTCHANGE
                    Me.mText = eMODEEDIT.SETTEXTMOBILE
                    ' The next candidate replaces the pending character in place, so the text
                    ' length does not change.
                    eChar = chMobileSel
                    If m_Crypted Then
                        SetChar(gr, iText, eChar, eCHARTYPE.CRIPTED)
                    Else
                        SetChar(gr, iText, eChar, eCHARTYPE.SELECTED)
                    End If

                Case MODEPAINT.KEYPRESS, MODEPAINT.MOBILESELECT

                    ' impedisce maxlen
                    If m_MaxLen > 0 And uText.Length - 1 = m_MaxLen Then
                        blnKo = True
                    End If

                    '---------------------------------------------------------
                    ' CONTROLLO Numerico
                    '---------------------------------------------------------
                    If m_Numeric AndAlso Not Char.IsNumber(eChar) AndAlso _
                        (eChar <> "+"c And eChar <> "-"c And eChar <> "."c And eChar <> ","c) Then

                        gr.FillRectangle(Me.brColorRed, Me.ClientRectangle) : System.Threading.Thread.Sleep(200)
                        Me.mText = eMODEEDIT.none

                    Else

                        '---------------------------------------------------------
                        ' CONTROLLO MAXLEN
                        '---------------------------------------------------------

                        eCharTypeNew = eCHARTYPE.EDITABLE

                        ' A new multi-tap selection inserts its first candidate, marked SELECTED
                        ' so it is drawn highlighted.
                        If paintMode = MODEPAINT.MOBILESELECT Then
                            If m_Crypted Then
                                eCharTypeNew = eCHARTYPE.CRIPTED
                            Else : eCharTypeNew = eCHARTYPE.SELECTED
                            End If
                            eChar = chMobileSel
                        End If

                        ' Overwrite at the end appends; in the middle it replaces the character
                        ' under the caret, so the length does not change and the limit does not
                        ' matter.
                        If m_Overwrite Then
                            If iText = uText.Length - 1 Then
                                If blnKo Then
                                    gr.FillRectangle(Me.brColorRed, Me.ClientRectangle) : System.Threading.Thread.Sleep(200)
                                    Me.mText = eMODEEDIT.none
                                    Exit Select
                                Else
                                    Me.mText = eMODEEDIT.SETTEXT
                                    SetChar(gr, iText, eChar, eCharTypeNew)
                                    ' After the increment iText equals the old array length, so
                                    ' the ReDim adds one slot that becomes the new end slot. "ab"
                                    ' with the caret at the end goes from 3 slots to 4.
                                    Me.iText += 1 : ReDim Preserve uText(iText)
                                End If
                            Else
                                Me.mText = eMODEEDIT.OVERWRITE
                                SetChar(gr, iText, eChar, eCharTypeNew)
                                Me.iText += 1
                            End If
                        Else
                            If iText = uText.Length - 1 Then
                                If blnKo Then
                                    gr.FillRectangle(Me.brColorRed, Me.ClientRectangle) : System.Threading.Thread.Sleep(200)
                                    Me.mText = eMODEEDIT.none
                                    Exit Select
                                Else
                                    Me.mText = eMODEEDIT.SETTEXT
                                    SetChar(gr, Me.iText, eChar, eCharTypeNew)
                                    Me.iText += 1 : ReDim Preserve uText(iText)

                                End If

                            Else
                                ' Insert grows the array by one, shifts the records from the caret
                                ' onward (end slot included) up one and writes the new character.
                                ' At MaxLen the array is cut back by one, so the last character is
                                ' lost: "abc" with MaxLen 3 and 'x' inserted at index 1 becomes
                                ' "axb".
                                Me.mText = eMODEEDIT.INSERT

                                ' alloca
                                m = uText.Length
                                ReDim Preserve uText(m)
                                ' muove dx
                                For n = m - 1 To iText Step -1
                                    uText(n + 1) = uText(n)
                                Next
                                SetChar(gr, iText, eChar, eCharTypeNew)

                                Me.iText += 1
                                If blnKo Then
                                    ReDim Preserve uText(uText.Length - 1 - 1)
                                End If
                            End If
                        End If

                        ' Not reached when the character was rejected, because those paths leave
                        ' through Exit Select or the Numeric branch.
                        RaiseEvent ValueChanged(Me, EventArgs.Empty)
                    End If
                Case Else
            End Select

            '-----------------------------------------------
            ' draw edit
            '-----------------------------------------------
            If blnReady Then
                grBmpControl = Graphics.FromImage(bmpControl)

                rcc = Me.ClientRectangle

                Using brBack As New SolidBrush(Me.BackColor)
                    ' A focused control uses BackColor; an unfocused one is painted light gray.
                    grBmpControl.FillRectangle(IIf(Me.Focused, brBack, Me.brColorLightGray), rcc)
                End Using

                If Me.m_blnFrame Then
                    DrawFrame(rcc)
                End If
                If Me.m_blnFrame3D Then
                    DrawFrame3D(rcc)
                    rcc.Y = -1  ' porta in alto rettangolo semioscuro 
                End If

                strFmt.Alignment = m_saTextAlignHor
                strFmt.LineAlignment = m_saTextAlignVer
                ' Cleared before the window is recomputed and set again below from bText.
                Me.blnEditOutSx = False

                Select Case Me.mText

                    ' With no edit the window is recomputed. If text runs past the right edge,
                    ' bText grows from 0 until everything from bText fits, and the caret is
                    ' clamped into the window. With widths 10, wEdit 50 and 8 characters this
                    ' stops at bText 4 and nText 4; a caret below 4 moves to 4, and one above 7
                    ' moves to 8.
                    Case eMODEEDIT.none     ' resize/getfocus Caret se >edit
                        Me.RicalcolaCaratteriInEdit(gr, Me.nText, Me.blnEditOutDx)
                        DebugString(eMODEDBG.SCROLLING, 0, "(" & Me.iText.ToString & ");[" & Me.bText.ToString & "," & Me.nText.ToString & "];" & Me.blnEditOutDx.ToString)
                        If Me.blnEditOutDx Then
                            Me.bText = 0
                            While Me.blnEditOutDx
                                Me.bText += 1
                                RicalcolaCaratteriInEdit(gr, Me.nText, Me.blnEditOutDx)
                                DebugString(eMODEDBG.SCROLLING, 0, "(" & Me.iText.ToString & ");[" & Me.bText.ToString & "," & Me.nText.ToString & "];" & Me.blnEditOutDx.ToString)
                            End While
                            If Me.iText < Me.bText Then Me.iText = Me.bText Else If Me.iText > Me.bText + Me.nText - 1 Then Me.iText = Me.bText + Me.nText
                        End If

                    Case eMODEEDIT.OVERWRITE
                        ' When the character just written lies one past the last visible position,
                        ' the window jumps by half its count. The Double result rounds to even, so
                        ' bText 0 and nText 5 give 2, then 3 because the caret is further right.
                        If Me.blnEditOutDx And Me.iText - 1 - Me.bText = Me.nText Then
                            ' caso Caret a dx, valore ovverride <> Me.iText: quindi occorre traslare nText/2
                            Me.bText = Me.bText + Me.nText / 2#
                            If Me.bText < Me.iText Then Me.bText += 1
                        End If
                        Me.RicalcolaCaratteriInEdit(gr, Me.nText, Me.blnEditOutDx)
                        DebugString(eMODEDBG.SCROLLING, 0, "(" & Me.iText.ToString & ");[" & Me.bText.ToString & "," & Me.nText.ToString & "];" & Me.blnEditOutDx.ToString)

                    ' A new or committed text is laid out and, if it overflows, scrolled as far as
                    ' needed for its tail to fit.
                    Case eMODEEDIT.SETTEXT, eMODEEDIT.SETTEXTMOBILE
                        Me.RicalcolaCaratteriInEdit(gr, Me.nText, Me.blnEditOutDx)
                        DebugString(eMODEDBG.SCROLLING, 0, "(" & Me.iText.ToString & ");[" & Me.bText.ToString & "," & Me.nText.ToString & "];" & Me.blnEditOutDx.ToString)

                        ' 15/01/2020
                        If Me.blnEditOutDx Then
                            Me.bText = 0
                            While Me.blnEditOutDx
                                Me.bText += 1
                                RicalcolaCaratteriInEdit(gr, Me.nText, Me.blnEditOutDx)
                                DebugString(eMODEDBG.SCROLLING, 0, "(" & Me.iText.ToString & ");[" & Me.bText.ToString & "," & Me.nText.ToString & "];" & Me.blnEditOutDx.ToString)
                            End While
                            If Me.iText < Me.bText Then Me.iText = Me.bText Else If Me.iText > Me.bText + Me.nText - 1 Then Me.iText = Me.bText + Me.nText
                        End If

                    Case eMODEEDIT.INSERT   ' 13/01/2002
                        If Me.blnEditOutDx And Me.iText - 1 - Me.bText = Me.nText Then
                            ' caso Caret a dx, valore ovverride <> Me.iText: quindi occorre traslare nText/2
                            Me.bText = Me.bText + Me.nText / 2#
                            If Me.bText < Me.iText Then Me.bText += 1
                        End If
                        Me.RicalcolaCaratteriInEdit(gr, Me.nText, Me.blnEditOutDx)
                        DebugString(eMODEDBG.SCROLLING, 0, "(" & Me.iText.ToString & ");[" & Me.bText.ToString & "," & Me.nText.ToString & "];" & Me.blnEditOutDx.ToString)

                    Case eMODEEDIT.LEFT, eMODEEDIT.RIGHT

                        If mText = eMODEEDIT.LEFT Then
                            ' Reached only when Left hit the first visible character of scrolled
                            ' text, so the window scrolls back one.
                            Me.bText = Me.bText - 1
                            Me.RicalcolaCaratteriInEdit(gr, Me.nText, Me.blnEditOutDx)
                            DebugString(eMODEDBG.SCROLLING, 0, "(" & Me.iText.ToString & ");[" & Me.bText.ToString & "," & Me.nText.ToString & "];" & Me.blnEditOutDx.ToString)
                        Else
                            ' Scrolls right one, then keeps scrolling until the characters from
                            ' bText to the caret fit in the edit width.
                            Me.bText = Me.bText + 1
                            Me.ComputaCaratteriInEditIndietro(Me.nText, Me.blnEditOutDx)
                            While Me.blnEditOutDx
                                Me.bText = Me.bText + 1
                                ComputaCaratteriInEditIndietro(Me.nText, Me.blnEditOutDx)
                            End While
                            Me.RicalcolaCaratteriInEdit(gr, Me.nText, Me.blnEditOutDx)
                            DebugString(eMODEDBG.SCROLLING, 0, "(" & Me.iText.ToString & ");[" & Me.bText.ToString & "," & Me.nText.ToString & "];" & Me.blnEditOutDx.ToString)
                        End If

                    Case eMODEEDIT.BACKSPACE    ' test 29/12/2011
                        ' A Backspace at the first visible character of scrolled text scrolls back
                        ' one so the caret stays visible.
                        If Me.iText = Me.bText And Not Me.bText = 0 Then Me.bText = Me.bText - 1

                        Me.RicalcolaCaratteriInEdit(gr, Me.nText, Me.blnEditOutDx)
                        DebugString(eMODEDBG.SCROLLING, 0, "(" & Me.iText.ToString & ");[" & Me.bText.ToString & "," & Me.nText.ToString & "];" & Me.blnEditOutDx.ToString)
                    Case eMODEEDIT.DELETE
                        RicalcolaCaratteriInEdit(gr, Me.nText, Me.blnEditOutDx)
                        DebugString(eMODEDBG.SCROLLING, 0, "(" & Me.iText.ToString & ");[" & Me.bText.ToString & "," & Me.nText.ToString & "];" & Me.blnEditOutDx.ToString)
                    Case eMODEEDIT.HOME
                        Me.iText = 0 : Me.bText = 0
                        RicalcolaCaratteriInEdit(gr, Me.nText, Me.blnEditOutDx)
                        DebugString(eMODEDBG.SCROLLING, 0, "(" & Me.iText.ToString & ");[" & Me.bText.ToString & "," & Me.nText.ToString & "];" & Me.blnEditOutDx.ToString)
                    Case eMODEEDIT.END_
                        ' The caret goes to the end and bText walks back until the characters
                        ' before the caret fill the width or bText reaches 0. With widths 10,
                        ' wEdit 50 and 8 characters the walk stops at 3; the next steps move bText
                        ' to 4 and then 5, leaving characters 5 to 7 visible with the caret after
                        ' them.
                        Me.iText = uText.Length - 1 : Me.bText = Me.iText
                        Do
                            Me.bText -= 1
                            ComputaCaratteriInEditIndietro(Me.nText, Me.blnEditOutDx)
                        Loop Until Me.blnEditOutDx = True Or Me.bText = 0
                        If Me.bText <> 0 Then Me.bText += 1 : Me.nText -= 1
                        If Me.blnEditOutDx Then   ' 1 char in più scrollato
                            Me.bText += 1
                            Me.RicalcolaCaratteriInEdit(gr, Me.nText, Me.blnEditOutDx)
                            DebugString(eMODEDBG.SCROLLING, 0, "(" & Me.iText.ToString & ");[" & Me.bText.ToString & "," & Me.nText.ToString & "];" & Me.blnEditOutDx.ToString)
                        End If

                End Select

                ' Any scroll offset shows the left overflow triangle.
                If Me.bText > 0 Then
                    Me.blnEditOutSx = True
                Else
                    Me.blnEditOutSx = False
                End If

                If Me.uText.Length > 0 And Me.nText > 0 Then
                    Dim brFore As New SolidBrush(Me.ForeColor)
                    ' Only the nText characters that fit are drawn, each at m_TextLeft plus its x.
                    For n = Me.bText To Me.bText + Me.nText - 1

                        rcChar = New Rectangle(m_TextLeft + uText(n).x, uText(n).y, uText(n).w, uText(n).h)
                        ch = Me.uText(n).ch
                        x = m_TextLeft + Me.uText(n).x : y = Me.uText(n).y

                        Select Case Me.uText(n).type

                            Case eCHARTYPE.EDITABLE
                                br = brFore
                            Case eCHARTYPE.LOCKED
                                br = Me.brColorDimGray
                            Case eCHARTYPE.CRIPTED
                                ch = CHARCRYPTED
                                br = brFore
                            Case eCHARTYPE.SELECTED
                                br = Me.brColorWhite
                                ' A pending multi-tap character is drawn white on a black box,
                                ' shifted one pixel right.
                                x += 1
                                grBmpControl.FillRectangle(brColorBlack, rcChar)
                            Case Else
                                br = Nothing
                        End Select

                        If Me.uText(n).type <> eCHARTYPE.CRIPTED Then

                            grBmpControl.DrawString(ch, Font, br, x, y)
                        Else
                            Dim rcw As Rectangle  ' cerchietto *
                            ' Masked characters are circles two pixels narrower than the measured
                            ' width: width 8 gives a 6 by 6 circle placed one pixel in from the
                            ' character's left.
                            rcw.X = rcChar.X + 1 : rcw.Y = rcChar.Y + rcChar.Height - m_TextBase - rcChar.Width : rcw.Height = rcChar.Width - 2 : rcw.Width = rcChar.Width - 2
                            grBmpControl.FillEllipse(br, rcw)
                        End If
                    Next
                    brFore.Dispose()
                End If

                DrawStatus(rcc)

                gr.DrawImage(Me.bmpControl, 0, 0)
                grBmpControl.Dispose()

                ' The screen under the caret changed, so the next blink captures the background
                ' again and shows the caret.
                blnCaretNewBackground = True
                blnCaretOnOff = True

            Else
                blnCaretNewBackground = True
                ' In a caret-only move, if the caret is currently showing, its saved background is
                ' painted back at the old x before m_CaretLeft changes below.
                If Not blnCaretOnOff Then
                    gr.DrawImage(bmpM, Me.m_CaretLeft, Me.m_CaretTop)
                    blnCaretOnOff = True
                End If
            End If

            ' A commit puts the caret after the committed character; a new selection pulls it back
            ' onto the pending character that the insert stepped past.
            If paintMode = MODEPAINT.MOBILESET Then Me.iText = Me.iText + 1
            If paintMode = MODEPAINT.MOBILESELECT Then Me.iText = Me.iText - 1
            If Me.uText.Length - 1 < Me.iText Then Me.iText = Me.uText.Length - 1
            ' A caret on a locked separator is moved. Backward moves (Backspace, Left, End, a
            ' click) step back one, or forward at index 0, and stop. Forward edits step past it:
            ' in overwrite mode with mask "__/__", typing two characters leaves the caret after
            ' the '/'. Other modes leave it where it is.
            If Me.uText(Me.iText).type = eCHARTYPE.LOCKED Then
                Select Case Me.mText
                    Case eMODEEDIT.BACKSPACE, eMODEEDIT.LEFT, eMODEEDIT.END_, eMODEEDIT.POS
                        If Me.iText > 0 Then
                            Me.iText = Me.iText - 1
                        Else
                            Me.iText = Me.iText + 1
                        End If
                        GoTo x52
                    Case eMODEEDIT.SETTEXTMOBILE
                    Case eMODEEDIT.OVERWRITE
                    Case eMODEEDIT.INSERT
                    Case eMODEEDIT.RIGHT
                    Case eMODEEDIT.HOME
                    Case Else
                        GoTo x52
                End Select
                If Me.iText < Me.uText.Length - 1 Then
                    Me.iText = Me.iText + 1
                End If
            End If
x52:
            ' The caret's x comes from the x the layout pass gave that character, or from the end
            ' slot when the caret is after the last character.
            Me.m_CaretLeft = Me.m_TextLeft + Me.uText(Me.iText).x
            ' A 1 ms interval makes the next tick come almost at once; that tick restores the
            ' blink interval and draws the caret in its new place.
            tmr.Interval = 1
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Each tick serves one job: a pending multi-tap character takes priority over blinking.
    ''' </summary>
    Private Sub tmr_Elapsed(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmr.Tick

        Try
            If tmr.Interval <> INTERVAL_BLINK Then tmr.Interval = INTERVAL_BLINK

            If Me.blnMobileSelectedOn Then

                ' At MaxLen the pending state is dropped without a commit redraw.
                If m_MaxLen > 0 AndAlso m_MaxLen = iText Then  '01/01/2012
                    blnMobileSelectedOn = False
                    Me.iKeysPrec = -1
                Else
                    ' Once INTERVAL_MOBILESEL has passed since the last key activity, the pending
                    ' character is committed and the caret moves past it. Before that, ticks do
                    ' nothing, so the caret does not blink while a character is pending.
                    If Environment.TickCount() - tDown > INTERVAL_MOBILESEL Then
                        Me.iKeysPrec = -1
                        blnMobileSelectedOn = False

                        ' With only the end slot there is no character to commit, so no redraw is
                        ' done.
                        If uText.Length > 1 Then
                            uText(iText).type = IIf(m_Crypted, eCHARTYPE.CRIPTED, eCHARTYPE.EDITABLE)
                            uText(iText).w = IIf(m_Crypted, wCharCrypted.Width, uText(iText).w)
                            Me.paintMode = MODEPAINT.MOBILESET : idxPM += 1 : ReDim Preserve Me.aPaintMode(idxPM) : Me.aPaintMode(idxPM) = paintMode
                            grControl = CreateGraphics()
                            DrawControl(grControl, paintMode, "Tick")
                            grControl.Dispose()
                        End If
                        Return
                    End If
                End If

            Else
                ' Without a pending selection the tick toggles the caret, but only while the caret
                ' is enabled by focus.
                If blnCaret Then
                    grControl = CreateGraphics()
                    DrawCaret(grControl)
                    grControl.Dispose()
                End If
            End If

        Catch ex As Exception
        End Try

    End Sub

End Class
