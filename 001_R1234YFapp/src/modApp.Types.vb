' Shared declarations for the app module: enums that name array indexes, ini keys, pages,
' automaton calls and test steps, plus small structures, XML helpers, a minutes-to-clock
' formatter, the splash and logo update, and the IXTEVIO service reset. Many enums end with a last
' member equal to the count of members above it. Several enums are aliases whose members take
' their values from GINIKEY or AUTOMA, so renumbering a base enum moves the aliases with it. The
' logo routines share the globals gstrNfBitmapLogo, gstrNfBitmapPrinterLogo and gBmpLogo with the
' rest of the program, and they write the MANUFACTURER ini key through gauIni and app_IniWriteVal.
Imports System.IO

Partial Module modApp

    ''' <summary>
    ''' Field positions counted from TARGA = 0; last is 19, the number of fields above it.
    ''' </summary>
    Private Enum ASANETFILEFIELD
        TARGA
        MARCA
        MODELLO
        TYPE
        KBA1
        KBA23
        KM
        VIN
        ORDINE
        POSITION
        ORDERSTATE

        CUSTOMER_TITLE

        CUSTOMER_FIRSTNAME
        CUSTOMER_LASTNAME

        CUSTOMER_ADDRESS
        CUSTOMER_CITY
        CUSTOMER_ZIP
        CUSTOMER_TEL
        DATA
        last

    End Enum
    ''' <summary>
    ''' Uses the same customer and vehicle names as ASANETFILEFIELD, but in another order and
    ''' starting at CUSTOMER_TITLE = 0, so TYPE is 8 here and 3 there; map between the two by name,
    ''' not by number.
    ''' </summary>
    Public Enum IXTEVIO_OTHERDATA
        CUSTOMER_TITLE
        CUSTOMER_FIRSTNAME
        CUSTOMER_LASTNAME

        CUSTOMER_ADDRESS
        CUSTOMER_CITY
        CUSTOMER_ZIP
        CUSTOMER_TEL
        VIN
        TYPE
        KBA1
        KBA23

    End Enum

