' Shared screen layout state and helpers for a 320 by 240 pixel user interface: colours, brushes,
' fonts, fixed coordinates, and pools of pre-created controls (gbtn, gpic, glbl, gtxt, glblm) that
' each page borrows through the gCtl table. app_CreateCtls must run once first, because it builds
' the pools and loads and recolours the key and message-box bitmaps. After that, a page calls
' app_InitCtls to size gCtl.Ctl and reset the pool counters, sets each entry's Text, and calls
' app_LayoutAndSetCtl per entry; that call takes the next free pooled control through app_AddCtl
' and styles it, and app_TogliControlli later detaches the controls again. The modal overlays
' app_MsgBox and app_InputBox share fMain.pnlMsgBox with the picTop and picBottom bands, while the
' header painters draw straight onto gGra. The unit helpers format readings for the active metric,
' and app_ValVideo raises evnt_AppLayout when a pressure reading changes sign.
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging


Module modAppLayout

#Region "const"

    ''' <summary>
    ''' Full flash paths of the default logo, splash and printer logo, followed by an alternative
    ''' triple of the same three kinds; gstrNfBitmapLogo and gstrNfBitmapPrinterLogo start with the
    ''' same values as the default triple.
    ''' </summary>
    Public Const NFR_LOGODEFAULT As String = "\NANDFlash\ac\Vallalin.gif"
    Public Const NFR_LOGO_SPLASH_DEFAULT As String = "\NANDFlash\ac\splashnew.bmp"
    Public Const NFR_LOGODEFAULT_PRINTER As String = "\NANDFlash\ac\Vallalin.bmp"
    Public Const NFR_LOGO_DALRODEX_VALROFEN As String = "\NANDFlash\ac\DalrodexValrofen.gif"
    Public Const NFR_LOGO_SPLASH_DALRODEX_VALROFEN As String = "\NANDFlash\ac\splashDalrodexValrofen.bmp"
    Public Const NFR_LOGO_DALRODEX_VALROFEN_PRINTER As String = "\NANDFlash\ac\DalrodexValrofenPrinter.bmp"
    ''' <summary>
    ''' Bare file names with no folder, resolved by ce_GetBitmap; app_CreateCtls loads NFR_INFO and
    ''' NFR_ALARM as the two message box icons.
    ''' </summary>
    Public Const NFR_ALARM As String = "alarm.gif"
    Public Const NFR_INFO As String = "info.gif"
    Public Const NFR_LOGOELLELOR As String = "ellelor100.gif"
    Public Const NF_KEYPAD As String = "keypad2.bmp"

#End Region

    ''' <summary>
    ''' This enum and the next three supply the four byte values written into BlendFunction by
    ''' DrawAlpha before the structure is handed to AlphaBlendCE.
    ''' </summary>
    Public Enum BlendOperation As Byte
        AC_SRC_OVER = 0
    End Enum


    Public Enum BlendFlags As Byte
        Zero = 0
        'Reserved -> cannot be used
    End Enum


    ''' <summary>
    ''' DrawAlpha writes its transp argument into this field, so any byte from 0 (source not drawn)
    ''' to 255 (source at full strength) is valid there, not only the two named values.
    ''' </summary>
    Public Enum SourceConstantAlpha As Byte
        Transparent = 0
        Opaque = 255
    End Enum

    Public Enum AlphaFormat As Byte
        AC_SRC_ALPHA = 0
    End Enum

    ''' <summary>
    ''' Sequential layout keeps the four bytes in declaration order, so the structure can be passed
    ''' by value to the native AlphaBlend as its packed blend-function argument.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure BlendFunction
        Public BlendOp As Byte

        Public BlendFlags As Byte

        Public SourceConstantAlpha As Byte

        Public AlphaFormat As Byte
    End Structure

    ''' <summary>
    ''' Visibility flags for the overlays. app_MsgBox, app_InputBox and app_ProgressBar each set
    ''' their own flag from their come argument as the final step, so the flag matches what is on
    ''' screen after the call.
    ''' </summary>
    Public gblnInternalButton As Boolean
    Public gblnMsgBoxView As Boolean
    Public gblnInputBoxView As Boolean
    Public gblnPrgBarView As Boolean
    ''' <summary>
    ''' Last value shown by a progress bar, or -1; app_InitCtls resets it to -1 for each new page.
    ''' </summary>
    Public gintPrgBarVal As Integer
    Public gLastKeyDown As Integer
    ''' <summary>
    ''' Theme colours read by app_LayoutAndSetCtl, app_InputBox, the header painters and
    ''' app_CreateCtls. They must be set before controls are laid out, because each control copies
    ''' the colour at layout time and does not follow later changes.
    ''' </summary>
    Public gColBackground As Color
    Public gColForeColor As Color
    Public gColBackValuesUdm As Color
    Public gColForeValuesUdm As Color
    Public gColForeMenu As Color
    Public gColBackButton As Color
    Public gColBackButtonSelected As Color
    ''' <summary>
    ''' When this is not Nothing, app_PaintIXTEVIOService shows fMain.picLogoIXTEVIO and starts its
    ''' header texts to the right of that picture box.
    ''' </summary>
    Public gBmpLogo As Bitmap
    Public gBmpIXTEVIOLogo As Bitmap
    ''' <summary>
    ''' Target surface for the header painters. app_PaintDataOra, app_PaintPressureSeparator and the
    ''' two service header painters return at once while it is Nothing.
    ''' </summary>
    Public gGra As Graphics
    Public gFnt As Font
    Public gFntCN10 As Font
    Public gPen As Pen
    Public gBruGreen As Brush
    Public gBruRed As Brush
    Public gBruBlu As Brush
    Public gBruBlack As Brush
    ''' <summary>
    ''' gBruBack and gBruWhite are the brushes app_PaintWireless uses for unlit and lit signal bars.
    ''' </summary>
    Public gBruBack As Brush
    Public gBruWhite As Brush
    Public gBruGray As Brush
    'input box
    Public txtMobInput As clsEditMobile = Nothing
    'number
    Public bmpKeyNum(8) As Bitmap
    'msgbox set bmp 
    Private bmpMsgboxInfo As Bitmap
    ''' <summary>
    ''' Loaded once by app_CreateCtls. app_MsgBox copies one of these two into uMsgBox.bmp only when
    ''' the box type changes, so repeated boxes of the same type reuse the reference already stored
    ''' there.
    ''' </summary>
    Private bmpMsgboxAlarm As Bitmap

#Region "struct"

    ''' <summary>
    ''' One logical control of the current page. The code keeps Tag equal to the entry's own index,
    ''' typ chooses the pool, and ctl points at the pooled control in use. evnSet tells
    ''' app_TogliControlli that a Click handler must be detached, and idctlbase is the pool index,
    ''' which only the TXT, input and button layouts store.
    ''' </summary>
    Public Structure UDT_CTL
        Public ctl As Control
        Public typ As CTLTYP
        Public Tag As Integer
        Public Text As String
        Public evnSet As Boolean
        Public idctlbase As Integer
    End Structure

    ''' <summary>
    ''' Per-page table. Each n* counter holds the last pool index handed out for its type, where -1
    ''' means none yet, so the next app_AddCtl returns counter + 1.
    ''' </summary>
    Public Structure UDT_CTLPAG
        Public nlbl As Integer
        Public npic As Integer
        Public nbtn As Integer
        Public ntxt As Integer
        Public nlblm As Integer
        ''' <summary>
        ''' Function-key maps, indexed by BTNVERMAP and BTNHORMAP respectively; each slot holds a
        ''' gCtl.Ctl index, or -1 when no control is mapped to that key.
        ''' </summary>
        Public MapidBtnVer() As Integer
        Public MapidBtnHor() As Integer
        Public Ctl() As UDT_CTL
    End Structure

    ''' <summary>
    ''' Icon state of the message box: the bitmap and its position inside the panel. type remembers
    ''' the kind shown last, so app_MsgBox reassigns bmp only when the kind changes.
    ''' </summary>
    Public Structure UDT_MSGBOX
        Public type As MSGBOXTYP
        Public bmp As Bitmap
        Public Leftbmp As Integer
        Public Topbmp As Integer
    End Structure

    ''' <summary>
    ''' The one page table shared by the whole module; app_InitCtls rebuilds it for each page.
    ''' </summary>
    Public gCtl As UDT_CTLPAG

    ''' <summary>
    ''' Written by app_MsgBox and app_InputBox. app_CreateCtls sets its type to none so that the
    ''' first box of either kind loads its icon.
    ''' </summary>
    Public uMsgBox As UDT_MSGBOX

#End Region

#Region "enum"

    ''' <summary>
    ''' Vertical function-key slots. last (9) is also the slot count used by app_InitCtls to size
    ''' MapidBtnVer.
    ''' </summary>
    Public Enum BTNVERMAP
        F1 = 0
        F2 = 1
        F3 = 2
        F4 = 3
        F5 = 4
        F6 = 5
        F7 = 6
        F8 = 7
        F9 = 8
        last = 9
    End Enum
    ''' <summary>
    ''' Horizontal key slots. last (5) sizes MapidBtnHor, and app_LayoutAndSetCtl also uses it as
    ''' the value meaning that no horizontal mapping was requested. no_map (-1) matches the "not
    ''' mapped" test (&gt; -1) made in app_AddCtl.
    ''' </summary>
    Public Enum BTNHORMAP
        ESC = 0
        OK = 1
        H0 = 2
        H1 = 3
        H2 = 4
        last = 5
        no_map = -1
    End Enum

    ''' <summary>
    ''' Chooses which pool app_AddCtl counts in and what app_TogliControlli does when it removes the
    ''' control.
    ''' </summary>
    Public Enum CTLTYP
        LBL = 0
        BTN = 1
        PIC = 2
        TXT = 3
        LBLM = 4
    End Enum

    ''' <summary>
    ''' Styling chosen by app_LayoutAndSetCtl. The second overload selects its case from this value,
    ''' while the first overload always builds an LBLM from glblm whatever value is passed.
    ''' </summary>
    Public Enum CTLLAYOUTTYPE
        VAL = 0
        UDM = 1
        DES = 2
        TITLE = 3
        MSG = 4
        TXT = 5
        BTNH = 6
        BTNV = 7
        BTNVPIC = 8
        BTNVPICMINI = 9
        LBLMINI = 10
        VALMINI = 11
        UDMMINI = 12
        DESMINI = 13
        INPUTUSER = 14
        LBLM = 15
        INPUTBARCODEREADER = 16
        INPUTIME = 17
        BTN = 18
        MSGSUP_EXT = 19
    End Enum

    ''' <summary>
    ''' Kinds of overlay. app_MsgBox draws icons and colours for ALARM and INFO, and app_InputBox
    ''' stores INPUT.
    ''' </summary>
    Public Enum MSGBOXTYP
        none = 0
        INFO = 1
        ALARM = 2
        INPUT = 3
        WAIT = 4
        WARNING = 5
    End Enum

    Public Enum INPUTBOXTYP
        ALFANUMERIC = 0
        NUMERIC = 1
    End Enum

    ''' <summary>
    ''' Subscription state for evnt_AppLayout. none means there is no subscriber; FIRTS means a
    ''' handler was just added and app_ValVideo must reset its per-gauge history; ACTIVATED means
    ''' sign tracking is running.
    ''' </summary>
    Public Enum STSEVENT
        none = 0
        FIRTS = 1
        ACTIVATED = 2
    End Enum

    ''' <summary>
    ''' Modes of app_ProgressBar and app_ProgressBarSplash: SETUP sets the range and value and shows
    ''' the bar, AUTOINCREMENT adds a step, AUTOTERMINATE fills the bar, VALUE sets an absolute
    ''' value.
    ''' </summary>
    Public Enum PROGRESSTYP
        SETUP = 0
        AUTOINCREMENT = 1
        AUTOTERMINATE = 2
        VALUE = 3
    End Enum

    Public Enum CONVERSION_MLGR
        ML2GR = 0
        GR2ML = 1
    End Enum

    Public Enum DIMENSION
        PESO = 0
        PESOK = 1
        PESOK05 = 2
        PRESSIONE = 3
        PRESSIONE_ENNEG = 4
        PRESSIONE_ENPOS = 5
        PRESSIONE_VUOTO = 6
        CAPACITA = 7
        TEMPERATURA = 8
        PERCENTUALE = 9
        FREQUENZA = 10
        ' Gauge numbers (idDimension of app_ValVideo, Param2 of EVNT.UDMPRESSIONI).
        ATMOSFERE = 0
        BAR = 1
        PSIA = 2
        PSIR = 3
    End Enum

    ''' <summary>
    ''' Index of each of the five pressure gauges; last (5) is their count.
    ''' </summary>
    Public Enum PRESSURE
        P3_BOMBOLA = 0
        P2_SEPARATORE = 1
        P4_HP = 2
        P1_LP = 3
        P5_VACUUM = 4
        last = 5
    End Enum

    ''' <summary>
    ''' Painter modes: TESTO writes text, FONDO clears with the background, FONDOTESTO clears and
    ''' then writes. FONDODISABLED, which clears and writes in gray, is handled only by
    ''' app_PaintPressureSeparator.
    ''' </summary>
    Public Enum GMODEDRAW
        TESTO = 0
        FONDOTESTO = 1
        FONDO = 2
        FONDODISABLED = 3
        DESC = 4
    End Enum

    ''' <summary>
    ''' In the shown code this is read only by the MSG case of app_LayoutAndSetCtl.
    ''' </summary>
    Public Enum CODCOLOR
        BLACK = 0
        WHITE = 1
        BLUE = 2
        RED = 3
        GREEN = 4
        YELLOW = 5
        MAGENTA = 6
        CYAN = 7
    End Enum

