' Runs the charge page as a state machine that callers drive from outside. wCarica_Automa is
' called with AUTOMA.INIT, a forced state, a pressed key or control index, or a message and
' parameter from the procedure library, and each call may change the screen and answer the library
' through io_SetValue. On INIT the loop clears the form, CtlSetup builds every control hidden, and
' the charge procedure is started. Later FASE_START messages lay out each phase, DATVALUECHANGED
' messages refresh the value label, and _ERROR or _WARNING messages open a box and wait for OK or
' ESC. All state sits in module fields that persist between calls; on completion the charged
' quantities go to the public gsng fields and the done state opens the next page.
Imports System.Runtime.InteropServices
Module wCarica
    ''' <summary>
    ''' Indexes into gCtl.Ctl, so the order carries meaning. The seven buttons 0..6 are followed by
    ''' their pictures 7..13, so a button's picture is always at button + 7. Each TXT input is
    ''' directly followed by its unit label, so code reaches the label as TXT + 1. With the values
    ''' counted from zero, last is 34 and CTL.last - 1 is BTMENU, the highest real index.
    ''' </summary>
    Private Enum CTL
        BTN_HP
        BTN_LP
        BTN_HPLP
        BTN_REFR
        BTN_OIL
        BTN_OLIPOE
        BTN_DYE
        PIC_HP
        PIC_LP
        PIC_HPLP
        PIC_REFR
        PIC_OIL
        PIC_OLIPOE
        PIC_DYE
        TXTREF
        LBLREFUDM
        TXTOIL
        LBLOILUDM
        TXTOILPOE
        LBLOILPOEUDM
        TXTDYE
        LBLDYEUDM
        LBLTITLE
        LBLVAL
        LBLVALDES
        LBLVALUDM
        LBLMSGVAL
        LBLVALLP
        LBLDESLP
        LBLUDMLP
        LBLTEXTINFO
        BTNESC
        BTNOK
        BTMENU
        last
    End Enum
    ''' <summary>
    ''' States of wCarica_Automa. init must stay 0: the IOMESSAGE filter compares against it to drop
    ''' library messages that arrive before any controls exist. The done state sets intSts to -1,
    ''' which matches no member, so later calls do nothing in the state loop until INIT or GOTOSTS
    ''' sets a real state.
    ''' </summary>
    Private Enum STS
        init = 0
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        WAITUSER_MANUAL
        FASE_CARICA_REFRIGERANTE
        FASE_CARICA_OLIO
        FASE_CARICA_TRACCINATE
        USEROPTION_WAITUSER
        EWID_WAITUSER
        EWID_WAITUSER_INPUT_OIL
        EWID_WAITUSER_INPUT_DYE
        EWID_WAITUSER_DEBUGMODE
        EWID_WAITUSER_PAUSA
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum
    ''' <summary>
    ''' Chooses how a DATVALUECHANGED message is turned into text for LBLVAL. Each FASE_START
    ''' handler sets it to match the quantity its phase shows. Phases that do not set it keep the
    ''' previous phase's choice.
    ''' </summary>
    Private Enum STSVALUE
        DATA_CHANGE_MANUAL = 0
        DATA_CHANGE_OIL
        DATA_CHANGE_DYE
        DATA_CHANGE_GAS
        DATA_CHANGE_TIME
        DATA_CHANGE_RECOVER_GAS_TIME
        DATA_CHANGE_RECOVER_GAS_TIME_LP
    End Enum
    ''' <summary>
    ''' Message ids in the low 16 bits of _ERROR and _WARNING messages from the library.
    ''' </summary>
    Private Enum PROCIDMSG
        ''' <summary>
        ''' The numeric values must match the ids the library sends, so members cannot be renumbered
        ''' or reordered. The _ERROR and _WARNING branches both switch on these values.
        ''' WARRNING_BY_CHECKOUT is handled under both kinds, and an id with no matching case is
        ''' ignored, leaving intSts as it was.
        ''' </summary>
        CHARREC_LEAKTEST_ERROR = 0
        CHARGE_DECAYTEST_ERROR = 1
        CHARGE_DECAYTEST_FINISH = 2
        PRECHARGE_DECAYTEST_ERROR = 3
        PRECHARGE_DEATYTEST_FINISH = 4
        CHARREQ_POWERFULCHARGE_COOLINGMODEON = 5
        CHARREQ_POWERFULCHARGE_TOOLONG = 6
        CHARREQ_POWERFULCHARGE_TOOLONG_IN_A_DIFFERENT_WAY = 7
        CHARGE_START_PURGE = 8
        CHARGE_BY_AC = 9
        POWERVEHICLE_FINISH_CLOSELPVALVE = 10
        DISABLE_AC = 11
        CHARGE_PRESSURE_ERROR_TOO_HI = 12
        CHARGE_SGAS_BASE_ERROR_TEST = 13
        CHARGE_SGAS_BASE_ERROR_FINE_TEST = 14
        CHARGE_DECAY_VACUUM = 15
        CHARGE_DECAY_VACUUM_ERROR = 16
        CHARGE_PRESSURE_ERROR_TOO_HIGH = 17
        ERROR_FULLTANK = 18
        WARRNING_BY_CHECKOUT = 19
        RISERVATO = 20
        ValveNotOpen = 21
        SolenoidNotOpen = 22
        CHARREQ_WAIT = 23
        CHARREQ_REFRIGCHARGED_TOOLOW_NOTOK = 24
        CHARREQ_OILCHARGED_TOOLOW_NOTOK = 25
        CHARREQ_LPCHARGEDOILINGANSWER = 26
        CHARREQ_TRACCTESTER_FULL = 27
        CHARREQ_LPCHARGEDTESTERING = 28
        TUBIEQUALIZE = 29
        DISCONNECT_HP = 30
        DISCONNECT_LP = 31
        DISCONNECT_HP_LP = 32
        CONNECT_HP_LP = 33
        POE_OIL = 34
        disposal = 35
        SYSTEMPRESSURE_TOO_LOW = 36
        CHARREQ_LPCHARGEDOILING = 37
        CHARREQ_LPCHARGEDTESTER = 38
        CHARREQ_VALVESTEST_START = 39
        CHARREQ_VALVESTEST_START_PRIMARY = 40
        CHARREQ_VALVESTEST_START_SECONDARY = 41
        CHARREQ_VALVESTEST_START_SECONDARY_OP = 42
        LEAK_TO_REPAIR_RECOVEREXIT = 43
        DENIED_BY_PRESSURE_REFRIG = 44
    End Enum
    ''' <summary>
    ''' Current state of the automaton. AUTOMA.GOTOSTS assigns intParam here without any range
    ''' check, so any integer can appear and simply matches no case.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Read only by the DATVALUECHANGED handler. It is written only by FASE_START handlers, so it
    ''' keeps its last value across calls and across phases that do not set it.
    ''' </summary>
    Private intStsValue As STSVALUE
    ''' <summary>
    ''' -9999 marks that no charge has run yet. The field is zeroed at STARTPROCEDURE and at
    ''' CARICA_ISV_CONDITION. It then follows gauDat(0).s on every DATA_CHANGE_GAS update and takes
    ''' its final value at PROCEDURECOMPLETE.
    ''' </summary>
    Public gsngRefrigeranteCaricato As Single = -9999
    ''' <summary>
    ''' Like the refrigerant total, it keeps -9999 until PROCEDURECOMPLETE copies gauDat(1).s into
    ''' it. The tracer total below is filled the same way from gauDat(2).s.
    ''' </summary>
    Public gsngOlioCaricato As Single = -9999
    Public gsngTraccianteCaricato As Single = -9999
    ''' <summary>
    ''' Index into uCarica. The MODE entry's v holds the hose choice: 0 for HP, 1 for LP and 2 for
    ''' HP+LP, as the mode buttons set it. That value is passed to the library in gauDat(3) when OK
    ''' confirms the options.
    ''' </summary>
    Private Enum IDVALCARICA
        MODE
        DYE
        OIL
        OILPOE
        REF
        last
    End Enum
    ''' <summary>
    ''' Highest button index laid out. CtlSetup fixes it at CTL.BTN_DYE (6), so every loop from 0 to
    ''' intNumVoci covers all seven buttons, and PIC_HP through PIC_HP + intNumVoci covers pictures
    ''' 7..13.
    ''' </summary>
    Private intNumVoci As Integer
    ''' <summary>
    ''' One option on the start page. v is the quantity, or -1 when unset; toggled options without a
    ''' typed amount use 1 as a flag. sel tells whether the option is part of the charge request
    ''' that OK sends.
    ''' </summary>
    Private Structure DATICARICA
        Public v As Single
        Public sel As Boolean
    End Structure
    ''' <summary>
    ''' Scratch fields shared by CtlSetup and wCarica_Automa. sng and str are overwritten freely, so
    ''' neither may be relied on to keep a value between calls.
    ''' </summary>
    Private sng As Single
    Private sng1 As Single
    Private str As String
    Private strVal As String
    Private int As Integer
    Private intTimeVuotoDefault As Integer
    ''' <summary>
    ''' Set by phase handlers that start the separator display and cleared on the
    ''' insufficient-refrigerant warning and at done. While it is True, every call repaints the
    ''' separator pressure whenever the reading changes.
    ''' </summary>
    Private blnViewSeparatorOn As Boolean = False
    ''' <summary>
    ''' Five elements, indices 0..4, one per IDVALCARICA member from MODE to REF; IDVALCARICA.last
    ''' (5) is not a valid index. The CARICA_START_IN_KG handler resets every element to v = -1 and
    ''' sel = False.
    ''' </summary>
    Private uCarica(4) As DATICARICA
    Private blnOkInput As Boolean = False
    ''' <summary>
    ''' blnEditOn is True while a quantity field on the option page is open for typing, and
    ''' intEditOn then holds that TXT control index, or -1 otherwise. While editing, OK and ESC
    ''' commit or cancel the field instead of answering the library.
    ''' </summary>
    Private blnEditOn As Boolean = False
    Private intEditOn As Integer = -1
    ''' <summary>
    ''' Callback that CtlSetup registers for EVNT.UDMPRESSIONI when the metric is EN; the done state
    ''' unregisters it. Only param2 = 0 is handled: the separator is repainted with the "..."
    ''' placeholder and param1 passed on as the last argument.
    ''' </summary>
    Public Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        Select Case code
            Case EVNT.UDMPRESSIONI
                Select Case param2
                    Case 0
                        app_PaintPressureSeparator(intXseparatore, 199, GMODEDRAW.FONDOTESTO, "...", param1)
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Builds every control of the page once per page entry, called from the LAYOUT state. It sets
    ''' texts, computes positions from a row pitch and registers each control through
    ''' app_LayoutAndSetCtl. It then adds them to fMain with layout suspended and hides them all, so
    ''' each phase handler shows only what it needs.
    ''' </summary>
    Private Function CtlSetup() As Int32
        Dim i As Integer
        Dim j As Integer
        Dim n As Integer
        Dim dimY As Int32
        Dim browsVal As Int32
        Dim dimYoffset As Int32
        Dim spazioH As Int32
        Dim spazioV As Int32
        Dim dimVBtn As Int32
        Dim dimX As Int32
        Dim dimXOffset As Int32

        ' Row pitch for the button column: browsVal = (205 - 35) \ 7 = 170 \ 7 = 24, using integer
        ' division, which truncates 24.28. The input fields further down reuse the same pitch so
        ' they line up with the buttons.
        dimY = 205
        dimYoffset = 35
        browsVal = (dimY - dimYoffset) \ 7
        dimVBtn = 20
        spazioV = 120

        ' Passes the highest control index, 33 (BTMENU), since CTL.last is 34. It must run before
        ' any gCtl.Ctl element is touched below.
        app_InitCtls(CTL.last - 1)

        ' With intNumVoci fixed at BTN_DYE, the narrower-list branch that follows is not taken.
        ' The buttons therefore keep width 120 with spazioH 0 and dimXOffset 10.
        intNumVoci = CTL.BTN_DYE
        spazioH = 0
        dimXOffset = 10
        spazioV = 120
        dimX = 120
        If intNumVoci < CTL.BTN_DYE Then
            dimX = 240
            spazioH = 20
            If intNumVoci < 3 Then
                dimXOffset = 50
            End If
        End If

        'Testo titolo e valori
        i = 0
        ' Button captions are assigned by counting i from 0, so they must stay in the same order
        ' as BTN_HP..BTN_DYE in CTL. Oil buttons get the suffixes (1) and (2) to tell the two oil
        ' types apart.
        gCtl.Ctl(i).Text = lng_Gets(IDS.HP)
        i += 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.LP)
        i += 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.HP) + "+" + lng_Gets(IDS.LP)
        i += 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Refrigerante)
        i += 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Olio) + " (1)"
        i += 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Olio) + " (2)"
        i += 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Tracciante)

        '*** PREPARE CONTROLS VALUE AND DESCRIPTION
        'Titolo
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Carica)
        ' Title, message and value labels get fixed coordinates. Their texts are replaced by the
        ' phase handlers in wCarica_Automa; the ones set here are only initial placeholders.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, -1, 45, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)

        'Messaggio
        i = CTL.LBLMSGVAL
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 90, -1, 40, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)

        'Misura caricata
        i = CTL.LBLVALDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Caricato)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 3, 140, 110, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)
        i = CTL.LBLVAL
        gCtl.Ctl(i).Text = lng_Gets(IDS.punct_ELLIPSIS)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 167, 140, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)
        i = CTL.LBLVALUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESOK)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 264, 148, 45, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)

        'Olio
        n = 5 + dimYoffset + 4 * browsVal
        i = CTL.TXTOIL
        gCtl.Ctl(i).Text = "0"
        ' In EN metric the oil field gets 4 as the numeric argument and the "0.00" format string,
        ' against 3 and no format otherwise. The POE and dye fields use the same pair, and the oil
        ' input box in wCarica_Automa follows the same rule.
        If gidMetrica = GMETRICA.EN Then
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, n, 80, -1, BTNHORMAP.last, CODCOLOR.BLACK, 4, "0.00", Drawing.ContentAlignment.TopRight)
        Else
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, n, 80, -1, BTNHORMAP.last, CODCOLOR.BLACK, 3, "", Drawing.ContentAlignment.TopRight)
        End If
        ' The cast relies on the INPUTUSER layout having created a clsEditMobile; CType raises
        ' InvalidCastException if the control is another type. Numeric and NoTab are set on all
        ' four quantity fields.
        CType(gCtl.Ctl(i).ctl, clsEditMobile).Numeric = True
        CType(gCtl.Ctl(i).ctl, clsEditMobile).NoTab = True
        i = CTL.LBLOILUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.CAPACITA)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 260, n + 8, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)

        'Olio POE
        n = 5 + dimYoffset + 5 * browsVal
        i = CTL.TXTOILPOE
        gCtl.Ctl(i).Text = "0"
        If gidMetrica = GMETRICA.EN Then
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, n, 80, -1, BTNHORMAP.last, CODCOLOR.BLACK, 4, "0.00", Drawing.ContentAlignment.TopRight)
        Else
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, n, 80, -1, BTNHORMAP.last, CODCOLOR.BLACK, 3, "", Drawing.ContentAlignment.TopRight)
        End If
        CType(gCtl.Ctl(i).ctl, clsEditMobile).Numeric = True
        CType(gCtl.Ctl(i).ctl, clsEditMobile).NoTab = True
        i = CTL.LBLOILPOEUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.CAPACITA)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 260, n + 8, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)

        'Tracciante
        n = 5 + dimYoffset + 6 * browsVal
        i = CTL.TXTDYE
        gCtl.Ctl(i).Text = "0"
        If gidMetrica = GMETRICA.EN Then
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, n, 80, -1, BTNHORMAP.last, CODCOLOR.BLACK, 4, "0.00", Drawing.ContentAlignment.TopRight)
        Else
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, n, 80, -1, BTNHORMAP.last, CODCOLOR.BLACK, 3, "", Drawing.ContentAlignment.TopRight)
        End If
        CType(gCtl.Ctl(i).ctl, clsEditMobile).Numeric = True
        CType(gCtl.Ctl(i).ctl, clsEditMobile).NoTab = True
        i = CTL.LBLDYEUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.CAPACITA)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 260, n + 8, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)

        'Refrigerante
        n = 5 + dimYoffset + 3 * browsVal
        i = CTL.TXTREF
        gCtl.Ctl(i).Text = "0"
        ' In SAE mode the refrigerant field takes one more position and a three-decimal format,
        ' and its unit is the PESOK dimension. Otherwise the unit is PESO. The OK handler
        ' multiplies SAE entries by 1000 to match.
        If gblnSAE Then
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, n, 80, -1, BTNHORMAP.last, CODCOLOR.BLACK, 5, "0.000", Drawing.ContentAlignment.TopRight)
        Else
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.INPUTUSER, 170, n, 80, -1, BTNHORMAP.last, CODCOLOR.BLACK, 4, "", Drawing.ContentAlignment.TopRight)
        End If
        CType(gCtl.Ctl(i).ctl, clsEditMobile).Numeric = True
        CType(gCtl.Ctl(i).ctl, clsEditMobile).NoTab = True
        If gblnSAE Then
            i = CTL.LBLREFUDM
            gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESOK)
        Else
            i = CTL.LBLREFUDM
            gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESO)
        End If
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 260, n + 8, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)

        'Valore LP
        i = CTL.LBLVALLP
        gCtl.Ctl(i).Text = lng_Gets(IDS.punct_ELLIPSIS)
        ' The LP pressure trio (value, unit, description) sits at 205 - 30 = 175. It is filled
        ' only while the RECUPERO_VUOTO phase drives DATA_CHANGE_RECOVER_GAS_TIME_LP.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 140, 205 - 30, 91, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)
        i = CTL.LBLUDMLP
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PRESSIONE)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 270, 208 - 30, 35, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)
        i = CTL.LBLDESLP
        gCtl.Ctl(i).Text = lng_Gets(IDS.LP)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 40, 205 - 30, 73, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)

        'Messaggio
        i = CTL.LBLTEXTINFO
        ' Only one unit configuration shows the hose-selection warning on the option page; every
        ' other configuration leaves the label empty. The label is still laid out and shown.
        Select Case gUnitConfiguration
            Case UNITCONFIGRATION.MB
                gCtl.Ctl(i).Text = lng_Gets(IDS.Attention) + vbLf + lng_Gets(IDS.Selection_indicating_hoses_to_be_connected_to_the_vehicle) + vbLf + lng_Gets(IDS.Charge_through_HP_only)
            Case Else
                gCtl.Ctl(i).Text = ""
        End Select
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 160, 205 - 165, 150, 67, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)
        ' The info label gets an 8-point regular font from gstrFontUsed after layout, smaller than
        ' the other message label, so three lines fit in its 67-pixel height.
        gCtl.Ctl(i).ctl.Font = New Font(gstrFontUsed, 8, FontStyle.Regular)

        'Bottone Esc
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)

        'Bottone Ok
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)

        'Bottone Menu
        i = CTL.BTMENU
        gCtl.Ctl(i).Text = "MENU"
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.H1, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)

        'spazio tra i Ctl
        For i = 0 To intNumVoci
            j = 30 + (30 + spazioV) * (i \ 7)
            n = dimYoffset + (i Mod 7) * browsVal

            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNV, spazioH + j, dimXOffset + n, dimX, dimVBtn, -1, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)
            j = 5 + (30 + spazioV) * (i \ 7)
            ' i + 7 addresses the picture paired with button i, which depends on the PIC_ members
            ' following the BTN_ members in CTL.
            app_LayoutAndSetCtl(i + 7, CTLLAYOUTTYPE.BTNVPICMINI, spazioH + j, dimXOffset + n, 20, 20, -1, CODCOLOR.BLACK, -1, "", Drawing.ContentAlignment.TopRight)
        Next

        ' SuspendLayout and ResumeLayout bracket the Controls.Add calls so WinForms does not lay
        ' out the form after every single addition.
        fMain.SuspendLayout()

        ' Adds TXTREF through BTMENU (14..33), then the buttons 0..6, then the pictures 7..13.
        ' Together these cover every index up to CTL.last - 1.
        For i = CTL.TXTREF To CTL.BTMENU
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next i
        For i = 0 To intNumVoci
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next i
        For i = CTL.PIC_HP To CTL.PIC_HP + intNumVoci
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next i

        ' Everything starts hidden. The FASE_START handlers decide per phase which controls
        ' appear.
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = False
        Next

        ' The optional logo picture box is added directly to fMain and is not part of gCtl, so the
        ' loops that hide controls by index never affect it.
        If gblnCoWoProcedurePDF Then
            Dim pic As New PictureBox
            pic.Width = 24
            pic.Height = 24
            pic.Image = ce_GetBitmapFromFile(App.strPath + "logoIXTEVIO.bmp")
            pic.Left = 30
            pic.Top = 10
            pic.SizeMode = PictureBoxSizeMode.StretchImage
            pic.Visible = True
            fMain.Controls.Add(pic)
        End If
        ' ResumeLayout(False) re-enables layout without forcing an immediate layout pass.
        fMain.ResumeLayout(False)
        ' Registers OnEvent_AppLayout only in EN metric. The done state removes it under the same
        ' condition, so the two calls must stay in step.
        If gidMetrica = GMETRICA.EN Then app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, True)

    End Function
    ''' <summary>
    ''' Single entry point for the page. intMode selects what intParam and intOption mean: a state
    ''' for GOTOSTS, a key or control index for KEYPC, or a message and its parameter for IOMESSAGE.
    ''' Message handling runs first and may change intSts. The loop at the end then runs the current
    ''' state once, repeating only when a state sets ctlRead. Several branches leave through Exit
    ''' Sub, which skips the closing trace.
    ''' </summary>
    Public Sub wCarica_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Int32 = -1, _
                               Optional ByVal intOption As Int32 = -1)
        ' Persists across calls. Comparing it with intSts limits the state trace to actual
        ' changes; the initial -2 and the reset to -2 in done make the first state after a restart
        ' always traced.
        Static intStsPrec As Integer = -2
        ' Persists across calls. The too-long-charge errors set it True or False, and
        ' EWID_WAITUSER_PAUSA reads it to decide whether key 116 is accepted.
        Static blnChargeByVehicle As Boolean = False
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        ' This local hides the module field of the same name and starts False on every call. In
        ' the ESC branch of the option page it is therefore always False, and the edit field and
        ' its unit label end up hidden.
        Dim blnOkInput As Boolean
        ' Only assigned when a state moves to done; the done state passes it to app_StartPag.
        Dim pagNext As PAG = PAG.init 'Non sarà mai usato ma per sicurezza lo inizializzo con la pagina iniziale
        Dim LP As Integer = -1 'Numero del tasto premuto
        ' Stays -1 unless intMode is IOMESSAGE, so every IO comparison below is false for key
        ' presses and state commands.
        Dim IO As IOMSG = -1 'Variable containing the message sent by dll
        Dim par2 As Integer = -1 'Parameter of the message sent by dll
        Dim clrProc As Color
        Dim vx As Single
        Dim IOF As FSID
        Dim sng2 As Single
        Dim ctlRead As Boolean
        Dim x As String
        Dim err As Exception
        Dim clr As Color

        'Comando automa
        If intMode = AUTOMA.INIT Then       'Init automa (si entra da qui dopo la init della gestione passaggio di menù)
            intSts = STS.init
        End If
        If intMode = AUTOMA.GOTOSTS Then     'Passa allo stato forzando il valore
            intSts = intParam
        End If
        If intMode = AUTOMA.KEYPC Then       'Tasto PC
            LP = intParam
        End If
        ' Messages are dropped in init, before CtlSetup has created the controls, and in
        ' WAITFINALE, while the page waits for the final key. No handler below can then touch
        ' missing controls or rebuild the closing screen.
        If intMode = AUTOMA.IOMESSAGE Then
            If intSts = STS.init Or intSts = STS.WAITFINALE Then
                Trace.WriteLine("wCarica IO canc")
                Exit Sub
            End If
            IO = intParam
            par2 = intOption
        End If

        ' Traces the state and mode on every call, even when nothing changes.
        io_DebugString("++wCarica " & intSts.ToString & " - Mode: " & intMode.ToString, False)

        ' When gauDat(5).a is 0, the debug labels are refreshed on every call with the T1_AMBIENT,
        ' T3_BOMBOLA and P3_BOMBOLA readings. The FASE_START handler resets them to an ellipsis.
        If gauDat(5).a = 0 Then
            fMain.lblDbg.Text = "T°A=" & Io_strConvert(ADCVAL.T1_AMBIENT, -999999, False)
            fMain.lblCount.Text = "T°T=" & Io_strConvert(ADCVAL.T3_BOMBOLA, -999999, False)
            fMain.lblDbg1.Text = "TP=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999, False)
        End If
        ' Traces every library message except ORARIO1SEC.
        If IO > -1 AndAlso IO <> IOMSG.ORARIO1SEC Then
            io_DebugString("     !wCarica ioMSG: " & IO.ToString, False)
        End If

        ' Start of a new library phase; par2 carries its FSID. Each case below typically sets the
        ' page sign, hides all controls, restores the title and message, and sets intStsValue so
        ' later DATVALUECHANGED messages are shown correctly. Some cases also move intSts.
        If IO = IOMSG.FASE_START Then
            IOF = par2
            app_GetProcPhase_RemoteAssistance(IOF)
            ' An open progress bar is closed at every phase start. INTERVALTIME sets it up again
            ' for phases that report a duration.
            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

            io_DebugString("       *app PHA: " & IOF.ToString, False)
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)
            app_IniGetVal(GINIKEY.UNITSTATUS, "")
            ' The debug labels are hidden only when gauIni(8) is below 3, the phase id is above 43
            ' and lblDbg is already hidden; in every other case they keep their current
            ' visibility.
            If CInt(gauIni(8).Val) < 3 AndAlso IOF > 43 AndAlso Not fMain.lblDbg.Visible Then
                fMain.lblDbg.Visible = False
                fMain.lblCount.Visible = False
                fMain.lblDbg1.Visible = False
                fMain.lblDbg2.Visible = False
            End If

            Select Case IOF
                ' Option page: the user picks hoses and quantities before the charge begins. Every
                ' uCarica entry is reset, then refrigerant, oil and dye are preloaded from
                ' gauDat(0), (1) and (2). Refrigerant is converted to grams, so 0.45 becomes 450.
                ' Refrigerant starts selected and any edit in progress is cancelled. intSts
                ' becomes USEROPTION_WAITUSER, so keys reach the option logic.
                Case FSID.CARICA_START_IN_KG
                    app_PageSign("C00")
                    intSts = STS.USEROPTION_WAITUSER
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    For i = 0 To uCarica.Length - 1
                        uCarica(i).v = -1
                        uCarica(i).sel = False
                    Next
                    sng = gauDat(0).s * 1000
                    uCarica(IDVALCARICA.REF).v = sng
                    gCtl.Ctl(CTL.TXTREF).ctl.Text = app_ValVideo(DIMENSION.PESO, sng, False, -1, 0, -1)
                    ' The preset oil amount goes to the OIL entry or the OILPOE entry, depending
                    ' on gblnOilType; the other oil entry stays at -1.
                    If Not gblnOilType Then
                        sng = gauDat(1).s
                        uCarica(IDVALCARICA.OIL).v = sng
                        gCtl.Ctl(CTL.TXTOIL).ctl.Text = app_ValVideo(DIMENSION.CAPACITA, sng, False, -1, 0, -1)
                    Else
                        sng = gauDat(1).s
                        uCarica(IDVALCARICA.OILPOE).v = sng
                        gCtl.Ctl(CTL.TXTOILPOE).ctl.Text = app_ValVideo(DIMENSION.CAPACITA, sng, False, -1, 0, -1)
                    End If
                    sng = gauDat(2).s
                    uCarica(IDVALCARICA.DYE).v = sng
                    gCtl.Ctl(CTL.TXTDYE).ctl.Text = app_ValVideo(DIMENSION.CAPACITA, sng, False, -1, 0, -1)
                    uCarica(IDVALCARICA.REF).sel = True
                    blnEditOn = False
                    intEditOn = -1
                    ' The colours set here double as the unselected colours: white for oil (1),
                    ' green for oil (2), yellow for dye. The click and ESC handlers restore
                    ' exactly these colours when an option is deselected, so a change must be made
                    ' in every place.
                    For i = 0 To intNumVoci
                        Select Case i
                            Case CTL.BTN_LP
                                gCtl.Ctl(i).ctl.ForeColor = Color.Black
                                gCtl.Ctl(i).ctl.BackColor = gColBackButton
                                If gblnDisableLPButton Then
                                    gCtl.Ctl(i).ctl.Text = ""
                                End If

                            Case CTL.BTN_HP, CTL.BTN_HPLP, CTL.BTN_REFR
                                gCtl.Ctl(i).ctl.ForeColor = Color.Black
                                gCtl.Ctl(i).ctl.BackColor = gColBackButton

                            Case CTL.BTN_OIL
                                gCtl.Ctl(i).ctl.ForeColor = Color.Black
                                gCtl.Ctl(i).ctl.BackColor = Color.White

                            Case CTL.BTN_OLIPOE
                                gCtl.Ctl(i).ctl.ForeColor = Color.Black
                                gCtl.Ctl(i).ctl.BackColor = Color.Green

                            Case CTL.BTN_DYE
                                ' A disabled dye option gets the background colour and an empty
                                ' caption, so the button looks absent. It is also disabled further
                                ' down.
                                If gblnDyeEnabled Then 'in FS51 tabella pulisci tubi triplex gli elemanti stanno in modo diverso
                                    gCtl.Ctl(i).ctl.ForeColor = Color.Black
                                    gCtl.Ctl(i).ctl.BackColor = Color.Yellow
                                Else
                                    gCtl.Ctl(i).ctl.ForeColor = Color.Black
                                    gCtl.Ctl(i).ctl.BackColor = gColBackground
                                    gCtl.Ctl(i).ctl.Text = ""
                                End If

                        End Select
                        gCtl.Ctl(i).ctl.Visible = True
                        gCtl.Ctl(i).ctl.Enabled = True
                    Next
                    For i = CTL.PIC_HP To CTL.PIC_HP + intNumVoci
                        gCtl.Ctl(i).ctl.Visible = True
                        gCtl.Ctl(i).ctl.Enabled = True
                    Next
                    ' These disables run after the loop that enabled every button and picture, so
                    ' they override it.
                    If Not gblnDyeEnabled Then
                        gCtl.Ctl(CTL.BTN_DYE).ctl.Enabled = False
                        gCtl.Ctl(CTL.PIC_DYE).ctl.Enabled = False
                    End If
                    If gblnDisableLPButton Then
                        gCtl.Ctl(CTL.BTN_LP).ctl.Enabled = False
                        gCtl.Ctl(CTL.PIC_LP).ctl.Enabled = False
                    End If
                    ' The oil buttons are disabled only when no oil input is enabled and manual
                    ' oil/dye is off. Any one of the three flags keeps them usable.
                    If Not gblnOilInEnable And Not gblnOilIn2Enable And Not gblnManualOilDye Then
                        gCtl.Ctl(CTL.BTN_OIL).ctl.Enabled = False
                        gCtl.Ctl(CTL.PIC_OIL).ctl.Enabled = False
                        gCtl.Ctl(CTL.BTN_OLIPOE).ctl.Enabled = False
                        gCtl.Ctl(CTL.PIC_OLIPOE).ctl.Enabled = False
                    End If
                    ' USA market or SAE units hide both oil buttons, their pictures and the dye
                    ' picture. The dye button itself stays visible.
                    If gidMarket = GMARKET.USA Or gblnSAE Then
                        gCtl.Ctl(CTL.BTN_OIL).ctl.Visible = False
                        gCtl.Ctl(CTL.PIC_OIL).ctl.Visible = False
                        gCtl.Ctl(CTL.BTN_OLIPOE).ctl.Visible = False
                        gCtl.Ctl(CTL.PIC_OLIPOE).ctl.Visible = False
                        gCtl.Ctl(CTL.PIC_DYE).ctl.Visible = False
                        gCtl.Ctl(CTL.PIC_DYE).ctl.Visible = False
                    End If
                    ' With a vehicle chosen from a database, its stored refrigerant amount in
                    ' gastrCliente(6) replaces the preset. An empty string keeps the preset; CSng
                    ' raises an exception on non-numeric text.
                    If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                        If gastrCliente(6) <> "" Then
                            sng = CSng(gastrCliente(6))
                            uCarica(IDVALCARICA.REF).v = sng
                            gCtl.Ctl(CTL.TXTREF).ctl.Text = app_ValVideo(DIMENSION.PESO, sng, False, -1, 0, -1)
                        End If
                    End If
                    gCtl.Ctl(CTL.TXTREF).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLREFUDM).ctl.Visible = True
                    gCtl.Ctl(CTL.BTN_REFR).ctl.ForeColor = Color.White
                    gCtl.Ctl(CTL.BTN_REFR).ctl.BackColor = gColBackButtonSelected
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTEXTINFO).ctl.Visible = True
                    ' This configuration preselects HP (mode 0) with its selected colours, so OK
                    ' can proceed without a mode press.
                    If gUnitConfiguration = UNITCONFIGRATION.VW Then
                        gCtl.Ctl(CTL.BTN_HP).ctl.ForeColor = Color.White
                        gCtl.Ctl(CTL.BTN_HP).ctl.BackColor = gColBackButtonSelected
                        uCarica(IDVALCARICA.MODE).v = 0
                        uCarica(IDVALCARICA.MODE).sel = True
                    End If
                    ' This configuration blanks and disables the HP and LP buttons and preselects
                    ' HP+LP (mode 2). The mode click handler also ignores HP and LP presses for
                    ' it.
                    If gUnitConfiguration = UNITCONFIGRATION.TESLA Then
                        gCtl.Ctl(CTL.BTN_HP).ctl.Enabled = False
                        gCtl.Ctl(CTL.BTN_HP).ctl.Text = "---"
                        gCtl.Ctl(CTL.BTN_LP).ctl.Enabled = False
                        gCtl.Ctl(CTL.BTN_LP).ctl.Text = "---"

                        gCtl.Ctl(CTL.BTN_HPLP).ctl.ForeColor = Color.White
                        gCtl.Ctl(CTL.BTN_HPLP).ctl.BackColor = gColBackButtonSelected
                        uCarica(IDVALCARICA.MODE).v = 2
                        uCarica(IDVALCARICA.MODE).sel = True
                    End If

                ' Automatic oil injection: only the title and message are shown, and ESC stays
                ' hidden because this phase offers no cancel. The message suffix (1) or (2)
                ' follows gblnOilType.
                Case FSID.CARICA_START_OLIO
                    app_PageSign("C01")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    If Not gblnOilType Then
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Iniezione_olio) & " (1)." & Chr(13) & Chr(10) & lng_Gets(IDS.Controllo_pressione)
                    Else
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Iniezione_olio) & " (2)." & Chr(13) & Chr(10) & lng_Gets(IDS.Controllo_pressione)
                    End If
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    ' DoEvents lets the pending show and hide repaints run before the separator is
                    ' drawn over the layout.
                    Application.DoEvents()
                    ' Resetting gsngPressureSeparatorPrec to -9999 makes the next comparison in
                    ' the separator block differ from the reading, so the real pressure replaces
                    ' the "..." placeholder on a later call.
                    If gblnViewSeparator Then
                        blnViewSeparatorOn = True
                        gsngPressureSeparatorPrec = -9999
                        app_PaintPressureSeparator(intXseparatore, 199, GMODEDRAW.FONDOTESTO, "...", -1)
                        gblnStsLayEvent = STSEVENT.FIRTS
                    End If

                ' Manual oil step: intSts becomes WAITUSER_MANUAL, so MENU and OK are forwarded to
                ' the library. DATA_CHANGE_MANUAL makes LBLVAL show ON or OFF from gauDat(0). The
                ' instruction text set at the end of this case replaces the oil message set before
                ' it.
                Case FSID.CARICA_START_OLIO_CHARGE_MANUAL
                    app_PageSign("C12")
                    intSts = STS.WAITUSER_MANUAL
                    intStsValue = STSVALUE.DATA_CHANGE_MANUAL

                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    If Not gblnOilType Then
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Iniezione_olio_manuale) & " (1)..."
                    Else
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Iniezione_olio_manuale) & " (2)..."
                    End If
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.BTMENU).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.Carica)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.OFF)

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Premere_MENU_per_aprire_e_chiudere) & Chr(10) & lng_Gets(IDS.Premere_OK_per_continuare)

                ' Oil charge with a live quantity: DATA_CHANGE_OIL makes LBLVAL show gauDat(0) as
                ' a capacity, starting from "0". ESC is visible in this phase.
                Case FSID.CARICA_START_OLIO_CHARGE
                    intStsValue = STSVALUE.DATA_CHANGE_OIL
                    app_PageSign("C02")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    If Not gblnOilType Then
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Iniezione_olio) & " (1)..."
                    Else
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Iniezione_olio) & " (2)..."
                    End If
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.Carica)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = "0"
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.CAPACITA)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True

                ' Same layout and state as the manual oil step, for dye. MENU and OK are handled
                ' by WAITUSER_MANUAL.
                Case FSID.CARICA_START_TRACCIANTE_CHARGE_MANUAL

                    app_PageSign("C13")
                    intSts = STS.WAITUSER_MANUAL
                    intStsValue = STSVALUE.DATA_CHANGE_MANUAL

                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Iniezione_tracciante_manuale_ELLISPSIS)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.BTMENU).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.Carica)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.OFF)

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Premere_MENU_per_aprire_e_chiudere) & Chr(10) & lng_Gets(IDS.Premere_OK_per_continuare)
                ' Automatic dye injection, laid out like the oil injection phase: ESC hidden and
                ' separator display started.
                Case FSID.CARICA_START_TRACCIANTE
                    app_PageSign("C03")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Iniezione_tracciante) & Chr(13) & Chr(10) & lng_Gets(IDS.Controllo_pressione)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True


                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                    Application.DoEvents()
                    If gblnViewSeparator Then
                        blnViewSeparatorOn = True
                        gsngPressureSeparatorPrec = -9999
                        app_PaintPressureSeparator(intXseparatore, 199, GMODEDRAW.FONDOTESTO, "...", -1)
                        gblnStsLayEvent = STSEVENT.FIRTS
                    End If

                ' Dye charge with a live quantity shown through DATA_CHANGE_DYE.
                Case FSID.CARICA_START_TRACCIANTE_CHARGE
                    intStsValue = STSVALUE.DATA_CHANGE_DYE
                    app_PageSign("C04")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Iniezione_tracciante_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.Carica)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = "0"
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.CAPACITA)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True
                ' Air purge: message only, no cancel, separator display started.
                Case FSID.CARICA_AIRPURGE_START
                    app_PageSign("C05")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Carica_in_corso_ELLIPSIS) & vbCrLf & lng_Gets(IDS.Spurgo_aria)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                    Application.DoEvents()
                    If gblnViewSeparator Then
                        blnViewSeparatorOn = True
                        gsngPressureSeparatorPrec = -9999
                        app_PaintPressureSeparator(intXseparatore, 199, GMODEDRAW.FONDOTESTO, "...", -1)
                        gblnStsLayEvent = STSEVENT.FIRTS
                    End If
                ' Unlike the other phase cases, controls are not hidden here. The refrigerant
                ' total is zeroed, so later DATA_CHANGE_GAS updates start from a clean value.
                Case FSID.CARICA_ISV_CONDITION 'simile a air purge, mancano alcuni dati
                    app_PageSign("C06")
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Conditioning_internal_tank_for_charge) & vbLf & lng_Gets(IDS.Attendere_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    gsngRefrigeranteCaricato = 0

                    Application.DoEvents()
                    If gblnViewSeparator Then
                        blnViewSeparatorOn = True
                        gsngPressureSeparatorPrec = -9999
                        app_PaintPressureSeparator(intXseparatore, 199, GMODEDRAW.FONDOTESTO, "...", -1)
                        gblnStsLayEvent = STSEVENT.FIRTS
                    End If

                ' Both slow-charge retry phases only replace the message text. The layout,
                ' intStsValue and intSts stay as they were.
                Case FSID.CARICA_AFTRE_SLOW_CHARGE_RETRY
                    app_PageSign("C06")
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Carica_in_corso_ELLIPSIS) & vbLf & lng_Gets(IDS.Attendere_prego)
                Case FSID.CARICA_AFTRE_SLOW_CHARGE_VEHICLE
                    app_PageSign("C06")
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Carica_in_corso_ELLIPSIS) & vbLf & lng_Gets(IDS.Attendere_prego)
                ' Precharge of refrigerant. The mode the library uses is read back from
                ' gauDat(3).s into uCarica. DATA_CHANGE_GAS makes LBLVAL show the charged weight.
                ' The weight labels are shown only on SAE units, although the value is updated in
                ' either case.
                Case FSID.PRECARICA_START_REFRIGERANTE
                    app_PageSign("C07")
                    intStsValue = STSVALUE.DATA_CHANGE_GAS

                    uCarica(IDVALCARICA.MODE).v = CInt(gauDat(3).s)

                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Carica_in_corso_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.Caricato)
                    If Not gblnSAE Then
                        gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False
                        gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False
                        gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    Else
                        gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                        gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                        gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True
                    End If

                    Application.DoEvents()
                    If gblnViewSeparator Then
                        blnViewSeparatorOn = True
                        gsngPressureSeparatorPrec = -9999
                        app_PaintPressureSeparator(intXseparatore, 199, GMODEDRAW.FONDOTESTO, "...", -1)
                        gblnStsLayEvent = STSEVENT.FIRTS
                    End If
                    ' Recorded for the next io_GoProcedure(IOPROC.CHARGE) call made by
                    ' STARTPROCEDURE.
                    gParamChargeProcedure = PARAMCHARGE.PARAM_CHARGE_PROCEDURE

                ' Same as the precharge phase, except that the charged weight is always visible.
                Case FSID.CARICA_START_REFRIGERANTE
                    app_PageSign("C07")
                    intStsValue = STSVALUE.DATA_CHANGE_GAS

                    uCarica(IDVALCARICA.MODE).v = CInt(gauDat(3).s)

                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Carica_in_corso_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.Caricato)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True

                    Application.DoEvents()
                    If gblnViewSeparator Then
                        blnViewSeparatorOn = True
                        gsngPressureSeparatorPrec = -9999
                        app_PaintPressureSeparator(intXseparatore, 199, GMODEDRAW.FONDOTESTO, "...", -1)
                        gblnStsLayEvent = STSEVENT.FIRTS
                    End If
                    gParamChargeProcedure = PARAMCHARGE.PARAM_CHARGE_PROCEDURE

                ' Leak or warm-up check before charge. The message depends on the unit
                ' configuration, and DATA_CHANGE_TIME shows the elapsed seconds as minutes and
                ' seconds. LBLVALDES stays hidden here.
                Case FSID.CARICA_PRESSURE_CHECK
                    app_PageSign("C11")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    If gUnitConfiguration = UNITCONFIGRATION.PSA Then
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Warm_up_Precharge)
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    Else
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pre_Carica_Leak_Test)
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    End If

                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = lng_Gets(IDS.tempo)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)

                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True

                    intStsValue = STSVALUE.DATA_CHANGE_TIME

                ' Hose compensation switches to DATA_CHANGE_GAS, so gsngRefrigeranteCaricato keeps
                ' following gauDat(0) even though the value labels stay hidden.
                Case FSID.CARICA_HOSE_COMP
                    app_PageSign("C08")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Compensazione_tubi)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    intStsValue = STSVALUE.DATA_CHANGE_GAS

                ' Hose equalize and hose clear set only the message. intStsValue is inherited from
                ' the previous phase.
                Case FSID.CARICA_HOSE_EQUAL
                    app_PageSign("C09")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Equalizzazione_tubi)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                Case FSID.CARICA_HOSE_CLEAR
                    app_PageSign("C10")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pulizia_tubi)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                ' Pre-vacuum start: any open edit on the option page is cancelled and intSts goes
                ' to WAITPHASE, so key presses are ignored until a message asks for input.
                Case FSID.PRECHARGE_VACUUM_START
                    app_PageSign("PV0")
                    intSts = STS.WAITPHASE
                    blnEditOn = False
                    intEditOn = -1
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pre_Vuoto_Leak_Test_in_corso_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False

                    Application.DoEvents()
                    If gblnViewSeparator Then
                        blnViewSeparatorOn = True
                        gsngPressureSeparatorPrec = -9999
                        app_PaintPressureSeparator(intXseparatore, 199, GMODEDRAW.FONDOTESTO, "...", -1)
                        gblnStsLayEvent = STSEVENT.FIRTS
                    End If
                Case FSID.PRECHARGE_VACUUM_LEAK_TEST
                    app_PageSign("PV1")
                    intSts = STS.WAITPHASE
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pre_Vuoto_Leak_Test_in_corso_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False

                ' Vacuum pulling shows its duration through DATA_CHANGE_TIME with the time unit.
                Case FSID.PRECHARGE_VACUUM_PULLING
                    app_PageSign("PV2")
                    intSts = STS.WAITPHASE
                    intStsValue = STSVALUE.DATA_CHANGE_TIME
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pre_Vuoto_Leak_Test_in_corso_DOT) & " " & lng_Gets(IDS.Attendere_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = lng_Gets(IDS.tempo)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True

                ' Hose flush jumps straight to LAYOUTFINALE without changing the layout; the state
                ' loop in this same call then runs the final handling.
                Case FSID.CARICA_GO_HOSEFLUSH
                    intSts = STS.LAYOUTFINALE

                ' The recovery phases below reuse the charge page layout and move to WAITPHASE or
                ' leave intSts as it is.
                Case FSID.RECUPERO_CHKFILTER
                    app_PageSign("R01")
                    intSts = STS.WAITPHASE
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Test_filtri)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                Case FSID.RECUPERO_CHKPRESSURE
                    app_PageSign("R02")
                    intSts = STS.WAITPHASE
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Verifica_Pressioni_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                Case FSID.RECUPERO_CLEARING
                    app_PageSign("R03")
                    intSts = STS.WAITPHASE
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Autopulizia)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                ' Recovery tracks the recovered weight through DATA_CHANGE_GAS, which also
                ' overwrites gsngRefrigeranteCaricato. The weight labels get text but stay hidden.
                Case FSID.RECUPERO
                    app_PageSign("R04")
                    intStsValue = STSVALUE.DATA_CHANGE_GAS

                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Recupero_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.recuperato)

                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False

                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                ' Vacuum during recovery shows time in LBLVAL and prepares the LP pressure unit
                ' for the current metric. DATA_CHANGE_RECOVER_GAS_TIME_LP then fills LBLVALLP,
                ' although the LP labels stay hidden in this phase.
                Case FSID.RECUPERO_VUOTO
                    app_PageSign("R05")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    intStsValue = STSVALUE.DATA_CHANGE_RECOVER_GAS_TIME_LP
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Recupero_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    ' LBLVAL is hidden and shown again here; the later assignment wins, so it ends
                    ' visible.
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = lng_Gets(IDS.tempo)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True
                    If gidMetrica = GMETRICA.EU Then
                        gCtl.Ctl(CTL.LBLUDMLP).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE)
                    Else
                        gCtl.Ctl(CTL.LBLUDMLP).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                    End If
                    gCtl.Ctl(CTL.LBLVALLP).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLDESLP).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLUDMLP).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                Case FSID.RECUPERO_FINAL_CLEARING
                    app_PageSign("R06")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    intStsValue = STSVALUE.DATA_CHANGE_GAS

                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pulizia)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.recuperato)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                ' Pressure rise test shows elapsed time from gauDat(1) with a minutes unit.
                Case FSID.RECUPERO_VDA_TEST
                    app_PageSign("R07")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    intStsValue = STSVALUE.DATA_CHANGE_RECOVER_GAS_TIME
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pressure_rise_test_in_progress)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = lng_Gets(IDS.min)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                ' Sets no page sign, unlike the other phase cases.
                Case FSID.CARICA_INIT_RESSURE_CHECK
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Test_pressioni_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                Case Else
                    'Default disegna bandiera
                    str = "?" & CStr(CInt(IOF)).PadRight(3, "?"c)
                    app_PageSign(str)
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Carica)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = IOF.ToString
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
            End Select

        End If
        ' Total duration of a timed phase: kept as text in gstrTTime for the per-second label,
        ' with the progress bar set up using par2 as its limit.
        If IO = IOMSG.INTERVALTIME Then
            gstrTTime = par2
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, par2)
        End If

        ' Per-second tick: only when a progress bar is open, the label shows elapsed/total and the
        ' bar is advanced with par2.
        If IO = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = par2 & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, par2, 100)
            End If
        End If

        ' Runs on every call, whatever the mode. It repaints only when the separator pressure
        ' (gauAdc(5)) differs from the last painted value, so repeated identical readings cause no
        ' redraw.
        If gblnViewSeparator And blnViewSeparatorOn Then
            If gsngPressureSeparatorPrec <> gauAdc(5).s Then
                gsngPressureSeparatorPrec = gauAdc(5).s
                strVal = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(5).s, False, -1, 0, -1)
                app_PaintPressureSeparator(intXseparatore, 199, GMODEDRAW.FONDOTESTO, strVal, -1)
            End If
        End If
        ' Formats the new value for LBLVAL according to intStsValue. The quantity is read from
        ' gauDat(0), or from gauDat(1) for the timed recovery cases.
        If IO = IOMSG.DATVALUECHANGED Then
            Select Case intStsValue
                Case STSVALUE.DATA_CHANGE_OIL
                    strVal = app_ValVideo(DIMENSION.CAPACITA, gauDat(0).s, False, -1, 0, -1)
                Case STSVALUE.DATA_CHANGE_MANUAL
                    If gauDat(0).s > 0 Then
                        strVal = lng_Gets(IDS.ON_)
                    Else
                        strVal = lng_Gets(IDS.OFF)
                    End If

                Case STSVALUE.DATA_CHANGE_DYE
                    strVal = app_ValVideo(DIMENSION.CAPACITA, gauDat(0).s, False, -1, 0, -1)
                Case STSVALUE.DATA_CHANGE_GAS
                    gsngRefrigeranteCaricato = gauDat(0).s
                    ' The weight shown is also kept in gsngRefrigeranteCaricato, so a charge
                    ' aborted before PROCEDURECOMPLETE still leaves its last reported amount
                    ' there.
                    strVal = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteCaricato, False, -1, 0, -1)
                Case STSVALUE.DATA_CHANGE_TIME
                    sng = gauDat(0).s
                    ' Seconds become m:ss. For 125 s, i = Floor(125 / 60) = 2 and Floor(125 Mod
                    ' 60) = 5, formatted with two digits, giving "2:05". Minutes are not capped,
                    ' so 3700 s gives "61:40".
                    i = Math.Floor(sng / 60)
                    strVal = i & ":" & String.Format("{0,0:d2}", CInt(Math.Floor(sng Mod 60)))
                Case STSVALUE.DATA_CHANGE_RECOVER_GAS_TIME
                    sng = gauDat(1).s
                    i = Math.Floor(sng / 60)
                    strVal = i & ":" & String.Format("{0,0:d2}", CInt(Math.Floor(sng Mod 60)))
                Case STSVALUE.DATA_CHANGE_RECOVER_GAS_TIME_LP
                    sng = gauDat(1).s
                    i = Math.Floor(sng / 60)
                    strVal = i & ":" & String.Format("{0,0:d2}", CInt(Math.Floor(sng Mod 60)))
                    sng = gauDat(2).s
                    gCtl.Ctl(CTL.LBLVALLP).ctl.Text = app_ValVideo(DIMENSION.PRESSIONE, sng, False, -1, 0, -1)

                    ' In EN metric the LP unit label switches between the negative and positive
                    ' pressure units when the reading crosses zero. The check compares the label
                    ' with the literal texts "psi" and "inHg", so it works only while app_GetsUdm
                    ' returns exactly those strings.
                    If gidMetrica = GMETRICA.EN Then
                        If sng < 0 And gCtl.Ctl(CTL.LBLUDMLP).ctl.Text = "psi" Then
                            gCtl.Ctl(CTL.LBLUDMLP).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENNEG)
                        ElseIf sng >= 0 And gCtl.Ctl(CTL.LBLUDMLP).ctl.Text = "inHg" Then

                            gCtl.Ctl(CTL.LBLUDMLP).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                        End If
                    End If

            End Select
            ' A failure while setting the label is only traced and not rethrown, so message
            ' processing continues.
            Try
                gCtl.Ctl(CTL.LBLVAL).ctl.Text = strVal
            Catch err
                io_DebugString("------- IOMSG.DATVALUECHANGED [wCarica_Automa()]", False)
            End Try

        End If


        'Supportare con temperature massima e minima
        If IO = IOMSG.PROCEDURECOMPLETE Then
            ' An end code of 2 or more marks a program abort, unless the user already aborted.
            ' LAYOUTFINALE then offers the abort message instead of leaving the page.
            If par2 >= 2 Then
                gblnAbortProcId = par2
                If Not gblnAbortUser Then gblnAbortProc = True
            End If

            intSts = STS.LAYOUTFINALE

            ' The final quantities are copied from gauDat(0), (1) and (2) before LAYOUTFINALE runs
            ' in this same call.
            gsngRefrigeranteCaricato = gauDat(0).s
            gsngOlioCaricato = gauDat(1).s
            gsngTraccianteCaricato = gauDat(2).s
        End If

        ' par2 packs button flags above a 16-bit message id: bit &H20000 shows ESC and bit &H10000
        ' shows OK. For par2 = &H3000C both buttons appear and the id is 12
        ' (CHARGE_PRESSURE_ERROR_TOO_HI). The trailing & makes &HFFFF& the Long 65535; a plain
        ' &HFFFF would be the Integer -1 and keep every bit.
        If IO = IOMSG._ERROR Or IO = IOMSG._WARNING Then
            j = par2 And &HFFFF0000
            par2 = par2 And &HFFFF&
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (j And &H20000) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (j And &H10000) <> 0
        End If

        ' Every handled id shows its text in a message box and moves to a wait state.
        ' EWID_WAITUSER_PAUSA is used for the slow-charge and vehicle-assist steps, whose keys are
        ' checked against control visibility and key 116. EWID_WAITUSER is used for the rest.
        Select Case IO
            Case IOMSG._ERROR
                Select Case par2
                    Case PROCIDMSG.CHARREC_LEAKTEST_ERROR
                        str = lng_Gets(IDS.Test_tenuta_fallito)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.CHARGE_DECAYTEST_ERROR
                        str = lng_Gets(IDS.Pressure_decay_test_failed) & vbLf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.CHARGE_DECAYTEST_FINISH
                        str = lng_Gets(IDS.Pressure_decay_test_failed) & vbLf & lng_Gets(IDS.Carica_annullata) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        ' This error and the precharge leak-test errors also set
                        ' gblnChargeGoToRecovery, which other code reads after the charge ends.
                        gblnChargeGoToRecovery = True
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.PRECHARGE_DECAYTEST_ERROR
                        str = lng_Gets(IDS.Leak_Test_Fallito) & vbLf & lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        gblnChargeGoToRecovery = True
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.PRECHARGE_DEATYTEST_FINISH
                        str = lng_Gets(IDS.Leak_Test_Fallito) & vbLf & lng_Gets(IDS.check_system_for_leak_with_an_electronic_leak_detector) & vbLf & lng_Gets(IDS.Premere_OK_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        gblnChargeGoToRecovery = True
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.CHARREQ_POWERFULCHARGE_COOLINGMODEON
                        str = lng_Gets(IDS.Errore_pulizia_aria)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")

                        ' For this unit configuration the alarm text is appended once to
                        ' gstrMsgAlarm with a "#" separator, and gstrDateAlarm is set to the
                        ' current date and time. IndexOf skips the append when the text is already
                        ' present.
                        If gUnitConfiguration = UNITCONFIGRATION.PSA Then
                            If gstrMsgAlarm.IndexOf(lng_Gets(IDS.Errore_pulizia_aria)) < 0 Then
                                gstrMsgAlarm += lng_Gets(IDS.Errore_pulizia_aria) & "#"
                                gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"
                            End If
                        End If

                        intSts = STS.EWID_WAITUSER
                    Case PROCIDMSG.CHARREQ_POWERFULCHARGE_TOOLONG
                        str = lng_Gets(IDS.Errore_carica_lenta) & vbLf & lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        ' The plain slow-charge error clears blnChargeByVehicle; the variant below
                        ' sets it, so only that variant lets key 116 start vehicle-assisted
                        ' charging from the pause state.
                        blnChargeByVehicle = False
                        intSts = STS.EWID_WAITUSER_PAUSA
                    Case PROCIDMSG.CHARREQ_POWERFULCHARGE_TOOLONG_IN_A_DIFFERENT_WAY
                        str = lng_Gets(IDS.Errore_carica_lenta) & vbLf & "Press OK to Retry, ESC to cancel, or select charge icon to use vehicle A/C system to complete charge."
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        blnChargeByVehicle = True
                        intSts = STS.EWID_WAITUSER_PAUSA

                    Case PROCIDMSG.CHARGE_START_PURGE
                        str = lng_Gets(IDS.Vehicle_Assist_Charging) & vbLf & lng_Gets(IDS.Close_HP_coupler_valve) & vbLf & lng_Gets(IDS.Press_OK_to_confirm) & vbLf & lng_Gets(IDS.Press_ESC_to_Quit)

                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER_PAUSA
                    Case PROCIDMSG.CHARGE_BY_AC
                        str = lng_Gets(IDS.Vehicle_Assist_Charging) & vbLf & lng_Gets(IDS.Accendere_l_impianto_AC_al_massimo) & vbLf & lng_Gets(IDS.Press_ok_to_continue) & vbLf & lng_Gets(IDS.Press_ESC_to_cancel)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")

                        intSts = STS.EWID_WAITUSER_PAUSA
                    Case PROCIDMSG.POWERVEHICLE_FINISH_CLOSELPVALVE
                        str = lng_Gets(IDS.Vehicle_Assist_Charging) & vbLf & lng_Gets(IDS.Close_LP_coupler_valve) & vbLf & lng_Gets(IDS.Press_OK_to_confirm) & vbLf & lng_Gets(IDS.Press_ESC_to_Quit)

                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER_PAUSA
                    Case PROCIDMSG.DISABLE_AC
                        str = lng_Gets(IDS.Vehicle_Assist_Charging) & vbLf & lng_Gets(IDS.Spegnere_l_impianto_AC) & vbLf & lng_Gets(IDS.Press_OK_to_confirm)

                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER_PAUSA
                    Case PROCIDMSG.CHARGE_PRESSURE_ERROR_TOO_HI  'Pressione troppo alta
                        str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & lng_Gets(IDS.Premere_OK_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER
                    Case PROCIDMSG.CHARGE_SGAS_BASE_ERROR_TEST
                        str = lng_Gets(IDS.Test_tenuta_fallito) & vbLf & lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER


                    Case PROCIDMSG.CHARGE_SGAS_BASE_ERROR_FINE_TEST
                        str = lng_Gets(IDS.Test_tenuta_fallito) & vbLf & lng_Gets(IDS.Premere_OK_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.CHARGE_DECAY_VACUUM  'vacuum
                        str = lng_Gets(IDS.Vacuum_decay_test_failed) & vbLf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER


                    Case PROCIDMSG.CHARGE_DECAY_VACUUM_ERROR
                        str = lng_Gets(IDS.Vacuum_decay_test_failed) & vbLf & lng_Gets(IDS.Carica_annullata) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER
                    Case PROCIDMSG.CHARGE_PRESSURE_ERROR_TOO_HIGH  'Pressione troppo alta

                        str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & lng_Gets(IDS.Controllare_collegamenti) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)

                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.ERROR_FULLTANK
                        str = lng_Gets(IDS.Errore_Bombola_Piena)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        If gUnitConfiguration = UNITCONFIGRATION.PSA Then
                            If gstrMsgAlarm.IndexOf(lng_Gets(IDS.Errore_Bombola_Piena)) < 0 Then
                                gstrMsgAlarm += lng_Gets(IDS.Errore_Bombola_Piena) & "#"
                                gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"
                            End If
                        End If

                        intSts = STS.EWID_WAITUSER
                    Case PROCIDMSG.WARRNING_BY_CHECKOUT
                        str = lng_Gets(IDS.Sostituire_filtro_EXCLAMATION)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.RISERVATO  'aggiunto perche' recuperoingresso manda questo errore L62943
                        str = lng_Gets(IDS.Recovery_error) & vbLf & lng_Gets(IDS.Pressure_rise_test) & vbLf & lng_Gets(IDS.Check_system_for_leak) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.ValveNotOpen
                        str = lng_Gets(IDS.Recupero) & vbLf & lng_Gets(IDS.Test_fallito) & vbLf & lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.SolenoidNotOpen
                        str = lng_Gets(IDS.Identifier_solenoid) & vbLf & lng_Gets(IDS.Test_fallito) & vbLf & lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                End Select
            Case IOMSG._WARNING
                Select Case par2
                    Case PROCIDMSG.CHARREQ_WAIT
                        'The RA needs the new message to verify if is the pausing of the procedure.
                        If gblnInputBoxView Then app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")
                        str = lng_Gets(IDS.Pausa_Carica)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER_PAUSA
                        gblnAbortUser = False

                    Case PROCIDMSG.CHARREQ_REFRIGCHARGED_TOOLOW_NOTOK
                        str = lng_Gets(IDS.Refrigerante_insuff)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        ' Too little refrigerant stops the separator updates and repaints its area
                        ' with the background mode.
                        If gblnViewSeparator Then
                            blnViewSeparatorOn = False
                            gsngPressureSeparatorPrec = -9999
                            app_PaintPressureSeparator(intXseparatore, 199, GMODEDRAW.FONDO, "...", -1)
                        End If

                        If gUnitConfiguration = UNITCONFIGRATION.PSA Then
                            If gstrMsgAlarm.IndexOf(lng_Gets(IDS.Refrigerante_insuff)) < 0 Then
                                gstrMsgAlarm += lng_Gets(IDS.Refrigerante_insuff) & "#"
                                gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"
                            End If
                        End If


                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.CHARREQ_OILCHARGED_TOOLOW_NOTOK
                        ' The bottle level shown is read from the B2 or the B5 input depending on
                        ' which oil type is active. CSng then requires Io_strConvert to return
                        ' numeric text.
                        If Not gblnOilType Then
                            strVal = Io_strConvert(ADCVAL.B2_OLIOIN, -999999, False)
                        Else
                            strVal = Io_strConvert(ADCVAL.B5_OLIOIN2, -999999, False)
                        End If

                        str = lng_Gets(IDS.Controllo_olio_boccetto) & IIf(gblnOilType, " (2)", " (1)") & vbLf & lng_Gets(IDS.Start_per_continuare) & " " & vbLf & lng_Gets(IDS.Olio_COLON) & app_ValVideo(DIMENSION.CAPACITA, CSng(strVal), False, -1, 0, -1)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")

                        If gUnitConfiguration = UNITCONFIGRATION.PSA Then
                            If gstrMsgAlarm.IndexOf(lng_Gets(IDS.Charge_Oil_low)) <= 0 Then
                                gstrMsgAlarm += lng_Gets(IDS.Controllo_olio_boccetto) & IIf(gblnOilType, " (2)", " (1)") & ":" & lng_Gets(IDS.Charge_Oil_low) & "#"
                                gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"
                            End If
                        End If

                        app_GetMsg_RemoteAssistance(TYPE_MSG_RA.CHECK_OIL_IN_BOTTLE)
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.CHARREQ_LPCHARGEDOILINGANSWER
                        strVal = Io_strConvert(ADCVAL.P1_LP, -999999, False)
                        str = lng_Gets(IDS.Pressione_troppo_alta_per_inserire_olio_COLON) & vbLf & app_ValVideo(DIMENSION.PRESSIONE, CSng(strVal), False, -1, 0, -1)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.CHARREQ_TRACCTESTER_FULL
                        strVal = Io_strConvert(ADCVAL.B4_TRACCIANTE, -999999, False)
                        str = lng_Gets(IDS.Controllo_tracciante_boccetto) & vbLf & lng_Gets(IDS.Start_per_continuare) & vbLf & lng_Gets(IDS.Tracciante_COLON) & app_ValVideo(DIMENSION.CAPACITA, CSng(strVal), False, -1, 0, -1)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")

                        If gUnitConfiguration = UNITCONFIGRATION.PSA Then
                            If gstrMsgAlarm.IndexOf(lng_Gets(IDS.Dye_Oil_low)) <= 0 Then
                                gstrMsgAlarm += lng_Gets(IDS.Controllo_tracciante_boccetto) & ":" & lng_Gets(IDS.Dye_Oil_low) & "#"
                                gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"
                            End If
                        End If

                        app_GetMsg_RemoteAssistance(TYPE_MSG_RA.CHECK_DYE_BOTTLE)
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.CHARREQ_LPCHARGEDTESTERING
                        strVal = Io_strConvert(ADCVAL.P1_LP, -999999, False)
                        str = lng_Gets(IDS.Pressione_troppo_alta_per_inserire_tracciante_COLON) & vbLf & app_ValVideo(DIMENSION.PRESSIONE, CSng(strVal), False, -1, 0, -1)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.TUBIEQUALIZE
                        str = lng_Gets(IDS.Equalizzazione_tubi) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.DISCONNECT_HP
                        str = lng_Gets(IDS.Scollegare_tubo_HP) & vbLf & lng_Gets(IDS.Accendere_l_impianto_AC_al_massimo) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        ' Hose disconnect requests also sound a beep and notify remote assistance
                        ' before waiting for the key.
                        io_DisconnectHosesBeep()
                        app_GetMsg_RemoteAssistance(TYPE_MSG_RA.DISCONNECT_HP_CONNECT_LP_SWITCHON_AC)
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.DISCONNECT_LP
                        str = lng_Gets(IDS.Scollegare_tubo_LP) & vbLf & lng_Gets(IDS.Spegnere_l_impianto_AC) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        io_DisconnectHosesBeep()
                        app_GetMsg_RemoteAssistance(TYPE_MSG_RA.DISCONNECT_LP_SWITCHOFF_AC)
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.DISCONNECT_HP_LP
                        str = lng_Gets(IDS.Scollegare_tubi_HP_LP) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        io_DisconnectHosesBeep()
                        app_GetMsg_RemoteAssistance(TYPE_MSG_RA.DISCONNECT_HOSES)
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.CONNECT_HP_LP
                        str = lng_Gets(IDS.Carica) & vbLf & lng_Gets(IDS.Connect_both_service_hoses_to_vehicle_and_open_both_coupler_valves) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.POE_OIL
                        ' The same id produces different questions for SAE and non-SAE units.
                        ' Either way the answer comes back as OK or ESC through EWID_WAITUSER.
                        If gblnSAE Then
                            str = vbLf & lng_Gets(IDS.Charging_a_hybrid_system_that_uses_POE_oil) & vbLf & lng_Gets(IDS.Ok_Si_Esc_No)
                        Else
                            str = vbLf & lng_Gets(IDS.You_select_OIL_2_for_for_this_charge_procedure_EXCLAMATION) & vbLf & lng_Gets(IDS.It_is_raccomanded_to_perform_hose_flush_before_start_the_charge) & vbLf & lng_Gets(IDS.Press_OK_run_hose_flush_Press_ESC_skip_hose_flush)
                        End If
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER


                    Case PROCIDMSG.WARRNING_BY_CHECKOUT
                        str = lng_Gets(IDS.Sostituire_filtro_EXCLAMATION)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER
                    Case PROCIDMSG.disposal
                        str = lng_Gets(IDS.Impianto_scarico) & vbLf & lng_Gets(IDS.Controllare_le_connessioni) & vbLf & lng_Gets(IDS.Recuperare_ugualmente_QUESTION)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, True, "")
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.SYSTEMPRESSURE_TOO_LOW
                        str = lng_Gets(IDS.System_pressure_Too_low_to_continue) & vbLf & lng_Gets(IDS.Controllare_le_connessioni) & vbLf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)

                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                    ' Asks for the oil actually injected. The input box opens prefilled with
                    ' gauDat(1).s, and EWID_WAITUSER_INPUT_OIL copies a numeric answer back into
                    ' gauDat(1).s. The field width and format follow the same EN rule as the
                    ' option page.
                    Case PROCIDMSG.CHARREQ_LPCHARGEDOILING
                        str = lng_Gets(IDS.Iniezione_olio) & IIf(gblnOilType, " (2)", " (1)") & vbLf & lng_Gets(IDS.Controllo_olio_boccetto) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        If gidMetrica = GMETRICA.EN Then
                            app_InputBox(True, INPUTBOXTYP.NUMERIC, str, 4, False, "0.00")
                        Else
                            app_InputBox(True, INPUTBOXTYP.NUMERIC, str, 3, False, "")
                        End If
                        TxtMobInput.Text = app_ValVideo(DIMENSION.CAPACITA, gauDat(1).s, False, -1, 0, -1)
                        'REMOTE ASSISTANCE
                        app_GetMsg_RemoteAssistance(TYPE_MSG_RA.CHECK_OIL_IN_BOTTLE)
                        intSts = STS.EWID_WAITUSER_INPUT_OIL

                    ' Dye counterpart of the oil request: prefilled from gauDat(2).s, and
                    ' EWID_WAITUSER_INPUT_DYE writes the answer back there.
                    Case PROCIDMSG.CHARREQ_LPCHARGEDTESTER
                        str = lng_Gets(IDS.Iniezione_tracciante) & vbLf & lng_Gets(IDS.Controllo_tracciante_boccetto) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        If gidMetrica = GMETRICA.EN Then
                            app_InputBox(True, INPUTBOXTYP.NUMERIC, str, 4, False, "0.00")
                        Else
                            app_InputBox(True, INPUTBOXTYP.NUMERIC, str, 3, False, "")
                        End If
                        TxtMobInput.Text = app_ValVideo(DIMENSION.CAPACITA, gauDat(2).s, False, -1, 0, -1)
                        app_GetMsg_RemoteAssistance(TYPE_MSG_RA.CHECK_DYE_BOTTLE)
                        intSts = STS.EWID_WAITUSER_INPUT_DYE

                    Case PROCIDMSG.CHARREQ_VALVESTEST_START
                        str = lng_Gets(IDS.Test_tenuta) & vbLf & lng_Gets(IDS.Turn_HVAC_Blower_on_high_AC_switch_off_air_distrib_set_to_floor) & vbLf & _
                        lng_Gets(IDS.Leak_test_system_with_J2913_compliant_leak_detector_set_at_14_gr_year_by_inserting_probe_into_center_floor_outlet_as_far_as_possible) & vbLf & _
                        lng_Gets(IDS.If_the_detector_alarms_a_leak_is_indicated_and_must_be_repaired) & vbLf & lng_Gets(IDS.Was_this_test_performed_QUESTION)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.CHARREQ_VALVESTEST_START_PRIMARY
                        str = lng_Gets(IDS.Was_a_leak_found_QUESTION)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, True, "")
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.CHARREQ_VALVESTEST_START_SECONDARY
                        str = vbLf & lng_Gets(IDS.Is_there_an_auxiliary_evaporator_QUESTION)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, True, "")
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.CHARREQ_VALVESTEST_START_SECONDARY_OP
                        str = lng_Gets(IDS.Test_tenuta) & vbLf & lng_Gets(IDS.The_rear_evaporator_by_inserting_the_probe_of_the_J2913_leak_detector_set_at_14_grams_year_into_the_rear_outlet) & vbLf & lng_Gets(IDS.Was_auxiliary_evaporator_leak_test_performed_QUESTION)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER

                    Case PROCIDMSG.LEAK_TO_REPAIR_RECOVEREXIT
                        str = lng_Gets(IDS.Leak_Test_Fallito) & vbLf & lng_Gets(IDS.Carica_annullata) & vbLf & lng_Gets(IDS.Repair_leak_and_repeat)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER
                    Case PROCIDMSG.DENIED_BY_PRESSURE_REFRIG
                        str = lng_Gets(IDS.System_under_pressure) & vbLf & lng_Gets(IDS.Carica_annullata) & vbLf & lng_Gets(IDS.Effettuare_recupero)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.EWID_WAITUSER


                End Select
        End Select



        ' One pass handles the current state. The loop repeats only when the state set ctlRead,
        ' which chains internal transitions (init to LAYOUT to STARTPROCEDURE, or LAYOUTFINALE to
        ' done) within one call. States that must wait leave ctlRead False and return.
        Do
            ctlRead = False
            ' DoEvents on every pass keeps the form responsive and lets controls created or shown
            ' by the previous state paint.
            Application.DoEvents()

            If intSts <> intStsPrec Then
                intStsPrec = intSts 'Salvataggio stato
                io_DebugString("   #wCarica " & intSts.ToString, False)
            End If

            Select Case intSts
                ' The form is emptied before LAYOUT rebuilds it with CtlSetup, so controls from
                ' the previous page do not remain.
                Case STS.init
                    Call app_TogliControlli(fMain, False)
                    ctlRead = True
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    CtlSetup()
                    ' Cleared once the new page controls exist.
                    gblnOnChangePag = False
                    ctlRead = True
                    intSts = STS.STARTPROCEDURE
                ' The refrigerant total is zeroed before the library starts. ctlRead stays False,
                ' so RUNPROCEDURE is handled only on a later call.
                Case STS.STARTPROCEDURE
                    gsngRefrigeranteCaricato = 0

                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.CHARGE, gParamChargeProcedure)
                Case STS.RUNPROCEDURE
                    ' Only the PROCEDURESTART message moves on. Phase starts that come earlier are
                    ' still handled by the FASE_START block, which may set intSts itself.
                    If IO = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If

                ' Idle state; progress arrives only through the message blocks above.
                Case STS.WAITPHASE

                Case STS.WAITUSER_MANUAL
                    ' The F7 key is handled like the MENU button.
                    If LP = Keys.F7 Then LP = CTL.BTMENU
                    ' MENU sends 6 and OK sends 1 to the library. The state is not changed, so
                    ' each further press is forwarded again until the library starts another
                    ' phase.
                    If LP > -1 AndAlso LP < CTL.last Then
                        Select Case LP
                            Case CTL.BTMENU
                                io_SetValue(IOTODLL.AD_USER, 6)
                            Case CTL.BTNOK
                                io_SetValue(IOTODLL.AD_USER, 1)
                        End Select
                    End If
                Case STS.USEROPTION_WAITUSER
                    ' When a message box is open, the first key only closes it and the sub
                    ' returns, so the key that dismisses the box is not acted on.
                    If LP > -1 And LP < CTL.last Then
                        If gblnMsgBoxView Then
                            app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "") 'cancella il messaggio
                            Exit Sub
                        End If
                        Select Case LP

                            ' The three mode buttons work as a radio group: the pressed one takes
                            ' the selected colours, the others return to gColBackButton, and
                            ' MODE.v records 0, 1 or 2. No mode change is possible while a
                            ' quantity field is being edited.
                            Case CTL.BTN_HP, CTL.BTN_LP, CTL.BTN_HPLP
                                If Not blnEditOn Then
                                    If Not gblnDisableLPButton OrElse LP <> CTL.BTN_LP Then  'stato usato in triplex per disabilitare il passaggio a LP non e' possibile trasferire i tubi da sistema condizionato
                                        ' Exit Select leaves the Select Case LP block, so for this
                                        ' configuration HP and LP presses change nothing.
                                        If gUnitConfiguration = UNITCONFIGRATION.TESLA AndAlso (LP = CTL.BTN_LP Or LP = CTL.BTN_HP) Then Exit Select
                                        uCarica(IDVALCARICA.MODE).sel = True
                                        gCtl.Ctl(LP).ctl.ForeColor = Color.White
                                        gCtl.Ctl(LP).ctl.BackColor = gColBackButtonSelected

                                        Select Case LP
                                            Case CTL.BTN_HP
                                                uCarica(IDVALCARICA.MODE).v = 0
                                                i = CTL.BTN_LP
                                                gCtl.Ctl(i).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(i).ctl.BackColor = gColBackButton
                                                i = CTL.BTN_HPLP
                                                gCtl.Ctl(i).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(i).ctl.BackColor = gColBackButton
                                            Case CTL.BTN_LP
                                                ' Choosing LP drops every oil and dye selection:
                                                ' their buttons get their unselected colours, and
                                                ' the fields plus their unit labels (TXT + 1) are
                                                ' hidden. Oil and dye presses are refused later
                                                ' while MODE.v is 1.
                                                uCarica(IDVALCARICA.MODE).v = 1

                                                i = CTL.BTN_HP
                                                gCtl.Ctl(i).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(i).ctl.BackColor = gColBackButton
                                                i = CTL.BTN_HPLP
                                                gCtl.Ctl(i).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(i).ctl.BackColor = gColBackButton
                                                i = CTL.BTN_OIL
                                                gCtl.Ctl(i).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(i).ctl.BackColor = Color.White
                                                i = CTL.BTN_OLIPOE
                                                gCtl.Ctl(i).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(i).ctl.BackColor = Color.Green
                                                If gblnDyeEnabled Then
                                                    i = CTL.BTN_DYE
                                                    gCtl.Ctl(i).ctl.ForeColor = Color.Black
                                                    gCtl.Ctl(i).ctl.BackColor = Color.Yellow
                                                End If
                                                uCarica(IDVALCARICA.OIL).sel = False
                                                uCarica(IDVALCARICA.OILPOE).sel = False
                                                uCarica(IDVALCARICA.DYE).sel = False

                                                i = CTL.TXTOIL
                                                gCtl.Ctl(i).ctl.Visible = False
                                                gCtl.Ctl(i + 1).ctl.Visible = False

                                                i = CTL.TXTOILPOE
                                                gCtl.Ctl(i).ctl.Visible = False
                                                gCtl.Ctl(i + 1).ctl.Visible = False
                                                i = CTL.TXTDYE
                                                gCtl.Ctl(i).ctl.Visible = False
                                                gCtl.Ctl(i + 1).ctl.Visible = False
                                            Case CTL.BTN_HPLP
                                                uCarica(IDVALCARICA.MODE).v = 2
                                                i = CTL.BTN_HP
                                                gCtl.Ctl(i).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(i).ctl.BackColor = gColBackButton
                                                i = CTL.BTN_LP
                                                gCtl.Ctl(i).ctl.ForeColor = Color.Black
                                                gCtl.Ctl(i).ctl.BackColor = gColBackButton
                                        End Select
                                    End If
                                End If

                            ' Quantity buttons. Each press maps to its input field (i) and uCarica
                            ' entry (j), and then follows one of the toggle, refusal or edit paths
                            ' below.
                            Case CTL.BTN_REFR, CTL.BTN_OIL, CTL.BTN_DYE, CTL.BTN_OLIPOE
                                If Not blnEditOn Then
                                    Select Case LP
                                        Case CTL.BTN_DYE
                                            i = CTL.TXTDYE
                                            j = IDVALCARICA.DYE
                                        Case CTL.BTN_OIL
                                            i = CTL.TXTOIL
                                            j = IDVALCARICA.OIL
                                        Case CTL.BTN_OLIPOE
                                            i = CTL.TXTOILPOE
                                            j = IDVALCARICA.OILPOE
                                        Case CTL.BTN_REFR
                                            i = CTL.TXTREF
                                            j = IDVALCARICA.REF
                                    End Select
                                    ' A press on a disabled button is ignored.
                                    If Not gCtl.Ctl(LP).ctl.Enabled Then Exit Sub
                                    ' VB And binds tighter than Or, so this reads (dye disabled
                                    ' and dye) or (manual oil/dye and dye). In these cases no
                                    ' amount is typed: the press toggles selection, storing 1 as a
                                    ' flag or -1 when cleared, and colours the button black or
                                    ' back to yellow.
                                    If Not gblnDyeEnabled And i = CTL.TXTDYE Or gblnManualOilDye And i = CTL.TXTDYE Then
                                        If Not uCarica(j).sel Then
                                            uCarica(j).sel = True
                                            gCtl.Ctl(LP).ctl.ForeColor = Color.White
                                            gCtl.Ctl(LP).ctl.BackColor = Color.Black
                                            uCarica(j).v = 1
                                            Exit Sub
                                        Else
                                            uCarica(j).sel = False
                                            gCtl.Ctl(LP).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(LP).ctl.BackColor = Color.Yellow
                                            uCarica(j).v = -1
                                            Exit Sub
                                        End If
                                    ElseIf Not gblnOilInEnable And i = CTL.TXTOIL Or gblnManualOilDye And i = CTL.TXTOIL Then
                                        If Not uCarica(j).sel Then
                                            uCarica(j).sel = True
                                            gCtl.Ctl(LP).ctl.ForeColor = Color.White
                                            gCtl.Ctl(LP).ctl.BackColor = Color.Black
                                            uCarica(j).v = 1
                                            uCarica(IDVALCARICA.OILPOE).sel = False
                                            gCtl.Ctl(CTL.BTN_OLIPOE).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(CTL.BTN_OLIPOE).ctl.BackColor = Color.Green
                                            uCarica(IDVALCARICA.OILPOE).v = -1
                                            Exit Sub
                                        Else
                                            uCarica(j).sel = False
                                            gCtl.Ctl(LP).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(LP).ctl.BackColor = Color.White
                                            uCarica(j).v = -1
                                            Exit Sub
                                        End If

                                    ElseIf Not gblnOilIn2Enable And i = CTL.TXTOILPOE Or gblnManualOilDye And i = CTL.TXTOILPOE Then
                                        If Not uCarica(j).sel Then
                                            uCarica(j).sel = True
                                            gCtl.Ctl(LP).ctl.ForeColor = Color.White
                                            gCtl.Ctl(LP).ctl.BackColor = Color.Black
                                            uCarica(j).v = 1
                                            uCarica(IDVALCARICA.OIL).sel = False
                                            gCtl.Ctl(CTL.BTN_OIL).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(CTL.BTN_OIL).ctl.BackColor = Color.White
                                            uCarica(IDVALCARICA.OIL).v = -1
                                            Exit Sub
                                        Else
                                            uCarica(j).sel = False
                                            gCtl.Ctl(LP).ctl.ForeColor = Color.Black
                                            gCtl.Ctl(LP).ctl.BackColor = Color.Green
                                            uCarica(j).v = -1
                                            Exit Sub
                                        End If
                                    Else
                                        ' In LP mode, oil and dye presses only show a timed notice
                                        ' and return.
                                        If uCarica(IDVALCARICA.MODE).v = 1 AndAlso (i = CTL.TXTDYE Or i = CTL.TXTOIL Or i = CTL.TXTOILPOE) Then
                                            Call app_MsgBox(True, MSGBOXTYP.INFO, _
                                            lng_Gets(IDS.LP_selezionato) & vbLf & lng_Gets(IDS.Olio_COMMA) & " " & lng_Gets(IDS.Tracciante_non_abilitato), 1000, False, "")
                                            Exit Sub
                                        Else
                                            ' The refrigerant field always opens for editing. OK
                                            ' and ESC are hidden so the only way out is through
                                            ' the field's own OK/ESC keys handled by the edit
                                            ' branches.
                                            If LP = CTL.BTN_REFR Then
                                                intEditOn = i
                                                blnEditOn = True
                                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                                gCtl.Ctl(i).ctl.Focus()
                                                Exit Sub
                                            ElseIf LP = CTL.BTN_DYE And Not gblnDyeEnabled Then
                                                gCtl.Ctl(CTL.TXTDYE).ctl.Visible = False
                                                gCtl.Ctl(CTL.TXTDYE + 1).ctl.Visible = False
                                            ElseIf (LP = CTL.BTN_OIL Or LP = CTL.BTN_OLIPOE Or LP = CTL.BTN_DYE) AndAlso Not gblnManualOilDye Then
                                                If Not uCarica(j).sel Then
                                                    blnOkInput = True

                                                    intEditOn = i
                                                    blnEditOn = True
                                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                                                Else
                                                    intEditOn = -1
                                                    blnEditOn = False
                                                    blnOkInput = False
                                                    uCarica(j).sel = False
                                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                                End If

                                                gCtl.Ctl(i).ctl.Visible = blnOkInput
                                                gCtl.Ctl(i + 1).ctl.Visible = blnOkInput
                                                If blnOkInput Then
                                                    gCtl.Ctl(i).ctl.Focus()
                                                    ' Opening one oil field hides the other and clears
                                                    ' its selection, so the two oil types stay mutually
                                                    ' exclusive in edit mode too.
                                                    If LP = CTL.BTN_OIL Then
                                                        gCtl.Ctl(CTL.TXTOILPOE).ctl.Visible = False
                                                        gCtl.Ctl(CTL.TXTOILPOE + 1).ctl.Visible = False
                                                        uCarica(IDVALCARICA.OILPOE).sel = False
                                                        gCtl.Ctl(CTL.BTN_OLIPOE).ctl.ForeColor = Color.Black
                                                        gCtl.Ctl(CTL.BTN_OLIPOE).ctl.BackColor = Color.Green
                                                    ElseIf LP = CTL.BTN_OLIPOE Then
                                                        gCtl.Ctl(CTL.TXTOIL).ctl.Visible = False
                                                        gCtl.Ctl(CTL.TXTOIL + 1).ctl.Visible = False
                                                        uCarica(IDVALCARICA.OIL).sel = False
                                                        gCtl.Ctl(CTL.BTN_OIL).ctl.ForeColor = Color.Black
                                                        gCtl.Ctl(CTL.BTN_OIL).ctl.BackColor = Color.White
                                                    End If
                                                Else
                                                    ' On deselection the button returns to its own
                                                    ' unselected colour: white, green or yellow.
                                                    Select Case LP
                                                        Case CTL.BTN_OIL
                                                            clr = Color.White
                                                        Case CTL.BTN_OLIPOE
                                                            clr = Color.Green
                                                        Case CTL.BTN_DYE
                                                            clr = Color.Yellow
                                                        Case Else
                                                            clr = gColBackground
                                                    End Select
                                                    gCtl.Ctl(LP).ctl.ForeColor = Color.Black
                                                    gCtl.Ctl(LP).ctl.BackColor = clr
                                                End If
                                            End If


                                        End If
                                    End If
                                End If
                            Case CTL.BTNESC
                                'questo bottone in un punto deve restituire il valore non assegnato
                                If blnEditOn Then
                                    ' While the refrigerant field is open, ESC does nothing; only
                                    ' a valid OK closes it. For the other fields ESC clears the
                                    ' selection, restores the button colour, hides the field and
                                    ' gives focus back to the title.
                                    If intEditOn = CTL.TXTREF Then Exit Sub
                                    i = intEditOn
                                    Select Case intEditOn
                                        Case CTL.TXTDYE
                                            j = CTL.BTN_DYE
                                            k = IDVALCARICA.DYE
                                            clrProc = Color.Yellow
                                        Case CTL.TXTOIL
                                            j = CTL.BTN_OIL
                                            k = IDVALCARICA.OIL
                                            clrProc = Color.White
                                        Case CTL.TXTOILPOE
                                            j = CTL.BTN_OLIPOE
                                            k = IDVALCARICA.OILPOE
                                            clrProc = Color.Green
                                        Case CTL.TXTREF
                                            j = CTL.BTN_REFR
                                            k = IDVALCARICA.REF
                                            clrProc = gColBackButtonSelected
                                    End Select

                                    uCarica(k).sel = False
                                    gCtl.Ctl(j).ctl.ForeColor = Color.Black
                                    gCtl.Ctl(j).ctl.BackColor = clrProc
                                    gCtl.Ctl(i).ctl.Visible = blnOkInput
                                    gCtl.Ctl(i + 1).ctl.Visible = blnOkInput

                                    blnEditOn = False
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                    intEditOn = -1
                                    gCtl.Ctl(CTL.LBLTITLE).ctl.Focus()
                                Else
                                    ' Outside editing, ESC on the option page sends 2 to the
                                    ' library and parks in WAITPHASE until the library reacts.
                                    io_SetValue(IOTODLL.AD_USER, 2)
                                    intSts = STS.WAITPHASE
                                End If
                            Case CTL.BTNOK
                                ' OK while editing validates the typed value and commits it to
                                ' uCarica. The field stays open when the text is not numeric or
                                ' exceeds the available quantity.
                                If blnEditOn Then
                                    i = intEditOn
                                    Select Case intEditOn
                                        Case CTL.TXTDYE
                                            j = CTL.BTN_DYE
                                            k = IDVALCARICA.DYE
                                        Case CTL.TXTOIL
                                            j = CTL.BTN_OIL
                                            k = IDVALCARICA.OIL
                                        Case CTL.TXTOILPOE
                                            j = CTL.BTN_OLIPOE
                                            k = IDVALCARICA.OILPOE
                                        Case CTL.TXTREF
                                            j = CTL.BTN_REFR
                                            k = IDVALCARICA.REF
                                    End Select
                                    str = gCtl.Ctl(intEditOn).ctl.Text.TrimEnd(CChar(" "))
                                    If app_IsNumericString(str) Then
                                        ' EN quantities other than refrigerant have their last
                                        ' digit rounded to 0 or 5. "1.23" becomes "1.20" and
                                        ' "1.27" becomes "1.25", and the field shows the rounded
                                        ' text.
                                        If k <> IDVALCARICA.REF And gidMetrica = GMETRICA.EN Then
                                            x = Right(str, 1)
                                            If CInt(x) >= 0 And CInt(x) <= 4 Then 'arrotonda a 0 o 5
                                                x = "0"
                                            Else
                                                x = "5"
                                            End If
                                            str = str.Remove(str.Length - 1, 1) & x
                                            gCtl.Ctl(intEditOn).ctl.Text = str
                                        End If

                                        sng = CSng(str)
                                        ' And binds tighter than Or, so oil and dye are always
                                        ' converted from EN to EU while refrigerant is converted
                                        ' only when not SAE. SAE refrigerant is instead multiplied
                                        ' by 1000 below, so 0.450 becomes 450.
                                        If gidMetrica = GMETRICA.EN AndAlso (intEditOn = CTL.TXTOIL Or intEditOn = CTL.TXTOILPOE Or intEditOn = CTL.TXTDYE Or intEditOn = CTL.TXTREF And Not gblnSAE) Then
                                            sng = app_ValConvert(sng, DIMENSION.PESO, GMETRICA.EN, GMETRICA.EU)
                                        End If

                                        If intEditOn = CTL.TXTREF And gblnSAE Then
                                            uCarica(k).v = sng * 1000
                                        Else
                                            uCarica(k).v = sng
                                        End If

                                        ' The limit comes from the library data: gauDat(10) times
                                        ' 1000 for refrigerant, and gauDat(7), (8) and (9) for oil
                                        ' (1), oil (2) and dye. A value of 0 or less skips the
                                        ' check.
                                        Dim sngMax As Single
                                        Dim msgErr As String = Nothing
                                        Select Case intEditOn
                                            Case CTL.TXTREF
                                                sngMax = gauDat(10).s * 1000
                                                msgErr = lng_Gets(IDS.Not_enough_refrigerant) & vbLf & _
                                                    lng_Gets(IDS.Max_Chargeable_Quantity_COLON) & " " & _
                                                    IIf(gidMetrica = GMETRICA.EU, CStr(CInt(sngMax)), CStr(CInt(app_ValConvert(sngMax, DIMENSION.PESO, GMETRICA.EU, GMETRICA.EN)))) & " " & _
                                                    IIf(gidMetrica = GMETRICA.EU, lng_Gets(IDS.gr), lng_Gets(IDS.oz))
                                            Case CTL.TXTOIL
                                                sngMax = gauDat(7).s
                                                msgErr = lng_Gets(IDS.Not_enough_oil) & vbLf & lng_Gets(IDS.Controllo_olio_boccetto)
                                            Case CTL.TXTOILPOE
                                                sngMax = gauDat(8).s
                                                msgErr = lng_Gets(IDS.Not_enough_oil) & vbLf & lng_Gets(IDS.Controllo_olio_boccetto)
                                            Case CTL.TXTDYE
                                                sngMax = gauDat(9).s
                                                msgErr = lng_Gets(IDS.Not_enough_dye) & vbLf & lng_Gets(IDS.Controllo_tracciante_boccetto)
                                        End Select
                                        ' Too much requested: a 2500 ms notice is shown and the
                                        ' sub returns with the field still open, so the user can
                                        ' correct it. For one unit configuration the refrigerant
                                        ' shortage is also logged once in gstrMsgAlarm.
                                        If uCarica(k).v > 0 AndAlso uCarica(k).v > sngMax Then
                                            app_MsgBox(True, MSGBOXTYP.INFO, msgErr, 2500, False, "")

                                            If gUnitConfiguration = UNITCONFIGRATION.PSA And intEditOn = CTL.TXTREF Then
                                                If gstrMsgAlarm.IndexOf(lng_Gets(IDS.Not_enough_refrigerant)) < 0 Then
                                                    gstrMsgAlarm += lng_Gets(IDS.Not_enough_refrigerant) & "#"
                                                    gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"
                                                End If
                                            End If
                                            Exit Sub
                                        End If
                                        ' Commit: the option is marked selected and its button
                                        ' takes the selected colours. OK and ESC return, and the
                                        ' edit state is cleared.
                                        uCarica(k).sel = True 'seleziona
                                        gCtl.Ctl(j).ctl.ForeColor = Color.White
                                        gCtl.Ctl(j).ctl.BackColor = gColBackButtonSelected
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                        blnEditOn = False
                                        intEditOn = -1
                                        gCtl.Ctl(CTL.LBLTITLE).ctl.Focus()
                                    End If
                                Else
                                    ' OK outside editing starts the charge only when a hose mode
                                    ' was chosen; otherwise a notice lists the allowed modes. The
                                    ' refrigerant limit is checked again here, because a preset or
                                    ' database value may never have been edited.
                                    If uCarica(IDVALCARICA.MODE).sel Then
                                        Dim sngMax As Single
                                        Dim msgErr As String = Nothing
                                        sngMax = gauDat(10).s * 1000
                                        msgErr = lng_Gets(IDS.Not_enough_refrigerant) & vbLf & _
                                                    lng_Gets(IDS.Max_Chargeable_Quantity_COLON) & _
                                                    IIf(gidMetrica = GMETRICA.EU, CStr(CInt(sngMax)), CStr(CInt(app_ValConvert(sngMax, DIMENSION.PESO, GMETRICA.EU, GMETRICA.EN)))) & " " & _
                                                    IIf(gidMetrica = GMETRICA.EU, lng_Gets(IDS.gr), lng_Gets(IDS.oz))
                                        If uCarica(IDVALCARICA.REF).v > 0 AndAlso uCarica(IDVALCARICA.REF).v > sngMax Then
                                            app_MsgBox(True, MSGBOXTYP.INFO, msgErr, 2500, False, "")

                                            If gUnitConfiguration = UNITCONFIGRATION.PSA Then
                                                If gstrMsgAlarm.IndexOf(lng_Gets(IDS.Not_enough_refrigerant)) < 0 Then
                                                    gstrMsgAlarm += lng_Gets(IDS.Not_enough_refrigerant) & "#"
                                                    gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"
                                                End If
                                            End If
                                            Exit Sub
                                        End If

                                        ' The request is passed to the library through gauDat: 3
                                        ' holds the mode, 0 the refrigerant, 4 a configuration
                                        ' flag, 1 the oil and 2 the dye. Oil and dye default to -1
                                        ' when not selected.
                                        gauDat(3).s = uCarica(IDVALCARICA.MODE).v
                                        gauDat(0).s = uCarica(IDVALCARICA.REF).v

                                        Select Case gUnitConfiguration
                                            Case UNITCONFIGRATION.MB
                                                gauDat(4).a = 1

                                            Case Else
                                                gauDat(4).a = 0
                                        End Select

                                        gauDat(1).s = -1

                                        ' The chosen oil type is sent to the library as bOilType 0
                                        ' or 1 and saved to the values INI file as "0.00" or
                                        ' "1.00". Outside EN metric the amount goes through
                                        ' app_Convert_GR_ML with ML2GR.
                                        If uCarica(IDVALCARICA.OIL).sel Then
                                            gblnOilType = False
                                            sng2 = 0
                                            str = String.Format("{0:F2}", sng2)
                                            io_SetData(TYPEDATA.VALUE, IOSETUPVAL.bOilType, sng2, -1)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.bOilType.ToString, str)

                                            If gidMetrica = GMETRICA.EN Then
                                                gauDat(1).s = uCarica(IDVALCARICA.OIL).v
                                            Else
                                                gauDat(1).s = app_Convert_GR_ML(uCarica(IDVALCARICA.OIL).v, CONVERSION_MLGR.ML2GR)
                                            End If

                                        ElseIf uCarica(IDVALCARICA.OILPOE).sel Then
                                            gblnOilType = True
                                            vx = 1
                                            str = String.Format("{0:F2}", vx)
                                            io_SetData(TYPEDATA.VALUE, IOSETUPVAL.bOilType, vx, -1)
                                            io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.bOilType.ToString, str)

                                            If gidMetrica = GMETRICA.EN Then
                                                gauDat(1).s = uCarica(IDVALCARICA.OILPOE).v
                                            Else
                                                gauDat(1).s = app_Convert_GR_ML(uCarica(IDVALCARICA.OILPOE).v, CONVERSION_MLGR.ML2GR)
                                            End If
                                        End If

                                        gauDat(2).s = -1
                                        If uCarica(IDVALCARICA.DYE).sel Then
                                            If gidMetrica = GMETRICA.EN Then
                                                gauDat(2).s = uCarica(IDVALCARICA.DYE).v
                                            Else
                                                gauDat(2).s = app_Convert_GR_ML(uCarica(IDVALCARICA.DYE).v, CONVERSION_MLGR.ML2GR)
                                            End If

                                        End If
                                        ' Sending 1 confirms the options to the library, and
                                        ' WAITPHASE then waits for the next phase start.
                                        io_SetValue(IOTODLL.AD_USER, 1)
                                        intSts = STS.WAITPHASE

                                        If gblnViewSeparator Then
                                            blnViewSeparatorOn = True
                                            gsngPressureSeparatorPrec = -9999
                                            ' The separator is drawn at 135 when manual oil/dye is
                                            ' active with oil (1) or dye selected, otherwise at
                                            ' 107. intXseparatore keeps that position for every
                                            ' later repaint.
                                            If gblnManualOilDye And (uCarica(IDVALCARICA.OIL).sel Or uCarica(IDVALCARICA.DYE).sel) Then
                                                intXseparatore = 135
                                            Else
                                                intXseparatore = 107
                                            End If
                                            app_PaintPressureSeparator(intXseparatore, 199, GMODEDRAW.FONDOTESTO, "...", -1)
                                        End If
                                    Else
                                        If gblnDisableLPButton Then
                                            Call app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.HP_o_HP_e_LP) & vbLf & lng_Gets(IDS.Necessari), 1000, False, "")
                                        Else
                                            Call app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.HP_o_LP_o_HP_e_LP) & vbLf & lng_Gets(IDS.Necessari), 1000, False, "")
                                        End If
                                    End If
                                End If
                        End Select
                    End If

                Case STS.EWID_WAITUSER_PAUSA

                    ' Only presses on visible controls count. OK sends 1 and hides both buttons;
                    ' ESC sends 2. Any visible control closes the box and moves to WAITPHASE, even
                    ' without sending a value.
                    If LP > -1 And LP < CTL.last Then
                        If gCtl.Ctl(LP).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "") 'cancella il messaggio
                            End If
                            Select Case LP
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                    If gblnAbortUser Then gblnAbortUser = False
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, 2)
                            End Select
                            intSts = STS.WAITPHASE
                        End If
                    Else
                        ' A key code outside the control range is checked only when the
                        ' vehicle-assisted option was offered. Key 116 then sends 6, clears the
                        ' flag and moves to WAITPHASE.
                        If blnChargeByVehicle Then
                            If LP = 116 Then 'scelta manuale pompa a vuoto
                                blnChargeByVehicle = False
                                io_SetValue(IOTODLL.AD_USER, 6)
                                intSts = STS.WAITPHASE
                            End If
                        End If
                    End If
                Case STS.EWID_WAITUSER
                    ' A press on any visible control closes the box, clears gstrMsgProcedure and
                    ' moves to WAITPHASE. Only OK (1) and ESC (2) send a value to the library.
                    If LP > -1 AndAlso LP < CTL.last AndAlso gCtl.Ctl(LP).ctl.Visible Then
                        If gblnMsgBoxView Then
                            app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "") 'cancella il messaggio
                        End If
                        Select Case LP
                            Case CTL.BTNOK
                                io_SetValue(IOTODLL.AD_USER, 1)
                                If gblnAbortUser Then gblnAbortUser = False
                            Case CTL.BTNESC
                                io_SetValue(IOTODLL.AD_USER, 2)
                        End Select
                        gstrMsgProcedure = ""
                        intSts = STS.WAITPHASE
                    End If
                Case STS.EWID_WAITUSER_INPUT_OIL
                    ' OK sends 1, then reads the input box text before closing the box. A numeric
                    ' answer replaces gauDat(1).s and anything else leaves it unchanged. Other
                    ' visible controls return to WAITPHASE without answering.
                    If LP > -1 And LP < CTL.last Then
                        If gCtl.Ctl(LP).ctl.Visible Then
                            Select Case LP
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                    If gblnAbortUser Then gblnAbortUser = False
                                    strVal = TxtMobInput.Text
                                    app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")
                                    If app_IsNumericString(strVal) Then
                                        gauDat(1).s = CSng(strVal)
                                    End If
                            End Select
                            gstrMsgProcedure = ""
                            intSts = STS.WAITPHASE
                        End If
                    End If
                Case STS.EWID_WAITUSER_INPUT_DYE
                    ' Same flow as the oil input, storing a numeric answer in gauDat(2).s.
                    If LP > -1 And LP < CTL.last Then
                        If gCtl.Ctl(LP).ctl.Visible Then
                            Select Case LP
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                    If gblnAbortUser Then gblnAbortUser = False
                                    strVal = TxtMobInput.Text
                                    app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")
                                    If app_IsNumericString(strVal) Then
                                        gauDat(2).s = CSng(strVal)
                                    End If
                            End Select
                            gstrMsgProcedure = ""
                            intSts = STS.WAITPHASE
                        End If
                    End If
                ' Within this module only AUTOMA.GOTOSTS reaches this state. It answers like
                ' EWID_WAITUSER, and with gblnDebugModeProc set ESC also sets
                ' gblnChargeGoToRecovery.
                Case STS.EWID_WAITUSER_DEBUGMODE
                    If LP > -1 And LP < CTL.last Then
                        If gCtl.Ctl(LP).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "") 'cancella il messaggio
                            End If
                            Select Case LP
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                    If gblnAbortUser Then gblnAbortUser = False
                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, 2)
                                    If gblnDebugModeProc Then gblnChargeGoToRecovery = True
                            End Select

                            intSts = STS.WAITPHASE
                        End If
                    End If

                ' Runs once after completion, an abort or hose flush. On an abort it closes any
                ' open box, shows why the procedure stopped and waits in WAITFINALE; OK is offered
                ' only when a database vehicle is selected. Without an abort it goes straight to
                ' done in this same call.
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE

                    If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    Else
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    End If

                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    If gblnAbortUser Or gblnAbortProc Then
                        'caso abort proc
                        If gblnInputBoxView Then app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")
                        If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure Then
                            ' With a database vehicle, and outside the networked procedure, the
                            ' abort message also asks whether to clear the vehicle data: ESC means
                            ' no, OK means yes.
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf & "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")" & vbLf & lng_Gets(IDS.Cancellare_dati_veicolo) & "? " & lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & "; " & lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)
                        Else
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf & "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")"
                        End If
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                    Else
                        'caso ok proc
                        ctlRead = True
                        intSts = STS.done
                        pagNext = CInt(app_GotoPag(gPagp))
                    End If

                Case STS.WAITFINALE ' attende solo la OK
                    ' Any key ends the page. Only OK with a database vehicle selected clears both
                    ' database flags, which answers yes to the clear-data question.
                    If LP > -1 Then
                        If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                            Select Case LP
                                Case CTL.BTNOK 'Esec = no OK = si
                                    gblnDbAutoSelected = False
                                    gblnDbPersonalSelected = False
                            End Select
                        End If
                        ctlRead = True
                        intSts = STS.done
                        pagNext = CInt(app_GotoPag(gPagp))
                    End If
                ' Teardown before leaving the page. It unregisters the EN pressure callback,
                ' clears the separator, hides the debug labels and closes any box, input box or
                ' progress bar. It then puts the library back to IDLE before opening the next
                ' page.
                Case STS.done
                    If ctlRead Then
                        io_DebugString("Aiuto: blnInterno settato!!", False)
                    End If

                    If gidMetrica = GMETRICA.EN Then app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, False)

                    If gblnViewSeparator Then
                        blnViewSeparatorOn = False
                        gsngPressureSeparatorPrec = -9999
                        app_PaintPressureSeparator(intXseparatore, 199, GMODEDRAW.FONDO, "...", -1)
                    End If
                    ctlRead = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False

                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    If gblnInputBoxView Then app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    io_GoProcedure(IOPROC.IDLE, 0)
                    ' -1 matches no state, so a later call without INIT or GOTOSTS does nothing in
                    ' the loop. Resetting intStsPrec to -2 makes the next state after a restart
                    ' appear in the trace.
                    intSts = -1
                    intStsPrec = -2 'Stato errore per forzare le stampe

                    io_DebugString("   *wCarica goto " & pagNext.ToString, False)
                    Call app_StartPag(gPag, -1, pagNext)
            End Select
            ' ctlRead keeps the loop running for chained states. LP is cleared first, so the next
            ' state in the same call does not treat the same key as a new press.
            If ctlRead Then
                io_DebugString("   *wCarica int " & intSts.ToString, False)
                LP = -1 'azzero per completezza
                Continue Do
            Else
                Exit Do
            End If
        Loop

        io_DebugString("--wCarica", False)

    End Sub

End Module