#Region "UDT"

    ''' <summary>
    ''' Version parts are kept both as numbers and as text (strVersion, strOsVersion, strFwVersion);
    ''' the structure itself does not keep the two in step.
    ''' </summary>
    Public Structure UDT_APP
        Dim strPath As String
        Dim strName As String
        Dim strVersion As String
        Dim intVersionMax As Integer
        Dim intVersionMin As Integer
        Dim intVersionRev As Integer
        Dim intVersionBld As Integer
        Dim intResX As Integer
        Dim intResY As Integer
        Dim OsVersionMax As Integer
        Dim OsVersionMin As Integer
        Dim OsVersionRev As Integer
        Dim OsVersionBld As Integer
        Dim strOsVersion As String
        Dim FwVersionMax As Integer
        Dim FwVersionMin As Integer
        Dim FwVersionRev As Integer
        Dim FwVersionBld As Integer
        Dim strFwVersion As String
        Dim Platform As Integer
        Dim strPlatform As String
        Dim strTitle As String
        Dim strCompany As String
        Dim strProduct As String
        Dim strCopyright As String
        Dim strTrademark As String
        Dim strGuid As String
        Dim strDesc As String
    End Structure

    ''' <summary>
    ''' One ini entry: Sez and Key locate it, and Val holds its text, which the logo routine below
    ''' reads for SUBBRAND and writes for MANUFACTURER through gauIni before app_IniWriteVal stores
    ''' it.
    ''' </summary>
    Public Structure UDT_INI

        Dim Sez As String
        Dim Key As String
        Dim Val As String
        Dim ValDef As String
        Dim IdDef As Integer

    End Structure

    Public Structure UDT_LST

        Public des As String
        Public val As Integer

#Region "ReadOnly"

        ''' <summary>
        ''' List binding reads properties, not public fields, so des and val are also exposed as
        ''' Display and Value.
        ''' </summary>
        Public ReadOnly Property Display() As String
            Get
                Return des
            End Get
        End Property

        Public ReadOnly Property Value() As String
            Get
                ' Value is declared As String, so val is converted to its decimal text on return,
                ' e.g. val 5 gives "5".
                Return val
            End Get
        End Property

#End Region

    End Structure

#End Region

#Region "ENUMERATIVI"

    ''' <summary>
    ''' Call kinds numbered 0 to 4; the aliases below share these numbers, so a Select Case on them
    ''' cannot tell an alias from its base name.
    ''' </summary>
    Public Enum AUTOMA
        none = 0
        INIT
        GOTOSTS
        KEYPC
        IOMESSAGE
        ' Names some pages give to the same four calls of app_LanciaAutoma.
        NOP = none
        STARTSTS = INIT
        RESETSTS = GOTOSTS
        sts = GOTOSTS
        BUTTON = KEYPC
        BTNPRESSED = KEYPC
        resCall = KEYPC
        KEY = IOMESSAGE
        IOPARAM = IOMESSAGE
        taskCmd = IOMESSAGE
    End Enum


    ''' <summary>
    ''' Printer character tables (gCodePage, eacPrnSelectPrinterCodePage): the printer's table
    ''' numbers, 16 for Windows-1252, 45 to 48 for Windows-1250, 1251, 1253 and 1254.
    ''' </summary>
    Public Enum CODEPAGE As Byte
        C1252 = 16
        C1250 = 45
        C1251 = 46
        C1253 = 47
        C1254 = 48
        ''' <summary>
        ''' These names repeat 46, 47 and 48 from above; with duplicate values Enum.ToString may
        ''' return either name, so compare values, not names.
        ''' </summary>
        TABLE_46_UTF_Cyrillic_from_Russian = 46
        TABLE_47_UTF_Greek = 47
        TABLE_48_UTF_Turkish = 48
        ''' <summary>
        ''' Table numbers 100, 101 and 103 have no Cxxxx name above.
        ''' </summary>
        TABLE_100_UTF_Simplified_Chinese = 100
        TABLE_101_UTF_Korean = 101
        TABLE_103_UTF_Japanese_kana = 103
    End Enum

    ''' <summary>
    ''' Modes of the pages that name the app_LanciaAutoma calls this way.
    ''' </summary>
    Public Enum AUTOMAIN_MODE
        ''' <summary>
        ''' Each mode equals the matching AUTOMA number, 1 to 4, so a mode passed where an AUTOMA
        ''' value is expected keeps its meaning.
        ''' </summary>
        RESET = AUTOMA.INIT
        FORCE = AUTOMA.GOTOSTS
        WKEY = AUTOMA.KEYPC
        WMSG = AUTOMA.IOMESSAGE
    End Enum

    ''' <summary>
    ''' Keys as those pages receive them: ESC and OK are the ids their Esc and OK buttons have in
    ''' their CTL (LBLTITLE, BTNESC, BTNOK), the arrows arrive as their key codes.
    ''' </summary>
    Public Enum BTNHCODMAP
        ESC = 1
        OK = 2
        ''' <summary>
        ''' Keys.Left and Keys.Right are 37 and 39, so the arrow values cannot clash with ESC 1 and
        ''' OK 2.
        ''' </summary>
        LEFT = Keys.Left
        RIGHT = Keys.Right
    End Enum

    Public Enum EVNT
        VAIA = -1
        UDMPRESSIONI = 0
    End Enum

    ' Life Cicle Sequence
    Public Enum GDPSTATUS
        none = 0
        DATARARE = 1
        TARATO = 2
    End Enum

    ''' <summary>
    ''' In each of these index enums, last equals the number of members before it: 2 here, 6 in
    ''' GIDCOWOCONFIG and 6 in GIDGARAGE.
    ''' </summary>
    Public Enum GIDCOWODB
        REFRIGERANT
        OIL
        last
    End Enum
    Public Enum GIDCOWOCONFIG
        IP
        PORT
        USER
        PASSWD
        STATUS
        last
    End Enum

    Public Enum GIDGARAGE
        NAME
        ADDRESS
        CITY
        TEL
        FAX
        MAIL
        last
    End Enum

    ' -----------------------------------------------------
    ' Lan Config Array Indexes
    ' -----------------------------------------------------
    Public Enum GIDLANCONFIG
        ''' <summary>
        ''' last is 4, the count of entries from TYPE to GATEWAY.
        ''' </summary>
        TYPE
        IP
        SUBNET
        GATEWAY
        last
    End Enum

    ' -----------------------------------------------------
    ' Report Data Array Indexes
    ' -----------------------------------------------------
    Public Enum GIDREPORT
        ''' <summary>
        ''' SN is 0 and MSG is 17, so last is 18; a member added just before last leaves the numbers
        ''' above it unchanged and only raises last.
        ''' </summary>
        SN
        DATA
        ORA
        MARCA
        MODELLO
        TARGA
        KM
        RER
        REC
        OIR
        OIC
        VUO
        TRE
        TOL
        DYC
        OPE
        VIN
        MSG

        last
    End Enum

    ' -----------------------------------------------------
    ' Ini Key Name
    ' -----------------------------------------------------
    Public Enum GINIKEY
        ''' <summary>
        ''' Values run from LANGUAGE 0 to PROCSTATUS 38, with last at 39, and the alias enums below
        ''' take their numbers from these members. Add new keys just before last, since a key
        ''' inserted in the middle changes the number of every key after it.
        ''' </summary>
        LANGUAGE
        UDM
        BRAND
        SUBSCRIPTION 'non viene + utilizzata
        TS
        PT
        BACKLIGHT
        BTADDRESS
        UNITSTATUS
        FLUSHING
        MARKET
        BUZZER
        NAME
        ADDRESS
        CITY
        TEL
        FAX
        MAIL
        TANK
        INOIL
        OUTOIL
        DYE
        INOIL2
        CHECKSUM
        LOGO
        ' schema colori
        FORECOLOR
        BACKGROUND
        VALUESBACKCOLOR
        VALUESFORECOLOR
        MENUFORECOLOR
        BUTTONBACKCOLOR
        BUTTONSELECTEDCOLOR
        MANUFACTURER
        INTERNETSITE
        REGISTERSITE
        ACNAME
        SUBBRAND
        PROCNAME
        PROCSTATUS

        last
    End Enum

    ' Names of gauIni keys (GINIKEY) used by some pages.
    Public Enum INI
        PROD = GINIKEY.PT
        MARKET = GINIKEY.MARKET
        subbrand = GINIKEY.SUBBRAND
        ALARM_BEEP = GINIKEY.BUZZER
        url_activation_page = GINIKEY.REGISTERSITE
    End Enum

    Public Enum INISETTINGS
        ''' <summary>
        ''' Aliases keep the GINIKEY number, e.g. DAYNIGHT is 6 like BACKLIGHT and CHECKSUM is 23.
        ''' </summary>
        NumEsc = GINIKEY.BUZZER
        CHECKSUM = GINIKEY.CHECKSUM
        DAYNIGHT = GINIKEY.BACKLIGHT
    End Enum

    Public Enum IDINIVAL
        ''' <summary>
        ''' lastactiveProc and Procstatus are 37 and 38, the two keys just before GINIKEY.last.
        ''' </summary>
        chksumfsgz = GINIKEY.CHECKSUM
        lastactiveProc = GINIKEY.PROCNAME
        Procstatus = GINIKEY.PROCSTATUS
    End Enum

    Public Enum gauINItag
        BEEP_ON_KEYPRESS = GINIKEY.BUZZER
    End Enum

    ''' <summary>
    ''' ChangeSplashScreenAndAppLogo compares the SUBBRAND ini text with
    ''' GSUBBRAND.DALRODEX_VALROFEN.ToString, so renaming that member changes which stored value
    ''' matches.
    ''' </summary>
    Public Enum GSUBBRAND
        DALRODEX_VALROFEN
        OPEL_VAUXHALL

        last
    End Enum

    Public Enum GINISEZ
        APPLICATION
        SERVICE
        GARAGE
        TARATURE
        LAYOUT
        PROCEDURE
    End Enum

    Public Enum GMARKET
        USA
        EMEA
        EU

        last
    End Enum

    Public Enum GMETRICA
        EU
        EN
        US

        last
    End Enum

    ' Life Cicle Sequence
    Public Enum GUNITSTATUS
        INITFIRST
        INIT
        EULA
        USER
        READY

        last
    End Enum

    Public Enum LAUCHTESTPAGE
        NORMAL
        FROM_MENU
        FROM_PRODTEST
    End Enum

    Public Enum LAUCHTESTPAGEVACUUM
        ''' <summary>
        ''' The numbers are explicit: AIRPURGE_AUTOMATIC takes 1, so FROM_MENU is 2 and
        ''' FROM_PRODTEST is 3 here, but they are 1 and 2 in LAUCHTESTPAGE; convert between the two
        ''' by name.
        ''' </summary>
        NORMAL = 0
        AIRPURGE_AUTOMATIC = 1
        FROM_MENU = 2
        FROM_PRODTEST = 3
    End Enum
    ' Life Cicle Sequence
    Public Enum PAG
        ''' <summary>
        ''' init is -1, below STBY 0; the implicit members then count up to SL0 = 54.
        ''' </summary>
        init = -1

        STBY = 0
        I10
        I20
        I30
        I50
        I60
        I70
        I80
        I81
        I90
        U00
        U10
        U22
        U30
        U50
        U64
        D11
        D20
        D21
        D22
        D23
        S50
        S60
        S70
        S80
        CF0
        T10
        T20
        T30
        T40
        T50
        T60
        MXX
        TXX
        TTX
        D2X
        F00
        R00
        V00
        C00
        A00
        SCA
        AIR
        IUP
        ESI
        U80
        U90
        TT0

        UL0
        PV0
        VU0
        HT0
        CC0
        SV0
        SL0

        ''' <summary>
        ''' RECUPERO = 55 follows SL0 = 54 with no gap; a member inserted above it would take a
        ''' number already given here.
        ''' </summary>
        RECUPERO = 55
        CARICA = 56
        VUOTO = 57
        AUTOMATICA = 58
        DIAGNOSI = 59
        FLUSHING = 60
        INSTALL = 61
        PRODUCTIONTEST = 62
        MENUMAIN = 63
        MENUSETUP = 64
        MENUFUNCTIONS = 65
        MENUUPDATE = 66
        MENURRR = 67
        MENUREPORTS = 68
        MENUDBASE = 69
        MENUSERVICE = 70
        MENUTARATURE = 71
        MENUPRODUCTION = 72
        MENUETHERNET = 73
        MENUBLUETOOTH = 74
        MENUWIFI = 75
        MENUSTOREDATA = 76
        MENUNETWORKINFO = 77
        MENUWIFITEST = 78
        MENUDBPERSONALE = 79
        MARKET = 80
        INSTALLVALIDATION = 81
        VERSION = 82
        MANUALAIRPURGE = 83
        COUNTERS = 84
        GESTIONEREFRIGERANTE = 85
        KEYPAD = 86
        DISPLAY = 87
        BRAND = 88
        OUTTEST = 89
        INTEST = 90
        SERVICEDISPLAY = 91
        BOARDTEST = 92
        BACKLIGHT = 93
        SNAPSHOT = 94
        T70 = 95

        ' -----------------------------------------------------
        ' DA RIALLINEARE
        ' -----------------------------------------------------
        INITPAGE
        ''' <summary>
        ''' INITPAGE follows T70 as 96, so HOSEFLUSH is 97, and the list runs on implicitly to
        ''' ASANET 122 and last 123.
        ''' </summary>
        HOSEFLUSH

        T80
        ADJUST_TANKFILL
        TUVPOWERONLEAKTEST
        TUVFILTERLEAKCHECK
        GASANALYSER
        TUVPRESSUREDECAYLEAKCHECK
        VDAPRESSURETEST
        OILINJECTTEST
        LEGAL
        STARTUPHOSECLEARING
        PRODUCTIONTESTLIST
        BLUETOOTH
        NEWOPERATOR
        SELOPERATOR
        WIFI
        WIFI_INFO
        WIFI_SIGNAL_STRENGHT
        LAN_INFO
        DELETEDATA
        PRINTDATA
        PRINTERTEST
        SUBBRAND
        COWO_CFG
        COWO
        ASANET
        last
        ''' <summary>
        ''' VF0 follows last and is 124, so a loop or array bounded by last does not cover it.
        ''' </summary>
        VF0
    End Enum

    Public Enum PRODUCTION_TESTS
        ''' <summary>
        ''' Steps are numbered 0 to 25 in listed order, ending with HIGH_VOLTAGE_TEST_RESPONSE at 25
        ''' and last at 26.
        ''' </summary>
        SET_SERIAL_NUMBER

        ' set del timedayta
        SET_DATE_AND_TIME

        ' tastiera
        KEYPAD_TEST

        ' CALIBRAZIONI
        AIRFLOW_CALIBRATION
        TANK_CALIBRATION
        SET_UL
        OIL_INJECT_1_CALIBRATION
        OIL_INJECT_2_CALIBRATION
        DYE_INJECT_CALIBRATION
        OIL_DRAIN_CALIBRATION
        LOADCELLS_VERIFICATION
        SET_TANK_TARE
        OUTPUT_STEP_TEST

        ' TEST MODULI
        VDA_PRESSURE_TEST
        HELIUM_TEST
        PRESSURES_VERIFICATION
        HP_TEST
        RECOVERY_TEST
        OIL_DRAIN_TEST
        AIR_PURGE_TEST
        VACUUM_TEST
        OIL_INJECT_TEST
        CHARGE_TEST

        VENT_UNIT
        HIGH_VOLTAGE_TEST
        HIGH_VOLTAGE_TEST_RESPONSE
        last
    End Enum

    Public Enum SHUTDOWN
        NORMAL
        UPDATE
        ERROR_SN
        PRODUCTIONTEST2
        EULA
        ERROR_CHKSUM
        ERROR_ACTIVATION
    End Enum

    ' Life Cicle Test
    Public Enum TEST_STATUS
        ''' <summary>
        ''' Numbered from NOT_PROGRAMMED 0 to PASSED 4, with last at 5.
        ''' </summary>
        NOT_PROGRAMMED
        NOT_PERFOMED
        SKIPPED
        FAILED
        PASSED

        last
    End Enum

    Public Enum TYPE_MSG_RA
        ''' <summary>
        ''' last is 6, one past CHECK_DYE_BOTTLE.
        ''' </summary>
        DISCONNECT_HOSES
        DISCONNECT_HP_CONNECT_LP_SWITCHON_AC
        DISCONNECT_LP_SWITCHOFF_AC
        CHECK_OIL_OUT_BOTTLE
        CHECK_OIL_IN_BOTTLE
        CHECK_DYE_BOTTLE

        last
    End Enum

    Public Enum UNITCONFIGRATION
        OTHER = 0
        MB = 100
        PSA = 200
        VW = 300         'A339
        CHRYSLER = 600
        DALRODEX_VALROFEN = 700
        TESLA = 800
        ' 700 is read as OPEL_VAUXHALL (modMain); the other three are codes no unit sets.
        OPEL_VAUXHALL = DALRODEX_VALROFEN
        ''' <summary>
        ''' Values are spaced by 100 and listed out of numeric order (WELRATIX 400 comes after TESLA
        ''' 800), so the number, not the position, identifies a configuration.
        ''' </summary>
        WELRATIX = 400
        PRIVIBEX = 500
        TALVEDEX = 900
    End Enum

    ' Sequential, as the Compact Framework lays out a class: Marshal.SizeOf needs it.
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Public Class SIPINFO
        Public cbSize As Integer
        Public fdwFlags As Integer
        Public rcVisibleDesktop As RECT
        Public rcSipRect As RECT
        Public dwImDataSize As Integer
        Public pvImData As Integer

        Public Sub New()
            ' Native calls that take this structure read cbSize to learn its size, so each
            ' instance sets it here: four Integers (16 bytes) plus two 16-byte RECTs make 48.
            Me.cbSize = System.Runtime.InteropServices.Marshal.SizeOf(GetType(SIPINFO))

        End Sub
    End Class

    ''' <summary>
    ''' Four Integers, 16 bytes; a Structure is laid out sequentially by default, which matches its
    ''' use inside SIPINFO.
    ''' </summary>
    Public Structure RECT
        Dim left As Integer
        Dim top As Integer
        Dim right As Integer
        Dim bottom As Integer

    End Structure

#End Region

    ' GESTIONE ASANET
    Public Enum MSG_ASANET_ID
        MSG_ASANET_STATUS_PROGRAM = 91
        MSG_ASANET_SELECT_ITEM_OK = 92
        MSG_ASANET_SERVICES = 93
    End Enum

#Region "XML"

    Private Function XmlAdd_SECTION(ByRef XmlResultDoc As Xml.XmlDocument, ByVal Result As Xml.XmlNode,
                                    ByVal sObject As String,
                                    ByVal sTitle As String,
                                    Optional ByVal sTitleAttributeName As String = Nothing,
                                    Optional ByVal sTitleAttributeValue As String = Nothing,
                                    Optional ByVal sComment As String = Nothing,
                                    Optional ByVal sComment2 As String = Nothing) As Xml.XmlNode

        ' Forwards to XmlAddElement with the element name SECTION and the attribute name OBJECT,
        ' passing sObject and the optional title attribute and comments unchanged, and returns the
        ' node it gives back.
        XmlAdd_SECTION = XmlAddElement(XmlResultDoc, Result, "SECTION", "OBJECT", sObject, sTitle, sTitleAttributeName, sTitleAttributeValue, sComment, sComment2)

    End Function

    Private Function XmlAdd_STEP(ByRef XmlResultDoc As Xml.XmlDocument, ByVal Result As Xml.XmlNode,
                                 ByVal sObject As String,
                                 ByVal sNumber As String,
                                 ByVal sTitle As String,
                                 Optional ByVal sTitleAttributeName As String = Nothing,
                                 Optional ByVal sTitleAttributeValue As String = Nothing,
                                 Optional ByVal sComment As String = Nothing,
                                 Optional ByVal sComment2 As String = Nothing) As Xml.XmlNode

        ' sNumber only chooses the attribute name: NO when it is not empty, OBJECT when it is
        ' empty; sObject is passed as the value in both branches.
        If sNumber <> "" Then
            XmlAdd_STEP = XmlAddElement(XmlResultDoc, Result, "STEP", "NO", sObject, sTitle, sTitleAttributeName, sTitleAttributeValue, sComment, sComment2)
        Else
            XmlAdd_STEP = XmlAddElement(XmlResultDoc, Result, "STEP", "OBJECT", sObject, sTitle, sTitleAttributeName, sTitleAttributeValue, sComment, sComment2)
        End If

    End Function

#End Region

    ''' <summary>
    ''' Turns a count of minutes into hh:mm:00 within one day: "1505" gives 1505 Mod 1440 = 65,
    ''' hours 65 \ 60 = 1 and minutes 5, so "01:05:00".
    ''' </summary>
    Public Function app_FormatXMLTime(ByVal minutes As String) As String
        Try
            Dim hours As Integer
            Dim MIN As Integer

            Dim newtime As Integer
            ' Text that CInt cannot convert, including an empty string, throws and ends in the
            ' Catch, which returns an empty string; CInt rounds fractions, so "90.5" becomes 90.
            newtime = CInt(minutes)
            newtime = newtime Mod 1440

            hours = newtime \ 60
            MIN = newtime Mod 60
            minutes = FormatTwoDigits(hours) & ":" & FormatTwoDigits(MIN) & ":00"
            Return minutes
        Catch eR As Exception

            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Pads only one-digit values: 7 gives "07", while 23 stays "23".
    ''' </summary>
    Private Function FormatTwoDigits(ByVal i As Integer) As String

        If i < 10 Then
            FormatTwoDigits = "0" & i.ToString
        Else
            FormatTwoDigits = i.ToString
        End If

    End Function