#End Region

    ''' <summary>
    ''' Top of the bottom button row: 3 * 72 + 1 = 217. With GLAY_BTNH = 23 the row ends exactly at
    ''' 240, the bottom of the screen. The message and input boxes centre themselves in the space
    ''' above this line.
    ''' </summary>
    Public Const GLAY_BTNY As Integer = 3 * 72 + 1 'riga sotto tutti
    Public Const GLAY_BTNH As Integer = 23
    Public Const GLAY_BTNW As Integer = 61
    ''' <summary>
    ''' 320 - 61 - 5 = 254, so the ESC button spans 254..315 and keeps the same 5 pixel margin on
    ''' the right that OK keeps on the left.
    ''' </summary>
    Public Const GLAY_BTNESCX As Integer = 320 - 61 - 5
    Public Const GLAY_BTNOKX As Integer = 5
    Public Const GLAY_BTNH0 As Integer = 5 'riga sotto da sotto 'quella sopra il tasto F1
    ''' <summary>
    ''' Each slot is the previous one plus a button width and a 5 pixel gap: H0 = 5, H1 = 71, H2 =
    ''' 137, H3 = 203.
    ''' </summary>
    Public Const GLAY_BTNH1 As Integer = GLAY_BTNH0 + GLAY_BTNW + 5
    Public Const GLAY_BTNH2 As Integer = GLAY_BTNH1 + GLAY_BTNW + 5
    Public Const GLAY_BTNH3 As Integer = GLAY_BTNH2 + GLAY_BTNW + 5
    Public Const GLAY_CTLH As Integer = 24
    ''' <summary>
    ''' Default width of VAL labels; the U and D pairs that follow are the defaults for UDM and DES
    ''' labels.
    ''' </summary>
    Private Const LAY_CTLW As Integer = 91
    Public Const GLAY_CTLUH As Integer = 16
    Private Const LAY_CTLUW As Integer = 35
    Public Const GLAY_CTLDH As Integer = 24
    Private Const LAY_CTLDW As Integer = 153
    ''' <summary>
    ''' Message-box geometry. TOP and H are the starting values before the box is re-centred. MAXW
    ''' bounds the title width, MINW is the floor for the panel and body width, and MINBODYFONTSIZE
    ''' ends the loop that shrinks the body font.
    ''' </summary>
    Public Const GLAY_MSGBOXTOP As Integer = 110
    Public Const GLAY_MSGBOXH As Integer = 70
    Public Const GLAY_MSGBOXMAXH As Integer = 155
    Public Const GLAY_MSGBOXMAXW As Integer = 310
    Public Const GLAY_MSGBOXMINW As Integer = 200
    Public Const GLAY_MSGBOXMINTITLEFONTSIZE As Integer = 8
    Public Const GLAY_MSGBOXMINBODYFONTSIZE As Integer = 7

    ''' <summary>
    ''' Top of the message title in app_MsgBox. app_InputBox puts its own title at 10 and uses this
    ''' value only to place the body below the edit box.
    ''' </summary>
    Public Const GLAY_MSGBOX_TTITLE As Integer = 52 'distanza dal bordo superiore msgbox
    Public Const GLAY_INPUTBOX_SPACELOGO As Integer = 50
    Public Const GLAY_INPUTBOX_TTITLE As Integer = 10 'distanza da inizio titolo da testo

    ''' <summary>
    ''' Header text anchors. GXVERSION also serves as the right end of the date band that
    ''' app_PaintDataOra clears.
    ''' </summary>
    Public Const GXVERSION As Integer = 131
    Public Const GYVERSION As Integer = 37
    Public Const GYVERSION1 As Integer = 47
    Public Const GXDATA As Integer = 5
    Public Const GXORA As Integer = 250
    Public Const GYDATAORA As Integer = 20
    Public Const GX_ASANETWORK_ORDER As Integer = 5
    Public Const GX_TARGA As Integer = 250
    Public Const GY_ASANETWORK As Integer = 10
    Public Const GY_TARGA As Integer = 20
    Public Const GY_ORDER As Integer = 25
    Public Const GXWIRELESS As Integer = 215
    Public Const GYWIRELESS As Integer = 10
    Public Const GXICONBT As Integer = 215
    Public Const GYICONBT As Integer = 5 'riga sopra la tacca wifi

    Public Const GX_IXTEVIO_TASK As Integer = 5
    Public Const GY_IXTEVIO As Integer = 10
    Public Const GY_IXTEVIO_TARGA As Integer = 20
    Public Const GY_IXTEVIO_JOB As Integer = 25

    ''' <summary>
    ''' The two factors are reciprocals: 1 / 0.967 = 1.034126.
    ''' </summary>
    Public Const CONST_ML2GR As Single = 1.034126
    Public Const CONST_GR2ML As Single = 0.967

    ''' <summary>
    ''' Raster operation code for a plain source-to-destination copy in BitBlt, used by both screen
    ''' capture routines.
    ''' </summary>
    Public Const SRCCOPY As UInt32 = &HCC0020

    Public gblnStsLayEvent As STSEVENT
    ''' <summary>
    ''' Param1 is 5 when a pressure reading is positive and 4 when it is zero or negative; Param2 is
    ''' the gauge index passed to app_ValVideo as idDimension.
    ''' </summary>
    Public Event evnt_AppLayout(ByVal Code As EVNT, ByVal Param1 As Integer, ByVal Param2 As Integer)
    ''' <summary>
    ''' Adds or removes the single handler for EVNT.UDMPRESSIONI. Because gblnStsLayEvent holds one
    ''' state, a second add while a handler is already attached is ignored, and a remove while none
    ''' is attached does nothing. Adding sets FIRTS, so the next app_ValVideo pressure call clears
    ''' its history and reports the current sign of every gauge afresh.
    ''' </summary>
    Public Sub app_EventLayout(ByVal tipo As EVNT, ByRef responseevent As evnt_AppLayoutEventHandler, Optional ByVal blnAddRemove As Boolean = False)
        Select Case tipo

            Case EVNT.UDMPRESSIONI
                If blnAddRemove Then
                    If gblnStsLayEvent = STSEVENT.none Then
                        gblnStsLayEvent = STSEVENT.FIRTS
                        AddHandler evnt_AppLayout, responseevent
                    End If
                Else
                    If gblnStsLayEvent <> STSEVENT.none Then
                        gblnStsLayEvent = STSEVENT.none
                        RemoveHandler evnt_AppLayout, responseevent
                    End If
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Must run before a page lays out any control. It resets the overlay flags, sets each pool
    ''' counter to -1 so the first control of each type gets pool index 0, clears both key maps to
    ''' -1, and sizes the table for the page.
    ''' </summary>
    Public Sub app_InitCtls(ByVal quanti As Integer)

        Dim i As Integer

        gblnAbortProcId = 0
        gblnMsgBoxView = False
        gblnInputBoxView = False
        gblnPrgBarView = False
        gintPrgBarVal = -1
        gCtl.nbtn = -1
        gCtl.nlbl = -1
        gCtl.npic = -1
        gCtl.ntxt = -1
        gCtl.nlblm = -1
        ' BTNVERMAP.last - 1 = 8 gives 9 slots (F1..F9); BTNHORMAP.last - 1 = 4 gives 5 slots
        ' (ESC, OK, H0..H2).
        ReDim gCtl.MapidBtnVer(BTNVERMAP.last - 1)
        ReDim gCtl.MapidBtnHor(BTNHORMAP.last - 1)
        For i = 0 To gCtl.MapidBtnVer.Length - 1
            gCtl.MapidBtnVer(i) = -1
        Next i
        For i = 0 To gCtl.MapidBtnHor.Length - 1
            gCtl.MapidBtnHor(i) = -1
        Next i
        ' ReDim without Preserve gives quanti + 1 fresh entries (0..quanti) and drops the previous
        ' page's entries, so Text must be set again after this call.
        ReDim gCtl.Ctl(quanti)

    End Sub

    ''' <summary>
    ''' The caller must set gCtl.Ctl(idx).typ first; the type selects which counter is advanced. The
    ''' return value is the index into the matching pool, for example three labels in a row get 0, 1
    ''' and 2. It must stay inside the pool: gbtn has 16 entries, glbl 21, gtxt and glblm 11, gpic
    ''' 9. Only buttons and LBLM labels are recorded in the key maps.
    ''' </summary>
    Public Function app_AddCtl(ByVal idx As Integer, Optional mapH As BTNHORMAP = -1, Optional mapV As BTNVERMAP = -1) As Integer

        Select Case gCtl.Ctl(idx).typ

            Case CTLTYP.BTN
                gCtl.nbtn += 1
                app_AddCtl = gCtl.nbtn
                ' Passing -1 for mapH or mapV leaves that map untouched; any other value must be a
                ' valid slot of the corresponding map.
                If mapH > -1 Then gCtl.MapidBtnHor(mapH) = idx
                If mapV > -1 Then gCtl.MapidBtnVer(mapV) = idx

            Case CTLTYP.TXT
                gCtl.ntxt += 1
                app_AddCtl = gCtl.ntxt

            Case CTLTYP.LBL
                gCtl.nlbl += 1
                app_AddCtl = gCtl.nlbl

            Case CTLTYP.PIC
                gCtl.npic += 1
                app_AddCtl = gCtl.npic

            Case CTLTYP.LBLM
                gCtl.nlblm += 1
                app_AddCtl = gCtl.nlblm
                If mapH > -1 Then gCtl.MapidBtnHor(mapH) = idx
                If mapV > -1 Then gCtl.MapidBtnVer(mapV) = idx

        End Select

    End Function

    ''' <summary>
    ''' Builds every pooled control once and names it after its pool and index (for example
    ''' "glbl3"), then loads the nine number-key bitmaps and the two message box icons. The pools
    ''' are reused by every page, so this should run only once at start-up.
    ''' </summary>
    Public Sub app_CreateCtls()

        Dim i As Integer

        For i = 0 To gbtn.Length - 1
            gbtn(i) = New clsLblMobile
            gbtn(i).Name = "gbtn" & i
        Next
        For i = 0 To gpic.Length - 1
            gpic(i) = New clsPicMobile
            gpic(i).Name = "gpic" & i
        Next
        For i = 0 To glbl.Length - 1
            glbl(i) = New Label
            glbl(i).Name = "glbl" & i
        Next
        For i = 0 To gtxt.Length - 1
            gtxt(i) = New clsEditMobile(-1)
            gtxt(i).Name = "gtxt" & i
        Next
        For i = 0 To glblm.Length - 1
            glblm(i) = New clsLblMobile
            glblm(i).Name = "glblm" & i
        Next

        'color select
        bmpKeyNum(0) = ce_GetBitmap("m" & 1 & ".gif")
        ' The key colours are sampled from m1.gif alone: the top-left pixel is taken as the key
        ' face and the bottom-right pixel as its background, and both are then assumed for all
        ' nine key images.
        gcolBmpButton = bmpKeyNum(0).GetPixel(0, 0)
        gcolBmpBackButton = bmpKeyNum(0).GetPixel(bmpKeyNum(0).Width - 1, bmpKeyNum(0).Height - 1)
        ' i = 0..8 loads m1.gif..m9.gif into bmpKeyNum(0..8), each as a fresh 32-bit copy because
        ' blnCaricaBitmap is True, which also replaces the bitmap loaded just above for sampling.
        For i = 0 To bmpKeyNum.Length - 1
            ' Pixels are recoloured only when the button background differs from gcolApplication;
            ' otherwise the images are loaded unchanged.
            If gColBackButton <> gcolApplication Then
                app_ChangeColBmp("m" & i + 1 & ".gif", bmpKeyNum(i), gcolBmpButton, gColBackground, gcolBmpBackButton, gColBackground, True, True)
            Else
                app_ChangeColBmp("m" & i + 1 & ".gif", bmpKeyNum(i), gcolBmpButton, gColBackground, gcolBmpBackButton, gColBackground, True, False)
            End If
        Next

        'msgbox bmp
        bmpMsgboxInfo = ce_GetBitmap(NFR_INFO)
        bmpMsgboxAlarm = ce_GetBitmap(NFR_ALARM)

        'init struct of buzz and msgbox ui

        uMsgBox.type = MSGBOXTYP.none

    End Sub

    ''' <summary>
    ''' When blnCaricaBitmap is True, bmp is first replaced (through ByRef) by a fresh copy of the
    ''' named file. With blnPaint, every pixel that exactly equals colForeFrom becomes colForeTo,
    ''' and every pixel that equals colTransparentFrom becomes colTransparentTo; there is no colour
    ''' tolerance. Each pixel costs two to four GetPixel/SetPixel calls, which is slow for large
    ''' images.
    ''' </summary>
    Public Sub app_ChangeColBmp(ByVal strNfBitmap As String, ByRef bmp As Bitmap, ByVal colForeFrom As Color, ByVal colForeTo As Color, ByVal colTransparentFrom As Color, ByVal colTransparentTo As Color, Optional ByVal blnCaricaBitmap As Boolean = False, Optional ByVal blnPaint As Boolean = False)

        Dim i, j As Integer

        If blnCaricaBitmap Then
            ' Mono keeps a GIF indexed, where SetPixel throws (CE decodes it to a device bitmap): a 32-bit copy.
            bmp = New Bitmap(ce_GetBitmap(strNfBitmap))
        End If
        If blnPaint Then
            For i = 0 To bmp.Width - 1
                For j = 0 To bmp.Height - 1
                    If bmp.GetPixel(i, j) = colForeFrom Then
                        bmp.SetPixel(i, j, colForeTo)
                    End If
                    ' This test reads the pixel again after the first replacement. So if colForeTo
                    ' equals colTransparentFrom, a face pixel is changed twice and ends up as
                    ' colTransparentTo.
                    If bmp.GetPixel(i, j) = colTransparentFrom Then
                        bmp.SetPixel(i, j, colTransparentTo)
                    End If
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Works like app_ProgressBar but on the splash form's bar, and it leaves gblnPrgBarView
    ''' unchanged. come = False only hides the bar; gintPrgBarVal is still refreshed from the hidden
    ''' bar's value.
    ''' </summary>
    Public Sub app_ProgressBarSplash(ByVal come As Boolean, Optional ByVal modo As PROGRESSTYP = PROGRESSTYP.SETUP, Optional ByVal val As Integer = 0, Optional ByVal max As Integer = 100)

        Dim intVal As Integer

        If come = False Then
            fSplash.pgb.Visible = False
        Else
            Select Case modo

                Case PROGRESSTYP.SETUP
                    fSplash.pgb.Minimum = 0
                    fSplash.pgb.Maximum = max
                    fSplash.pgb.Value = val
                    fSplash.pgb.Visible = True

                Case PROGRESSTYP.AUTOINCREMENT
                    ' A step is clamped to the bar range; for example, value 95, Maximum 100 and
                    ' val 10 give 100.
                    intVal = fSplash.pgb.Value + val
                    If intVal > fSplash.pgb.Maximum Then intVal = fSplash.pgb.Maximum
                    If intVal < fSplash.pgb.Minimum Then intVal = fSplash.pgb.Minimum
                    fSplash.pgb.Value = intVal

                Case PROGRESSTYP.AUTOTERMINATE
                    fSplash.pgb.Value = fSplash.pgb.Maximum
                    fSplash.pgb.Refresh()

                Case PROGRESSTYP.VALUE
                    ' Out-of-range values are logged and then clamped, so the bar never receives a
                    ' value outside Minimum..Maximum.
                    If (val > fSplash.pgb.Maximum) Or (val < fSplash.pgb.Minimum) Then
                        io_DebugString("   #app : app_ProgressBar, (" & val.ToString & ") OUT OF RANGE.", False)
                    End If
                    If val > fSplash.pgb.Maximum Then val = fSplash.pgb.Maximum
                    If val < fSplash.pgb.Minimum Then val = fSplash.pgb.Minimum
                    fSplash.pgb.Value = val

            End Select
        End If
        gintPrgBarVal = fSplash.pgb.Value
        If fSplash.pgb.Value > fSplash.pgb.Maximum Then
            gintPrgBarVal = -1
        End If

    End Sub

    ''' <summary>
    ''' Drives fMain.pgb. SETUP sets the range to 0..max, sets the value and shows the bar;
    ''' AUTOINCREMENT adds val; AUTOTERMINATE fills the bar and repaints it at once; VALUE sets val.
    ''' All values are clamped to the range. Called with no arguments it hides the bar, because come
    ''' defaults to False.
    ''' </summary>
    Public Sub app_ProgressBar(Optional ByVal come As Boolean = False, Optional ByVal modo As PROGRESSTYP = PROGRESSTYP.SETUP, Optional ByVal val As Integer = 0, Optional ByVal max As Integer = 100)

        Dim intVal As Integer

        If come = False Then
            fMain.pgb.Visible = False
        Else
            Select Case modo

                Case PROGRESSTYP.SETUP
                    fMain.pgb.Minimum = 0
                    fMain.pgb.Maximum = max
                    fMain.pgb.Value = val
                    fMain.pgb.Visible = True

                Case PROGRESSTYP.AUTOINCREMENT
                    intVal = fMain.pgb.Value + val
                    If intVal > fMain.pgb.Maximum Then intVal = fMain.pgb.Maximum
                    If intVal < fMain.pgb.Minimum Then intVal = fMain.pgb.Minimum
                    fMain.pgb.Value = intVal

                Case PROGRESSTYP.AUTOTERMINATE
                    fMain.pgb.Value = fMain.pgb.Maximum
                    fMain.pgb.Refresh()

                Case PROGRESSTYP.VALUE
                    If (val > fMain.pgb.Maximum) Or (val < fMain.pgb.Minimum) Then
                        io_DebugString("   #app : app_ProgressBar, (" & val.ToString & ") OUT OF RANGE.", False)
                    End If
                    If val > fMain.pgb.Maximum Then val = fMain.pgb.Maximum
                    If val < fMain.pgb.Minimum Then val = fMain.pgb.Minimum
                    fMain.pgb.Value = val

            End Select
        End If
        ' Mirrors the bar into globals so other code can read the progress state without touching
        ' the form.
        gintPrgBarVal = fMain.pgb.Value
        If fMain.pgb.Value > fMain.pgb.Maximum Then
            gintPrgBarVal = -1
        End If
        gblnPrgBarView = come

    End Sub

    ''' <summary>
    ''' With come = True, builds a box on fMain.pnlMsgBox: the first line of msg becomes the title
    ''' and any further lines the body. Both fonts are shrunk until the text fits, an icon is added
    ''' for ALARM or INFO, and the panel is centred above the button row with picTop and picBottom
    ''' covering the page around it. With atempo &gt; -1 the box stays for atempo milliseconds,
    ''' blocking the thread, and then closes itself. With come = False it hides everything and gives
    ''' focus back to the edit control that had it.
    ''' </summary>
    Public Sub app_MsgBox(Optional ByVal come As Boolean = False, Optional ByVal type As MSGBOXTYP = MSGBOXTYP.INFO, Optional ByVal msg As String = "", Optional ByVal atempo As Integer = -1, Optional ByVal blnHelp As Boolean = False, Optional ByVal strHelp As String = "")

        Dim strTmp() As String
        Dim strTmpAll As String
        Dim i As Integer
        Dim fntTitleHeight As Single = 14
        Dim fntSizeHeightDfl As Single
        Dim t As Integer
        Dim intPrec As Integer
        Dim sngPrec As Single
        Dim strTitle As String
        Dim objctlfocus As Control
        Dim graph As Graphics
        Dim sz As New SizeF
        Dim sz0 As New SizeF
        Dim blnSplit As Boolean
        Dim strStrin As String
        Dim strTmp1() As String
        Dim strBrano As String
        Dim strAddLn As String
        Dim j, k As Integer
        ' Static so the close call, which is a separate invocation, can find the edit control that
        ' lost focus when the box opened.
        Static ctlFocusMsgBox As Control

        fntSizeHeightDfl = 13
        ' Used only to measure text in the panel's font metrics; nothing is drawn through it.
        graph = fMain.pnlMsgBox.CreateGraphics


        If come = False Then

            fMain.pnlMsgBox.Visible = False

            fMain.picTop.Visible = False
            fMain.picBottom.Visible = False

            'Set Beep buzz x my msgbox popup
            io_IoUtility(IOUTILITY.alarmBeep, "", -1, -1, -1)

        Else
            'elimino allarme
            If type = MSGBOXTYP.ALARM Then io_IoUtility(IOUTILITY.MEM_MSGBOXALARM, "", -1, -1, -1)

            fMain.pnlMsgBox.Top = GLAY_MSGBOXTOP
            fMain.pnlMsgBox.Height = GLAY_MSGBOXH
            fMain.lblMsgBox.Top = GLAY_MSGBOX_TTITLE
            fMain.lblMsgBox.Font = New Font(gstrFontUsed, 11, FontStyle.Bold)
            fMain.lblMsgBox0.Visible = False
            fMain.lblMsgBox0.Text = ""
            ' The body label's left offset serves as the horizontal margin on each side in every
            ' width calculation below.
            t = fMain.lblMsgBox0.Left
            fMain.lblMsgBoxHelp.Visible = False

            ' With blnHelp the help text is appended as the last body line. When strHelp is empty
            ' a default is built from the localised "Esc = No; Ok = Yes" strings.
            If blnHelp Then
                If strHelp = "" Then
                    strHelp = lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & "; " & lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)
                End If
                msg = msg & vbLf & strHelp
            End If

            'dimension area
            strTmp = msg.Split(vbLf)
            ' Splitting on line feeds: "Error" & vbLf & "Door open" & vbLf & "Close it" gives the
            ' title "Error" and the body "Door open" & vbCrLf & "Close it", with no break after
            ' the last line. A message without vbLf has no body, and an empty msg yields an empty
            ' title.
            fMain.lblMsgBox.Text = strTmp(0)
            strTmpAll = ""
            If strTmp.Length > 1 Then
                For i = 1 To strTmp.Length - 1
                    strTmpAll = strTmpAll & strTmp(i) & IIf(i <> strTmp.Length - 1, vbCrLf, "")
                Next
                fMain.lblMsgBox0.Text = strTmpAll
            End If


            'dimensione label
            '***************************
            fMain.lblMsgBox.Font = New Font(gstrFontUsed, fntTitleHeight, FontStyle.Bold)
            ' Start sizes: the title at 14 points and the body at 13 points; both may only shrink
            ' from here.
            fMain.lblMsgBox0.Font = New Font(gstrFontUsed, fntSizeHeightDfl, FontStyle.Regular)
            sz = graph.MeasureString(fMain.lblMsgBox.Text, fMain.lblMsgBox.Font)

            'size title
            blnSplit = False
            ' Shrinks the title by one point per pass until its measured width is at most
            ' GLAY_MSGBOXMAXW - (2t + 2); with t = 5 the limit is 298 pixels. Only the height
            ' fixed here survives, because the widths are reassigned just below.
            Do While Not blnSplit
                If sz.Width <= GLAY_MSGBOXMAXW - (t * 2 + 2) Then

                    'titolo entra in una riga
                    fMain.lblMsgBox.Width = sz.Width + 2
                    fMain.lblMsgBox.Height = sz.Height
                    blnSplit = True
                Else
                    '+width titlebar
                    fntTitleHeight = fntTitleHeight - 1
                    fMain.lblMsgBox.Font = New Font(gstrFontUsed, fntTitleHeight, FontStyle.Bold)
                    sz = graph.MeasureString(fMain.lblMsgBox.Text, fMain.lblMsgBox.Font)
                End If
            Loop
            ' The labels and panel are set to the full 320 pixel screen width so that the body
            ' measurements below start from the widest possible label.
            fMain.lblMsgBox.Width = 320
            fMain.lblMsgBox0.Width = 320
            fMain.pnlMsgBox.Width = 320
            fMain.pnlMsgBox.Left = 0

            'description
            fMain.lblMsgBox0.Width = fMain.lblMsgBox.Width
            If strTmpAll.Length > 0 Then
                blnSplit = False
                ' Keeps the body from being larger than the final title; the capped size takes
                ' effect the next time the body font is rebuilt in the shrink step.
                If fntSizeHeightDfl > fntTitleHeight Then
                    fntSizeHeightDfl = fntTitleHeight
                End If
                ' Measures the body as one long run to estimate how many lines it needs.
                sz = graph.MeasureString(strTmpAll.Replace(vbLf, ""), fMain.lblMsgBox0.Font)
                If fMain.lblMsgBox0.Width < GLAY_MSGBOXMINW Then fMain.lblMsgBox0.Width = GLAY_MSGBOXMINW
                ' A body wider than 310 pixels narrows the label to GLAY_MSGBOXMAXW - 10t, for
                ' example 260 with t = 5, so the text wraps inside a box with wider margins.
                If sz.Width > 310 Then fMain.lblMsgBox0.Width = GLAY_MSGBOXMAXW - t * 10
                intPrec = 0
                ' Each pass either accepts the current font (blnSplit = True) or rebuilds the body
                ' font one point smaller and measures again, stopping at
                ' GLAY_MSGBOXMINBODYFONTSIZE.
                Do While Not blnSplit
                    If sz.Width < fMain.lblMsgBox0.Width Then
                        '1 sola riga
                        sz0 = graph.MeasureString(strTmpAll, fMain.lblMsgBox0.Font)
                        intPrec = 1
                    Else
                        ' Rough line count: a 700 pixel run in a 260 pixel label gives 2.69,
                        ' rounded to 3. More than 6 lines makes the pass shrink the font.
                        sngPrec = sz.Width / fMain.lblMsgBox0.Width
                        intPrec = Math.Round(sngPrec)

                        ' Greedy word wrap: words are joined while the measured line still fits.
                        ' When a word overflows, the current line is flushed and i steps back
                        ' once, so that word starts the next line. The blnSplit guard allows only
                        ' one step back per overflow, so a single word wider than the label cannot
                        ' loop forever.
                        strStrin = strTmpAll.Replace(vbLf, " ")
                        strTmp1 = strStrin.Split(" ")
                        blnSplit = False
                        strBrano = strTmp1(0)
                        strAddLn = ""
                        For i = 1 To strTmp1.Length - 1

                            sz0 = graph.MeasureString(strBrano & " " & strTmp1(i), fMain.lblMsgBox0.Font)
                            If sz0.Width > fMain.lblMsgBox0.Width Then
                                strAddLn = strAddLn & strBrano & vbLf
                                strBrano = ""
                                If blnSplit = False Then
                                    i = i - 1
                                    blnSplit = True
                                End If
                            Else
                                strBrano = strBrano & " " & strTmp1(i)
                                blnSplit = False
                            End If

                        Next
                        strAddLn = strAddLn & strBrano
                        ' The wrapped copy is measured only to find the size it needs; the label
                        ' keeps the original text and wraps it itself at the width set below.
                        sz0 = graph.MeasureString(strAddLn, fMain.lblMsgBox0.Font)

                    End If
                    ' Accepts the layout when the estimate is at most 6 lines, the text fits the
                    ' label width and its height is under 155 (the value of GLAY_MSGBOXMAXH). The
                    ' label is then shrunk to the text width plus 5, but never below the title
                    ' width.
                    If (intPrec <= 6) And (sz0.Width < fMain.lblMsgBox0.Width) And (sz0.Height < 155) Then
                        'check size 4 righe <155
                        fMain.lblMsgBox0.Height = sz0.Height
                        fMain.lblMsgBox0.Width = sz0.Width + 5
                        If fMain.lblMsgBox.Width > fMain.lblMsgBox0.Width Then fMain.lblMsgBox0.Width = fMain.lblMsgBox.Width
                        blnSplit = True
                    Else
                        ' At the minimum body font the wrap search stops: line breaks become
                        ' spaces, the label takes the widest width (310 - 2t), and the height
                        ' comes from the last wrapped measurement.
                        If fntSizeHeightDfl <= GLAY_MSGBOXMINBODYFONTSIZE Then
                            strTmpAll = strTmpAll.Replace(Chr(13) & Chr(10), " ")
                            fMain.lblMsgBox0.Text = strTmpAll
                            fMain.lblMsgBox0.Font = New Font(gstrFontUsed, fntSizeHeightDfl, FontStyle.Regular)
                            sz = graph.MeasureString(strTmpAll, fMain.lblMsgBox0.Font)
                            fMain.lblMsgBox0.Width = GLAY_MSGBOXMAXW - t * 2
                            fMain.lblMsgBox0.Height = sz0.Height
                            blnSplit = True
                        Else
                            fntSizeHeightDfl = fntSizeHeightDfl - 1
                            fMain.lblMsgBox0.Font = New Font(gstrFontUsed, fntSizeHeightDfl, FontStyle.Regular)
                            sz = graph.MeasureString(strTmpAll, fMain.lblMsgBox0.Font)
                        End If
                    End If
                Loop
                ' Panel height is the title height plus the body height; without a body it is the
                ' title height plus 2 pixels.
                fMain.pnlMsgBox.Height = fMain.lblMsgBox.Height + fMain.lblMsgBox0.Height
                fMain.lblMsgBox0.Visible = True
            Else
                fMain.pnlMsgBox.Height = fMain.lblMsgBox.Height + 2
            End If
            ' Panel width is the body width plus both margins, with a floor of GLAY_MSGBOXMINW;
            ' the title then takes the body width so both centre the same way.
            fMain.pnlMsgBox.Width = fMain.lblMsgBox0.Width + t * 2
            If fMain.pnlMsgBox.Width < GLAY_MSGBOXMINW Then
                fMain.pnlMsgBox.Width = GLAY_MSGBOXMINW
                fMain.lblMsgBox0.Width = GLAY_MSGBOXMINW - t * 2
            End If
            fMain.lblMsgBox.Width = fMain.lblMsgBox0.Width
            fMain.pnlMsgBox.Width = 320
            fMain.pnlMsgBox.Left = 0
            Select Case type

                ' ALARM: the alarm icon is loaded only when the previous box was not an alarm. The
                ' icon is centred, for example a 32 pixel icon on the 320 pixel panel gets left
                ' 144. The panel turns yellow, beeps unless the INI ALARM_BEEP value is "0", and a
                ' timed alarm box also starts the alarm output.
                Case MSGBOXTYP.ALARM
                    If uMsgBox.type <> MSGBOXTYP.ALARM Then uMsgBox.bmp = bmpMsgboxAlarm
                    uMsgBox.type = MSGBOXTYP.ALARM
                    uMsgBox.Leftbmp = fMain.pnlMsgBox.Width / 2 - uMsgBox.bmp.Width / 2
                    uMsgBox.Topbmp = 5 '- 5 terzo riquadro +10 - 5 inzio riquadro +5
                    fMain.pnlMsgBox.BackColor = Color.Yellow
                    If gauIni(INI.ALARM_BEEP).Val <> "0" Then io_AlarmBeep()
                    If atempo > -1 Then
                        'avvio
                        io_IoUtility(IOUTILITY.alarmStart, "", -1, -1, -1)
                    End If

                ' INFO uses the info icon on a light gray panel. Other box types leave uMsgBox and
                ' the panel colour as the previous box set them.
                Case MSGBOXTYP.INFO
                    If uMsgBox.type <> MSGBOXTYP.INFO Then uMsgBox.bmp = bmpMsgboxInfo
                    fMain.pnlMsgBox.BackColor = Color.LightGray
                    uMsgBox.type = MSGBOXTYP.INFO
                    uMsgBox.Leftbmp = fMain.pnlMsgBox.Width / 2 - uMsgBox.bmp.Width / 2
                    uMsgBox.Topbmp = 5 '- 5 terzo riquadro +10 - 5 inzio riquadro +5

            End Select
            ' The body sits directly under the title.
            fMain.lblMsgBox0.Top = fMain.lblMsgBox.Top + fMain.lblMsgBox.Height
            fMain.pnlMsgBox.Left = (320 - fMain.pnlMsgBox.Width) / 2
            ' Room for the icon plus 5 pixels is added before centring, so the icon is included in
            ' the vertical placement.
            fMain.pnlMsgBox.Height = fMain.pnlMsgBox.Height + uMsgBox.bmp.Height + 5
            ' Centred in the space above the button row: a 120 pixel panel gets top (217 - 120) /
            ' 2 = 48. A panel taller than 217 would get a negative top, which is raised to 1.
            fMain.pnlMsgBox.Top = (GLAY_BTNY - fMain.pnlMsgBox.Height) / 2
            If (fMain.pnlMsgBox.Top <= 0) Then fMain.pnlMsgBox.Top = 1
            fMain.pnlMsgBox.Width = 320
            fMain.pnlMsgBox.Left = 0
            'set against riquadro
            fMain.picTop.Top = 36
            fMain.picTop.Height = fMain.pnlMsgBox.Top - fMain.picTop.Top
            fMain.picBottom.Top = fMain.pnlMsgBox.Top + fMain.pnlMsgBox.Height
            If gPag = PAG.STBY Then
                fMain.picBottom.Height = 240 - fMain.picBottom.Top
            Else
                fMain.picBottom.Height = 240 - fMain.picBottom.Top - 28
            End If
            fMain.pnlMsgBox.BringToFront()
            fMain.pnlMsgBox.Visible = True
            fMain.pnlMsgBox.BringToFront()
            fMain.picTop.BringToFront()
            fMain.picTop.Visible = True
            fMain.picTop.BringToFront()
            fMain.picBottom.BringToFront()
            fMain.picBottom.Visible = True
            fMain.picBottom.BringToFront()
            ' Shows the current procedure and phase names in the box.
            fMain.lblMsgBoxMT.Text = gstrProcedureInProgress
            fMain.lblMsgBoxST.Text = gstrPhaseProcedure

            'don't clear in message box msgbox
            fMain.picTop.Refresh()
            fMain.picBottom.Refresh()

            'focus txt
            ctlFocusMsgBox = Nothing
            For Each objctlfocus In fMain.Controls
                If objctlfocus.Focused Then
                    If TypeOf objctlfocus Is clsEditMobile Then
                        ctlFocusMsgBox = objctlfocus
                        If fMain.picLogo.Visible Then fMain.picLogo.Focus()
                        Application.DoEvents()
                        Exit For
                    End If
                End If
            Next


            ' Timed box: the alarm is reset and a beep is given, and the labels and panel are
            ' repainted by hand because no messages are handled during Sleep. Then the thread
            ' blocks for atempo milliseconds and the box is hidden. Setting come to False sends
            ' the rest of the method down the close path, which restores focus and clears
            ' gblnMsgBoxView.
            If atempo > -1 Then

                io_IoUtility(IOUTILITY.alarmReset, "", -1, -1, -1)
                io_IoUtility(IOUTILITY.alarmBeep, "", -1, -1, -1)

                fMain.lblMsgBox.Refresh()
                fMain.lblMsgBox0.Refresh()
                fMain.pnlMsgBox.Refresh()
                System.Threading.Thread.Sleep(atempo)

                fMain.pnlMsgBox.Visible = False
                fMain.picTop.Visible = False
                fMain.picBottom.Visible = False
                come = False

            End If

        End If


        'focus txt
        If come = False Then

            ' Focus goes back only to an edit control that was saved when a box was opened.
            If Not IsNothing(ctlFocusMsgBox) Then
                If TypeOf ctlFocusMsgBox Is clsEditMobile Then ctlFocusMsgBox.Focus()
            End If

        End If
        gblnMsgBoxView = come

    End Sub

    ''' <summary>
    ''' Same title and body fitting as app_MsgBox, with the title at top 10 on a white panel. A gap
    ''' of GLAY_INPUTBOX_SPACELOGO is added instead of an icon, and the edit control txtMobInput is
    ''' added to the panel and focused. With come = False the edit control is removed from the panel
    ''' and set to Nothing, the overlay is hidden and the previously focused edit control gets focus
    ''' back. A close therefore needs an earlier open, because it uses txtMobInput.
    ''' </summary>
    Public Sub app_InputBox(Optional ByVal come As Boolean = False, Optional ByVal quale As INPUTBOXTYP = INPUTBOXTYP.ALFANUMERIC,
                            Optional ByVal msg As String = "", Optional ByVal maxlen As Integer = -1, Optional ByVal pwd As Boolean = False,
                            Optional ByVal strmask As String = "")

        Dim strTmp() As String
        Dim strTmpAll As String
        Dim i As Integer
        Dim fntTitleHeight As Single = 14
        Dim fntSizeHeightDfl As Single = 13
        Dim t As Integer
        Dim intPrec As Integer
        Dim sngPrec As Single
        Dim strTitle As String
        Dim objctlfocus As Control
        Dim sztxt As SizeF
        Dim graph As Graphics
        Dim sz As New SizeF
        Dim sz0 As New SizeF
        Dim blnSplit As Boolean
        Dim strStrin As String
        Dim strTmp1() As String
        Dim strBrano As String
        Dim strAddLn As String
        Dim j, k As Integer
        ' Static for the same reason as in app_MsgBox: the close call restores focus to the edit
        ' control saved when the box was opened.
        Static ctlFocusInputBox As Control

        graph = fMain.pnlMsgBox.CreateGraphics
        ' The white background is set on every call, including the close call.
        fMain.pnlMsgBox.BackColor = Color.White

        'clean txtbox
        If come = False Then

            'rimuovo text
            fMain.picLogo.Focus()
            ' Crypted is cleared and the control hidden before it is detached and dropped; the
            ' next open creates a new edit control.
            txtMobInput.Crypted = False
            txtMobInput.Visible = False
            fMain.pnlMsgBox.Controls.Remove(txtMobInput)
            txtMobInput = Nothing

            'msgbox hide
            fMain.pnlMsgBox.Visible = False
            fMain.picTop.Visible = False
            fMain.picBottom.Visible = False

        Else

            ' Procedure and phase labels are hidden here; app_MsgBox does not hide them, it only
            ' sets their text.
            fMain.lblMsgBoxMT.Visible = False
            fMain.lblMsgBoxST.Visible = False

            fMain.pnlMsgBox.Top = GLAY_MSGBOXTOP
            fMain.pnlMsgBox.Height = GLAY_MSGBOXH
            fMain.lblMsgBox.Top = 10
            fMain.lblMsgBox.Font = New Font(gstrFontUsed, 11, FontStyle.Bold)
            fMain.lblMsgBox0.Visible = False
            fMain.lblMsgBox0.Text = ""
            t = fMain.lblMsgBox0.Left
            fMain.lblMsgBoxHelp.Visible = False

            strTmp = msg.Split(vbLf)
            fMain.lblMsgBox.Text = strTmp(0)
            strTmpAll = ""
            If strTmp.Length > 1 Then
                For i = 1 To strTmp.Length - 1
                    strTmpAll = strTmpAll & strTmp(i) & IIf(i <> strTmp.Length - 1, vbCrLf, "")
                Next
                fMain.lblMsgBox0.Text = strTmpAll
            End If

            'dimensione label
            '***************************
            fMain.lblMsgBox.Font = New Font(gstrFontUsed, fntTitleHeight, FontStyle.Bold)
            fMain.lblMsgBox0.Font = New Font(gstrFontUsed, fntSizeHeightDfl, FontStyle.Regular)
            sz = graph.MeasureString(fMain.lblMsgBox.Text, fMain.lblMsgBox.Font)

            'size title
            blnSplit = False
            Do While Not blnSplit
                If sz.Width <= GLAY_MSGBOXMAXW - (t * 2 + 2) Then

                    'titolo entra in una riga
                    fMain.lblMsgBox.Width = sz.Width + 2
                    fMain.lblMsgBox.Height = sz.Height
                    blnSplit = True
                Else
                    '+width titlebar
                    fntTitleHeight = fntTitleHeight - 1
                    fMain.lblMsgBox.Font = New Font(gstrFontUsed, fntTitleHeight, FontStyle.Bold)
                    sz = graph.MeasureString(fMain.lblMsgBox.Text, fMain.lblMsgBox.Font)
                End If
            Loop
            fMain.lblMsgBox.Width = 320
            fMain.lblMsgBox0.Width = 320
            fMain.pnlMsgBox.Width = 320
            fMain.pnlMsgBox.Left = 0

            'description
            fMain.lblMsgBox0.Width = fMain.lblMsgBox.Width
            If strTmpAll.Length > 0 Then
                blnSplit = False
                If fntSizeHeightDfl > fntTitleHeight Then fntSizeHeightDfl = fntTitleHeight
                sz = graph.MeasureString(strTmpAll.Replace(vbLf, ""), fMain.lblMsgBox0.Font)
                If fMain.lblMsgBox0.Width < GLAY_MSGBOXMINW Then fMain.lblMsgBox0.Width = GLAY_MSGBOXMINW
                If sz.Width > 310 Then fMain.lblMsgBox0.Width = GLAY_MSGBOXMAXW - t * 10
                intPrec = 0
                Do While Not blnSplit
                    If sz.Width < fMain.lblMsgBox0.Width Then
                        '1 sola riga
                        sz0 = graph.MeasureString(strTmpAll, fMain.lblMsgBox0.Font)
                        intPrec = 1
                    Else
                        sngPrec = sz.Width / fMain.lblMsgBox0.Width
                        intPrec = Math.Round(sngPrec)

                        strStrin = strTmpAll.Replace(vbLf, " ")
                        strTmp1 = strStrin.Split(" ")
                        blnSplit = False
                        strBrano = strTmp1(0)
                        strAddLn = ""
                        For i = 1 To strTmp1.Length - 1

                            sz0 = graph.MeasureString(strBrano & " " & strTmp1(i), fMain.lblMsgBox0.Font)
                            If sz0.Width > fMain.lblMsgBox0.Width Then
                                strAddLn = strAddLn & strBrano & vbLf
                                strBrano = ""
                                If blnSplit = False Then
                                    i = i - 1
                                    blnSplit = True
                                End If
                            Else
                                strBrano = strBrano & " " & strTmp1(i)
                                blnSplit = False
                            End If

                        Next
                        strAddLn = strAddLn & strBrano
                        sz0 = graph.MeasureString(strAddLn, fMain.lblMsgBox0.Font)

                    End If
                    If (intPrec <= 6) And (sz0.Width < fMain.lblMsgBox0.Width) And (sz0.Height < 155) Then
                        'check size 4 righe <155
                        fMain.lblMsgBox0.Height = sz0.Height
                        fMain.lblMsgBox0.Width = sz0.Width + 5
                        If fMain.lblMsgBox.Width > fMain.lblMsgBox0.Width Then fMain.lblMsgBox0.Width = fMain.lblMsgBox.Width
                        blnSplit = True
                    Else
                        If fntSizeHeightDfl <= GLAY_MSGBOXMINBODYFONTSIZE Then
                            strTmpAll = strTmpAll.Replace(Chr(13) & Chr(10), " ")
                            fMain.lblMsgBox0.Text = strTmpAll
                            fMain.lblMsgBox0.Font = New Font(gstrFontUsed, fntSizeHeightDfl, FontStyle.Regular)
                            sz = graph.MeasureString(strTmpAll, fMain.lblMsgBox0.Font)
                            fMain.lblMsgBox0.Width = GLAY_MSGBOXMAXW - t * 2
                            fMain.lblMsgBox0.Height = sz0.Height
                            blnSplit = True
                        Else
                            fntSizeHeightDfl = fntSizeHeightDfl - 1
                            fMain.lblMsgBox0.Font = New Font(gstrFontUsed, fntSizeHeightDfl, FontStyle.Regular)
                            sz = graph.MeasureString(strTmpAll, fMain.lblMsgBox0.Font)
                        End If
                    End If
                Loop
                fMain.pnlMsgBox.Height = fMain.lblMsgBox.Height + fMain.lblMsgBox0.Height
                fMain.lblMsgBox0.Visible = True
            Else
                fMain.pnlMsgBox.Height = fMain.lblMsgBox.Height + 2
            End If
            fMain.pnlMsgBox.Width = fMain.lblMsgBox0.Width + t * 2
            If fMain.pnlMsgBox.Width < GLAY_MSGBOXMINW Then
                fMain.pnlMsgBox.Width = GLAY_MSGBOXMINW
                fMain.lblMsgBox0.Width = GLAY_MSGBOXMINW - t * 2
            End If
            fMain.lblMsgBox.Width = fMain.lblMsgBox0.Width
            ' The body goes 52 pixels below the title top, which leaves space for the edit control
            ' placed at 10 + title height + 10.
            fMain.lblMsgBox0.Top = GLAY_MSGBOX_TTITLE + fMain.lblMsgBox.Height
            uMsgBox.bmp = bmpMsgboxInfo
            fMain.pnlMsgBox.Left = (320 - fMain.pnlMsgBox.Width) / 2
            ' Height grows by the 50 pixel edit area plus 5 instead of an icon height, before the
            ' panel is centred in the same way as app_MsgBox.
            fMain.pnlMsgBox.Height = fMain.pnlMsgBox.Height + GLAY_INPUTBOX_SPACELOGO + 5
            fMain.pnlMsgBox.Top = (GLAY_BTNY - fMain.pnlMsgBox.Height) / 2
            If (fMain.pnlMsgBox.Top <= 0) Then fMain.pnlMsgBox.Top = 1
            fMain.pnlMsgBox.Width = 320
            fMain.pnlMsgBox.Left = 0
            uMsgBox.type = MSGBOXTYP.INPUT

            'Add textbox
            If IsNothing(txtMobInput) Then txtMobInput = New clsEditMobile(-1)
            ' A maxlen of 0 or less falls back to 18 characters.
            maxlen = IIf(maxlen > 0, maxlen, 18)
            txtMobInput.Mobile = True
            txtMobInput.Crypted = IIf(pwd, True, False)
            If quale = INPUTBOXTYP.ALFANUMERIC Then
                txtMobInput.Numeric = False
            Else
                txtMobInput.Numeric = True
            End If
            txtMobInput.NoEditabled = False
            txtMobInput.TabStop = True
            txtMobInput.MaxLen = maxlen
            txtMobInput.CharMask = strmask
            txtMobInput.Overwrite = True 'False sovrascrittura
            If gauIni(INI.ALARM_BEEP).Val = "1" Then txtMobInput.IntervalDeleteChar = 500


            txtMobInput.BackColor = gColBackButton
            txtMobInput.ForeColor = gColForeColor
            txtMobInput.Font = New Font(gstrFontUsed, 11, FontStyle.Bold)
            ' Width is made for maxlen capital W's, the widest glyph, plus 10 pixels. If that
            ' exceeds the panel width (320), the box takes 80 percent of it: 320 - 64 = 256.
            sztxt = gGra.MeasureString(New String("W", maxlen), txtMobInput.Font)
            j = IIf(sztxt.Width + 10 > fMain.pnlMsgBox.Width, fMain.pnlMsgBox.Width - fMain.pnlMsgBox.Width * 0.2, sztxt.Width + 10)
            txtMobInput.Size = New Size(j, sztxt.Height + 5)
            ' Centred horizontally, 10 pixels below the title.
            txtMobInput.Location = New Point((fMain.pnlMsgBox.Width - txtMobInput.Width) / 2, 10 + fMain.lblMsgBox.Height + 10)
            txtMobInput.Frame = True
            txtMobInput.Frame3D = False
            txtMobInput.FrameColor = gColBackButton
            txtMobInput.FrameWidth = 1
            txtMobInput.Text = ""
            fMain.pnlMsgBox.Controls.Add(txtMobInput)

            'set against riquadro
            fMain.picTop.Top = 36
            fMain.picTop.Height = fMain.pnlMsgBox.Top - fMain.picTop.Top
            fMain.picBottom.Top = fMain.pnlMsgBox.Top + fMain.pnlMsgBox.Height
            If gPag = PAG.STBY Then
                fMain.picBottom.Height = 240 - fMain.picBottom.Top
            Else
                fMain.picBottom.Height = 240 - fMain.picBottom.Top - 28
            End If
            fMain.pnlMsgBox.BringToFront()
            fMain.pnlMsgBox.Visible = True
            fMain.pnlMsgBox.BringToFront()
            fMain.picTop.BringToFront()
            fMain.picTop.Visible = True
            fMain.picTop.BringToFront()
            fMain.picBottom.BringToFront()
            fMain.picBottom.Visible = True
            fMain.picBottom.BringToFront()

            'focus txt
            ctlFocusInputBox = Nothing
            For Each objctlfocus In fMain.Controls
                If objctlfocus.Focused Then
                    If TypeOf objctlfocus Is clsEditMobile Then
                        ctlFocusInputBox = objctlfocus
                        If fMain.picLogo.Visible Then fMain.picLogo.Focus()
                        Application.DoEvents()
                        Exit For
                    End If
                End If
            Next
        End If
        If Not come Then
            'focus txt
            If Not IsNothing(ctlFocusInputBox) Then
                If TypeOf ctlFocusInputBox Is clsEditMobile Then
                    ctlFocusInputBox.Focus()
                End If
            End If
        Else
            txtMobInput.Focus()
        End If
        gblnInputBoxView = come

    End Sub

    ''' <summary>
    ''' Lays out entry id as an unframed LBLM label from glblm, whatever values tipo and the frame
    ''' arguments carry. An empty size falls back to 153 x 24. With blnMapVertical the entry id
    ''' itself is used as the BTNVERMAP slot, so id must be 0..8. Otherwise idMapHorizontal is
    ''' recorded unless it is BTNHORMAP.last.
    ''' </summary>
    Public Sub app_LayoutAndSetCtl(ByVal id As Integer, ByVal tipo As CTLLAYOUTTYPE, ByVal pt As Point, ByVal sz As Size,
                                   ByVal clf As Color, ByVal clb As Color, ByVal frame3D As Boolean, ByVal frame As Boolean,
                                   ByVal framecol As Color, ByVal ah As StringAlignment, ByVal av As StringAlignment, Optional ByVal intSizeFont As Integer = 14,
                                   Optional ByVal blnMapVertical As Boolean = False, Optional ByVal idMapHorizontal As BTNHORMAP = BTNHORMAP.last)

        Dim idctl As Integer

        'Label as message box in v applayout

        gCtl.Ctl(id).evnSet = False
        If sz.IsEmpty Then
            sz.Width = LAY_CTLDW
            sz.Height = GLAY_CTLH
        End If

        gCtl.Ctl(id).Tag = id
        gCtl.Ctl(id).typ = CTLTYP.LBLM
        If blnMapVertical Then
            idctl = app_AddCtl(id, -1, id)
        Else
            If idMapHorizontal <> BTNHORMAP.last Then
                idctl = app_AddCtl(id, idMapHorizontal, -1)
            Else
                idctl = app_AddCtl(id, -1, -1)
            End If
        End If

        ' The label's Tag is the entry id, which app_TogliControlli and app_ControlliVisibili
        ' later read back to find this entry.
        glblm(idctl).Tag = gCtl.Ctl(id).Tag
        glblm(idctl).Text = gCtl.Ctl(id).Text
        glblm(idctl).Location = pt
        glblm(idctl).Size = sz
        glblm(idctl).Font = New Font(gstrFontUsed, intSizeFont, FontStyle.Bold)
        glblm(idctl).BackColor = clb
        glblm(idctl).ForeColor = clf
        glblm(idctl).Frame = False
        glblm(idctl).FrameColor = clb
        glblm(idctl).Frame3D = False
        glblm(idctl).TextAlignHor = ah
        glblm(idctl).TextAlignVer = av
        gCtl.Ctl(id).ctl = glblm(idctl)


    End Sub

    ''' <summary>
    ''' Lays out entry id as tipo. Each case sets Tag = id and the pool type, takes the next pool
    ''' index through app_AddCtl, copies the entry's Text, applies fixed font and colours, and
    ''' stores the control in gCtl.Ctl(id).ctl. w or h equal to -1 selects the type's default size.
    ''' The caller must set gCtl.Ctl(id).Text first. The pool index is returned; it is 0 if tipo
    ''' matches no case.
    ''' </summary>
    Public Function app_LayoutAndSetCtl(ByVal id As Integer, ByVal tipo As CTLLAYOUTTYPE, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0,
                                        Optional ByVal w As Integer = -1, Optional ByVal h As Integer = -1,
                                        Optional ByVal btnmap As BTNHORMAP = BTNHORMAP.last,
                                        Optional ByVal col As CODCOLOR = CODCOLOR.BLACK, Optional ByVal editmaxlen As Integer = -1,
                                        Optional ByVal strmask As String = "", Optional ByVal textAlign As ContentAlignment = ContentAlignment.TopRight) As Integer

        Dim idctl As Integer
        Dim tmp As Single
        Dim pt As Point
        Dim sz As Size
        Dim colT As Color



        ' Only the two button layouts set this back to True, after attaching app_BtnClick.
        gCtl.Ctl(id).evnSet = False

        Select Case tipo

            'Label field single 2 row x left and right window style
            Case CTLLAYOUTTYPE.DES
                ' DES defaults to 153 x 24. On the ESI page the label is moved 2 pixels down and
                ' made 3 pixels shorter.
                If w = -1 Then w = LAY_CTLDW
                If h = -1 Then h = GLAY_CTLDH
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                idctl = app_AddCtl(id)
                glbl(idctl).Tag = gCtl.Ctl(id).Tag
                glbl(idctl).Text = gCtl.Ctl(id).Text
                glbl(idctl).Location = New Point(x, y)
                glbl(idctl).Size = New Size(w, h)
                If gPag = PAG.ESI Then
                    glbl(idctl).Font = New Font(gstrFontUsed, 11, FontStyle.Regular)
                    glbl(idctl).Location = New Point(x, y + 2)
                    glbl(idctl).Size = New Size(w, h - 3)
                Else
                    glbl(idctl).Font = New Font(gstrFontUsed, 11, FontStyle.Regular)
                End If
                glbl(idctl).BackColor = gColBackground
                glbl(idctl).ForeColor = gColForeColor
                glbl(idctl).TextAlign = textAlign
                gCtl.Ctl(id).ctl = glbl(idctl)

                'Label field single 1 row x left and right window style
            Case CTLLAYOUTTYPE.VAL

                ' VAL defaults to 91 x 24 at 16 points bold, in the value colours.
                If w = -1 Then w = LAY_CTLW
                If h = -1 Then h = GLAY_CTLDH
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                idctl = app_AddCtl(id)
                glbl(idctl).Tag = gCtl.Ctl(id).Tag
                glbl(idctl).Text = gCtl.Ctl(id).Text
                glbl(idctl).Location = New Point(x, y)
                glbl(idctl).Size = New Size(w, h)
                glbl(idctl).Font = New Font(gstrFontUsed, 16, FontStyle.Bold)
                glbl(idctl).BackColor = gColBackValuesUdm
                glbl(idctl).ForeColor = gColForeValuesUdm
                glbl(idctl).TextAlign = textAlign
                gCtl.Ctl(id).ctl = glbl(idctl)

                'Label dimension 1 row fixed x lef window style
            Case CTLLAYOUTTYPE.UDM

                ' UDM defaults to 35 x 16 at 10 points, always centred whatever textAlign says.
                If w = -1 Then w = LAY_CTLUW
                If h = -1 Then h = GLAY_CTLUH
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                idctl = app_AddCtl(id)
                glbl(idctl).Tag = gCtl.Ctl(id).Tag
                glbl(idctl).Text = gCtl.Ctl(id).Text
                glbl(idctl).Location = New Point(x, y)
                glbl(idctl).Size = New Size(w, h)
                glbl(idctl).Font = New Font(gstrFontUsed, 10, FontStyle.Regular)
                glbl(idctl).BackColor = gColBackValuesUdm
                glbl(idctl).ForeColor = gColForeValuesUdm
                glbl(idctl).TextAlign = ContentAlignment.TopCenter
                gCtl.Ctl(id).ctl = glbl(idctl)

            ' TXT defaults to 80 x 20 and a maximum length of 24. It is drawn 2 pixels lower and 2
            ' pixels taller than asked. idctlbase records the gtxt index so the entry can later be
            ' mapped back to its edit control.
            Case CTLLAYOUTTYPE.TXT

                ' - txt box sort 3
                If w = -1 Then w = 80
                If h = -1 Then h = 20
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.TXT
                idctl = app_AddCtl(id)
                gtxt(idctl).Tag = gCtl.Ctl(id).Tag
                gtxt(idctl).Mobile = True
                gtxt(idctl).Crypted = False
                gtxt(idctl).Numeric = False
                gtxt(idctl).NoEditabled = False
                gtxt(idctl).TabStop = True
                If editmaxlen > -1 Then
                    gtxt(idctl).MaxLen = editmaxlen
                Else
                    gtxt(idctl).MaxLen = 24
                End If
                gtxt(idctl).CharMask = strmask
                gtxt(idctl).Overwrite = True 'False sovrascrittura
                If gauIni(INI.ALARM_BEEP).Val = "1" Then gtxt(idctl).IntervalDeleteChar = 500
                gtxt(idctl).BackColor = Color.CornflowerBlue
                gtxt(idctl).Font = New Font(gstrFontUsed, 12, FontStyle.Bold)
                gtxt(idctl).ForeColor = gColBackground
                gtxt(idctl).Location = New Point(x, y + 2)
                gtxt(idctl).Size = New Size(w, h + 2)
                gtxt(idctl).Frame = True
                gtxt(idctl).Frame3D = False
                gtxt(idctl).FrameColor = gColForeColor
                gtxt(idctl).FrameWidth = 1 'idem per size font 12/14
                gtxt(idctl).Text = gCtl.Ctl(id).Text
                gCtl.Ctl(id).idctlbase = idctl
                gCtl.Ctl(id).ctl = gtxt(idctl)
                'messge label

            Case CTLLAYOUTTYPE.INPUTUSER, CTLLAYOUTTYPE.INPUTBARCODEREADER, CTLLAYOUTTYPE.INPUTIME

                ' - txt box sort 3
                If w = -1 Then w = 80
                If h = -1 Then h = 20
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.TXT
                idctl = app_AddCtl(id)
                gtxt(idctl).Tag = gCtl.Ctl(id).Tag
                ' Only INPUTUSER sets Mobile; the barcode and time inputs are otherwise the same
                ' edit box, at 11 points instead of the 12 used by TXT.
                If tipo = CTLLAYOUTTYPE.INPUTUSER Then
                    gtxt(idctl).Mobile = True
                Else
                    gtxt(idctl).Mobile = False
                End If
                gtxt(idctl).Crypted = False
                gtxt(idctl).Numeric = False
                gtxt(idctl).NoEditabled = False
                gtxt(idctl).TabStop = True
                If editmaxlen > -1 Then
                    gtxt(idctl).MaxLen = editmaxlen
                Else
                    gtxt(idctl).MaxLen = 24
                End If
                gtxt(idctl).CharMask = strmask
                gtxt(idctl).Overwrite = True 'False sovrascrittura
                If gauIni(INI.ALARM_BEEP).Val = "1" Then gtxt(idctl).IntervalDeleteChar = 500
                gtxt(idctl).BackColor = Color.CornflowerBlue
                gtxt(idctl).Font = New Font(gstrFontUsed, 11, FontStyle.Bold)
                gtxt(idctl).ForeColor = gColBackground
                gtxt(idctl).Location = New Point(x, y + 2)
                gtxt(idctl).Size = New Size(w, h + 2)
                gtxt(idctl).Frame = True
                gtxt(idctl).Frame3D = False
                gtxt(idctl).FrameColor = gColForeColor
                gtxt(idctl).FrameWidth = 1 'idem per size font 12/14
                gtxt(idctl).Text = gCtl.Ctl(id).Text
                gCtl.Ctl(id).idctlbase = idctl
                gCtl.Ctl(id).ctl = gtxt(idctl)
                'messge label

            Case CTLLAYOUTTYPE.MSG
                ' MSG defaults to a centred 300 x 24 line at 12 points bold, in the value
                ' foreground colour.
                If w = -1 Then w = 300
                If h = -1 Then h = 24
                colT = Color.Black
                Select Case col
                    Case CODCOLOR.BLACK
                    Case CODCOLOR.BLUE
                        colT = gColForeMenu
                End Select
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                idctl = app_AddCtl(id)
                glbl(idctl).Tag = gCtl.Ctl(id).Tag
                glbl(idctl).Text = gCtl.Ctl(id).Text
                glbl(idctl).Location = New Point(x, y)
                glbl(idctl).Size = New Size(w, h)
                glbl(idctl).Font = New Font(gstrFontUsed, 12, FontStyle.Bold)
                glbl(idctl).BackColor = gColBackground
                glbl(idctl).ForeColor = gColForeValuesUdm
                glbl(idctl).TextAlign = ContentAlignment.TopCenter
                gCtl.Ctl(id).ctl = glbl(idctl)

            ' TITLE defaults to 300 x 24 at 14 points bold, centred, in the main foreground
            ' colour.
            Case CTLLAYOUTTYPE.TITLE
                If w = -1 Then w = 300
                If h = -1 Then h = 24
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                idctl = app_AddCtl(id)
                glbl(idctl).Tag = gCtl.Ctl(id).Tag
                glbl(idctl).Text = gCtl.Ctl(id).Text
                glbl(idctl).Location = New Point(x, y)
                glbl(idctl).Size = New Size(w, h)
                glbl(idctl).Font = New Font(gstrFontUsed, 14, FontStyle.Bold)
                glbl(idctl).BackColor = gColBackground
                glbl(idctl).ForeColor = gColForeColor
                glbl(idctl).TextAlign = ContentAlignment.TopCenter
                gCtl.Ctl(id).ctl = glbl(idctl)

            ' BTNH ignores the passed x and y for the mapped slots: OK, H1, H2 and ESC use their
            ' fixed x positions (H0 keeps the caller's x), and every button sits on row 217 with a
            ' fixed 61 x 23 size. btnmap is also written into MapidBtnHor, so it must be one of
            ' ESC..H2.
            Case CTLLAYOUTTYPE.BTNH

                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.BTN
                idctl = app_AddCtl(id, btnmap)
                Select Case btnmap
                    Case BTNHORMAP.OK
                        x = GLAY_BTNOKX
                    Case BTNHORMAP.H1
                        x = GLAY_BTNH1
                    Case BTNHORMAP.H2
                        x = GLAY_BTNH2
                    Case BTNHORMAP.ESC
                        x = GLAY_BTNESCX
                End Select
                gbtn(idctl).Visible = True
                gbtn(idctl).Tag = gCtl.Ctl(id).Tag
                gbtn(idctl).Text = gCtl.Ctl(id).Text
                gbtn(idctl).TabIndex = id
                gbtn(idctl).Location = New Point(x, GLAY_BTNY)
                gbtn(idctl).Size = New Size(GLAY_BTNW, GLAY_BTNH)
                gbtn(idctl).ForeColor = gColForeColor
                gbtn(idctl).BackColor = gColBackButton
                gbtn(idctl).BackColor = gColBackButton
                gbtn(idctl).TextAlignHor = StringAlignment.Center
                gbtn(idctl).TextAlignVer = StringAlignment.Center
                ' Text with "=" after its first character, for example "F1=Start", drops to 10
                ' points so the longer label fits; all other button text uses 14 points.
                gbtn(idctl).Font = New Font(gstrFontUsed, IIf(gCtl.Ctl(id).Text.IndexOf("="c) > 0, 10, 14), FontStyle.Regular)
                ' Attached here and detached by app_TogliControlli through idctlbase and evnSet,
                ' so a pooled button never carries two handlers onto the next page.
                AddHandler gbtn(idctl).Click, AddressOf app_BtnClick

                gCtl.Ctl(id).evnSet = True
                gCtl.Ctl(id).idctlbase = idctl
                gCtl.Ctl(id).ctl = gbtn(idctl)

            Case CTLLAYOUTTYPE.BTNV

                ' For BTNV, editmaxlen is reused as the font size in points, defaulting to 10. The
                ' entry id is the BTNVERMAP slot, so id must be 0..8.
                tmp = 10.0
                If editmaxlen > 0 Then tmp = editmaxlen

                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.BTN
                idctl = app_AddCtl(id, -1, id)
                gbtn(idctl).Visible = True
                gbtn(idctl).Tag = gCtl.Ctl(id).Tag
                gbtn(idctl).Text = gCtl.Ctl(id).Text
                gbtn(idctl).TabIndex = id
                gbtn(idctl).Location = New Point(x, y)
                gbtn(idctl).Size = New Size(w, h)
                gbtn(idctl).Font = New Font(gstrFontUsed, tmp, FontStyle.Bold)
                gbtn(idctl).BackColor = gColBackButton
                gbtn(idctl).ForeColor = gColForeColor
                gbtn(idctl).TextAlignHor = StringAlignment.Center
                gbtn(idctl).TextAlignVer = StringAlignment.Center
                AddHandler gbtn(idctl).Click, AddressOf app_BtnClick
                gCtl.Ctl(id).evnSet = True
                gCtl.Ctl(id).idctlbase = idctl
                gCtl.Ctl(id).ctl = gbtn(idctl)


            Case CTLLAYOUTTYPE.BTNVPIC

                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.PIC
                idctl = app_AddCtl(id)
                gpic(idctl).Tag = gCtl.Ctl(id).Tag
                gpic(idctl).Location = New Point(x, y)
                gpic(idctl).Size = New Size(w, h)

                ' The image is chosen by pool index, not by id: the n-th picture laid out on a
                ' page shows m(n+1).gif. The MINI variant below stretches the image to the control
                ' size.
                gpic(idctl).Image = bmpKeyNum(idctl)
                gpic(idctl).SizeMode = PictureBoxSizeMode.Normal
                gpic(idctl).Transparent = False
                gCtl.Ctl(id).ctl = gpic(idctl)

            Case CTLLAYOUTTYPE.BTNVPICMINI

                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.PIC
                idctl = app_AddCtl(id)
                gpic(idctl).Tag = gCtl.Ctl(id).Tag
                gpic(idctl).Location = New Point(x, y)
                gpic(idctl).Size = New Size(w, h)
                gpic(idctl).SizeMode = PictureBoxSizeMode.StretchImage
                gpic(idctl).Image = bmpKeyNum(idctl)
                gpic(idctl).Transparent = False
                gCtl.Ctl(id).ctl = gpic(idctl)

            Case CTLLAYOUTTYPE.LBLMINI
                'dimension 1 row unit y up value
                If w = -1 Then w = 86
                If h = -1 Then h = 30
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                idctl = app_AddCtl(id)
                glbl(idctl).Tag = gCtl.Ctl(id).Tag
                glbl(idctl).Text = gCtl.Ctl(id).Text
                glbl(idctl).Location = New Point(x, y)
                glbl(idctl).BackColor = gColBackValuesUdm
                glbl(idctl).ForeColor = gColForeValuesUdm
                glbl(idctl).Size = New Size(w, h)
                glbl(idctl).Font = New Font(gstrFontUsed, 9, FontStyle.Bold Or FontStyle.Italic)
                glbl(idctl).TextAlign = ContentAlignment.TopCenter
                gCtl.Ctl(id).ctl = glbl(idctl)

            Case CTLLAYOUTTYPE.DESMINI

                ' DESMINI's default width is the value of GLAY_MSGBOXTOP, 110 pixels, and its
                ' default height is 16.
                If w = -1 Then w = GLAY_MSGBOXTOP
                If h = -1 Then h = GLAY_CTLUH
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                idctl = app_AddCtl(id)
                glbl(idctl).Tag = gCtl.Ctl(id).Tag
                glbl(idctl).Text = gCtl.Ctl(id).Text
                glbl(idctl).Location = New Point(x, y)
                glbl(idctl).BackColor = gColBackground
                glbl(idctl).ForeColor = gColForeColor
                glbl(idctl).Size = New Size(w, h)
                glbl(idctl).Font = New Font(gstrFontUsed, 10, FontStyle.Regular)
                glbl(idctl).TextAlign = ContentAlignment.TopCenter
                gCtl.Ctl(id).ctl = glbl(idctl)

            Case CTLLAYOUTTYPE.VALMINI

                'dimension 1 row value y down udm
                If w = -1 Then w = 60
                If h = -1 Then h = 18
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                idctl = app_AddCtl(id)
                glbl(idctl).Tag = gCtl.Ctl(id).Tag
                glbl(idctl).Text = gCtl.Ctl(id).Text
                glbl(idctl).Location = New Point(x, y)
                glbl(idctl).Size = New Size(w, h)
                glbl(idctl).Font = New Font(gstrFontUsed, 11, FontStyle.Bold)
                glbl(idctl).BackColor = gColBackValuesUdm
                glbl(idctl).ForeColor = gColForeValuesUdm
                glbl(idctl).TextAlign = ContentAlignment.TopRight
                gCtl.Ctl(id).ctl = glbl(idctl)

            Case CTLLAYOUTTYPE.UDMMINI
                'dimension 1 row fixed x up value
                If w = -1 Then w = 30
                If h = -1 Then h = 14
                gCtl.Ctl(id).Tag = id
                gCtl.Ctl(id).typ = CTLTYP.LBL
                idctl = app_AddCtl(id)
                glbl(idctl).Tag = gCtl.Ctl(id).Tag
                glbl(idctl).Text = gCtl.Ctl(id).Text
                glbl(idctl).Location = New Point(x, y)
                glbl(idctl).Size = New Size(w, h)
                glbl(idctl).Font = New Font(gstrFontUsed, 9, FontStyle.Regular)
                glbl(idctl).BackColor = gColBackValuesUdm
                glbl(idctl).ForeColor = gColForeValuesUdm
                glbl(idctl).TextAlign = ContentAlignment.TopCenter
                gCtl.Ctl(id).ctl = glbl(idctl)

        End Select

        Return idctl

    End Function

    ''' <summary>
    ''' Detaches every control of f whose Tag, read as an Integer, indexes gCtl.Ctl, removing button
    ''' Click handlers first. The pooled controls are only removed from the form, not disposed, so
    ''' later pages can reuse them. Focus is first parked on picLogo so no control being removed
    ''' keeps focus. Two garbage collections around WaitForPendingFinalizers then reclaim what the
    ''' page left behind.
    ''' </summary>
    Public Sub app_TogliControlli(ByVal f As Form, Optional ByVal blnFocus As Boolean = False)

        Dim id As Integer
        Dim ctl As Control
        Dim e As Exception

        f.SuspendLayout()
        fMain.picLogo.Focus()
        Try
            ' Mono's enumerator skips the control after each one removed (CE's goes on): a copy is walked.
            Dim actl(f.Controls.Count - 1) As Control
            f.Controls.CopyTo(actl, 0)
            For Each ctl In actl
                ' Tag is converted implicitly to Integer, which is how the Tag = id values set by
                ' app_LayoutAndSetCtl are read back.
                id = ctl.Tag
                If id > -1 AndAlso id < gCtl.Ctl.Length Then
                    ' Only buttons have evnSet True, so only their handler is removed; labels and
                    ' edit boxes need no cleanup before removal.
                    If gCtl.Ctl(id).evnSet Then
                        gCtl.Ctl(id).evnSet = False
                        Select Case gCtl.Ctl(id).typ
                            Case CTLTYP.LBL
                            Case CTLTYP.BTN
                                RemoveHandler gbtn(gCtl.Ctl(id).idctlbase).Click, AddressOf app_BtnClick
                            Case CTLTYP.TXT
                        End Select
                    End If
                    f.Controls.Remove(ctl)
                End If
            Next
            f.ResumeLayout(False)
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            Application.DoEvents()
            ' gblnDrawRemote is cleared both after a normal run and in Finally, so it is False
            ' once the method returns.
            gblnDrawRemote = False
        Catch ex As Exception
            e = ex
        Finally
            f.ResumeLayout(False)
            Application.DoEvents()
            gblnDrawRemote = False
        End Try

    End Sub

    ''' <summary>
    ''' Shows or hides every control of f whose Tag reads as 0 or more. With blnFuoriForm, controls
    ''' placed above the form (Top &lt; 0) are forced to -2 and left as they are.
    ''' </summary>
    Public Sub app_ControlliVisibili(ByVal f As Form, ByVal blnCome As Boolean, Optional ByVal blnFuoriForm As Boolean = False)

        'visibile
        Dim id As Integer
        Dim ctl As Control


        f.SuspendLayout()
        For Each ctl In f.Controls

            id = ctl.Tag
            If blnFuoriForm Then If ctl.Top < 0 Then id = -2
            If id > -1 Then
                ctl.Visible = blnCome
            End If

        Next

        f.ResumeLayout(False)


        Application.DoEvents()

    End Sub

    Public Sub app_PageSign(ByVal str As String)

    End Sub

    ''' <summary>
    ''' Draws the version at GXVERSION/GYVERSION: the INI entry at index 35 unless it is empty or
    ''' "-", otherwise gstrRelApp. FONDO draws the same text in the background colour to erase it,
    ''' so it only erases fully while that text is unchanged. Other modes draw nothing.
    ''' </summary>
    Public Sub app_PaintVersion(ByVal come As GMODEDRAW)

        Dim brv As Object
        Dim brb As Object

        brv = New SolidBrush(gColForeColor)
        brb = New SolidBrush(gColBackground)
        Select Case come
            Case GMODEDRAW.TESTO
                If (gauIni(35).Val <> "") And (gauIni(35).Val <> "-") Then
                    gGra.DrawString(gauIni(35).Val, gFnt, brv, GXVERSION, GYVERSION, sfnc)
                Else
                    gGra.DrawString(gstrRelApp, gFnt, brv, GXVERSION, GYVERSION, sfnc)
                End If
            Case GMODEDRAW.FONDO
                If (gauIni(35).Val <> "") And (gauIni(35).Val <> "-") Then
                    gGra.DrawString(gauIni(35).Val, gFnt, brb, GXVERSION, GYVERSION, sfnc)
                Else
                    gGra.DrawString(gstrRelApp, gFnt, brb, GXVERSION, GYVERSION, sfnc)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Date at GXDATA and time at GXORA, on the GYDATAORA line, from gstrData and gstrOra. FONDO
    ''' clears both, FONDOTESTO clears them and writes the current values, TESTO writes them.
    ''' </summary>
    Public Sub app_PaintDataOra(ByVal come As GMODEDRAW)

        Dim brv As Brush
        Dim brb As Brush
        Dim h As Integer

        If gGra Is Nothing Then Exit Sub
        brv = New SolidBrush(gColForeColor)
        brb = New SolidBrush(gColBackground)
        ' One text line height plus 1 pixel, used as the height of the bands cleared below.
        h = CInt(gGra.MeasureString("0", gFnt).Height) + 1

        If come = GMODEDRAW.FONDO Or come = GMODEDRAW.FONDOTESTO Then
            ' The date band runs from GXDATA to GXVERSION (5 to 131, 126 pixels wide) and the time
            ' band from GXORA to the right edge of the form, for example 250 to 320.
            gGra.FillRectangle(brb, GXDATA, GYDATAORA, GXVERSION - GXDATA, h)
            gGra.FillRectangle(brb, GXORA, GYDATAORA, fMain.ClientSize.Width - GXORA, h)
        End If
        If come = GMODEDRAW.TESTO Or come = GMODEDRAW.FONDOTESTO Then
            gGra.DrawString(gstrData, gFnt, brv, GXDATA, GYDATAORA, sfnc)
            gGra.DrawString(gstrOra, gFnt, brv, GXORA, GYDATAORA, sfnc)
        End If

    End Sub

    ''' <summary>
    ''' Separator pressure at x, y: the value text and its unit. udm is the unit as a DIMENSION
    ''' (the code of EVNT.UDMPRESSIONI, PRESSIONE_ENNEG or PRESSIONE_ENPOS); -1 keeps the unit shown
    ''' last, at first the pressure unit of the metric. FONDO clears the area and forgets the unit,
    ''' FONDOTESTO clears it and writes, FONDODISABLED does the same in gray, TESTO writes.
    ''' </summary>
    Public Sub app_PaintPressureSeparator(ByVal x As Integer, ByVal y As Integer, ByVal come As GMODEDRAW, Optional ByVal strVal As String = "", Optional ByVal udm As Integer = -1)

        ' Static so the unit persists between calls: a later call with udm = -1 redraws with the
        ' unit shown last.
        Static intUdm As Integer = -1
        Dim brv As Brush
        Dim brb As Brush
        Dim sz As SizeF

        If gGra Is Nothing Then Exit Sub
        If udm > -1 Then intUdm = udm
        If intUdm < 0 Then
            ' With no unit chosen yet, EN uses the positive-pressure unit and any other metric
            ' uses the plain pressure unit.
            intUdm = IIf(gidMetrica = GMETRICA.EN, DIMENSION.PRESSIONE_ENPOS, DIMENSION.PRESSIONE)
        End If
        brv = New SolidBrush(gColForeColor)
        brb = New SolidBrush(gColBackground)
        ' The cleared area is sized for "-000.00 inHg", the longest text expected here, so a
        ' shorter new value does not leave remnants of a longer old one.
        sz = gGra.MeasureString("-000.00 inHg", gFnt)
        If come = GMODEDRAW.FONDODISABLED Then brv = New SolidBrush(Color.Gray)

        If come = GMODEDRAW.FONDO Or come = GMODEDRAW.FONDOTESTO Or come = GMODEDRAW.FONDODISABLED Then
            gGra.FillRectangle(brb, x, y, CInt(sz.Width) + 2, CInt(sz.Height) + 1)
        End If
        If come = GMODEDRAW.TESTO Or come = GMODEDRAW.FONDOTESTO Or come = GMODEDRAW.FONDODISABLED Then
            gGra.DrawString(strVal & " " & app_GetsUdm(intUdm), gFnt, brv, x, y, sfnc)
        End If
        If come = GMODEDRAW.FONDO Then intUdm = -1

    End Sub

    ''' <summary>
    ''' Header of an ASAnetwork order: the title at GX_ASANETWORK_ORDER/GY_ASANETWORK, the order at
    ''' GY_ORDER and the plate at GX_TARGA/GY_TARGA. FONDO clears the header band.
    ''' </summary>
    Public Sub app_PaintAsanetService(ByVal come As GMODEDRAW, ByVal service As uAsanet.AsanetServiceRunning)

        Dim brv As Brush
        Dim brb As Brush
        Dim h As Integer

        If gGra Is Nothing Then Exit Sub
        brv = New SolidBrush(gColForeColor)
        brb = New SolidBrush(gColBackground)
        h = CInt(gGra.MeasureString("0", gFnt).Height) + 1

        If come = GMODEDRAW.FONDO Or come = GMODEDRAW.FONDOTESTO Then
            ' The band runs from GY_ASANETWORK to GY_ORDER + h; with h = 14 that is y 10 to 39, 29
            ' pixels high across the whole width.
            gGra.FillRectangle(brb, 0, GY_ASANETWORK, fMain.ClientSize.Width, GY_ORDER + h - GY_ASANETWORK)
        End If
        If come = GMODEDRAW.TESTO Or come = GMODEDRAW.FONDOTESTO Then
            gGra.DrawString("ASANETWORK", gFnt, brv, GX_ASANETWORK_ORDER, GY_ASANETWORK, sfnc)
            gGra.DrawString(service.ordine, gFnt, brv, GX_ASANETWORK_ORDER, GY_ORDER, sfnc)
            gGra.DrawString(service.targa, gFnt, brv, GX_TARGA, GY_TARGA, sfnc)
        End If

    End Sub

    ''' <summary>
    ''' Header of a job started by IXTEVIO: its logo (when loaded), the title at GY_IXTEVIO, the
    ''' procedure at GY_IXTEVIO_JOB and the plate at GX_TARGA/GY_IXTEVIO_TARGA. The texts start
    ''' right of the logo. FONDO hides the logo and clears the header band.
    ''' </summary>
    Public Sub app_PaintIXTEVIOService(ByVal come As GMODEDRAW)

        Dim brv As Brush
        Dim brb As Brush
        Dim h As Integer
        Dim x As Integer = GX_IXTEVIO_TASK

        If gGra Is Nothing Then Exit Sub
        brv = New SolidBrush(gColForeColor)
        brb = New SolidBrush(gColBackground)
        h = CInt(gGra.MeasureString("0", gFnt).Height) + 1
        ' With a logo loaded, the texts start GX_IXTEVIO_TASK pixels to the right of the logo
        ' picture box instead of at the left margin.
        If Not IsNothing(gBmpIXTEVIOLogo) Then x = fMain.picLogoIXTEVIO.Right + GX_IXTEVIO_TASK

        If come = GMODEDRAW.FONDO Or come = GMODEDRAW.FONDOTESTO Then
            gGra.FillRectangle(brb, 0, GY_IXTEVIO, fMain.ClientSize.Width, GY_IXTEVIO_JOB + h - GY_IXTEVIO)
        End If
        ' FONDO hides the logo picture; TESTO and FONDOTESTO show it only when a logo bitmap is
        ' loaded.
        If come = GMODEDRAW.FONDO Then fMain.picLogoIXTEVIO.Visible = False
        If come = GMODEDRAW.TESTO Or come = GMODEDRAW.FONDOTESTO Then
            fMain.picLogoIXTEVIO.Visible = Not IsNothing(gBmpIXTEVIOLogo)
            gGra.DrawString("IXTEVIO", gFnt, brv, x, GY_IXTEVIO, sfnc)
            gGra.DrawString(gstrTitleProcedure, gFnt, brv, x, GY_IXTEVIO_JOB, sfnc)
            gGra.DrawString(IXTEVIORunningService.targa, gFnt, brv, GX_TARGA, GY_IXTEVIO_TARGA, sfnc)
        End If

    End Sub

#Region "Header"

    ' Windows CE API declarations:
    <DllImportAttribute("coredll.dll", EntryPoint:="SipGetInfo")>
    Public Function SipGetInfo(ByVal sipInfo As SIPINFO) As Boolean

    End Function
    ''' <summary>
    ''' Native imports with empty bodies: the runtime calls the coredll exports of the same name.
    ''' app_SipMobile uses SipGetInfo, SipSetInfo and SipShowIM to place and show the native input
    ''' panel; BitBlt, GetDC and ReleaseDC serve the screen captures.
    ''' </summary>
    <DllImportAttribute("coredll.dll", EntryPoint:="SipSetInfo")>
    Public Function SipSetInfo(ByVal sipInfo As SIPINFO) As Boolean

    End Function
    <DllImportAttribute("coredll.dll", EntryPoint:="SipStatus")>
    Public Function SipStatus() As Integer

    End Function
    <DllImportAttribute("coredll.dll", EntryPoint:="SipShowIM")>
    Public Function SipShowIM(ByVal Flag As Integer) As Boolean

    End Function
    <DllImportAttribute("coredll.dll", EntryPoint:="BitBlt")>
    Public Function BitBlt(ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Boolean

    End Function
    <DllImportAttribute("coredll.dll", EntryPoint:="GetDC")>
    Public Function GetDC(ByVal hWnd As IntPtr) As IntPtr

    End Function
    <DllImportAttribute("coredll.dll", EntryPoint:="ReleaseDC")>
    Public Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer

    End Function


#End Region

#Region "Module Level Constant Data"
    Public gblnOpenAllKeys As Boolean = False
    Public gblnScreenCapture As Boolean = False
    ''' <summary>
    ''' app_CreateCtls compares gColBackButton with this colour to decide whether the key bitmaps
    ''' get recoloured.
    ''' </summary>
    Public gcolApplication As Color = Color.PaleGreen
    ''' <summary>
    ''' Key face and key background colours sampled from m1.gif by app_CreateCtls.
    ''' </summary>
    Public gcolBmpButton As Color
    Public gcolBmpBackButton As Color
#End Region

    ''' <summary>
    ''' Native alpha blend used by DrawAlpha; the BlendFunction structure is passed by value as its
    ''' last argument.
    ''' </summary>
    Public Declare Function AlphaBlendCE Lib "Coredll.dll" Alias "AlphaBlend" (ByVal hdcDest As System.IntPtr, ByVal xDest As Int32, ByVal yDest As Int32, ByVal cxDest As Int32, ByVal cyDest As Int32, ByVal hdcSrc As System.IntPtr, ByVal xSrc As Int32, ByVal ySrc As Int32, ByVal cxSrc As Int32, ByVal cySrc As Int32, ByVal blendFunction As BlendFunction) As Int32

    ''' <summary>
    ''' Start values equal to NFR_LOGODEFAULT and NFR_LOGODEFAULT_PRINTER; being variables, they can
    ''' be pointed at another logo at run time.
    ''' </summary>
    Public gstrNfBitmapLogo As String = "\NANDFlash\ac\Vallalin.gif"
    Public gstrNfBitmapPrinterLogo As String = "\NANDFlash\ac\Vallalin.bmp"


#Region "Module Level Form Data"

    'btn
    Public gbtn(15) As clsLblMobile
    'picture
    Public gpic(8) As clsPicMobile
    'label
    Public glbl(20) As Label
    'Edit
    Public gtxt(10) As clsEditMobile
    'Label 
    Public glblm(10) As clsLblMobile

#End Region

#Region "Object Property Definition"


#End Region

    ''' <summary>
    ''' NoClip lets header text drawn by the painters extend past its layout point without being cut
    ''' off.
    ''' </summary>
    Private sfnc As New StringFormat(StringFormatFlags.NoClip)
    Private fmtSeparator As New StringFormat
    Private fntSepDesc As New Font(gstrFontUsed, 11.0F, FontStyle.Bold)
    Private fntSepVal As New Font(gstrFontUsed, 12.0F, FontStyle.Bold)
    Private fntSepUdm As New Font(gstrFontUsed, 9.0F, FontStyle.Bold)
    Public gsngPressureSeparatorPrec As Single = -9999
    Public intXseparatore As Single = 107

#Region "Wireless"

    Public Sub app_CheckWireless()

        'check connessione
        Dim intConCode As Integer
        Dim intAuthCode As Integer
        Dim intPrivCode As Integer
        'signal power, then bars level
        Dim intWifiLevel As Integer
        Dim strCryptedMethod As String
        Dim strCryptedAuth As String
        Dim res As Integer
        Static lngNow As Long = 0
        Static lngNowNext As Long = 0
        'last bars level painted
        Static intBarLevel As Integer = 0
        'per paint sleep if wireless error card
        Static intBarSleep As Integer = 0

        If Not gblnWIFIDllPresent Then Exit Sub

        'refresh period
        lngNowNext = Now.Ticks / 10000
        If (lngNowNext >= lngNow) Or (lngNow = -1) Then
            'reset timer
            lngNow = lngNowNext + 3 * 1000

            WiFi_GetConnectedSSID()
            If gblnWFIsConnected Then 'isSSID connected ext do lnc
                If gstrWifiTcpIp = "0.0.0.0" Then
                    WF_Callback(7, 0, "")
                    WF_GetInfoTcpIp()
                    If Not IsNothing(gaudtTCPInfo) Then
                        For i As Integer = 0 To gaudtTCPInfo.Length - 1
                            If gstrWFCardName = gaudtTCPInfo(i).strName Then
                                gstrWifiTcpIp = gaudtTCPInfo(i).strIP
                                gstrWiFiMacAddress = gaudtTCPInfo(i).strMacAddress
                            End If
                        Next
                    End If
                End If
                'select gstrWFSSIDConnected
                res = WF_GetSSIDInfo(gstrWFSSIDConnected, intWifiLevel, intAuthCode, intPrivCode)
                If res = 0 Then
                    strCryptedMethod = gastrWFAuthenticationMode(intAuthCode)
                    strCryptedAuth = gastrWFPrivacyMode(intPrivCode)

                    'set bar
                    intWifiLevel = -1 * intWifiLevel
                    If intWifiLevel >= 100 Then
                        intWifiLevel = 0
                    Else
                        intWifiLevel = 100 - intWifiLevel
                        If intWifiLevel >= 45 Then
                            intWifiLevel = 4
                        ElseIf intWifiLevel >= 40 Then
                            intWifiLevel = 3
                        ElseIf intWifiLevel >= 30 Then
                            intWifiLevel = 2
                        Else
                            intWifiLevel = 1
                        End If
                        intBarLevel = intWifiLevel
                    End If

                    'errore quando non aggiornato se resters errore flikering
                    If intWifiLevel = 0 Then
                        intBarSleep = intBarSleep + 1
                        intWifiLevel = intBarLevel
                        If intBarSleep > 5 Then
                            intBarSleep = 0
                            intWifiLevel = 0
                        End If
                    End If

                    app_PaintWireless(GXWIRELESS, GYWIRELESS, intWifiLevel)

                End If
                'disconnected
            Else 'not is connected
                app_PaintWireless(GXWIRELESS, GYWIRELESS, -1)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Draws a 1 x 13 mast, a small triangle on top of it and five bars of growing height. quanti =
    ''' n fills bars 0..n with the white brush and the rest with the background, so 4 lights all
    ''' five bars; -1 paints everything in the background colour, erasing the icon.
    ''' </summary>
    Public Sub app_PaintWireless(ByVal intLeft As Integer, ByVal intTop As Integer, ByVal quanti As Integer)
        Dim bru1, bru2 As Brush
        Dim i As Integer
        Dim po(2) As Point
        Dim penBorder As Pen

        If quanti < 0 Then

            penBorder = New Pen(gColBackground)
            bru1 = gBruBack
            bru2 = gBruBack
        Else
            penBorder = New Pen(gColBackground)
            bru1 = gBruBack
            bru2 = gBruWhite
        End If
        gGra.FillRectangle(bru1, intLeft, intTop, 1, 13)

        'Paint triangle antena
        i = 0
        po(i).X = intLeft - 2 : po(i).Y = intTop
        i = i + 1
        po(i).X = intLeft + 0.5 + 2 : po(i).Y = intTop
        i = i + 1
        po(i).X = intLeft + 0.5 : po(i).Y = intTop + 4
        gGra.DrawPolygon(penBorder, po)
        gGra.FillPolygon(bru1, po)

        For i = 0 To 4
            ' Bar i is 3 pixels wide at x = intLeft + 2 + 4i and 2 + 3i pixels high, all bottoms
            ' aligned at intTop + 13: bar 0 spans y 11..13 from intTop, bar 4 is 14 pixels high
            ' and starts at intTop - 1.
            gGra.FillRectangle(IIf(i <= quanti, bru2, gBruBack), intLeft + 1 + ((i + 1) * 4) - 3, intTop + 13 - (2 + i * 3), 3, 2 + i * 3)
        Next

    End Sub


#End Region

#Region "Messsggio e dimensioni"

    ''' <summary>
    ''' EU returns the plain unit of quale. EN maps PRESSIONE to psi when isPositive and to inHg
    ''' otherwise, and passes other dimensions through. Any other metric returns an empty string.
    ''' </summary>
    Public Function app_GetPressureUdm(ByVal quale As DIMENSION, ByVal isPositive As Boolean) As String

        app_GetPressureUdm = ""
        Select Case gidMetrica
            Case GMETRICA.EU
                app_GetPressureUdm = app_GetsUdm(quale)
            Case GMETRICA.EN
                If quale = DIMENSION.PRESSIONE Then
                    If isPositive Then
                        app_GetPressureUdm = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                    Else
                        app_GetPressureUdm = app_GetsUdm(DIMENSION.PRESSIONE_ENNEG)
                    End If
                Else
                    app_GetPressureUdm = app_GetsUdm(quale)
                End If
        End Select

    End Function

    ''' <summary>
    ''' Returns "-" for a metric other than EU or EN and for any dimension not listed. In EN with
    ''' gblnSAE set, the weight dimensions fall back to the metric gram and kilogram strings.
    ''' </summary>
    Public Function app_GetsUdm(ByVal quale As DIMENSION) As String

        app_GetsUdm = "-"
        Select Case gidMetrica
            Case GMETRICA.EU
                Select Case quale
                    Case DIMENSION.PESO
                        app_GetsUdm = lng_Gets(IDS.gr)
                    Case DIMENSION.PESOK
                        app_GetsUdm = lng_Gets(IDS.kg)
                    Case DIMENSION.PESOK05
                        app_GetsUdm = lng_Gets(IDS.kg)
                    Case DIMENSION.CAPACITA
                        app_GetsUdm = lng_Gets(IDS.ml)
                    Case DIMENSION.TEMPERATURA
                        app_GetsUdm = lng_Gets(IDS.Gradi_C)
                    Case DIMENSION.PRESSIONE
                        app_GetsUdm = lng_Gets(IDS.Bar)
                    Case DIMENSION.PRESSIONE_VUOTO
                        app_GetsUdm = lng_Gets(IDS.mBar)
                    Case DIMENSION.PRESSIONE_ENNEG
                        app_GetsUdm = lng_Gets(IDS.Bar)
                    Case DIMENSION.PRESSIONE_ENPOS
                        app_GetsUdm = lng_Gets(IDS.Bar)
                    Case DIMENSION.PERCENTUALE
                        app_GetsUdm = "%"
                    Case DIMENSION.FREQUENZA
                        app_GetsUdm = lng_Gets(IDS.RPM)
                End Select
            Case GMETRICA.EN
                Select Case quale
                    Case DIMENSION.PESO
                        If gblnSAE Then
                            app_GetsUdm = lng_Gets(IDS.gr)
                        Else
                            app_GetsUdm = lng_Gets(IDS.oz)
                        End If
                    Case DIMENSION.PESOK
                        If gblnSAE Then
                            app_GetsUdm = lng_Gets(IDS.kg)
                        Else
                            app_GetsUdm = lng_Gets(IDS.lb)
                        End If
                    Case DIMENSION.PESOK05
                        If gblnSAE Then
                            app_GetsUdm = lng_Gets(IDS.kg)
                        Else
                            app_GetsUdm = lng_Gets(IDS.lb)
                        End If
                    Case DIMENSION.CAPACITA
                        app_GetsUdm = lng_Gets(IDS.oz)
                    Case DIMENSION.TEMPERATURA
                        app_GetsUdm = lng_Gets(IDS.Gradi_F)
                    Case DIMENSION.PRESSIONE '? PERCHè PSI SOLO 2 IDX
                        app_GetsUdm = lng_Gets(IDS.punct_ELLIPSIS)
                    Case DIMENSION.PRESSIONE_VUOTO
                        app_GetsUdm = "inHg"
                    Case DIMENSION.PRESSIONE_ENNEG
                        app_GetsUdm = "inHg"
                    Case DIMENSION.PRESSIONE_ENPOS
                        app_GetsUdm = "psi"
                    Case DIMENSION.PERCENTUALE
                        app_GetsUdm = "%"
                    Case DIMENSION.FREQUENZA
                        app_GetsUdm = lng_Gets(IDS.RPM)
                End Select
        End Select

    End Function

    ''' <summary>
    ''' Only da selects the direction, and a is not read: da = EU converts metric to imperial, da =
    ''' EN converts back. For example 10 kg gives 22.0458 lb, 100 g gives 3.527 oz and 25 degrees C
    ''' gives 77 degrees F. Capacity, pressure and percentage pass through unchanged, and any other
    ''' dimension returns 0.
    ''' </summary>
    Public Function app_ValConvert(ByVal sngval As Single, ByVal unita As DIMENSION, ByVal da As GMETRICA, ByVal a As GMETRICA) As Single

        Dim res As Single
        Dim temp As Single

        Select Case unita

            Case DIMENSION.PESOK
                Select Case da
                    Case GMETRICA.EU
                        temp = sngval
                        temp = temp * 2.20458
                        res = temp
                    Case GMETRICA.EN
                        temp = sngval
                        temp = temp / 2.20458
                        res = temp
                End Select

            Case DIMENSION.PESO
                Select Case da
                    Case GMETRICA.EU
                        temp = sngval
                        temp = temp * 0.03527
                        res = temp
                    Case GMETRICA.EN
                        temp = sngval
                        temp = temp / 0.03527
                        res = temp
                End Select


            Case DIMENSION.CAPACITA
                temp = sngval
                res = temp

            Case DIMENSION.PRESSIONE
                temp = sngval

                res = temp

            Case DIMENSION.TEMPERATURA
                Select Case da
                    Case GMETRICA.EU
                        temp = sngval
                        temp = temp * 1.8 + 32
                        res = temp
                    Case GMETRICA.EN
                        temp = sngval
                        temp = (temp - 32) / 1.8
                        res = temp
                End Select

            Case DIMENSION.PERCENTUALE
                temp = sngval
                res = temp

        End Select

        app_ValConvert = res

    End Function

    ''' <summary>
    ''' Formats a reading for display in the active metric. Weights can first have the tare of
    ''' idTara subtracted and are then clamped at 0. For EN pressures it also tracks the sign of
    ''' each gauge (idDimension) and raises evnt_AppLayout when the sign changes, so a subscriber
    ''' can switch between psi and inHg. Dimensions with no case return an empty string.
    ''' </summary>
    Public Function app_ValVideo(ByVal come As DIMENSION, ByVal sng As Single, Optional ByVal blnUsaTara As Boolean = False,
                                 Optional ByVal idTara As ADCVAL = -1, Optional ByVal idDimension As Integer = 0, Optional ByVal sngCorrection As Single = -1) As String

        Dim strVal As String
        Dim unita As GMETRICA
        Dim tmp As Integer
        Dim tmp1 As Single
        Dim blnEvent As Boolean
        Dim mod1000 As Long
        Dim txt As String

        strVal = ""

        'trasformo P5_VACUUM
        If idTara = ADCVAL.B5_OLIOIN2 Then idTara = ADCVAL.P3_BOMBOLA

        Select Case come

            Case DIMENSION.PESOK05

                If blnUsaTara Then

                    sng = sng - gauTare(idTara).sngTara

                    ' An optional positive correction is subtracted after the tare, and the result
                    ' is clamped at 0.
                    If sngCorrection > 0 Then sng = sng - sngCorrection

                    If sng < 0 Then sng = 0.0
                End If

                unita = gidMetrica
                ' With gblnSAE, weights stay metric even when the EN metric is active.
                If gblnSAE Then unita = GMETRICA.EU
                Select Case unita

                    Case GMETRICA.EU
                        'calcolo media

                        'arrotdonamento a +-0.01
                        mod1000 = sng * 1000
                        tmp = mod1000 Mod 10
                        txt = String.Format("{0:F3}", sng)
                        If (tmp >= 0) And tmp <= 3 Then
                            tmp = 0
                            strVal = txt.Remove(txt.Length - 1, 1) & tmp
                        End If
                        If (tmp >= 4) And tmp <= 6 Then
                            tmp = 5
                            strVal = txt.Remove(txt.Length - 1, 1) & tmp
                        End If
                        If (tmp >= 7) And tmp <= 9 Then
                            tmp = 0
                            strVal = String.Format("{0:F2}", sng) & tmp
                        End If

                    Case GMETRICA.EN
                        ' Converts kilograms to pounds, then applies the same rounding of the last
                        ' digit to 0 or 5.
                        sng = sng * 2.20458
                        mod1000 = sng * 1000
                        tmp = mod1000 Mod 10
                        txt = String.Format("{0:F3}", sng)
                        If (tmp >= 0) And tmp <= 3 Then
                            tmp = 0
                            strVal = txt.Remove(txt.Length - 1, 1) & tmp
                        End If
                        If (tmp >= 4) And tmp <= 6 Then
                            tmp = 5
                            strVal = txt.Remove(txt.Length - 1, 1) & tmp
                        End If
                        If (tmp >= 7) And tmp <= 9 Then
                            tmp = 0
                            strVal = String.Format("{0:F2}", sng) & tmp
                        End If

                End Select

            Case DIMENSION.PESOK
                If blnUsaTara Then
                    sng = sng - gauTare(idTara).sngTara
                    If sng < 0 Then sng = 0.0
                End If
                unita = gidMetrica
                If gblnSAE Then unita = GMETRICA.EU

                Select Case unita

                    Case GMETRICA.EU
                        strVal = String.Format("{0:F3}", sng)

                    Case GMETRICA.EN
                        sng = sng * 2.20458
                        strVal = String.Format("{0:F3}", sng)

                End Select


            Case DIMENSION.PESO, DIMENSION.CAPACITA
                If blnUsaTara Then
                    sng = sng - gauTare(idTara).sngTara
                    If sng < 0 Then sng = 0.0
                End If

                'omologazione
                unita = gidMetrica
                ' With gblnSAE a PESO value in grams is shown in kilograms with 3 decimals, for
                ' example 1500 gives "1.500". Capacity goes through app_Convert_GR_ML and is shown
                ' with no decimals, as are other metric weights.
                If gblnSAE And (come = DIMENSION.PESO) Then unita = GMETRICA.EU
                Select Case unita
                    Case GMETRICA.EU
                        If (come = DIMENSION.PESO) And gblnSAE Then
                            'PESO
                            strVal = String.Format("{0:F3}", sng / 1000)
                        Else
                            If come = DIMENSION.CAPACITA Then
                                strVal = String.Format("{0:F0}", app_Convert_GR_ML(sng, CONVERSION_MLGR.GR2ML))
                            Else
                                strVal = String.Format("{0:F0}", sng)
                            End If
                        End If

                    Case GMETRICA.EN
                        ' Grams to ounces, then the second decimal is rounded down to 0 or 5,
                        ' while digits 7..9 keep the plain two-decimal text. 100 g gives 3.52736
                        ' and "3.53", whose digit 3 gives "3.50"; 150 g gives "5.29", which stays
                        ' as it is.
                        sng = sng * 0.0352736
                        If sng < 0 Then sng = 0.0
                        txt = String.Format("{0:F2}", sng)
                        tmp = Right(txt, 1)
                        If (tmp >= 0) And tmp <= 3 Then
                            tmp = 0
                            strVal = txt.Remove(txt.Length - 1, 1) & tmp '0.0"
                        End If
                        If (tmp >= 4) And tmp <= 6 Then
                            tmp = 5
                            strVal = txt.Remove(txt.Length - 1, 1) & tmp '0.5"
                        End If
                        If (tmp >= 7) And tmp <= 9 Then
                            strVal = String.Format("{0:F2}", sng)
                        End If

                End Select

            Case DIMENSION.PRESSIONE, DIMENSION.PRESSIONE_VUOTO
                Select Case gidMetrica

                    Case GMETRICA.EU
                        ' EU shows pressure with 2 decimals and vacuum with 3.
                        If come = DIMENSION.PRESSIONE Then
                            strVal = String.Format("{0:F2}", sng)
                        Else
                            'come=DIMENSION.PRESSIONE_VUOTO 
                            strVal = String.Format("{0:F3}", sng)
                        End If


                    Case GMETRICA.EN
                        ' Positive values go from bar to psi (/0.068948) and zero or negative ones
                        ' from bar to inHg (/0.0339): 2 bar gives "29.01", -0.5 bar gives
                        ' "-14.75".
                        If sng > 0 Then
                            sng = sng / 0.068948
                        Else
                            sng = sng / 0.0339
                        End If
                        If come = DIMENSION.PRESSIONE Then
                            strVal = String.Format("{0:F2}", sng)
                        Else
                            'come = DIMENSION.PRESSIONE_VUOTO
                            strVal = String.Format("{0:F3}", sng)
                        End If

                        ' Static per-gauge sign classes, current and last reported, with 5 slots,
                        ' so idDimension must be 0..4.
                        Static auMtrcPressuPrec(4) As Integer
                        Static auMtrcPressu(4) As Integer

                        '4 <=0 neg
                        '5 >0 pos
                        blnEvent = False

                        'init event layout
                        If gblnStsLayEvent <> STSEVENT.none Then

                            If gblnStsLayEvent = STSEVENT.FIRTS Then
                                For tmp = 0 To 4
                                    auMtrcPressuPrec(tmp) = -1
                                    auMtrcPressu(tmp) = -1
                                Next
                                gblnStsLayEvent = STSEVENT.ACTIVATED
                            End If

                            If sng > 0 Then
                                auMtrcPressu(idDimension) = 5
                                blnEvent = True
                            Else
                                auMtrcPressu(idDimension) = 4
                                blnEvent = True
                            End If

                        End If
                        ' Raised only when a gauge changes class: gauge 2 moving from 1.2 to -0.1
                        ' goes from 5 to 4 and raises (UDMPRESSIONI, 4, 2); a further negative
                        ' reading raises nothing.
                        If blnEvent And (auMtrcPressu(idDimension) <> auMtrcPressuPrec(idDimension)) Then
                            RaiseEvent evnt_AppLayout(EVNT.UDMPRESSIONI, auMtrcPressu(idDimension), idDimension)
                            auMtrcPressuPrec(idDimension) = auMtrcPressu(idDimension)
                        End If

                End Select

            Case DIMENSION.TEMPERATURA
                Select Case gidMetrica

                    Case GMETRICA.EU
                        strVal = String.Format("{0:F1}", sng)

                    Case GMETRICA.EN
                        ' Celsius to Fahrenheit with one decimal: 20 gives "68.0".
                        sng = sng * 1.8 + 32
                        strVal = String.Format("{0:F1}", sng)

                End Select

            Case DIMENSION.PERCENTUALE
                Select Case gidMetrica
                    Case GMETRICA.EU
                        ' Percentages show no decimals in both metrics.
                        strVal = String.Format("{0:F0}", sng)

                    Case GMETRICA.EN
                        strVal = String.Format("{0:F0}", sng)

                End Select

        End Select

        Return strVal

    End Function

#End Region

#Region "Nand Flash operating"

#Region "Snapshot"

    ''' <summary>
    ''' Copies the pixels f shows on screen from its window DC into a bitmap, capped at 240 pixels
    ''' high, and saves it as strnf plus ".jpg". The DCs are released before the Graphics is
    ''' disposed, because GetHdc locks the Graphics until ReleaseHdc is called. The optional notice
    ''' shows strnf without the extension.
    ''' </summary>
    Public Sub app_CatturaForm(ByVal f As Form, ByVal strnf As String, Optional ByVal blnmsgbox As Boolean = False)

        ' Get the current default Desktop DC
        Dim destDC As IntPtr = GetDC(f.Handle)

        ' Create a Bitmap buffer (could also WriteToFrameBuffer with GXOpenDisplay/GXBeginDraw/GXEndDraw)
        Dim buffer As New Bitmap(f.Width, IIf(f.Height > 240, 240, f.Height))

        ' Create a copy DC from the drawing buffer Bitmap object
        Dim g As Graphics = Drawing.Graphics.FromImage(buffer)
        Dim hDC As IntPtr = g.GetHdc()

        ' Blit to the copy DC, in this case from the Desktop DC
        BitBlt(hDC, 0, 0, buffer.Width, buffer.Height, destDC, 0, 0, SRCCOPY)

        ' Release the Desktop DC and destroy the copy DC and Graphics object
        ReleaseDC(f.Handle, destDC)
        g.ReleaseHdc(hDC)
        g.Dispose()

        buffer.Save(strnf & ".jpg", ImageFormat.Jpeg)
        ' The active control is taken before the MessageBox so that focus can be returned to it
        ' afterwards.
        Dim ctlFocus As Control = f.ActiveControl
        If blnmsgbox Then MessageBox.Show("saved image: " & Chr(13) & Chr(10) & strnf)
        ' Mono leaves the keyboard with the closed box (CE gives it back to the form).
        If ctlFocus IsNot Nothing AndAlso ctlFocus.Visible Then ctlFocus.Focus() Else f.Focus()


    End Sub

    ''' <summary>
    ''' Captures from the desktop DC (window handle zero) instead of the form's window, so the area
    ''' from the screen origin at the form's size is saved, including anything drawn over it. The
    ''' file is written under the relative name immagine.jpg and a notice is shown.
    ''' </summary>
    Private Sub CatturaFormConTaskBar(ByVal f As Form)

        ' get the current default Desktop DC
        Dim destDC As IntPtr = GetDC(IntPtr.Zero)

        ' create a Bitmap buffer (could also WriteToFrameBuffer with GXOpenDisplay/GXBeginDraw/GXEndDraw)
        Dim buffer As New Bitmap(f.Width, f.Height)

        ' create a copy DC from the drawing buffer Bitmap object
        Dim g As Graphics = Drawing.Graphics.FromImage(buffer)
        Dim hDC As IntPtr = g.GetHdc()

        ' blit to the copy DC, in this case from the Desktop DC
        BitBlt(hDC, 0, 0, buffer.Width, buffer.Height, destDC, 0, 0, SRCCOPY)

        ' release the Desktop DC and destroy the copy DC and Graphics object
        ReleaseDC(IntPtr.Zero, destDC)
        g.ReleaseHdc(hDC)
        g.Dispose()

        ' save the drawing buffer Bitmap to a file
        Dim strnf As String
        strnf = "immagine.jpg"
        buffer.Save(strnf, ImageFormat.Jpeg)
        MessageBox.Show("Immagine salvata: " & strnf)

    End Sub

#End Region

#End Region

#Region "Converters"

    ''' <summary>
    ''' Both branches scale by 1.0, so the result equals sng whichever direction is passed.
    ''' </summary>
    Public Function app_Convert_GR_ML(ByVal sng As Single, ByVal come As CONVERSION_MLGR) As Single
        'trasforma grammi in litri o viceversa
        Dim res As Single

        If come = CONVERSION_MLGR.GR2ML Then
            res = sng * 1.0
        Else
            res = sng * 1.0
        End If

        Return res

    End Function

#End Region

#Region "sip device"

    ''' <summary>
    ''' The custom on-screen keyboard, created once on first use and then reused each time it is
    ''' shown.
    ''' </summary>
    Friend WithEvents sipMobile As clsSipMobile

    ''' <summary>
    ''' When gidLngg is LNGG.KO, the native input panel is moved next to ctlbuddy and shown. Any
    ''' other language uses the clsSipMobile keyboard control, bound to ctlbuddy and added to fMain.
    ''' Hiding that keyboard requires its buddy to be a clsEditMobile: its SIP flag is cleared, the
    ''' buddy gets focus back, and the keyboard is removed from the form.
    ''' </summary>
    Public Sub app_SipMobile(ByVal come As Boolean, Optional ByVal ctlbuddy As Control = Nothing)

        Dim mysip As New SIPINFO
        Dim tmp, tmp2, SipAdj As Integer
        Dim x As Control
        Dim blnFind As Boolean

        If gidLngg = LNGG.KO Then

            'nativo
            If come Then

                SipGetInfo(mysip)
                tmp = mysip.rcSipRect.bottom - mysip.rcSipRect.top
                tmp2 = mysip.rcSipRect.right - mysip.rcSipRect.left
                If Not IsNothing(ctlbuddy) Then
                    ' The panel is centred under the buddy and pulled back inside the 320 pixel
                    ' screen. Buddy Left 100, Width 80, panel width 240 gives 100 - 80 = 20, which
                    ' fits. Buddy Left 250, Width 60 gives 160, which overflows by 80, so the
                    ' result is 160 - 80 - 1 = 79 and the right edge is 319.
                    SipAdj = ctlbuddy.Left - (tmp2 - ctlbuddy.Width) / 2
                    If SipAdj + tmp2 > 320 Then
                        SipAdj = SipAdj + tmp2 - 320
                        SipAdj = ctlbuddy.Left - (tmp2 - ctlbuddy.Width) / 2 - SipAdj - 1
                    End If
                    mysip.rcSipRect.left = SipAdj
                    If mysip.rcSipRect.left < 1 Then mysip.rcSipRect.left = 1
                    ' A buddy whose bottom is above y 120 gets the panel 5 pixels below it, for
                    ' example bottom 70 gives top 75; otherwise the panel goes above the buddy
                    ' with a 5 pixel gap.
                    If ctlbuddy.Top + ctlbuddy.Height < 120 Then
                        mysip.rcSipRect.top = ctlbuddy.Top + ctlbuddy.Height + 5
                    Else
                        mysip.rcSipRect.top = ctlbuddy.Top - tmp - 5
                    End If
                End If
                SipSetInfo(mysip)
                SipShowIM(1)

                Application.DoEvents()

            Else

                'no native
                Application.DoEvents()

            End If

        Else

            If come Then
                fMain.SuspendLayout()
                If IsNothing(sipMobile) Then
                    sipMobile = New clsSipMobile(gidLngg)
                    sipMobile.Name = "sipMobile"
                End If
                sipMobile.Ctl = ctlbuddy
                sipMobile.TabStop = True
                sipMobile.Font = New Font("Arial", 8, FontStyle.Bold)
                sipMobile.BackColor = Color.White
                sipMobile.ForeColor = Color.Black
                sipMobile.Size = New Size(240, 80)
                sipMobile.FrameColor = Color.Blue
                sipMobile.FrameWidth = 2
                sipMobile.Frame3D = True
                sipMobile.Visible = True
                fMain.Controls.Add(sipMobile)
                fMain.ResumeLayout(False)
                sipMobile.BringToFront()
                sipMobile.Focus()
            Else
                blnFind = False
                ' The keyboard is torn down only when it is actually on fMain, so a hide call
                ' without an earlier show does nothing.
                For Each x In fMain.Controls
                    If TypeOf x Is clsSipMobile Then
                        blnFind = True
                        Exit For
                    End If
                Next

                If blnFind Then

                    CType(sipMobile.Ctl, clsEditMobile).SIP = False
                    sipMobile.Ctl.Focus()
                    fMain.Controls.Remove(sipMobile)
                    sipMobile.Leave()

                End If

            End If

        End If

    End Sub

#End Region

#Region "blend alpha"

    ''' <summary>
    ''' Blends bmpImage onto gx at x, y with transp as the constant alpha (0 invisible, 255 full
    ''' strength) through the native AlphaBlend. Both device contexts are released inside the Using
    ''' block, before the bitmap's Graphics is disposed.
    ''' </summary>
    Sub DrawAlpha(ByVal gx As Graphics, ByVal bmpImage As Bitmap, ByVal transp As Byte, ByVal x As Int32, ByVal y As Int32)
        Try
            Using destGraphicsObject As Graphics = Graphics.FromImage(bmpImage)
                Dim hdDest As IntPtr = gx.GetHdc()
                Dim hdSrc As IntPtr = destGraphicsObject.GetHdc()
                'Define the blendfunction structure.
                Dim blend As New BlendFunction
                blend.BlendOp = BlendOperation.AC_SRC_OVER
                blend.BlendFlags = BlendFlags.Zero
                blend.SourceConstantAlpha = transp
                blend.AlphaFormat = AlphaFormat.AC_SRC_ALPHA
                AlphaBlendCE(hdDest, x, y, bmpImage.Width, bmpImage.Height, hdSrc, 0, 0, bmpImage.Width, bmpImage.Height, blend)
                gx.ReleaseHdc(hdDest)
                destGraphicsObject.ReleaseHdc(hdSrc)
            End Using
        Catch Ex As Exception
        End Try

    End Sub

#End Region

End Module
