''' <summary>
''' Builds and runs the paged button menus of the unit's touch screen. SetupMenu fills the entry
''' list fn.voci for the menu page in fn.idmenu, choosing entries from global feature flags,
''' configuration values and file checks. CtlSetupMenu lays out one screen page of up to six entry
''' buttons with icons, plus Esc, OK and page-arrow buttons. When the current page differs from the
''' previous one, it records the previous menu and rebuilds the list first. wMenu_Automa is a state
''' machine that the caller calls repeatedly with key or control codes. Each chosen entry either
''' opens another page, after copying its param into a global the target page reads, or runs a
''' DIRECTPROC procedure with a prompt and then waits for OK or Esc on a later call. The
''' Stampa_Vallalin routines assemble a printed job summary, and PassCodeDecode reverses a byte
''' transform on a string.
''' </summary>
Module uMenu

    ''' <summary>
    ''' One selectable menu entry. wMenu_Automa reads the fields this way: a vaiapag other than
    ''' PAG.init opens that page; otherwise a param above -1 is run as a DIRECTPROC; an entry with
    ''' vaiapag = init and param = -1 is shown but does nothing when pressed.
    ''' </summary>
    Private Structure UDT_VOCEMENU
        ''' <summary>
        ''' A label id above -1 is translated into strdes at the end of SetupMenu. Entries that set
        ''' -2 keep the literal strdes they were given.
        ''' </summary>
        Dim ids As modLingue.IDS
        ''' <summary>
        ''' Button caption. The translation loop overwrites it only when ids is above -1, so literal
        ''' captions survive only with a negative ids.
        ''' </summary>
        Dim strdes As String
        ''' <summary>
        ''' Page opened when the entry is pressed. PAG.init means no navigation, so param decides
        ''' what happens.
        ''' </summary>
        Dim vaiapag As modApp.PAG
        ''' <summary>
        ''' -1 means no value. For navigating entries it is copied into gModeTrial, gidDbSel or
        ''' gModeServiceDisplay, depending on the target page. For entries without a page it is a
        ''' DIRECTPROC code, so 0 means PREPARETOSHIP.
        ''' </summary>
        Dim param As Integer
    End Structure
    ''' <summary>
    ''' Whole state of the menu currently shown. It persists between calls because the module keeps
    ''' it in fn, and CtlSetupMenu uses it to restore the screen page when the same menu is
    ''' re-entered.
    ''' </summary>
    Private Structure UDT_MENU
        ''' <summary>
        ''' Menu page whose entries are in voci. CtlSetupMenu copies it from gPag, and SetupMenu
        ''' reads it in its Select Case.
        ''' </summary>
        Dim idmenu As modApp.PAG
        ''' <summary>
        ''' Zero-based screen page of six entries. Entry index = pagina * LAY_MENUNUM + slot.
        ''' </summary>
        Dim pagina As Integer
        '
        Dim idmenur As modApp.PAG
        ''' <summary>
        ''' Parent menu, recorded when the page shown before this one was itself a menu (see
        ''' IsPagMenu).
        ''' </summary>
        Dim idmenupadre As modApp.PAG
        ''' <summary>
        ''' Menu and screen page saved just before a page change. When the new menu equals idmenup,
        ''' paginap is restored, so paging back into the same menu keeps its position.
        ''' </summary>
        Dim idmenup As modApp.PAG
        Dim paginap As Integer
        '
        Dim voci() As UDT_VOCEMENU
    End Structure
    '	
    ''' <summary>
    ''' Test modes that menu entries pass to the production test page (GIDTRIAL values).
    ''' </summary>
    Private Enum CFTRIAL
        ''' <summary>
        ''' These values are copied into gModeTrial when an entry that targets PAG.CF0 or PAG.R00 is
        ''' pressed, so the test page starts in the matching mode.
        ''' </summary>
        PRECHGREFR = GIDTRIAL.CHARGE_FROM_MENU
        PRODSTEPTEST = GIDTRIAL.OUTPUT_TEST
        SERVICESCALEOIL = GIDTRIAL.DRAIN_OIL_FROM_MENU
    End Enum
    ''' <summary>
    ''' Procedures run directly from the menu without opening a page. An entry stores one of these
    ''' in param with vaiapag = PAG.init. SETUPUSER in wMenu_Automa shows the prompt for it, and
    ''' WAITUSER handles the answer. PREPARETOSHIP is the first member, so its value is 0; entries
    ''' that set param = 0 start it.
    ''' </summary>
    Private Enum DIRECTPROC
        PREPARETOSHIP
        SETUPBUZZER
        RESETBOARDMEMORY
        '
        INPUTPWD_SERVICE
        INPUTPWD_PRODUCTION
        REPORTS_ESPORTA
        REPORTS_CANCELLA
        REPORTS_STAMPA
        REPORTS_VEDI
        UPDATE_APPLICATION
        UPDATE_DATABASE
        STARTPRODUCTIONTEST
        VIDEO
        STAMPE
        CHARGETEST
        FACTORY_SETTING
        ETHERNET_DHCP
        UNPAIR_BT
        ENABLEDISABLE_BT
        CLEARALLDATA
        NETWORK_PING
        DOWNLOADFILE
    End Enum
    '
    Public Enum BTNARROWS
        ''' <summary>
        ''' none hides the arrow button when every entry fits on one screen page. LEFT and RIGHT
        ''' equal the codes 1000 and 1001 that wMenu_Automa uses for paging, and LEFTRIGHT marks a
        ''' middle page where both directions are allowed.
        ''' </summary>
        none = -1
        LEFT = 1000
        RIGHT = 1001
        LEFTRIGHT = 1002
    End Enum
    '
    Private Enum STSMENU
        ''' <summary>
        ''' States of wMenu_Automa. The normal order is init, LAYOUT, INPUT, then either done
        ''' (navigate) or SETUPUSER, WAITUSER and back to LAYOUT. After done the state is set to -1,
        ''' which matches no case, so calls do nothing until INIT or GOTOSTS.
        ''' </summary>
        init
        LAYOUT
        INPUT
        SETUPUSER
        WAITUSER
        done
    End Enum
    'LAY
    Private Const LAY_MENUYBASE = 40
    ''' <summary>
    ''' Layout values in pixels. In practice entry buttons start at y = LAY_MENUYBASE, step 28
    ''' pixels per slot and are 27 pixels high, so six slots end at 40 + 5*28 + 27 = 207, above the
    ''' arrow button at y 217.
    ''' </summary>
    Private Const LAY_MENUYBOTTOM = 210
    Private Const LAY_MENUHCTL = 27
    Private Const LAY_MENUXCTL = 35
    Private Const LAY_MENUXPIC = 5
    Private Const LAY_MENUHPIC = 27
    Private Const LAY_MENUWPIC = 27
    ''' <summary>
    ''' Entries per screen page. CtlSetupMenu and wMenu_Automa also use the literal 6 and the range
    ''' 0 to 5 for this count, so the two must stay equal. Example: slot 2 on screen page 1 is entry
    ''' 1*6 + 2 = 8.
    ''' </summary>
    Private Const LAY_MENUNUM = 6
    ''' <summary>
    ''' Button width. FontMenu also uses it as the text-width limit when it measures captions.
    ''' </summary>
    Private Const LAY_MENUWIDTHCTL = 260
    '
    Private Const SEPARATOR As String = "------------------------"
    '
    Private Enum CTL
        ''' <summary>
        ''' Control indices: BTN0 to BTN8 are 0 to 8, PIC0 to PIC8 are 9 to 17, BTNESC is 18, BTNOK
        ''' is 19, BTNARROWS is 20 and last is 21. The icon for slot i is control i + 9, which
        ''' CtlSetupMenu relies on. Only the first LAY_MENUNUM of the nine buttons are placed.
        ''' </summary>
        BTN0
        BTN1
        BTN2
        BTN3
        BTN4
        BTN5
        BTN6
        BTN7
        BTN8
        PIC0
        PIC1
        PIC2
        PIC3
        PIC4
        PIC5
        PIC6
        PIC7
        PIC8
        ' btn
        BTNESC
        BTNOK
        BTNARROWS
        '
        last
    End Enum
    '
    Private intStsMenu As STSMENU
    ''' <summary>
    ''' Set by CtlSetupMenu from the screen-page position. wMenu_Automa reads it to decide whether
    ''' arrow codes may turn into page moves.
    ''' </summary>
    Public idArrows As BTNARROWS
    '
    Private fn As UDT_MENU
    ''' <summary>
    ''' Tick count saved when the password prompt opens and again when OK is pressed.
    ''' </summary>
    Private lngTimeStart As Long
    ''' <summary>
    ''' Shared message buffer reused by the SETUPUSER and WAITUSER branches. It is module level, so
    ''' it keeps its last text between calls.
    ''' </summary>
    Private str As String
    ''' <summary>
    ''' Video list created by the VIDEO procedure. It is added to fMain and removed and disposed
    ''' when Esc is pressed in WAITUSER.
    ''' </summary>
    Private lstV As clsLstMobile
    ''' <summary>
    ''' One row per validly named video file. des1 is also the argument passed to the player
    ''' process.
    ''' </summary>
    Private aulstVdata() As UDT_LSTCOLITEM
    ''' <summary>
    ''' Buttons on the current screen page, from 1 to 6 for a non-empty list. It bounds keyboard
    ''' selection and the layout loops.
    ''' </summary>
    Private intNumVoci As Integer '#def
    '	
    Private idKeySel As Int32 = 0
    ''' <summary>
    ''' Scratch array: report-file lines for printing, or .db paths found on the SD card during a
    ''' database update.
    ''' </summary>
    Private astrR() As String = Nothing
    '***********************************************************************
    Public Sub SetupMenu()
        ' Rebuilds fn.voci and fn.idmenur for the menu in fn.idmenu. Entries are appended one
        ' index at a time with ReDim Preserve. Most cases start with a plain ReDim, which throws
        ' away the previous menu's entries. If fn.idmenu matches no case, the old entries and
        ' return page stay as they were. Some cases also set globals while building, such as
        ' gInitPageMode, gblnUserAirPurge and the test-launch modes. Those values then hold for
        ' whichever page is opened next, not only the matching entry.
        Dim i As Integer
        Dim x As Integer
        Dim ios As modIo.IOSETUPVAL
        Dim valF As Single
        Dim lngos As Long
        '
        Select Case fn.idmenu
            '
            Case PAG.MENUMAIN
                '
                fn.idmenur = PAG.STBY
                '
                i = 0
                ' Plain ReDim so the main menu starts from one empty entry rather than extending
                ' the previous menu's list.
                ReDim fn.voci(i)
                ' Each entry first gets the inert defaults (no page, param -1), then overwrites
                ' the fields it needs, so no entry keeps values left in a reused slot.
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Impostazioni
                fn.voci(i).vaiapag = PAG.MENUSETUP
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Funzioni
                fn.voci(i).vaiapag = PAG.MENUFUNCTIONS
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.RRR
                fn.voci(i).vaiapag = PAG.MENURRR
                '
                If (gblnSAE = False) Then
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    fn.voci(i).ids = modLingue.IDS.Flushing
                    fn.voci(i).vaiapag = PAG.FLUSHING
                End If
                '
                If (gblnAsanetwork = True) Then
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    fn.voci(i).ids = modLingue.IDS.Asanetwork_Service
                    fn.voci(i).vaiapag = PAG.ASANET
                End If
                '
                If gblnCOREMenu Then
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    fn.voci(i).ids = modLingue.IDS.CoRe_Main_Menu
                    fn.voci(i).vaiapag = PAG.COWO
                End If

                ' Pressure-decay leak check is listed only when not in SAE mode and TUV mode is
                ' on.
                If Not gblnSAE And gblnTUVmode Then
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    fn.voci(i).ids = modLingue.IDS.Pressure_Decay_Leak_Check
                    fn.voci(i).vaiapag = PAG.TUVPRESSUREDECAYLEAKCHECK
                    ' Reads the IO setup value that enables the decay test. Below 1, the entry
                    ' stays visible but its page and param are reset, so pressing it does nothing.
                    ios = IOSETUPVAL.bEnableTUVPressureDecayTest
                    io_GetData(TYPEDATA.VALUE, ios, valF)
                    If valF < 1 Then
                        fn.voci(i).vaiapag = PAG.init
                        fn.voci(i).param = -1
                    End If

                End If

                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Database
                fn.voci(i).vaiapag = PAG.MENUDBASE
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Aggiornamento
                fn.voci(i).vaiapag = PAG.MENUUPDATE

                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Product_Activation
                fn.voci(i).vaiapag = PAG.INITPAGE

                ' Set whenever the main menu is built, whatever entry the user later picks, so the
                ' init page opens in activation mode when reached from here.
                gInitPageMode = INITPAGEMODE.ACTIVATION
                '

            Case PAG.MENUUPDATE
                fn.idmenur = PAG.MENUMAIN
                '
                i = 0
                ReDim fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = DIRECTPROC.UPDATE_APPLICATION
                fn.voci(i).ids = modLingue.IDS.Aggiorna_applicazione
                '				
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = DIRECTPROC.UPDATE_DATABASE
                fn.voci(i).ids = modLingue.IDS.Aggiorna_DB
                '				
            Case PAG.MENUFUNCTIONS
                fn.idmenur = PAG.MENUMAIN

                ' In the EMEA market a report-management entry comes first. Both branches leave
                ' slot i allocated with inert defaults so the next lines can fill it as the
                ' versions entry. Example: EMEA gives reports at 0 and versions at 1; other
                ' markets give versions at 0.
                If gidMarket = GMARKET.EMEA Then
                    i = 0
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    fn.voci(i).ids = modLingue.IDS.Gestione_report
                    fn.voci(i).vaiapag = PAG.MENUREPORTS

                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                Else
                    i = 0
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                End If

                fn.voci(i).ids = modLingue.IDS.Visualizza_versioni
                fn.voci(i).vaiapag = PAG.VERSION
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Legal
                fn.voci(i).vaiapag = PAG.LEGAL
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Istantanea
                fn.voci(i).vaiapag = PAG.SNAPSHOT
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                ' The video entry becomes active only when app_GetOSTime succeeds and the value it
                ' returns is above 20100429; otherwise its param stays -1 and pressing it does
                ' nothing.
                If app_GetOSTime(lngos) Then
                    If lngos > 20100429 Then
                        fn.voci(i).param = DIRECTPROC.VIDEO
                    End If
                End If
                fn.voci(i).ids = modLingue.IDS.Istruzioni_video
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = DIRECTPROC.STAMPE
                fn.voci(i).ids = modLingue.IDS.Stampa
                '
                'TEST
                If gblnVDAChargeTest Then
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    fn.voci(i).ids = modLingue.IDS.VDA_Charge_Test
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = DIRECTPROC.CHARGETEST
                End If
                '---------
                If app_GetOSTime(lngos) Then
                    If lngos > 20151010 Then
                        i = i + 1
                        ReDim Preserve fn.voci(i)
                        fn.voci(i).vaiapag = PAG.init
                        fn.voci(i).param = -1
                        fn.voci(i).ids = modLingue.IDS.Printer_Test
                        fn.voci(i).vaiapag = PAG.PRINTERTEST
                    End If
                End If
                '
                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                ' DATA STORE
                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
                If StoreDataModule.DataStoreAccess.DataStoreEnabled Then
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).param = -1
                    fn.voci(i).vaiapag = PAG.MENUSTOREDATA
                    fn.voci(i).ids = modLingue.IDS.SData_Service_History
                    '
                End If
                '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++


            Case PAG.MENUREPORTS
                '
                fn.idmenur = PAG.MENUFUNCTIONS
                '
                i = 0
                ' Each report entry is a direct procedure. The SETUPUSER branches check that the
                ' report file exists before asking for confirmation.
                ReDim fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = DIRECTPROC.REPORTS_ESPORTA
                fn.voci(i).ids = modLingue.IDS.Esporta_Reports
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = DIRECTPROC.REPORTS_CANCELLA
                fn.voci(i).ids = modLingue.IDS.Cancella_Reports
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = DIRECTPROC.REPORTS_STAMPA
                fn.voci(i).ids = modLingue.IDS.Stampa_Reports
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = DIRECTPROC.REPORTS_VEDI
                fn.voci(i).ids = modLingue.IDS.Vedi_Reports

            ' Recovery, vacuum, charge, automatic and flushing pages. Esc goes back to the main
            ' menu.
            Case PAG.MENURRR
                '
                fn.idmenur = PAG.MENUMAIN
                '
                i = 0
                ReDim fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Recupero
                fn.voci(i).vaiapag = PAG.RECUPERO
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Vuoto
                fn.voci(i).vaiapag = PAG.VUOTO
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Carica
                fn.voci(i).vaiapag = PAG.CARICA
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Automatica
                fn.voci(i).vaiapag = PAG.AUTOMATICA
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Flushing
                fn.voci(i).vaiapag = PAG.FLUSHING

            Case PAG.MENUSETUP
                '
                fn.idmenur = PAG.MENUMAIN
                '
                i = 0
                ' First entry asks for the service password. On a match WAITUSER opens
                ' MENUSERVICE, so the service menu is reached only through this prompt from here.
                ReDim fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = DIRECTPROC.INPUTPWD_SERVICE
                fn.voci(i).ids = modLingue.IDS.Service
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Selezione_lingue
                fn.voci(i).vaiapag = PAG.I10
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Unita_di_misura
                fn.voci(i).vaiapag = PAG.I30
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Change_vacuum_oil
                fn.voci(i).vaiapag = PAG.U80
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Cambio_filtro
                fn.voci(i).vaiapag = PAG.U90
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Refrigerant_managment
                fn.voci(i).vaiapag = PAG.GESTIONEREFRIGERANTE
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Carica_bombola
                fn.voci(i).vaiapag = PAG.U30
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Adjust_tank_fill
                fn.voci(i).vaiapag = PAG.ADJUST_TANKFILL
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Calibration_check
                fn.voci(i).vaiapag = PAG.CC0

                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                ' The beeper entry is a direct procedure that toggles ini value 11 after
                ' confirmation.
                fn.voci(i).param = DIRECTPROC.SETUPBUZZER
                fn.voci(i).ids = modLingue.IDS.Set_beeper

                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Air_purge_info
                fn.voci(i).vaiapag = PAG.MANUALAIRPURGE
                ' Set while this menu is built, not when the entry is pressed. MENUSERVICE sets it
                ' to False, so the air-purge page sees the value from the last menu built: True
                ' from setup, False from service.
                gblnUserAirPurge = True
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Dati_garage
                fn.voci(i).vaiapag = PAG.I50

                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Impostazione_data_ora
                fn.voci(i).vaiapag = PAG.I20
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Retroilluminazione
                fn.voci(i).vaiapag = PAG.BACKLIGHT
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Hose_Flush
                fn.voci(i).vaiapag = PAG.HOSEFLUSH
                '
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Air_Flow_Calibration
                fn.voci(i).vaiapag = PAG.T80

                If gblnOilInEnable Then
                    ' Calibration Oil 1
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    fn.voci(i).ids = modLingue.IDS.Calibrate_Oil_Inject_1
                    fn.voci(i).vaiapag = PAG.T20
                End If


                If gblnOilOutEnable Then
                    ' Calibration Oil Drain
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    fn.voci(i).ids = modLingue.IDS.Calibrate_Out_Oil
                    fn.voci(i).vaiapag = PAG.T30
                End If

                If gblnDyeEnabled Then
                    ' Calibration Dye Inject
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    fn.voci(i).ids = modLingue.IDS.Calibrate_UV_Dye_Inject
                    fn.voci(i).vaiapag = PAG.T40
                End If

                'optional
                If gblnOilIn2Enable Then
                    ' Calibration Oil 2
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    fn.voci(i).ids = modLingue.IDS.Calibrate_Oil_Inject_2
                    fn.voci(i).vaiapag = PAG.T70
                End If

                'Configuration 
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                ' The setup menu's configuration entry targets I81, while the service menu's
                ' identically labelled entry targets I80.
                fn.voci(i).ids = modLingue.IDS.Configurations ' "Configuration"
                fn.voci(i).vaiapag = PAG.I81                     '+++++

                If gblnLanConfigEnable = True Then
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    fn.voci(i).ids = modLingue.IDS.Ethernet_Configuration
                    fn.voci(i).vaiapag = PAG.MENUETHERNET
                End If

                ' Wi-Fi configuration needs both the menu flag and gblnWIFIDllPresent; if either
                ' is off, no entry is added.
                If gblnWIFIMenu Then
                    If gblnWIFIDllPresent Then
                        i = i + 1
                        ReDim Preserve fn.voci(i)
                        fn.voci(i).vaiapag = PAG.MENUWIFI
                        fn.voci(i).param = -1
                        fn.voci(i).ids = modLingue.IDS.WIFI_wifi_configurations
                    End If
                End If

                ' The network test entry is added without the init default and opens the
                ' network-info submenu.
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).param = -1
                fn.voci(i).vaiapag = PAG.MENUNETWORKINFO   '+++++
                fn.voci(i).ids = modLingue.IDS.NET_Test_Network_Connection

                ' Bluetooth configuration appears only with gblnBTmenu. Its submenu label depends
                ' on the current enable state.
                If gblnBTmenu Then
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    fn.voci(i).ids = modLingue.IDS.BlueTooth_Configuration
                    fn.voci(i).vaiapag = PAG.MENUBLUETOOTH
                End If

            ' Reached after the service password. Esc returns to the setup menu, and the first
            ' entry asks for the production password before MENUPRODUCTION opens.
            Case PAG.MENUSERVICE
                '
                fn.idmenur = PAG.MENUSETUP
                '
                i = 0
                ReDim fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = DIRECTPROC.INPUTPWD_PRODUCTION
                fn.voci(i).ids = modLingue.IDS.Produzione
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Tarature
                fn.voci(i).vaiapag = PAG.MENUTARATURE



                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Configurations ' "Configuration"
                fn.voci(i).vaiapag = PAG.I80

                'Service Vacuum
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Service_vacuum
                fn.voci(i).vaiapag = PAG.SV0

                'Service Leak Test
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Service_leak_test
                fn.voci(i).vaiapag = PAG.SL0

                ' Test Input
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Test_ingressi
                fn.voci(i).vaiapag = PAG.INTEST

                ' Test output
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Test_uscite
                fn.voci(i).vaiapag = PAG.OUTTEST
                'Keybord Test
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Keypad_test
                fn.voci(i).vaiapag = PAG.KEYPAD

                ' Gas Analyser
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Gas_Analyser
                fn.voci(i).vaiapag = PAG.GASANALYSER
                ' With no gas analyser the entry stays listed but is made inert.
                If gblnGasAnalyser = False Then
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                End If

                'Install Routine
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Install_routine
                fn.voci(i).vaiapag = PAG.INSTALL

                'Board Test
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Board_test
                fn.voci(i).vaiapag = PAG.BOARDTEST
                '
                '
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Maintenance_count
                fn.voci(i).vaiapag = PAG.COUNTERS
                ' '

                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Air_purge_info
                fn.voci(i).vaiapag = PAG.MANUALAIRPURGE
                ' Clears the user air-purge flag while the service menu is built (see the matching
                ' assignment in MENUSETUP).
                gblnUserAirPurge = False

                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Set_tank_tare
                fn.voci(i).vaiapag = PAG.TT0

                '******************************
                ' Market Target
                '******************************
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Market_target
                fn.voci(i).vaiapag = PAG.MARKET
                '
                ' Set UL
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Set_UL
                fn.voci(i).vaiapag = PAG.UL0

                'prepare to ship
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                ' param 0 is DIRECTPROC.PREPARETOSHIP, the enum's first member, so this entry runs
                ' the ship-mode prompt.
                fn.voci(i).param = 0
                fn.voci(i).ids = modLingue.IDS.Prepare_to_ship
                '
                ' Display pressures
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Display_pressures
                ' Display entries share the SERVICEDISPLAY page and differ only in param, which
                ' wMenu_Automa copies into gModeServiceDisplay before opening the page. This one
                ' passes 1.
                fn.voci(i).vaiapag = PAG.SERVICEDISPLAY
                fn.voci(i).param = 1

                ' Display drain Scale Oil
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Display_drain_scale_oil
                fn.voci(i).vaiapag = PAG.SERVICEDISPLAY
                ' Same page with mode 4 for the drain scale oil display.
                fn.voci(i).param = 4


                ' Display injection Scale
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Display_injection_scale
                fn.voci(i).vaiapag = PAG.SERVICEDISPLAY
                ' Same page with mode 3 for the injection scale display.
                fn.voci(i).param = 3

                ' Display 
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Display_test
                fn.voci(i).vaiapag = PAG.DISPLAY
                '
                ' factory setting
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = DIRECTPROC.FACTORY_SETTING
                ' Factory setting runs as a direct procedure that first checks for the two
                ' factory-setting files.
                fn.voci(i).ids = modLingue.IDS.Factory_Setting

            Case PAG.MENUTARATURE

                ' Autozero Scale 
                fn.idmenur = PAG.MENUSERVICE
                ' Calibration submenu. Autozero is listed only when all four of oil-in, dye,
                ' oil-out and second oil-in are enabled. Otherwise slot 0 is reused for the tank
                ' calibration entry. Example: all enabled gives autozero at 0 and tank at 1; any
                ' missing gives tank at 0.
                i = 0
                ReDim fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                If gblnOilInEnable And gblnDyeEnabled And gblnOilOutEnable And gblnOilIn2Enable Then
                    fn.voci(i).ids = modLingue.IDS.Autozero_bilance ' "Autozero Scale"
                    fn.voci(i).vaiapag = PAG.U50
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                End If
                ' Calibration refrigerant Tank
                fn.voci(i).ids = modLingue.IDS.Taratura_bombola ' "Calibration Refrigerant"
                fn.voci(i).vaiapag = PAG.T10

                If gblnOilInEnable Then
                    ' Calibration Oil 1
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    fn.voci(i).ids = modLingue.IDS.Calibrate_Oil_Inject_1
                    fn.voci(i).vaiapag = PAG.T20
                End If


                If gblnOilOutEnable Then
                    ' Calibration Oil Drain
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    fn.voci(i).ids = modLingue.IDS.Calibrate_Out_Oil
                    fn.voci(i).vaiapag = PAG.T30
                End If

                If gblnDyeEnabled Then
                    ' Calibration Dye Inject
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    fn.voci(i).ids = modLingue.IDS.Calibrate_UV_Dye_Inject
                    fn.voci(i).vaiapag = PAG.T40
                End If

                'optional
                If gblnOilIn2Enable Then
                    ' Calibration Oil 2
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    fn.voci(i).ids = modLingue.IDS.Calibrate_Oil_Inject_2
                    fn.voci(i).vaiapag = PAG.T70
                End If

                ' Calibration Ext Temp Sensor 
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Taratura_T_Ext ' "Calibration External Temp"
                fn.voci(i).vaiapag = PAG.T50

                ' Calibration Tank Temp 
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Taratura_T_Bombola ' "Calibration Tank Temp"
                fn.voci(i).vaiapag = PAG.T60

                'Air Flow Calibration
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Air_Flow_Calibration
                fn.voci(i).vaiapag = PAG.T80
                ' Air-flow calibration stays listed, but it is made inert when the IO setup value
                ' bAirFlowEnable is below 1.
                ios = IOSETUPVAL.bAirFlowEnable
                io_GetData(TYPEDATA.VALUE, ios, valF)
                If valF < 1 Then
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1

                End If

            Case PAG.MENUPRODUCTION
                '
                fn.idmenur = PAG.MENUSERVICE
                '
                i = 0
                ReDim fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                ' First production entry restarts the production test through a confirmation
                ' prompt. The next entry resumes it by opening the page directly.
                fn.voci(i).param = DIRECTPROC.STARTPRODUCTIONTEST
                fn.voci(i).ids = modLingue.IDS.Start_production_test
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Resume_production_test
                fn.voci(i).vaiapag = PAG.PRODUCTIONTEST
                ' Set while the menu is built, so the production test page sees "resumed" whenever
                ' it is entered after this menu was built, unless the start procedure changes
                ' state first.
                gblnProductionTestResumed = True
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Brand
                fn.voci(i).vaiapag = PAG.BRAND
                '
                ' Test Elio 
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Test_elio
                fn.voci(i).vaiapag = PAG.S50
                '
                ' Abilitazioni 
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Abilitazioni
                fn.voci(i).vaiapag = PAG.I60
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Air_purge_info
                fn.voci(i).vaiapag = PAG.MANUALAIRPURGE
                '
                ' Transducer test
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Transducer_test
                fn.voci(i).vaiapag = PAG.SERVICEDISPLAY
                ' Transducer test uses the shared service display page with mode 2.
                fn.voci(i).param = 2
                '
                ' HP Test
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.HP_test
                fn.voci(i).vaiapag = PAG.HT0
                '
                ' Recovery Pump test
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Test_recupero
                fn.voci(i).vaiapag = PAG.R00
                ' Also set at build time: the recovery test page is told it was launched from the
                ' menu.
                modIo.gblnModeRecupero = LAUCHTESTPAGE.FROM_MENU
                '
                '
                ' Drain Oil Scale test
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Test_Drain_Oil
                fn.voci(i).vaiapag = PAG.CF0                       '+++++
                ' The drain-oil scale test opens CF0 with CFTRIAL.SERVICESCALEOIL. Because the
                ' target is CF0, wMenu_Automa copies the param into gModeTrial.
                fn.voci(i).param = CFTRIAL.SERVICESCALEOIL
                '
                ' vacuum  test
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Test_vuoto
                fn.voci(i).vaiapag = PAG.V00

                '
                ' Test carica 
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Test_carica
                fn.voci(i).vaiapag = PAG.CF0
                ' Charge test on the same CF0 page, in pre-charge mode.
                fn.voci(i).param = CFTRIAL.PRECHGREFR
                '
                ' Vent unit test
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Vent_unit
                fn.voci(i).vaiapag = PAG.VU0
                ' Vent unit test: the vacuum test page mode is set to FROM_MENU while the menu is
                ' built.
                modIo.gblnModeVacuum = LAUCHTESTPAGEVACUUM.FROM_MENU

                '
                ' Numero di serie 
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Numero_di_serie
                fn.voci(i).vaiapag = PAG.I70
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                ' param 0 again selects DIRECTPROC.PREPARETOSHIP.
                fn.voci(i).param = 0
                fn.voci(i).ids = modLingue.IDS.Prepare_to_ship
                '
                ' Imposta data 
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Impostazione_data_ora
                fn.voci(i).vaiapag = PAG.I20

                '
                ' VDA Pressure Test 
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.VDA_Pressure_Test
                fn.voci(i).vaiapag = PAG.VDAPRESSURETEST
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Production_Keypad_test
                fn.voci(i).vaiapag = PAG.KEYPAD
                '
                ' Test Step
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Output_Step_Test
                fn.voci(i).vaiapag = PAG.CF0                          '++++
                ' Output step test reuses CF0 with the production step-test mode.
                fn.voci(i).param = CFTRIAL.PRODSTEPTEST
                '
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Oil_Inject_Test
                fn.voci(i).vaiapag = PAG.OILINJECTTEST

                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Maintenance_count
                fn.voci(i).vaiapag = PAG.COUNTERS
            ' Personal-database submenu. Select and delete open their pages only when the personal
            ' CSV exists in the application folder; insert is always active.
            Case PAG.MENUDBPERSONALE
                fn.idmenur = PAG.MENUDBASE

                i = 0
                ReDim fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Seleziona_modello
                If IO.File.Exists(App.strPath & "R1234YFdbp.csv") Then
                    fn.voci(i).vaiapag = PAG.D21
                End If

                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Inserisci_modello
                fn.voci(i).vaiapag = PAG.D22

                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Elimina_modello
                If IO.File.Exists(App.strPath & "R1234YFdbp.csv") Then
                    fn.voci(i).vaiapag = PAG.D23
                End If
                '
            Case PAG.MENUDBASE
                ' The Esc target depends on where the menu was opened from. A gPagp other than
                ' MENUMAIN, STBY or MENUDBPERSONALE leaves idmenur as the previous menu left it.
                If gPagp = PAG.MENUMAIN Then
                    fn.idmenur = PAG.MENUMAIN
                End If
                If gPagp = PAG.STBY Or gPagp = PAG.MENUDBPERSONALE Then
                    fn.idmenur = PAG.STBY
                End If
                ' For the two special unit configurations, that configuration's database entry is
                ' listed first and any online databases follow. Other configurations list online
                ' databases first and put the personal-database entry last.
                If gUnitConfiguration = UNITCONFIGRATION.PRIVIBEX Or gUnitConfiguration = UNITCONFIGRATION.DALRODEX_VALROFEN Then
                    i = 0
                    If i = 0 Then
                        ReDim fn.voci(i)
                    Else
                        ReDim Preserve fn.voci(i)
                    End If
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    If gUnitConfiguration = UNITCONFIGRATION.PRIVIBEX Then
                        ' ids -2 makes the translation loop skip this entry, so the literal
                        ' caption set next is shown.
                        fn.voci(i).ids = -2
                        fn.voci(i).strdes = "PRIVIBEX DataBase"
                        fn.voci(i).vaiapag = PAG.D21
                    ElseIf gUnitConfiguration = UNITCONFIGRATION.DALRODEX_VALROFEN Then
                        fn.voci(i).ids = -2
                        fn.voci(i).strdes = "Dalrodex-Valrofen DataBase"
                        fn.voci(i).vaiapag = PAG.D21
                    Else
                        fn.voci(i).ids = modLingue.IDS.DB_personale
                        fn.voci(i).vaiapag = PAG.MENUDBPERSONALE
                    End If
                    '
                    If gblnDbOnLine Then
                        ' One entry per online database: it opens D11 with param x, which
                        ' wMenu_Automa copies into gidDbSel. gauDbIds(x).idmenu records the
                        ' entry's position. Example: two databases after the first entry take
                        ' positions 1 and 2, with params 0 and 1.
                        For x = 0 To (gauDbIds.Length - 1)
                            i = i + 1
                            ReDim Preserve fn.voci(i)
                            fn.voci(i).vaiapag = PAG.init
                            fn.voci(i).param = -1
                            fn.voci(i).ids = -2
                            fn.voci(i).strdes = gauDbIds(x).strDes
                            fn.voci(i).vaiapag = PAG.D11
                            fn.voci(i).param = x
                            gauDbIds(x).idmenu = i
                        Next
                    End If

                Else
                    ' Starts at -1 so the first database lands at index 0. With no online
                    ' databases, i reaches 0 at the next step and a plain ReDim makes a one-entry
                    ' list.
                    i = -1
                    If gblnDbOnLine Then
                        For x = 0 To (gauDbIds.Length - 1)
                            i = i + 1
                            ReDim Preserve fn.voci(i)
                            fn.voci(i).vaiapag = PAG.init
                            fn.voci(i).param = -1
                            fn.voci(i).ids = -2
                            fn.voci(i).strdes = gauDbIds(x).strDes
                            fn.voci(i).vaiapag = PAG.D11
                            fn.voci(i).param = x
                            gauDbIds(x).idmenu = i
                        Next
                    End If
                    i = i + 1
                    ' i is 0 only when no database entries were added. In that case the previous
                    ' menu's array is replaced instead of extended. Example: three databases
                    ' occupy 0 to 2 and the personal entry becomes index 3.
                    If i = 0 Then
                        ReDim fn.voci(i)
                    Else
                        ReDim Preserve fn.voci(i)
                    End If
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = -1
                    If gUnitConfiguration = UNITCONFIGRATION.PRIVIBEX Then
                        fn.voci(i).ids = -2
                        fn.voci(i).strdes = "PRIVIBEX DataBase"
                        fn.voci(i).vaiapag = PAG.D21
                    ElseIf gUnitConfiguration = UNITCONFIGRATION.DALRODEX_VALROFEN Then
                        fn.voci(i).ids = -2
                        fn.voci(i).strdes = "Dalrodex-Valrofen DataBase"
                        fn.voci(i).vaiapag = PAG.D21
                    Else
                        fn.voci(i).ids = modLingue.IDS.DB_personale
                        fn.voci(i).vaiapag = PAG.MENUDBPERSONALE
                    End If
                End If

            Case PAG.MENUETHERNET
                '
                fn.idmenur = PAG.MENUSETUP
                '
                i = 0
                ReDim fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                ' DHCP is applied immediately as a direct procedure; static IP opens its own page.
                fn.voci(i).param = DIRECTPROC.ETHERNET_DHCP
                fn.voci(i).ids = modLingue.IDS.DHCP
                '				
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Static_IP
                fn.voci(i).vaiapag = PAG.I90
                '				
                '
            Case PAG.MENUWIFI
                '
                fn.idmenur = PAG.MENUSETUP
                '
                i = 0
                ReDim fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.WIFI_search_networks
                fn.voci(i).vaiapag = PAG.WIFI
                '				
                '
            Case PAG.MENUNETWORKINFO
                '
                fn.idmenur = PAG.MENUSETUP
                '
                i = 0
                ' Network-info entries set their page directly without the init default. The ping
                ' entry is a direct procedure that asks for an address.
                ReDim fn.voci(i)
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.NET_Ethernet_Status
                fn.voci(i).vaiapag = PAG.LAN_INFO
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.NET_WiFi_Status
                fn.voci(i).vaiapag = PAG.WIFI_INFO

                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.NET_WiFi_Signal_Strength
                fn.voci(i).vaiapag = PAG.WIFI_SIGNAL_STRENGHT
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = DIRECTPROC.NETWORK_PING
                fn.voci(i).ids = modLingue.IDS.NET_Ping

                ' The file-download test entry appears only when gblnIde is set.
                If gblnIde Then
                    '
                    i = i + 1
                    ReDim Preserve fn.voci(i)
                    fn.voci(i).vaiapag = PAG.init
                    fn.voci(i).param = DIRECTPROC.DOWNLOADFILE
                    fn.voci(i).ids = modLingue.IDS.Test_circuito
                End If


            Case PAG.MENUBLUETOOTH
                '
                fn.idmenur = PAG.MENUSETUP
                '
                i = 0
                ReDim fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = DIRECTPROC.ENABLEDISABLE_BT
                ' The caption reflects the Bluetooth state when the menu is built. The toggle
                ' procedure returns to idmenur afterwards, so this submenu is rebuilt before the
                ' label is seen again.
                fn.voci(i).ids = IIf(Not gblnBTFunctionEnable, modLingue.IDS.Enable_BlueTooh, modLingue.IDS.Disable_BlueTooth)
                '				
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = -1
                fn.voci(i).ids = modLingue.IDS.Pair_Device
                fn.voci(i).vaiapag = PAG.BLUETOOTH
                '
                i = i + 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).param = DIRECTPROC.UNPAIR_BT
                fn.voci(i).ids = modLingue.IDS.Reset_Device_Paired

            Case PAG.MENUSTOREDATA

                fn.idmenur = PAG.MENUFUNCTIONS
                '
                i = 0
                '

                ReDim fn.voci(i)
                ' Print and delete open their pages; deleting all records is a direct procedure
                ' with a confirmation prompt.
                fn.voci(i).param = -1
                fn.voci(i).vaiapag = PAG.PRINTDATA
                fn.voci(i).ids = modLingue.IDS.SData_Print_Data_Record

                i += 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).param = -1
                fn.voci(i).vaiapag = PAG.DELETEDATA
                fn.voci(i).ids = modLingue.IDS.SData_Delete_Data_Records

                i += 1
                ReDim Preserve fn.voci(i)
                fn.voci(i).param = DIRECTPROC.CLEARALLDATA
                fn.voci(i).vaiapag = PAG.init
                fn.voci(i).ids = modLingue.IDS.SData_Delete_All_Data_Records


        End Select
        '
        ' translate label 
        '
        For i = 0 To (fn.voci.Length - 1)
            If fn.voci(i).ids > -1 Then
                fn.voci(i).strdes = modLingue.lng_Gets(fn.voci(i).ids)
            End If
        Next
    End Sub
    '
    Private Function IsPagMenu(ByVal pg As PAG) As Boolean
        ' Treats a page as a menu when its enum name starts with "MENU". Example: PAG.MENUSETUP
        ' gives True and PAG.STBY gives False. A value with no named member converts to digits and
        ' gives False.
        Dim str As String
        ' '
        str = pg.ToString()
        IsPagMenu = str.StartsWith("MENU")
    End Function
    '
    Private Function CtlSetupMenu() As Integer
        ' Lays out the current screen page of the menu. If the page changed since the last call,
        ' it first saves the previous menu position into fn and calls SetupMenu. It then computes
        ' the screen-page count, arrow state and entry count, places Esc, OK, arrow and slot
        ' controls, adds them to fMain, and restores the highlighted slot for some pages. It needs
        ' fn.voci to be non-empty, because layout and FontMenu index into it.
        Dim i As Integer
        Dim imax As Integer
        Dim bln As Boolean
        Dim bln0 As Boolean
        Dim blnLast As Boolean
        Dim ret As Integer
        Dim x As Integer
        Dim y As Integer
        Dim xc As Integer
        Dim yc As Integer
        Dim xp As Integer
        Dim yp As Integer
        Dim fnt As Integer
        Dim rc As Integer
        Dim h As Integer
        Dim w As Integer
        Dim txt As String
        Dim dy As Integer '#def
        'lauout
        app_InitCtls((CTL.last - 1))
        '
        ' salva la pagina del MENU se e stato cambiato
        '
        If gPagp <> gPag Then
            fn.paginap = fn.pagina       ' salva la pagina corrente
            fn.idmenup = fn.idmenu       ' salva la pagina del MENU corrente
            If IsPagMenu(gPagp) Then        ' se la pagina precende e di menu
                fn.idmenupadre = gPagp      ' salva la pagina padre 
            Else
                ' A previous page that is neither a menu nor above PAG.init resets the parent to
                ' init. Any other non-menu page leaves the parent unchanged.
                If gPagp <= PAG.init Then
                    fn.idmenupadre = PAG.init
                End If
            End If
            fn.pagina = 0                ' imposta pagina iniziale
            fn.idmenu = gPag             ' corrente 
            ' Re-entering the same menu, for example after a page-arrow press reopens fn.idmenu,
            ' keeps the saved screen page. Coming from standby always starts at page 0.
            If fn.idmenup = fn.idmenu Then
                If gPagp <> PAG.STBY Then
                    fn.pagina = fn.paginap  ' se vioene dalla stessa pagina di menu ricarica la pagina
                End If
            End If
            SetupMenu()                   ' costruisce il menu (fn.voci) 
        End If
        '
        ' Calcola le pagine del MENU 
        ' la velocita e di 6 voci per pagina 
        ' mette in fn.pagina la pagina attuale del MENU 
        '
        imax = (fn.voci.Length - 1) \ LAY_MENUNUM
        ' imax is the last screen page index. Example: 14 entries give (14 - 1) \ 6 = 2, so screen
        ' pages 0, 1 and 2; bln0 marks the first, blnLast the last, and bln a middle page.
        bln0 = IIf(fn.pagina = 0, True, False)
        blnLast = IIf(fn.pagina = imax, True, False)
        bln = IIf(bln0 = False And blnLast = False, True, False)
        '
        ' conta il numero di voci in questa pagina 
        ' setta la intNumVoci con il numero di voci 
        '
        intNumVoci = LAY_MENUNUM
        ' Only the last screen page can be short. Example: 14 entries give 14 Mod 6 = 2 buttons
        ' there. A multiple of six leaves the full 6, because Mod gives 0.
        If blnLast And (fn.voci.Length Mod 6) <> 0 Then
            intNumVoci = (fn.voci.Length Mod 6) ' finisce il menu 
        End If
        '
        'setta font
        '
        fnt = FontMenu(fn.pagina, intNumVoci)
        '
        Dim x0 As Integer                ' coor x fdel pulsante 
        Dim x1 As Integer                ' coor x fdel pulsante 
        Dim xs As Integer

        Dim s As String
        s = ""
        ' Arrow state: a single screen page shows no arrows, the first page ">" (RIGHT), the last
        ' "<" (LEFT), and middle pages "<>" (LEFTRIGHT).
        If bln0 And blnLast Then
            idArrows = BTNARROWS.none
        Else
            If bln Then
                s = "<>"
                idArrows = BTNARROWS.LEFTRIGHT
            Else
                If bln0 Then
                    idArrows = BTNARROWS.RIGHT
                    s = ">"
                Else
                    idArrows = BTNARROWS.LEFT
                    s = "<"
                End If
            End If
        End If
        '
        h = 27
        ' Button height, vertical spacing and extra left offset for the slot buttons and their
        ' icons.
        dy = 28 ' distanza y
        w = LAY_MENUWIDTHCTL
        xs = 5
        '
        ' imposta funzione 
        '
        rc = 0
        ' rc pushes a short last page down to centre it: missing slots × 27 / 6. Example: 2
        ' buttons leave 4 missing, so rc = 108 \ 6 = 18 pixels. Full pages give rc = 0.
        i = intNumVoci Mod 6
        If i > 0 Then
            i = 6 - i
            rc = i * 27
            rc \= 6
        End If


        ' Esc and OK use the shared horizontal button bar. OK is hidden in the plain menu and
        ' shown again only by procedure prompts.
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)
        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
        '
        i = CTL.BTNARROWS
        gCtl.Ctl(i).Text = s
        ' The arrow button sits at a fixed spot below the slots and shows "<", ">" or "<>". It is
        ' hidden when idArrows is none.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTN, New Point(71, 217), New Size(61, 23), gColForeMenu, gColBackButton, True, False, gColBackButton, StringAlignment.Center, _
            StringAlignment.Center, fnt, False, BTNHORMAP.H1)
        gCtl.Ctl(i).ctl.Visible = IIf(idArrows = BTNARROWS.none, False, True)

        '
        ' update button voci
        '
        For i = 0 To (intNumVoci - 1)
            ' Entry index for the slot, e.g. screen page 1, slot 3 gives entry 9.
            y = ((fn.pagina * LAY_MENUNUM) + i)
            gCtl.Ctl(i).Text = fn.voci(y).strdes   ' cambia la descrizione al pulsante 
            '
            ' setup buttons 
            ' 
            x = LAY_MENUXCTL
            ' Slot i sits at x = 5 + 35 and y = 40 + 28*i + rc. Its icon uses the same y at x = 5
            ' + 5 and control index i + 9.
            y = LAY_MENUYBASE + (i * dy)
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTN, New Point((xs + x), (rc + y)), New Size(w, h), gColForeMenu, gColBackButton, True, False, gColBackButton, StringAlignment.Center, StringAlignment.Center, fnt, True, BTNHORMAP.last)
            '
            x = LAY_MENUXPIC
            app_LayoutAndSetCtl((i + 9), CTLLAYOUTTYPE.BTNVPIC, (xs + x), (rc + y), LAY_MENUWPIC, LAY_MENUHPIC)
        Next
        '
        fMain.SuspendLayout()
        ' Adds Esc, OK and the arrow button (controls 18 to 20) to the form, then only the slot
        ' buttons and icons in use, so unused slots stay off the form.
        For i = CTL.BTNESC To CTL.last - 1
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        '
        For i = 0 To (intNumVoci - 1)
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
            gCtl.Ctl(i).ctl.Visible = True
        Next
        For i = 9 To (9 + (intNumVoci - 1))
            fMain.Controls.Add(gCtl.Ctl(i).ctl)    ' aggiunge le pic
            gCtl.Ctl(i).ctl.Visible = True          ' mostra solo le voci utilizzate                 
            gCtl.Ctl(i).ctl.Invalidate()
        Next
        ' Created once with 124 entries, indexed by menu page value, to remember the highlighted
        ' slot per menu across redraws.
        If IsNothing(aKeySelected) Then
            ReDim aKeySelected(123)
        End If
        '
        If (gPag >= PAG.S50 And gPag <= PAG.VF0) Then
            gCtl.Ctl(CType(aKeySelected(fn.idmenu), Integer)).ctl.BackColor = gColBackButtonSelected
            idKeySel = aKeySelected(fn.idmenu)
        End If
        fMain.ResumeLayout(False)

    End Function
    '
    Public Sub wMenu_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' State machine for the menu pages, called repeatedly by the page loop. intMode INIT
        ' restarts, GOTOSTS forces a state from intParam, and KEYPC passes a control index or key
        ' code in intParam. Inside one call the loop keeps stepping while a state sets bln to True
        ' and returns once a state waits for input. proc is Static because a procedure is chosen
        ' in one call (SETUPUSER) and answered in a later call (WAITUSER).
        Dim intCtlFocus As Integer = -1
        Dim idiomsg As IOMSG = -1
        Dim aiomsg As Integer = -1
        '
        Static proc As DIRECTPROC = -1
        Static blnAbortButtonDone As Boolean = False
        Dim bln As Boolean
        Dim pagOn As PAG
        Dim i As Integer
        '
        '
        '
        ' get key selctor 
        If intMode = AUTOMA.INIT Then
            intStsMenu = STSMENU.init
        End If
        '
        If intMode = AUTOMA.GOTOSTS Then
            intStsMenu = CType(intParam, STSMENU)
        End If
        '
        If intMode = AUTOMA.KEYPC Then
            intCtlFocus = intParam
        End If
        '
        If intMode = AUTOMA.IOMESSAGE Then
            idiomsg = intParam
            aiomsg = intOption
        End If
        '
        Do While True
            bln = False
            ' Lets queued UI events run on each step, since long procedures here run on the UI
            ' thread.
            Application.DoEvents()

            Select Case intStsMenu
                Case STSMENU.init
                    ' Clears the form's controls and moves to LAYOUT in the same call, because bln
                    ' is True.
                    app_TogliControlli(fMain)
                    intStsMenu = STSMENU.LAYOUT
                    bln = True
                    gstrTitleProcedure = PAG.MENUMAIN.ToString
                Case STSMENU.LAYOUT
                    ' Draws the menu, puts IO in idle and clears the abort and page-change flags.
                    ' intMode and intCtlFocus are reset so the key that caused the redraw is not
                    ' handled again; bln stays False, so INPUT runs on the next call.
                    CtlSetupMenu()
                    io_GoProcedure(IOPROC.IDLE)
                    gblnOnChangePag = False
                    gblnAbortUser = False
                    gblnAbortProc = False
                    intStsMenu = STSMENU.INPUT
                    intMode = -1
                    intCtlFocus = -1
                Case STSMENU.INPUT
                    ' With no key in this call there is nothing to do beyond the wireless check,
                    ' so the call returns.
                    app_CheckWireless()
                    If intCtlFocus = -1 Then
                        Exit Do
                    End If
                    ' Code 37 becomes page-left (1000) only when a left arrow is offered, and code
                    ' 39 becomes page-right (1001) only for a right arrow. Paging also resets the
                    ' remembered slot to 0.
                    If intCtlFocus = 37 AndAlso (idArrows = uMenu.BTNARROWS.LEFT Or idArrows = uMenu.BTNARROWS.LEFTRIGHT) Then
                        intCtlFocus = 1000
                        idKeySel = 0
                        aKeySelected(fn.idmenu) = idKeySel
                    End If
                    If intCtlFocus = 39 AndAlso (idArrows = uMenu.BTNARROWS.RIGHT Or idArrows = uMenu.BTNARROWS.LEFTRIGHT) Then
                        intCtlFocus = 1001
                        idKeySel = 0
                        aKeySelected(fn.idmenu) = idKeySel
                    End If
                    ' Code 38 moves the highlight up one slot, clamped at 0, repainting the slot
                    ' below as normal. Example: from slot 2, slot 2 turns normal and slot 1 turns
                    ' selected.
                    If intCtlFocus = 38 Then
                        idKeySel = idKeySel - 1
                        If idKeySel < 0 Then
                            idKeySel = 0
                        Else
                            gCtl.Ctl(idKeySel + 1).ctl.BackColor = gColBackButton
                            gCtl.Ctl(idKeySel).ctl.BackColor = gColBackButtonSelected

                        End If
                    End If                   '
                    ' Code 40 moves the highlight down, clamped at intNumVoci - 1 so it never
                    ' leaves the buttons of this screen page.
                    If intCtlFocus = 40 Then
                        idKeySel = idKeySel + 1
                        If idKeySel > intNumVoci - 1 Then
                            idKeySel = intNumVoci - 1
                        Else
                            gCtl.Ctl(idKeySel - 1).ctl.BackColor = gColBackButton
                            gCtl.Ctl(idKeySel).ctl.BackColor = gColBackButtonSelected
                        End If
                    End If
                    ' OK in the plain menu presses the highlighted slot by turning the code into
                    ' that slot's index.
                    If intCtlFocus = CTL.BTNOK Then
                        intCtlFocus = idKeySel
                    End If
                    Select Case intCtlFocus
                        ' Esc goes to idmenur, unless a database-browse request set a return page,
                        ' or a service menu would be reached during main init, in which case
                        ' standby is used.
                        Case CTL.BTNESC
                            ' Reloads the remembered slot for this menu before leaving.
                            idKeySel = aKeySelected(fn.idmenu) ' verifica per lindice controllo è ok
                            bln = True
                            intStsMenu = STSMENU.done
                            pagOn = app_GotoPag(fn.idmenur)
                            If gblnBrowseDbRequest = True Then
                                If gPagReturn <> PAG.init Then
                                    pagOn = app_GotoPag(gPagReturn)
                                End If
                            End If
                            If gblnOnInitMain And pagOn = PAG.MENUSERVICE Then
                                pagOn = app_GotoPag(PAG.STBY)
                            End If
                            ' Leaving the RRR menu while that procedure flag is set sends a STOP
                            ' event for the running service.
                            If gPag = PAG.MENURRR Then
                                If gblnAsanetProcedure Then
                                    ce_SendEventData(uAsanet.AsanetRunningService.ordine & ";" & "STOP")
                                End If
                            End If
                        Case 1000 'Btn Sinistra
                            ' Changes the screen page and reopens the same menu. CtlSetupMenu then
                            ' keeps fn.pagina, because the menu id is unchanged.
                            fn.pagina = fn.pagina - 1
                            bln = True
                            pagOn = app_GotoPag(fn.idmenu)
                            intStsMenu = STSMENU.done
                        Case 1001 'Btn Destra
                            fn.pagina = fn.pagina + 1
                            bln = True
                            pagOn = app_GotoPag(fn.idmenu)
                            intStsMenu = STSMENU.done
                        ' A slot press: the old highlight is cleared, the pressed slot is
                        ' highlighted and remembered, and the entry index is computed.
                        Case 0 To (LAY_MENUNUM - 1)
                            Try
                                Dim y As Integer
                                gCtl.Ctl(idKeySel).ctl.BackColor = gColBackButton           'Ripristino color del tasto  precedente
                                gCtl.Ctl(intCtlFocus).ctl.BackColor = gColBackButtonSelected 'Evidenzio in grigio il pulsante selezionato
                                aKeySelected(fn.idmenu) = intCtlFocus
                                ' Entry index = screen page × 6 + slot, e.g. page 2, slot 1 gives
                                ' entry 13. An index past the list throws and is handled by the
                                ' Catch below.
                                y = ((fn.pagina * LAY_MENUNUM) + (intCtlFocus - CTL.BTN0))
                                If fn.voci(y).vaiapag <> PAG.init Then
                                    'Interventi eseguiti prima del cambio pagina
                                    If fn.voci(y).param > -1 Then
                                        Select Case fn.voci(y).vaiapag
                                            Case PAG.R00, PAG.CF0
                                                gModeTrial = CType(fn.voci(y).param, GIDTRIAL)
                                            Case PAG.D11
                                                gidDbSel = fn.voci(y).param
                                            Case PAG.SERVICEDISPLAY
                                                gModeServiceDisplay = CType(fn.voci(y).param, GIDSERVICEDISPLAY)
                                        End Select

                                    End If
                                    bln = True
                                    pagOn = app_GotoPag(fn.voci(y).vaiapag)
                                    intStsMenu = STSMENU.done
                                Else
                                    ' Entries without a page run their DIRECTPROC in SETUPUSER
                                    ' during this same call. An entry with param -1 is ignored and
                                    ' the menu keeps waiting.
                                    If fn.voci(y).param > -1 Then
                                        proc = CType(fn.voci(y).param, DIRECTPROC)
                                        bln = True
                                        intStsMenu = STSMENU.SETUPUSER
                                    End If
                                    '
                                End If
                            Catch ex As Exception
                                ' Any failure while handling the press shows a timed error and
                                ' returns to the previous page.
                                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(modLingue.IDS.Attention) & vbLf & lng_Gets(modLingue.IDS.undeterminated_error) & lng_Gets(IDS.WIFI_Please_retry), 3000)
                                bln = True
                                pagOn = app_GotoPag(gPagp)
                                intStsMenu = STSMENU.done
                            End Try

                    End Select
                '
                '
                Case STSMENU.SETUPUSER
                    ' Prepares the chosen procedure: shows its prompt, sets which of Esc and OK
                    ' are visible, and moves to WAITUSER. When a precondition fails, it shows a
                    ' timed message and returns to INPUT instead.
                    Select Case proc

                        ' Ship-mode confirmation; the answer is handled in WAITUSER.
                        Case DIRECTPROC.PREPARETOSHIP
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            gCtl.Ctl(CTL.BTNARROWS).ctl.Visible = False
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Impostazione_Ship_Mode) & vbLf & lng_Gets(IDS.Bloccare_la_macchina_QUESTION))
                            intStsMenu = STSMENU.WAITUSER

                        Case DIRECTPROC.STARTPRODUCTIONTEST
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            gCtl.Ctl(CTL.BTNARROWS).ctl.Visible = False
                            str = lng_Gets(modLingue.IDS.Production_session_Will_be_restarted) & vbLf & lng_Gets(modLingue.IDS.Press_ok_to_continue) & vbLf & lng_Gets(modLingue.IDS.Press_ESC_to_cancel)
                            app_MsgBox(True, MSGBOXTYP.INFO, str)
                            intStsMenu = STSMENU.WAITUSER
                            '
                        Case DIRECTPROC.INPUTPWD_SERVICE, DIRECTPROC.INPUTPWD_PRODUCTION
                            ' The password prompt hides all buttons. The input length limit equals
                            ' the length of the fixed string that WAITUSER compares against for
                            ' this procedure.
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNARROWS).ctl.Visible = False
                            str = lng_Gets(modLingue.IDS.Inserire_password)
                            app_InputBox(True, INPUTBOXTYP.ALFANUMERIC, str, IIf(proc = DIRECTPROC.INPUTPWD_SERVICE, "SRV_PASS".Length, "PRD_PASS".Length))
                            intStsMenu = STSMENU.WAITUSER
                            lngTimeStart = Now.Ticks 'utilizato nella funzione di autoesc
                            '

                        Case DIRECTPROC.SETUPBUZZER
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            gCtl.Ctl(CTL.BTNARROWS).ctl.Visible = False
                            ' Ini entry 11 equal to "0" means the beeper is off, so the question
                            ' offers to enable it; any other value offers to disable it.
                            str = IIf(gauIni(11).Val = "0", lng_Gets(modLingue.IDS.Abilitare_il_Beep_QUESTION), lng_Gets(modLingue.IDS.Disabilitare_il_Beep_QUESTION))
                            app_MsgBox(True, MSGBOXTYP.INFO, str, -1, True)
                            intStsMenu = STSMENU.WAITUSER

                        Case DIRECTPROC.RESETBOARDMEMORY
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            gCtl.Ctl(CTL.BTNARROWS).ctl.Visible = False
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Resettare_la_scheda_QUESTION), -1, True)
                            intStsMenu = STSMENU.WAITUSER

                        ' Deleting reports needs the report CSV in the application folder; without
                        ' it the state returns to INPUT with a timed notice.
                        Case DIRECTPROC.REPORTS_CANCELLA
                            If IO.File.Exists(App.strPath & "R1234YFreports.csv") = True Then
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNARROWS).ctl.Visible = False
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Eliminare_reports_QUESTION), -1, True)
                                intStsMenu = STSMENU.WAITUSER
                            Else
                                intStsMenu = STSMENU.INPUT
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Nessun_report_disponibile), 2000)
                            End If

                        ' Export needs the report file, an SD folder named u, and no existing copy
                        ' there. Each missing condition has its own timed message and returns to
                        ' INPUT.
                        Case DIRECTPROC.REPORTS_ESPORTA
                            If IO.File.Exists(App.strPath & "R1234YFreports.csv") = True Then
                                Dim strd As String
                                strd = app_FindSDMemoryPath() & "u\"
                                If IO.Directory.Exists(strd) = True Then
                                    If IO.File.Exists(strd & "R1234YFreports.csv") = False Then
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                        gCtl.Ctl(CTL.BTNARROWS).ctl.Visible = False
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Esportare_reports_QUESTION), -1, True)
                                        intStsMenu = STSMENU.WAITUSER
                                    Else
                                        intStsMenu = STSMENU.INPUT
                                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(modLingue.IDS.Dati_gia_presenti), 2000)
                                    End If
                                Else
                                    intStsMenu = STSMENU.INPUT
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Nessun_supporto_disponibile), 2000)
                                End If
                            Else
                                intStsMenu = STSMENU.INPUT
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Nessun_report_disponibile), 2000)
                            End If

                        ' Viewing reports skips the prompt and opens U64 directly when the file
                        ' exists.
                        Case DIRECTPROC.REPORTS_VEDI
                            If IO.File.Exists(App.strPath & "R1234YFreports.csv") = True Then
                                bln = True
                                intStsMenu = STSMENU.done
                                pagOn = app_GotoPag(PAG.U64)
                            Else
                                intStsMenu = STSMENU.INPUT
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Nessun_report_disponibile), 2000)
                            End If

                        Case DIRECTPROC.REPORTS_STAMPA
                            If IO.File.Exists(App.strPath & "R1234YFreports.csv") = True Then
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNARROWS).ctl.Visible = False
                                ' Counts file lines to show the print length as three times the
                                ' line count. Example: 10 report lines are announced as 30.
                                i = app_ReadTextFileInLines(App.strPath & "R1234YFreports.csv", astrR)
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Stampare_reports_QUESTION) & vbLf & (3 * i) & lng_Gets(modLingue.IDS.righe) & vbLf & lng_Gets(modLingue.IDS.Controllare_carta), -1, True)
                                intStsMenu = STSMENU.WAITUSER
                            Else
                                intStsMenu = STSMENU.INPUT
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Nessun_report_disponibile), 2000)
                            End If

                        ' A database update needs at least one .db file in the SD folder u; the
                        ' matched paths stay in astrR.
                        Case DIRECTPROC.UPDATE_DATABASE
                            Dim strd As String
                            strd = app_FindSDMemoryPath() & "u\"
                            If IO.Directory.Exists(strd) = True Then
                                astrR = IO.Directory.GetFiles(strd, "*.db")
                                If Not IsNothing(astrR) Then
                                    If astrR.Length > 0 Then
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                        gCtl.Ctl(CTL.BTNARROWS).ctl.Visible = False
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Aggiornare_Db_QUESTION), -1, True)

                                        intStsMenu = STSMENU.WAITUSER
                                    Else
                                        intStsMenu = STSMENU.INPUT
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Nessun_aggiornamento), 2000)
                                    End If
                                Else
                                    intStsMenu = STSMENU.INPUT
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Nessun_aggiornamento), 2000)
                                End If
                            Else
                                intStsMenu = STSMENU.INPUT
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Nessun_supporto_disponibile), 2000)
                            End If

                        ' The application update only checks that the SD folder u exists before
                        ' asking.
                        Case DIRECTPROC.UPDATE_APPLICATION
                            Dim strd As String
                            strd = app_FindSDMemoryPath() & "u\"
                            If IO.Directory.Exists(strd) = True Then
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNARROWS).ctl.Visible = False
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Aggiornare_l_applicazione_QUESTION), -1, True)
                                intStsMenu = STSMENU.WAITUSER
                            Else
                                intStsMenu = STSMENU.INPUT
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Nessun_supporto_disponibile), 2000)
                            End If

                        ' The state is set to INPUT first, so the early Exit Sub paths leave the
                        ' menu waiting for keys. The player is looked for in the Windows folder,
                        ' then the SD root, then SD u. A copy found on the SD card is copied into
                        ' the application folder, because WAITUSER starts the player only from the
                        ' Windows folder or the application folder.
                        Case DIRECTPROC.VIDEO
                            Dim aVideoFile() As String
                            Dim strP As String
                            Dim intVideo As Integer
                            Dim blnPlayer As Boolean
                            '
                            str = ""
                            blnPlayer = False
                            intStsMenu = STSMENU.INPUT
                            strP = app_FindSDMemoryPath()
                            If IO.Directory.Exists(strP) = False Then
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Nessun_supporto_disponibile), 2000)
                                Exit Sub
                            End If
                            '
                            If IO.File.Exists("\Windows\player.exe") = False Then
                                If IO.File.Exists(strP & "player.exe") = False Then
                                    If IO.File.Exists(strP & "u\player.exe") = False Then
                                    Else
                                        str = strP & "u\"
                                    End If

                                Else
                                    str = strP
                                End If
                            Else
                                str = "\Windows\"
                                blnPlayer = True
                            End If
                            '
                            If blnPlayer = False And str <> "" Then
                                blnPlayer = True
                                IO.File.Copy(str & "player.exe", App.strPath & "player.exe", True)
                            End If
                            If blnPlayer = False Then
                                app_MsgBox(True, MSGBOXTYP.ALARM, "player.exe" & vbLf & lng_Gets(modLingue.IDS.non_disponibile), 2000)
                                Exit Sub
                            End If
                            '
                            '
                            '
                            ' recupera la lista dei video sulla SD
                            '
                            Const EXT As String = "*.wmv"
                            Dim intLstV As Short
                            Dim aStr() As String
                            Dim s As String
                            Dim x As Integer
                            '
                            aVideoFile = Nothing
                            '
                            intLstV = 0
                            intVideo = 0
                            If IO.Directory.Exists(strP & "multimedia\") = True Then
                                aVideoFile = IO.Directory.GetFiles(strP & "multimedia\", EXT)
                                ' Files are sorted by name, and each name is split on underscores.
                                ' ReDim Preserve pads to four parts, so missing parts compare as
                                ' Nothing, and parts 1 and 2 must be present. Example: a name
                                ' w_x_y_z gives des = z, dat = y and des1 = "y x".
                                System.Array.Sort(aVideoFile)
                                If aVideoFile.Length > 0 Then
                                    ReDim aulstVdata(aVideoFile.Length - 1)
                                    intVideo = 0
                                    For x = 0 To (aVideoFile.Length - 1)
                                        'verifica se il nome file e formattato correttamente 
                                        s = IO.Path.GetFileNameWithoutExtension(aVideoFile(x))
                                        aStr = s.Split("_"c)
                                        ReDim Preserve aStr(3)
                                        If aStr(2) <> Nothing And aStr(1) <> Nothing Then
                                            aulstVdata(intVideo).des = aStr(3)
                                            aulstVdata(intVideo).dat = aStr(2)
                                            aulstVdata(intVideo).des1 = aStr(2) & " " & aStr(1)
                                            intVideo += 1
                                        Else
                                            'scritta ESEMPIO INSERIMENTO VIDEO 
                                        End If
                                    Next
                                    ' Trims the list to the valid names. With none, ReDim to -1
                                    ' leaves an empty array, intLstV becomes 0 and the
                                    ' not-available message is shown.
                                    ReDim Preserve aulstVdata(intVideo - 1)
                                    intLstV = aulstVdata.Length
                                End If
                            End If
                            If intLstV > 0 Then
                                lstV = New clsLstMobile
                                lstV.BackColor = System.Drawing.Color.White
                                lstV.ColFrame = System.Drawing.Color.Black
                                lstV.Font = New Drawing.Font(gstrFontUsed, 9, FontStyle.Bold)
                                lstV.FontMini = New Drawing.Font(gstrFontUsed, 9, FontStyle.Regular)
                                lstV.ForeColor = System.Drawing.Color.Black
                                lstV.ForecolorMini = System.Drawing.Color.Green
                                lstV.ColorBackSel = gColBackButton
                                lstV.Grid = True
                                lstV.HeightItem = 33
                                lstV.LeftTextItem = 1 'sinistra
                                ' More than five videos start the list at y 38; fewer are centred
                                ' around y 120. Example: 3 videos give 120 - 33*1.5 = 70.5, which
                                ' CInt rounds to 70.
                                If intLstV > 5 Then
                                    lstV.Location = New Drawing.Point(5, 38)
                                Else
                                    lstV.Location = New Drawing.Point(5, CInt(120 - (lstV.HeightItem * (intLstV / 2))))
                                End If
                                lstV.Name = "lstV"
                                lstV.ScrollVerticalVisible = True
                                lstV.SelectedIndex = -1
                                lstV.Size = New System.Drawing.Size(310, 150)
                                lstV.Text = ""
                                lstV.TopTextItem = 0 'alto
                                lstV.Visible = False
                                '
                                fMain.SuspendLayout()
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNARROWS).ctl.Visible = False
                                fMain.Controls.Add(lstV) 'Add to controls
                                fMain.ResumeLayout(False)
                                '
                                '
                                lstV.ItemsAdd(aulstVdata)
                                lstV.Visible = True
                                lstV.SelectedIndex = 0
                                lstV.ItemVisible(lstV.SelectedIndex)
                                lstV.BringToFront()
                                lstV.Focus()
                                intStsMenu = STSMENU.WAITUSER
                            Else
                                app_MsgBox(True, MSGBOXTYP.ALARM, "Video" & vbLf & lng_Gets(modLingue.IDS.non_disponibile), 2000)
                            End If

                        ' Printing is done immediately here and the state returns to INPUT;
                        ' without a stored print file only a notice is shown.
                        Case DIRECTPROC.STAMPE
                            intStsMenu = STSMENU.INPUT
                            If prnFilePresent() = False Then
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Nessuna_stampa_disponibile), 2000)
                            Else
                                prn_FilePrint()
                            End If

                        Case DIRECTPROC.CHARGETEST
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNARROWS).ctl.Visible = False
                            If gblnVDAChargeTest = False Then
                                str = lng_Gets(modLingue.IDS.Function_not_available)
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            Else
                                ' Switches the test-bottle setting on before asking. Esc in
                                ' WAITUSER switches it back off.
                                SetTUVTestBottle(True)
                                str = lng_Gets(modLingue.IDS.VDA_Charge_Test_only_EXCLAMATION) & vbLf & lng_Gets(modLingue.IDS.Do_not_charge_vehicle_in_this_mode_EXCLAMATION)
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            End If
                            app_MsgBox(True, MSGBOXTYP.INFO, str)
                            intStsMenu = STSMENU.WAITUSER

                        Case DIRECTPROC.FACTORY_SETTING
                            Dim strF As String                  ' *** nomi file scritti runtime
                            Dim strG As String                  ' ***
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNARROWS).ctl.Visible = False

                            'verifica esistenza file factory setting
                            strF = App.strPath & "R1234YF_values.fs"
                            strG = App.strPath & "R1234YF_gz.fs"
                            ' Factory reset is offered only if both factory-setting files exist;
                            ' otherwise only Esc is shown, and WAITUSER ignores OK while it is
                            ' hidden.
                            If IO.File.Exists(strF) And IO.File.Exists(strG) Then
                                str = lng_Gets(modLingue.IDS.Factory_Setting) & vbLf & lng_Gets(modLingue.IDS.Reset_INI_Files_with_Factory_Setting)
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            Else
                                str = lng_Gets(modLingue.IDS.No_Factory_setting)
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            End If

                            app_MsgBox(True, MSGBOXTYP.INFO, str)
                            intStsMenu = STSMENU.WAITUSER

                        Case DIRECTPROC.ETHERNET_DHCP
                            ' Writes DHCP as the address type into the Ethernet configuration
                            ' file, applies it, and returns to idmenur without waiting.
                            app_IniWriteGeneral2("\NANDFlash\ac\FEC1.cfg", "TYPE", "AddressType", "DHCP")
                            app_ChangeNetworkSetting()
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.DHCP_set_correctly), 2500)
                            bln = True
                            intStsMenu = STSMENU.done
                            pagOn = app_GotoPag(fn.idmenur)
                        Case DIRECTPROC.NETWORK_PING
                            str = lng_Gets(modLingue.IDS.NET_Enter_ip_address_to_ping)
                            str &= vbLf
                            str &= lng_Gets(modLingue.IDS.Press_ok_to_continue)
                            str &= vbLf
                            str &= lng_Gets(modLingue.IDS.Premere_ESC_per_terminare)
                            ' Numeric input with 12 digits and a dotted default, read from
                            ' txtMobInput when OK arrives.
                            app_InputBox(True, INPUTBOXTYP.NUMERIC, str, 12, False, "192.168.001.001")
                            intStsMenu = STSMENU.WAITUSER

                        Case DIRECTPROC.UNPAIR_BT
                            ' Shows a timed message and returns to INPUT without moving to
                            ' WAITUSER.
                            intStsMenu = STSMENU.INPUT
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Reset_Device_Paired), 3000)

                        Case DIRECTPROC.ENABLEDISABLE_BT
                            ' Toggles Bluetooth by writing 0 or 1 both to the IO setup value and,
                            ' as text with two decimals ("0.00" or "1.00"), to the values ini
                            ' under the bBTEnable key. Either way the menu then returns to
                            ' idmenur.
                            If gblnBTFunctionEnable Then
                                gblnBTFunctionEnable = False
                                Dim sngValOilRef As Single = 0
                                Dim val As String = String.Format("{0:F2}", sngValOilRef)
                                io_SetData(TYPEDATA.VALUE, IOSETUPVAL.bBTEnable, sngValOilRef)
                                io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.bBTEnable.ToString, val)
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Bluetooth_disabled), 3000)
                            Else
                                gblnBTFunctionEnable = True
                                Dim sngValOilRef As Single = 1
                                Dim val As String = String.Format("{0:F2}", sngValOilRef)
                                io_SetData(TYPEDATA.VALUE, IOSETUPVAL.bBTEnable, sngValOilRef)
                                io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.bBTEnable.ToString, val)
                                ' When enabling, the stored Bluetooth address is read and stripped
                                ' of NUL and space characters. Exactly 12 characters gives the
                                ' restart prompt; "0" or any other length asks the user to pair a
                                ' device.
                                Dim str2 As String = io_IniGetValueString("R1234YFapp.ini", "APPLICATION", "Btaddress")
                                str2 = str2.Replace(Chr(0), "")
                                str2 = str2.Replace(Chr(32), "")
                                If str2 <> "0" Then
                                    If str2.Length = 12 Then
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Bluetooth_enabled) & vbLf & lng_Gets(modLingue.IDS.Restart_AC_unit_to_make_BLUETOOTH_connection))
                                    Else
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Bluetooth_enabled) & vbLf & lng_Gets(modLingue.IDS.Please_Pair_Device_to_make_BLUETOOTH_connection), 3000)
                                    End If
                                Else
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Bluetooth_enabled) & vbLf & lng_Gets(modLingue.IDS.Please_Pair_Device_to_make_BLUETOOTH_connection), 3000)
                                End If
                            End If
                            bln = True
                            intStsMenu = STSMENU.done
                            pagOn = app_GotoPag(fn.idmenur)

                        Case DIRECTPROC.CLEARALLDATA
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                            gCtl.Ctl(CTL.BTNARROWS).ctl.Visible = False
                            str = lng_Gets(IDS.SData_Delete_All_Data_Records)
                            str &= vbLf
                            str &= lng_Gets(modLingue.IDS.Attention)
                            str &= vbLf
                            str &= lng_Gets(IDS.SData_All_records_will_be_permanently_deleted)
                            str &= vbLf
                            str &= lng_Gets(modLingue.IDS.OK_per_Continuare_ESC_per_uscire)
                            str &= vbLf
                            app_MsgBox(True, MSGBOXTYP.INFO, str)
                            intStsMenu = STSMENU.WAITUSER

                        ' Only shows the progress message. The download itself runs in WAITUSER on
                        ' the next call while the message is visible.
                        Case DIRECTPROC.DOWNLOADFILE
                            app_MsgBox(True, MSGBOXTYP.ALARM, "Downloading file in progress." & vbLf & "Please wait...")
                            intStsMenu = STSMENU.WAITUSER

                        ' A param with no prompt here sends the menu back to waiting for keys.
                        Case Else
                            intStsMenu = STSMENU.INPUT
                    End Select


                ' Handles the answer to the prompt for proc. Most branches act only when a key or
                ' control code arrived (intCtlFocus > -1), close any open message box first, and
                ' then redraw (LAYOUT) or leave the menu (done).
                Case STSMENU.WAITUSER
                    Select Case proc
                        Case DIRECTPROC.VIDEO
                            If intCtlFocus > -1 Then
                                If gblnMsgBoxView Then
                                    app_MsgBox(False, MSGBOXTYP.INFO)
                                    Application.DoEvents()
                                End If
                                Select Case intCtlFocus
                                    Case CTL.BTNESC
                                        ' Esc removes and disposes the video list, gives focus
                                        ' back to the first slot and redraws the menu.
                                        fMain.Controls.Remove(lstV)
                                        lstV.Dispose()
                                        gCtl.Ctl(CTL.BTN0).ctl.Focus()
                                        bln = True
                                        intStsMenu = STSMENU.LAYOUT
                                    Case CTL.BTNOK
                                        ' Static, so the player process launched on an earlier
                                        ' call is remembered. A new one starts only if none was
                                        ' started or the last one has exited, which keeps a single
                                        ' player from this menu.
                                        Static pg As Process = Nothing
                                        Dim pth As String
                                        '
                                        pth = app_FindSDMemoryPath() & "multimedia\"
                                        Dim strExe As String
                                        If IO.File.Exists("\Windows\player.exe") Then
                                            strExe = "\Windows\player.exe"
                                        Else
                                            strExe = App.strPath & "player.exe"
                                        End If
                                        Try
                                            If pg Is Nothing Then
                                                ' The player receives des1 of the selected row, then
                                                ' a space, then the SD multimedia folder.
                                                pg = Process.Start(strExe, "" & aulstVdata(lstV.SelectedIndex).des1 & " " & pth)
                                            Else
                                                If pg.HasExited = True Then
                                                    pg = Process.Start(strExe, "" & aulstVdata(lstV.SelectedIndex).des1 & " " & pth)
                                                End If
                                            End If

                                        Catch ex As Exception
                                            app_MsgBox(True, MSGBOXTYP.ALARM, "player.exe" & vbLf & lng_Gets(modLingue.IDS.non_disponibile), 2000)
                                        End Try

                                End Select
                            End If

                        Case DIRECTPROC.PREPARETOSHIP
                            If intCtlFocus > -1 Then
                                If gblnMsgBoxView Then
                                    app_MsgBox(False, MSGBOXTYP.INFO)
                                    Application.DoEvents()
                                End If
                                ' OK sets ship mode and goes to standby; any other key just
                                ' redraws the menu.
                                Select Case intCtlFocus
                                    Case CTL.BTNESC
                                        bln = True
                                        intStsMenu = STSMENU.LAYOUT
                                    Case CTL.BTNOK
                                        app_SetShipMode()
                                        bln = True
                                        intStsMenu = STSMENU.done
                                        pagOn = app_GotoPag(PAG.STBY)
                                    Case Else
                                        intStsMenu = STSMENU.LAYOUT
                                        bln = True
                                End Select
                            End If

                        Case DIRECTPROC.STARTPRODUCTIONTEST
                            If intCtlFocus > -1 Then
                                If gblnMsgBoxView Then
                                    app_MsgBox(False, MSGBOXTYP.INFO)
                                    Application.DoEvents()
                                End If
                                Select Case intCtlFocus
                                    ' Code 119 clears the production-on-boot flag and test index,
                                    ' restores ini entry 5 to its default and paints a framed
                                    ' blank rectangle. The state is unchanged, so the prompt keeps
                                    ' waiting.
                                    Case 119
                                        Dim rct As System.Drawing.Rectangle
                                        rct = New System.Drawing.Rectangle(1, 167, 316, 50)
                                        gGra.FillRectangle(gBruBack, rct)
                                        gGra.DrawRectangle(gPen, rct)
                                        gblnProductionTestOnBoot = False
                                        gintProductionTest = -1
                                        gauIni(5).Val = gauIni(5).ValDef
                                        app_IniWriteVal(5)
                                    Case CTL.BTNESC
                                        bln = True
                                        intStsMenu = STSMENU.LAYOUT
                                    Case CTL.BTNOK
                                        ' OK resets the production tests before opening the
                                        ' production test page, so it starts afresh.
                                        app_ResetProdTests()
                                        pagOn = app_GotoPag(PAG.PRODUCTIONTEST)
                                        bln = True
                                        intStsMenu = STSMENU.done
                                    Case Else
                                        intStsMenu = STSMENU.LAYOUT
                                        bln = True
                                End Select
                            End If

                        Case DIRECTPROC.RESETBOARDMEMORY
                            If intCtlFocus > -1 Then
                                If gblnMsgBoxView Then
                                    app_MsgBox(False, MSGBOXTYP.INFO)
                                    Application.DoEvents()
                                End If
                                ' OK deletes the gz ini, re-reads the configuration, then stores
                                ' that file's new checksum in ini entry 23. Any key redraws the
                                ' menu.
                                Select Case intCtlFocus
                                    Case CTL.BTNESC
                                    Case CTL.BTNOK
                                        IO.File.Delete(App.strPath & "R1234YF_gz.ini")
                                        io_Readconfiguration(0)
                                        i = app_FileChksum(App.strPath & "R1234YF_gz.ini")
                                        gauIni(23).Val = i
                                        app_IniWriteVal(23)
                                End Select
                                intStsMenu = STSMENU.LAYOUT
                                bln = True
                            End If

                        Case DIRECTPROC.SETUPBUZZER
                            If intCtlFocus > -1 Then
                                If gblnMsgBoxView Then
                                    app_MsgBox(False, MSGBOXTYP.INFO)
                                    Application.DoEvents()
                                End If
                                Select Case intCtlFocus
                                    Case CTL.BTNESC
                                    Case CTL.BTNOK
                                        ' Flips entry 11 between 0 and 1, saves it, and applies
                                        ' the matching keyboard registry setting.
                                        gauIni(11).Val = IIf(gauIni(11).Val = "0", 1, 0)
                                        app_IniWriteVal(11)
                                        If gauIni(11).Val <> "0" Then
                                            ce_RegistryKeyboard(True)
                                        Else
                                            ce_RegistryKeyboard(False)
                                        End If
                                End Select
                                intStsMenu = STSMENU.LAYOUT
                                bln = True
                            End If

                        Case DIRECTPROC.INPUTPWD_SERVICE, DIRECTPROC.INPUTPWD_PRODUCTION
                            If intCtlFocus > -1 Then
                                ' Esc closes the input box and redraws the menu.
                                Select Case intCtlFocus
                                    Case CTL.BTNESC
                                        app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)
                                        intStsMenu = STSMENU.LAYOUT
                                        bln = True
                                    Case CTL.BTNOK
                                        '
                                        Dim intPwdLen As Integer
                                        Dim strPwd As String
                                        Dim gidMenu As PAG
                                        Dim strIn As String

                                        ' The expected string, its length and the target menu all
                                        ' depend on whether the service or production password was
                                        ' requested.
                                        intPwdLen = IIf(proc = DIRECTPROC.INPUTPWD_SERVICE, "SRV_PASS".Length, "PRD_PASS".Length)
                                        strPwd = IIf(proc = DIRECTPROC.INPUTPWD_SERVICE, "SRV_PASS", "PRD_PASS")
                                        gidMenu = IIf(proc = DIRECTPROC.INPUTPWD_SERVICE, PAG.MENUSERVICE, PAG.MENUPRODUCTION)
                                        '
                                        lngTimeStart = Now.Ticks 'utilizato nella funzione di autoesc
                                        '
                                        strIn = txtMobInput.Text
                                        '
                                        If strIn.Length = intPwdLen Then
                                            app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)
                                            If strIn = strPwd Then
                                                bln = True
                                                intStsMenu = STSMENU.done
                                                pagOn = app_GotoPag(gidMenu)
                                            Else
                                                intStsMenu = STSMENU.LAYOUT
                                                bln = True
                                            End If
                                            intCtlFocus = -1
                                        End If

                                End Select
                            End If
                        Case DIRECTPROC.REPORTS_CANCELLA
                            If intCtlFocus > -1 Then
                                If gblnMsgBoxView Then
                                    app_MsgBox(False, MSGBOXTYP.INFO)
                                    Application.DoEvents()
                                End If
                                Select Case intCtlFocus
                                    Case CTL.BTNESC
                                    ' OK deletes the report file, pauses 1 s before the
                                    ' confirmation, and rechecks existence in case the file
                                    ' vanished since the prompt. Esc does nothing extra; both
                                    ' redraw.
                                    Case CTL.BTNOK
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                        If IO.File.Exists(App.strPath & "R1234YFreports.csv") Then
                                            IO.File.Delete(App.strPath & "R1234YFreports.csv")
                                            Threading.Thread.Sleep(1000)
                                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Reports_eliminati), 2000)
                                        Else
                                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Nessun_report_disponibile), 2000)
                                        End If
                                End Select
                                intStsMenu = STSMENU.LAYOUT
                                bln = True
                            End If

                        Case DIRECTPROC.REPORTS_ESPORTA
                            If intCtlFocus > -1 Then
                                If gblnMsgBoxView Then
                                    app_MsgBox(False, MSGBOXTYP.INFO)
                                    Application.DoEvents()
                                End If
                                Select Case intCtlFocus
                                    Case CTL.BTNESC
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                    Case CTL.BTNOK
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Attendere))
                                        Application.DoEvents()
                                        Try
                                            Dim pth As String
                                            pth = app_FindSDMemoryPath() & "u\"
                                            ' Copies the report file onto the SD folder u,
                                            ' overwriting, then steps a progress bar through ten
                                            ' 400 ms pauses.
                                            IO.File.Copy(App.strPath & "R1234YFreports.csv", pth & "R1234YFreports.csv", True)
                                            '
                                            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, 10)
                                            For i = 0 To 9
                                                Threading.Thread.Sleep(400)
                                                app_ProgressBar(True, PROGRESSTYP.VALUE, i, 100)
                                                Application.DoEvents()
                                            Next
                                            app_ProgressBar(True, PROGRESSTYP.AUTOTERMINATE, 0, 100)
                                            Application.DoEvents()
                                        Catch ex As Exception
                                            Application.DoEvents()
                                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Operazione_fallita), 2000)
                                            Application.DoEvents()
                                        End Try

                                        ' Closes any progress bar or message box still open before
                                        ' redrawing.
                                        If gblnPrgBarView Then
                                            app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                                        End If
                                        If gblnMsgBoxView Then
                                            app_MsgBox(False, MSGBOXTYP.INFO)
                                        End If
                                End Select
                                intStsMenu = STSMENU.LAYOUT
                                bln = True
                            End If

                        Case DIRECTPROC.REPORTS_STAMPA
                            If intCtlFocus > -1 Then
                                If gblnMsgBoxView Then
                                    app_MsgBox(False, MSGBOXTYP.INFO)
                                    Application.DoEvents()
                                End If
                                Select Case intCtlFocus
                                    Case CTL.BTNESC
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                    Case CTL.BTNOK
                                        Dim astrV() As String = Nothing ' array in prn_
                                        Dim strV As String
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Attendere))
                                        Application.DoEvents()
                                        '
                                        '
                                        '
                                        Dim intRow As Integer
                                        ' First pass: sums zero-based fields 7 and 8 of every line
                                        ' as recovered and charged totals, skipping empty or
                                        ' non-numeric fields. Example: field-7 values "1.5" and
                                        ' "2" give kg1 = 3.5.
                                        intRow = app_ReadTextFileInLines(App.strPath & "R1234YFreports.csv", astrR)

                                        Dim kg1 As Single
                                        Dim kg2 As Single


                                        kg1 = 0
                                        kg2 = 0
                                        For i = 0 To (intRow - 1)
                                            strV = astrR(i)
                                            astrV = strV.Split(";"c)

                                            If astrV(7) <> "" Then
                                                If app_IsNumericString(astrV(7)) Then
                                                    kg1 += CType(astrV(7), Single)
                                                End If
                                            End If

                                            If astrV(8) <> "" Then
                                                If app_IsNumericString(astrV(8)) Then
                                                    kg2 += CType(astrV(8), Single)
                                                End If
                                            End If

                                        Next

                                        prn_Intestazione(True)
                                        prn_AddLine(128, "1") '123 caratteri  
                                        prn_AddLine(9, lng_Gets(IDS.Reports))
                                        prn_AddLine(128, "1") '123 caratteri  
                                        ' For the WELRATIX configuration, the serial number is
                                        ' added under the header.
                                        If gUnitConfiguration = UNITCONFIGRATION.WELRATIX Then
                                            prn_AddLine(8, lng_Gets(IDS.Serial_Number).ToUpper & ":")
                                            prn_AddLine(8, gstrSerialNumber)
                                            prn_AddLine(128, "1") '123 caratteri  
                                        End If
                                        prn_AddLine(8, lng_Gets(IDS.Dati_totali).ToUpper)
                                        str = lng_Gets(IDS.Recuperati).PadRight(15, ".")
                                        str &= app_ValVideo(DIMENSION.PESOK, kg1) & " " & app_GetsUdm(DIMENSION.PESOK)
                                        prn_AddLine(8, str)
                                        str = lng_Gets(IDS.Caricati).PadRight(15, ".")
                                        str &= app_ValVideo(DIMENSION.PESOK, kg2) & " " & app_GetsUdm(DIMENSION.PESOK)
                                        prn_AddLine(8, str)
                                        '
                                        prn_AddLine(128, "1") '123 caratteri  
                                        prn_AddLine(8, lng_Gets(IDS.Dati_parziali).ToUpper)
                                        prn_AddLine(128, "1") '123 caratteri  
                                        For i = 0 To (intRow - 1)
                                            strV = astrR(i)
                                            astrV = strV.Split(";"c)
                                            Dim s1, dat As String
                                            Dim strLine As String
                                            s1 = ""
                                            dat = ""
                                            ' Each record is headed by fields 1 and 2. For English
                                            ' and US languages, field 2 is parsed as a date and
                                            ' reprinted as a short time.
                                            strLine = astrV(1) & " " & astrV(2)
                                            If gidLngg = LNGG.EN Or gidLngg = LNGG.US Then
                                                Dim d1 As DateTime
                                                Dim strD1 As String
                                                d1 = Date.Parse(astrV(2))
                                                strD1 = d1.ToShortTimeString
                                                strLine = astrV(1) & " " & strD1
                                            End If
                                            If astrV(7) <> "" AndAlso app_IsNumericString(astrV(7)) Then
                                                s1 = lng_Gets(IDS.Recuperati).PadRight(15, ".")
                                                s1 &= app_ValVideo(DIMENSION.PESOK, CType(astrV(7), Single)) & " " & app_GetsUdm(DIMENSION.PESOK)
                                            End If
                                            If astrV(8) <> "" AndAlso app_IsNumericString(astrV(8)) Then
                                                dat = lng_Gets(IDS.Caricati).PadRight(15, ".")
                                                dat &= app_ValVideo(DIMENSION.PESOK, CType(astrV(8), Single)) & " " & app_GetsUdm(DIMENSION.PESOK)
                                            End If
                                            ' Only records with a recovered or charged value are
                                            ' printed, charged first. The VIN and operator come
                                            ' from fields 16 and 15 for WELRATIX when the line has
                                            ' at least 17 fields.
                                            If dat <> "" Or s1 <> "" Then
                                                prn_AddLine(8, strLine) '64 caratteri a font 2 
                                                If gUnitConfiguration = UNITCONFIGRATION.WELRATIX And astrV.Length >= 17 Then
                                                    prn_AddLine(8, lng_Gets(IDS.VIN) & "..." & astrV(16)) '64 caratteri a font 2
                                                End If
                                                If dat <> "" Then
                                                    prn_AddLine(8, dat)
                                                End If
                                                If s1 <> "" Then
                                                    prn_AddLine(8, s1)
                                                End If
                                                If gUnitConfiguration = UNITCONFIGRATION.WELRATIX And astrV.Length >= 17 Then
                                                    prn_AddLine(8, lng_Gets(IDS.Unit_Operator) & "..." & astrV(15)) '64 caratteri a font 2
                                                End If
                                                prn_AddLine(128, "1") '123 caratteri  
                                            End If
                                        Next
                                        ' Adds the disclaimer, prints, then prints a separate feed
                                        ' block.
                                        prn_Disclaimer()
                                        prn_Print()
                                        prn_AddLine(128, "2") '123 caratteri   
                                        prn_Print()
                                        '
                                        '
                                        '
                                        app_MsgBox(False, MSGBOXTYP.INFO)
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                        If gblnPrgBarView Then
                                            app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                                        End If
                                        If gblnMsgBoxView Then
                                            app_MsgBox(False, MSGBOXTYP.INFO)
                                        End If
                                End Select
                                intStsMenu = STSMENU.LAYOUT
                                bln = True
                            End If

                        Case DIRECTPROC.STAMPE
                            ' An OK code arriving while OK is hidden is ignored, so only a visible
                            ' button starts printing.
                            If gCtl.Ctl(CTL.BTNOK).ctl.Visible = False And intCtlFocus = CTL.BTNOK Then
                                intCtlFocus = -1
                            End If
                            '
                            If intCtlFocus > -1 Then
                                app_MsgBox(False, MSGBOXTYP.INFO)
                                Application.DoEvents()
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                Application.DoEvents()
                                ' OK prints the flush version of the summary and Esc the recovery
                                ' version. Both print the same header and footer.
                                Select Case intCtlFocus
                                    Case CTL.BTNOK
                                        Stampa_Vallalin_part1()
                                        Stampa_Vallalin_part2_flush()
                                        Stampa_Vallalin_part3()
                                    Case CTL.BTNESC
                                        Stampa_Vallalin_part1()
                                        Stampa_Vallalin_part2_recovery()
                                        Stampa_Vallalin_part3()
                                End Select
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                intStsMenu = STSMENU.LAYOUT
                                bln = True
                            End If
                        Case DIRECTPROC.UPDATE_DATABASE
                            If intCtlFocus > -1 Then
                                If gblnMsgBoxView Then
                                    app_MsgBox(False, MSGBOXTYP.INFO)
                                    Application.DoEvents()
                                End If
                                Select Case intCtlFocus
                                    Case CTL.BTNESC
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                    Case CTL.BTNOK
                                        Dim strD As String = ""
                                        Dim fnm As String
                                        Dim strPathSDUser As String = app_FindSDMemoryPath() & "u\"
                                        '
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Attendere) & vbLf & lng_Gets(IDS.punct_ELLIPSIS))
                                        Application.DoEvents()
                                        '
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                        ' For each .db on the SD card, a file of the same name in
                                        ' the application folder is first copied to SD tmp0 and
                                        ' deleted. The new file is then copied in and the backup
                                        ' removed. strD keeps the last backed-up name so the Catch
                                        ' can restore it. Example: a failure while replacing b.db
                                        ' puts the previous b.db back.
                                        Try
                                            Dim di As IO.DirectoryInfo = New IO.DirectoryInfo(strPathSDUser)
                                            Dim aryFi As IO.FileInfo() = di.GetFiles("*.db")
                                            Dim fi As IO.FileInfo
                                            '
                                            i = aryFi.Length
                                            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, i)
                                            Application.DoEvents()
                                            '
                                            i = -1
                                            For Each fi In aryFi
                                                i += 1
                                                fnm = fi.Name
                                                If IO.File.Exists(App.strPath & fnm) = True Then
                                                    If IO.Directory.Exists(strPathSDUser & "tmp0\") = False Then
                                                        IO.Directory.CreateDirectory(strPathSDUser & "tmp0\")
                                                    End If
                                                    IO.File.Copy(App.strPath & fnm, strPathSDUser & "tmp0\" & fnm, True)
                                                    strD = fnm
                                                    IO.File.Delete(App.strPath & fnm)
                                                End If
                                                IO.File.Copy(fi.FullName, App.strPath & fnm, True)
                                                If IO.File.Exists(strPathSDUser & "tmp0\" & fnm) = True Then
                                                    IO.File.Delete(strPathSDUser & "tmp0\" & fnm)
                                                End If
                                                app_ProgressBar(True, PROGRESSTYP.VALUE, i, 100)
                                                fMain.lblMsgBox0.Text = fnm
                                                Application.DoEvents()
                                                ' One second per file, with the file name shown in
                                                ' the message label.
                                                Threading.Thread.Sleep(1000)
                                            Next
                                            '
                                            app_ProgressBar(True, PROGRESSTYP.AUTOTERMINATE, 0, 100)
                                            Application.DoEvents()
                                        Catch ex As Exception
                                            '
                                            If IO.File.Exists(strPathSDUser & "tmp0\" & strD) = True Then
                                                IO.File.Copy(strPathSDUser & "tmp0\" & strD, App.strPath & strD, True)
                                                IO.File.Delete(strPathSDUser & "tmp0\" & strD)
                                                IO.Directory.Delete(strPathSDUser & "tmp0\")
                                            End If
                                            If gblnMsgBoxView Then
                                                app_MsgBox(False, MSGBOXTYP.INFO)
                                            End If
                                            Application.DoEvents()
                                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(modLingue.IDS.Operazione_fallita) & vbLf & Err.Description, 2000)
                                            Application.DoEvents()
                                        End Try
                                        If IO.Directory.Exists(strPathSDUser & "tmp0\") = True Then
                                            IO.Directory.Delete(strPathSDUser & "tmp0\")
                                        End If
                                        ' Reloads the database list, so the next MENUDBASE build
                                        ' shows the updated files.
                                        gblnDbOnLine = db_GetDBList()
                                        If gblnPrgBarView Then
                                            app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                                        End If
                                        If gblnMsgBoxView Then
                                            app_MsgBox(False, MSGBOXTYP.INFO)
                                        End If
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                End Select
                                intStsMenu = STSMENU.LAYOUT
                                bln = True
                            End If
                        Case DIRECTPROC.UPDATE_APPLICATION
                            If intCtlFocus > -1 Then
                                If gblnMsgBoxView Then
                                    app_MsgBox(False, MSGBOXTYP.INFO)
                                    Application.DoEvents()
                                End If
                                Select Case intCtlFocus
                                    Case CTL.BTNESC
                                        bln = True
                                        intStsMenu = STSMENU.LAYOUT
                                    Case CTL.BTNOK
                                        ' OK records an update shutdown reason and goes to
                                        ' standby.
                                        gShutDown = SHUTDOWN.UPDATE
                                        bln = True
                                        intStsMenu = STSMENU.done
                                        pagOn = app_GotoPag(PAG.STBY)
                                End Select
                            End If

                        Case DIRECTPROC.CHARGETEST
                            If intCtlFocus > -1 Then
                                Select Case intCtlFocus
                                    Case CTL.BTNESC
                                        If gblnMsgBoxView Then
                                            app_MsgBox(False, MSGBOXTYP.INFO)
                                            Application.DoEvents()
                                        End If
                                        ' Esc undoes the test-bottle setting made in SETUPUSER. OK
                                        ' opens the charge page only while the VDA charge test is
                                        ' still enabled.
                                        SetTUVTestBottle(False)
                                        bln = True
                                        intStsMenu = STSMENU.LAYOUT
                                    Case CTL.BTNOK
                                        If gblnVDAChargeTest Then
                                            If gblnMsgBoxView Then
                                                app_MsgBox(False, MSGBOXTYP.INFO)
                                                Application.DoEvents()
                                            End If
                                            bln = True
                                            intStsMenu = STSMENU.done
                                            pagOn = app_GotoPag(PAG.CARICA)
                                        End If
                                End Select
                            End If

                        Case DIRECTPROC.FACTORY_SETTING
                            ' Only codes for visible controls below CTL.last are handled, so an OK
                            ' press while OK is hidden (no factory files) does nothing.
                            If intCtlFocus > -1 And intCtlFocus < CTL.last Then
                                If gCtl.Ctl(intCtlFocus).ctl.Visible Then
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                    Select Case intCtlFocus
                                        Case CTL.BTNESC
                                            If gblnMsgBoxView Then
                                                app_MsgBox(False, MSGBOXTYP.INFO)
                                                Application.DoEvents()
                                            End If
                                            bln = True
                                            intStsMenu = STSMENU.LAYOUT
                                        Case CTL.BTNOK
                                            If gblnMsgBoxView Then
                                                app_MsgBox(False, MSGBOXTYP.INFO)
                                                Application.DoEvents()
                                            End If
                                            Dim strF, strG As String                    ' *** files di runtime
                                            Dim strfF, strfG As String              ' *** file di factory setting

                                            strF = App.strPath & "R1234YF_values.ini"
                                            strG = App.strPath & "R1234YF_gz.ini"
                                            strfF = App.strPath & "R1234YF_values.fs"
                                            strfG = App.strPath & "R1234YF_gz.fs"

                                            ' Overwrites both runtime ini files with the factory
                                            ' copies and stores the new gz checksum in ini entry
                                            ' 23. It then runs the IO shutdown utility, marks a
                                            ' TUV shutdown and goes to standby.
                                            IO.File.Copy(strfF, strF, True)
                                            IO.File.Copy(strfG, strG, True)
                                            Dim chksum As Int32
                                            chksum = app_FileChksum(App.strPath & "R1234YF_gz.ini")
                                            gauIni(23).Val = chksum
                                            app_IniWriteVal(23)
                                            io_IoUtility(IOUTILITY.shutdown)
                                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Factory_Setting_impostati) & vbLf & lng_Gets(IDS.Riavviare_l_unita), 2500)
                                            gblnTUVShutdown = True
                                            bln = True
                                            intStsMenu = STSMENU.done
                                            pagOn = app_GotoPag(PAG.STBY)
                                    End Select
                                End If
                            End If

                        Case DIRECTPROC.NETWORK_PING
                            If intCtlFocus > -1 Then
                                Select Case intCtlFocus
                                    Case CTL.BTNOK
                                        Dim pingip As String = txtMobInput.Text
                                        app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)
                                        Application.DoEvents()
                                        str = lng_Gets(modLingue.IDS.NET_Ping_test_in_progress) & vbLf & lng_Gets(modLingue.IDS.Attendere_prego)
                                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                                        Dim intMilliseconds As Integer
                                        Dim msgtyp As MSGBOXTYP
                                        ' The returned milliseconds decide the outcome: above 0
                                        ' builds the sent and received line with that number; 0 or
                                        ' less reports the network as not available. Either result
                                        ' stays on screen for 6 s.
                                        intMilliseconds = StoreDataModule.FileDownloader.IsHostAccessible(pingip)
                                        msgtyp = MSGBOXTYP.none
                                        app_MsgBox(False, MSGBOXTYP.INFO)
                                        Application.DoEvents()
                                        str = lng_Gets(modLingue.IDS.NET_Ping_test_completed)
                                        str &= vbLf
                                        If intMilliseconds > 0 Then
                                            str &= "4 " & lng_Gets(modLingue.IDS.NET_sent) & " " & intMilliseconds.ToString & " " & lng_Gets(modLingue.IDS.NET_received)
                                            msgtyp = MSGBOXTYP.INFO
                                        Else
                                            str &= lng_Gets(modLingue.IDS.NET_Network_not_available)
                                            msgtyp = MSGBOXTYP.ALARM
                                        End If
                                        app_MsgBox(True, msgtyp, str, 6000)
                                        Application.DoEvents()
                                        bln = True
                                        intStsMenu = STSMENU.LAYOUT
                                    Case CTL.BTNESC
                                        'stop ping 
                                        app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)
                                        Application.DoEvents()
                                        bln = True
                                        intStsMenu = STSMENU.LAYOUT
                                    Case Else
                                End Select
                            End If

                        Case DIRECTPROC.CLEARALLDATA
                            If intCtlFocus > -1 Then
                                Select Case intCtlFocus
                                    Case CTL.BTNESC
                                        If gblnMsgBoxView Then
                                            app_MsgBox(False, MSGBOXTYP.INFO)
                                            Application.DoEvents()
                                        End If
                                        bln = True
                                        intStsMenu = STSMENU.LAYOUT
                                    Case CTL.BTNOK
                                        Dim sdb As StoreDataModule.DataStoreManager
                                        ' OK clears all VIN entries in the data store, then closes
                                        ' the prompt and redraws.
                                        sdb = StoreDataModule.DataStoreAccess.DataStore
                                        sdb.ClearVinEntries()
                                        If gblnMsgBoxView Then
                                            app_MsgBox(False, MSGBOXTYP.INFO)
                                            Application.DoEvents()
                                        End If
                                        bln = True
                                        intStsMenu = STSMENU.LAYOUT
                                End Select
                            End If

                        Case DIRECTPROC.DOWNLOADFILE
                            Static blnDownloadDone As Boolean = False
                            Dim strUrl As String
                            Dim strFile As String
                            strUrl = "http://www.logo-host.example/media/catalog/logo_3.jpg"
                            strFile = App.strPath & "testLogoFromWeb.jpg"
                            ' Runs only while the progress message from SETUPUSER is visible. It
                            ' closes the message, downloads a fixed test image into the
                            ' application folder, shows it as the logo on success, and then leaves
                            ' the menu.
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO)
                                If StoreDataModule.FileDownloader.EasyDownloadFile(strUrl, strFile) Then
                                    app_MsgBox(True, MSGBOXTYP.INFO, "File Test DOWNLOAD" & vbLf & "Download OK", 3000)
                                    fMain.picLogo.Image = ce_GetBitmapFromFile(strFile)
                                Else
                                    app_MsgBox(True, MSGBOXTYP.INFO, "File Test DOWNLOAD" & vbLf & "Download NOT ok - Download FAILS", 3000)
                                End If
                                bln = True
                                intStsMenu = STSMENU.done
                                blnDownloadDone = True
                            End If
                    End Select
                Case STSMENU.done
                    ' -1 matches no state, so later calls do nothing until INIT or GOTOSTS.
                    ' app_StartPag then starts the page picked by app_GotoPag.
                    intStsMenu = -1
                    app_StartPag(gPag, -1, pagOn)
            End Select
            ' A state that did not ask for another step ends this call; the next key arrives
            ' through a new call.
            If bln = False Then
                Exit Do
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Measures the captions of the entries on one screen page with a 14-point bold font and keeps
    ''' the widest. When that is wider than LAY_MENUWIDTHCTL, it re-measures only that caption at
    ''' 12, 10 and 8 points, stopping at the first that fits and going to 7 if none does. quantevoci
    ''' must not run past fn.voci.
    ''' </summary>
    Public Function FontMenu(ByVal pagina As Integer, ByVal quantevoci As Integer) As Integer
        Dim i As Integer
        Dim f As Integer = -1
        Dim x As Integer
        Dim y As Integer
        Dim w As Integer
        Dim fontctl As Font
        Dim size As SizeF
        Dim fontsize As Single
        Dim idm, cnt As Integer


        x = LAY_MENUWIDTHCTL
        idm = -1
        fontsize = 14
        fontctl = New Font(gstrFontUsed, fontsize, FontStyle.Bold)
        cnt = -1
        For i = 0 To (quantevoci - 1)
            y = ((pagina * LAY_MENUNUM) + i)
            ' idm keeps the index of the widest caption. With quantevoci 0, cnt stays -1, so the
            ' smaller sizes are never tried and idm is never used.
            size = gGra.MeasureString(fn.voci(y).strdes, fontctl)
            If size.Width > cnt Then
                cnt = size.Width
                idm = y
            End If
        Next
        fontctl.Dispose()
        If cnt > x Then
            fontsize = 12
            fontctl = New Font(gstrFontUsed, fontsize, FontStyle.Bold)
            size = gGra.MeasureString(fn.voci(idm).strdes, fontctl)
            fontctl.Dispose()
            If size.Width > x Then
                fontsize = 10
                fontctl = New Font(gstrFontUsed, fontsize, FontStyle.Bold)
                size = gGra.MeasureString(fn.voci(idm).strdes, fontctl)
                fontctl.Dispose()
                If size.Width > x Then
                    fontsize = 8
                    fontctl = New Font(gstrFontUsed, fontsize, FontStyle.Bold)
                    size = gGra.MeasureString(fn.voci(idm).strdes, fontctl)
                    fontctl.Dispose()
                    If size.Width > x Then
                        fontsize = 7
                    End If
                End If
            End If
        End If
        ' This fixed 12 is what FontMenu returns, whichever size the measuring above reached.
        fontsize = 12
        f = fontsize
        ' '
        FontMenu = f
    End Function
    ''' <summary>
    ''' Print header: two separator lines, then the six garage data lines from gastrGarage(0) to
    ''' gastrGarage(5) between "--" markers.
    ''' </summary>
    Private Sub Stampa_Vallalin_part1()
        prn_AddLine(8, SEPARATOR)
        prn_AddLine(8, SEPARATOR)
        prn_AddLine(8, "--")
        For x As Short = 0 To 5
            Dim strb As String
            strb = "-- " & gastrGarage(x)
            prn_AddLine(8, strb)
        Next x
        prn_AddLine(8, "--")
        prn_AddLine(8, SEPARATOR)
    End Sub
    ''' <summary>
    ''' Recovery job summary: refrigerant type, then oil, dye and refrigerant charged, leak-test
    ''' result, vacuum time, oil drained and refrigerant recovered. Each value line is printed only
    ''' when its value is above 0 or its flag is set.
    ''' </summary>
    Private Sub Stampa_Vallalin_part2_recovery()
        prn_AddLine(128, "1") '123 caratteri
        If gblnRefrigerantType = True Then      '-- Solo per il 1234yf
            prn_AddLine(8, lng_Gets(IDS.Refrigerante) & "HFO-1234yf")
        Else
            prn_AddLine(8, lng_Gets(IDS.Refrigerante) & "R-134a")
        End If
        prn_AddLine(128, "1") '123 caratteri
        Dim strm As String
        '
        '
        If gsngOlioCaricato > 0 Then
            strm = lng_Gets(IDS.Olio_caricato).ToUpper & ": " & app_ValVideo(DIMENSION.CAPACITA, gsngOlioCaricato) & " " & app_GetsUdm(DIMENSION.CAPACITA)
            prn_AddLine(8, strm)
        End If
        '
        '
        If gsngTraccianteCaricato > 0 Then
            strm = lng_Gets(IDS.Iniezione_tracciante).ToUpper & ": " & app_ValVideo(DIMENSION.CAPACITA, gsngTraccianteCaricato) & " " & app_GetsUdm(DIMENSION.CAPACITA)
            prn_AddLine(8, strm)
        End If
        If gsngRefrigeranteCaricato > 0 Then
            strm = lng_Gets(IDS.Caricato).ToUpper & ": " & app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteCaricato) & " " & app_GetsUdm(DIMENSION.PESOK)
            prn_AddLine(8, strm)
        End If
        Dim strres As String
        If gblnExecLeakTest Then
            '
            If gblnEsitoLeakTest Then
                strres = lng_Gets(IDS.Passed)
            Else
                strres = lng_Gets(IDS.Failed)
            End If
            strm = lng_Gets(IDS.Test_tenuta).ToUpper & ": " & strres.ToUpper.ToString
            prn_AddLine(8, strm)
            ' The leak-test time line always prints the fixed text 10:00.
            strm = lng_Gets(IDS.Test_tenuta).ToUpper & ": " & lng_Gets(IDS.tempo).ToUpper & " 10:00"
            prn_AddLine(8, strm)
        End If
        If gsngTempoVuoto > 0 Then
            ' Vacuum time is printed as whole minutes with ":00". Example: 15.4 prints as 15:00.
            strm = lng_Gets(IDS.Tempo_di_vuoto).ToUpper & ": " & CInt(gsngTempoVuoto) & ":00"
            prn_AddLine(8, strm)
        End If
        If gsngOlioRecuperato > 0 Then
            strm = lng_Gets(IDS.Olio_scaricato).ToUpper & ": " & app_ValVideo(DIMENSION.CAPACITA, gsngOlioRecuperato) & " " & app_GetsUdm(DIMENSION.CAPACITA)
            prn_AddLine(8, strm)
        End If
        ' A failed oil drain prints its own line, even when a drained amount was printed above.
        If gblnOilDrainSucceded = False Then
            strm = lng_Gets(IDS.Olio_scaricato).ToUpper & ": " & lng_Gets(IDS.Failed)
            prn_AddLine(8, strm)
        End If
        If gsngRefrigeranteRecuperato > 0 Then
            strm = lng_Gets(IDS.recuperato).ToUpper & ": " & app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteRecuperato) & " " & app_GetsUdm(DIMENSION.PESOK)
            prn_AddLine(8, strm)
        End If
        Dim drg As Int16
    End Sub
    ''' <summary>
    ''' Flush job summary: refrigerant type, vacuum time, oil drained, then the refrigerant charged
    ''' in each flush cycle that is above 0.
    ''' </summary>
    Private Sub Stampa_Vallalin_part2_flush()
        Dim drg As Int16
        Dim str As String
        Dim strm As String
        prn_AddLine(128, "1") '123 caratteri
        If gblnRefrigerantType = True Then
            str = lng_Gets(IDS.Refrigerante) & ": 1234YF"
            prn_AddLine(8, str)                      '-- 01 -- Type of Refrigerant
        Else
            str = lng_Gets(IDS.Refrigerante) & ": 134a"
            prn_AddLine(8, str)                      '-- 01 -- Type of Refrigerant
        End If
        '
        '
        prn_AddLine(128, "1") '123 caratteri
        If gsngTempoVuoto > 0 Then
            strm = lng_Gets(IDS.Tempo_di_vuoto) & ": " & CInt(gsngTempoVuoto) & ":00"
            prn_AddLine(8, strm)
        End If
        prn_AddLine(8, SEPARATOR)
        If gsngOlioRecuperato > 0 Then
            strm = lng_Gets(IDS.Olio_scaricato).ToUpper & ": " & app_ValVideo(DIMENSION.CAPACITA, gsngOlioRecuperato) & " " & app_GetsUdm(DIMENSION.CAPACITA)
            prn_AddLine(8, strm)
        End If
        If gblnOilDrainSucceded = False Then
            strm = lng_Gets(IDS.Olio_scaricato).ToUpper & ": " & lng_Gets(IDS.Failed)
            prn_AddLine(8, strm)
        End If
        prn_AddLine(8, SEPARATOR)
        ''
        If gsngRefrigeranteCaricatoFlush(0) > 0 Then
            str = lng_Gets(IDS.Ciclo) & " 1: " & app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteCaricatoFlush(0)) & " " & app_GetsUdm(DIMENSION.PESOK)
            prn_AddLine(8, str)
        End If
        If gsngRefrigeranteCaricatoFlush(1) > 0 Then
            str = lng_Gets(IDS.Ciclo) & " 2: " & app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteCaricatoFlush(1)) & " " & app_GetsUdm(DIMENSION.PESOK)
            prn_AddLine(8, str)
        End If
        If gsngRefrigeranteCaricatoFlush(2) > 0 Then
            str = lng_Gets(IDS.Ciclo) & " 3: " & app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteCaricatoFlush(2)) & " " & app_GetsUdm(DIMENSION.PESOK)
            prn_AddLine(8, str)
        End If
        ' Cycle 4 is printed only outside SAE mode.
        If gsngRefrigeranteCaricatoFlush(3) > 0 And Not gblnSAE Then
            str = lng_Gets(IDS.Ciclo) & " 4: " & app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteCaricatoFlush(3)) & " " & app_GetsUdm(DIMENSION.PESOK)
            prn_AddLine(8, str)
        End If
    End Sub
    ''' <summary>
    ''' Closing block shared by both summaries: reference-only notice, ini entries 35, 32 and 33,
    ''' plate and VIN from gastrCliente(3) and (5), date and time, and a signature line. It then
    ''' prints, feeds and prints again.
    ''' </summary>
    Private Sub Stampa_Vallalin_part3()
        Dim str As String

        prn_AddLine(8, SEPARATOR)
        prn_AddLine(8, lng_Gets(IDS.Values_shown))
        prn_AddLine(8, lng_Gets(IDS.for_reference_only))
        prn_AddLine(8, lng_Gets(IDS.not_legal_for_trade))
        prn_AddLine(8, SEPARATOR)
        prn_AddLine(8, gauIni(35).Val)        '-- 16 -- Oil Injected
        prn_AddLine(8, gauIni(32).Val)        '-- 18 -- Refrigerant Charged
        prn_AddLine(8, gauIni(33).Val)        '-- 20 -- Oil Ejected

        prn_AddLine(8, SEPARATOR)
        prn_AddLine(8, lng_Gets(IDS.Targa).ToUpper & ":")
        prn_AddLine(8, gastrCliente(3))
        prn_AddLine(8, lng_Gets(IDS.VIN).ToUpper & ":")
        prn_AddLine(8, gastrCliente(5))

        Dim s As String
        Dim o As String
        ' Day/month/year by default, month/day/year for English and US. The year keeps all its
        ' digits, since the 00 format only pads.
        s = String.Format("{0:00}/{1:00}/{2:00}", Now.Day, Now.Month, Now.Year)
        o = "{0:00}:{1:00}"
        o = String.Format(o, Now.Hour, Now.Minute)
        If gidLngg = LNGG.EN Or gidLngg = LNGG.US Then
            s = "{0:00}/{1:00}/{2:00}"
            s = String.Format(s, Now.Month, Now.Day, Now.Year)
            o = Now.ToShortTimeString
        End If
        str = s & " " & o
        '
        prn_AddLine(8, str)
        prn_AddLine(8, lng_Gets(IDS.Firma).ToUpper) 'interlinea
        prn_AddLine(128, "2") '123 caratteri
        prn_AddLine(8, SEPARATOR)
        prn_AddLine(8, SEPARATOR)
        prn_Print()
        prn_AddLine(128, "2") '123 caratteri
        prn_Print()

    End Sub
    ''' <summary>
    ''' Reverses a byte transform. For inputs longer than one character, each ASCII byte is reduced
    ''' by 1 and XORed with the key byte at position j, then the bytes are turned back into an ASCII
    ''' string. Empty or one-character input returns the placeholder assigned at the start.
    ''' </summary>
    Public Function PassCodeDecode(ByVal Cripted As String) As String
        '
        Dim str As String = "(no!one)"
        ' 
        Dim bt As Byte()
        Dim i, j As Integer
        Dim key() As Byte = {0, 0, 0, 0}
        Dim k As Char
        '
        ' '
        bt = System.Text.Encoding.ASCII.GetBytes(Cripted)
        i = 0
        j = 0
        If Cripted.Length > 1 Then
            k = ""
            For i = 0 To (Cripted.Length - 1)
                bt(i) = bt(i) - 1
                bt(i) = bt(i) Xor key(j)
                ' j cycles 0, 1, 2, 3, 0, so the fifth byte (index 4) uses key(0) again.
                If j >= 3 Then
                    j = 0
                Else
                    j = j + 1
                End If
            Next
            str = System.Text.Encoding.ASCII.GetString(bt, 0, bt.Length)
        End If
        PassCodeDecode = str
        ' '
    End Function
End Module