#Region "Layout/Image"
    ''' <summary>
    ''' Updates the boot loader splash and the on-screen logo. Brands 0 and 1 use the same files,
    ''' and any other value takes Vallalin.gif as the logo. Returns True only when the splash file
    ''' exists and no exception occurs. A logo that fails to load still returns True.
    ''' </summary>
    Public Function ChangeSplashScreenAndAppLogo(ByVal brand As Integer) As Boolean
        ' Starts as splash.bmp, then every branch below replaces it with the same gif; splash.bmp
        ' comes back only if that gif is missing.
        Dim picSource As String = App.strPath & "splash.bmp"
        Dim ret As Boolean = False

        ' DALRODEX VALROFEN
        If (brand = 0) Then
            gstrNfBitmapLogo = App.strPath & "\NANDFlash\ac\DalrodexValrofen.gif"

            picSource = App.strPath & "\NANDFlash\ac\DalrodexValrofen.gif"
        ElseIf (brand = 1) Then
            gstrNfBitmapLogo = App.strPath & "\NANDFlash\ac\DalrodexValrofen.gif"

            picSource = App.strPath & "\NANDFlash\ac\DalrodexValrofen.gif"
        Else
            gstrNfBitmapLogo = App.strPath & "Vallalin.gif"
            picSource = App.strPath & "\NANDFlash\ac\DalrodexValrofen.gif"
        End If

        ' Each path falls back on its own, and both checks run before the wait message appears.
        If Not File.Exists(picSource) Then
            picSource = App.strPath & "splash.bmp"
        End If

        If Not File.Exists(gstrNfBitmapLogo) Then
            gstrNfBitmapLogo = App.strPath & "\NANDFlash\ac\DalrodexValrofen.gif"
        End If

        ' Shown before the slow update; DoEvents lets the box paint, since the update and the
        ' sleeps below block this thread.
        app_MsgBox(True, 2, lng_Gets(IDS.Logo) & vbLf & lng_Gets(IDS.Aggiornamento) & vbLf & lng_Gets(IDS.Attendere_ELLIPSIS), -1, False, "")
        Application.DoEvents()

        Try
            If File.Exists(picSource) Then
                ' The splash is written first; the Sleep after DoEvents keeps the wait message up
                ' for a second before the logo is loaded.
                _1234yfUpdateBootLoaderLogo(picSource)
                Application.DoEvents()
                Threading.Thread.Sleep(1000)

                gBmpLogo = ce_GetBitmapFromFile(gstrNfBitmapLogo)
                If Not IsNothing(gBmpLogo) Then
                    With fMain.picLogo
                        ' Centres the picture box. The division gives a Double that is rounded to
                        ' Integer, e.g. form 480 and logo 301 give 179 / 2 = 89.5, which rounds to
                        ' 90.
                        .Left = (fMain.Width - gBmpLogo.Width) / 2
                        .Width = gBmpLogo.Width
                        .Image = gBmpLogo
                    End With
                End If
                Application.DoEvents()
                Threading.Thread.Sleep(2000)
                ret = True

                ' Each outcome branch closes the open wait box with a False call and empty text
                ' before opening the 3000 result box.
                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Brand) & vbLf & lng_Gets(IDS.Logo_impostato) & vbLf & " ", 3000, False, "")
                Application.DoEvents()
            Else
                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                app_MsgBox(True, 1, lng_Gets(IDS.Brand) & vbLf & lng_Gets(IDS.Logo) & vbLf & lng_Gets(IDS.Errore), 3000, False, "")
            End If

        Catch ex As Exception
            ' Any exception from the splash update, the bitmap load or the layout ends here with
            ' ret False, after the wait box is closed.
            ret = False
            app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
            app_MsgBox(True, 2, lng_Gets(IDS.Brand) & vbLf & lng_Gets(IDS.Logo) & vbLf & lng_Gets(IDS.Errore), 3000, False, "")
            'Gestione errore
        End Try

        Return ret
    End Function


    ''' <summary>
    ''' Chooses the brand files from the SUBBRAND ini value. Anything other than the
    ''' DALRODEX_VALROFEN name, including an empty value, selects the Vallalin files and name.
    ''' Unlike the other overload, these paths do not include App.strPath.
    ''' </summary>
    Public Function ChangeSplashScreenAndAppLogo() As Boolean
        Dim BrandName As String
        Dim picSource As String = App.strPath & "splash.bmp"
        ' gauIni is indexed by GINIKEY, so this reads the entry at 36.
        BrandName = gauIni(GINIKEY.SUBBRAND).Val
        Dim ret As Boolean = False

        If BrandName = GSUBBRAND.DALRODEX_VALROFEN.ToString Then
            gstrNfBitmapLogo = "\NANDFlash\ac\DalrodexValrofen.gif"
            picSource = "\NANDFlash\ac\splashDalrodexValrofen.bmp"
            gstrNfBitmapPrinterLogo = "\NANDFlash\ac\DalrodexValrofenPrinter.bmp"
        Else
            gstrNfBitmapLogo = "\NANDFlash\ac\Vallalin.gif"
            picSource = "\NANDFlash\ac\splashnew.bmp"
            gstrNfBitmapPrinterLogo = "\NANDFlash\ac\splashnew.bmp"
            ' BrandName is replaced so that the fallback name, not the stored text, is written to
            ' MANUFACTURER below.
            BrandName = "Vallalin"
        End If

        ' Written before the file checks, so MANUFACTURER holds the chosen name even when the
        ' files are missing and the function returns False.
        gauIni(GINIKEY.MANUFACTURER).Val = BrandName
        app_IniWriteVal(GINIKEY.MANUFACTURER)

        ' The three paths fall back independently: the splash to splashnew.bmp, the screen logo to
        ' the fallback gif and the printer logo to a bmp. Only the splash path decides whether the
        ' update runs.
        If Not File.Exists(picSource) Then
            picSource = "\NANDFlash\ac\splashnew.bmp"
        End If

        If Not File.Exists(gstrNfBitmapLogo) Then
            gstrNfBitmapLogo = "\NANDFlash\ac\Vallalin.gif"
        End If

        If Not File.Exists(gstrNfBitmapPrinterLogo) Then
            gstrNfBitmapPrinterLogo = "\NANDFlash\ac\Vallalin.bmp"
        End If

        app_MsgBox(True, 2, lng_Gets(IDS.Splash_Update) & vbLf & lng_Gets(IDS.Update_Progress) & vbLf & lng_Gets(IDS.Not_Prw_Off), -1, False, "")
        Application.DoEvents()

        Try
            If File.Exists(picSource) Then
                _1234yfUpdateBootLoaderLogo(picSource)
                Application.DoEvents()
                Threading.Thread.Sleep(1000)

                gBmpLogo = ce_GetBitmapFromFile(gstrNfBitmapLogo)
                If Not IsNothing(gBmpLogo) Then
                    With fMain.picLogo
                        .Left = (fMain.Width - gBmpLogo.Width) / 2
                        .Width = gBmpLogo.Width
                        .Image = gBmpLogo
                    End With
                End If
                Application.DoEvents()
                ' Waits five seconds here, against two in the other overload, before the success
                ' message.
                Threading.Thread.Sleep(5000)
                ret = True

                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Splash_Update) & vbLf & lng_Gets(IDS.Splash_Upd_Success) & vbLf & " ", 3000, False, "")
                Application.DoEvents()
            Else
                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Splash_Update) & vbLf & lng_Gets(IDS.Splash_Upd_Error), 3000, False, "")
            End If

        Catch ex As Exception
            ret = False
            app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Splash_Update) & vbLf & lng_Gets(IDS.Splash_Upd_Retry), 3000, False, "")
            'Gestione errore
        End Try

        Return ret

    End Function

#End Region

#Region "IXTEVIO"

    ''' <summary>
    ''' Empties the order, vehicle, other-data and test-time text of IXTEVIORunningService.
    ''' </summary>
    Public Sub Clear_DatiIXTEVIO()

        IXTEVIORunningService.ordine = ""
        IXTEVIORunningService.targa = ""
        IXTEVIORunningService.marca = ""
        IXTEVIORunningService.km = ""
        IXTEVIORunningService.other_data = ""
        IXTEVIORunningService.ora_inizio_test = ""
        IXTEVIORunningService.ora_fine_test = ""
    End Sub

    ''' <summary>
    ''' Every field is text, km and the two test times included, so any number parsing happens where
    ''' they are read.
    ''' </summary>
    Public Structure IXTEVIOServiceRunning

        Dim ordine As String
        Dim targa As String
        Dim marca As String
        Dim type As String
        Dim km As String
        Dim other_data As String
        Dim ora_inizio_test As String
        Dim ora_fine_test As String

    End Structure

#End Region

End Module
