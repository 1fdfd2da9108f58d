''' <summary>
''' Runs the standby page as a state machine held in intStsMain: wStby_Automa is called again and
''' again with a mode that restarts it, forces a state, hands in a key index or hands in a board
''' message, and it keeps stepping through states while blnPolling is set. After power-on it passes
''' through layout, checksum, digital pot, EULA and activation checks, builds the page with
''' CtlSetup, runs the sensor test and the TUV checks, starts the board's standby procedure and
''' waits in INPUT. There keys and messages update the gauges or lead to done, which starts another
''' page; CloseApp ends the program on the first INPUT tick after gShutDown leaves NORMAL.
''' </summary>
Module wMain

#Region "const e enum"

    ''' <summary>
    ''' States of wStby_Automa. The lowercase init to okpaint entries rebuild the form, the INIT_
    ''' entries are the power-on checks in the order the automaton walks them, STARTUP to
    ''' INIT_HOSECLEARING run the sensor test and what follows it, and STBYENTRY to INPUT form the
    ''' standby loop; done hands over to another page. The type is public because intStsMain, which
    ''' callers may set, is of this type.
    ''' </summary>
    Public Enum STSMAIN  'programma principale
        init
        layoutinit
        waitpaint
        okpaint
        INIT_SN
        INIT_CHKSUM
        INIT_DPOT
        INIT_EULA
        INIT_ACTIVATION
        INIT_DONE
        STARTUP
        ONSTARTUP
        ONSTARTUP_USER
        INIT_TUVPOWERON
        INIT_HOSECLEARING
        reset
        STBYENTRY
        STARTPROCEDURE
        RUNPROCEDURE
        INPUT
        INPUT_POST_PRODTEST
        airpurgeoff
        idle
        done
        WAITUSER_PASSWORD
        WAITUSER_OK_BUTTON
    End Enum
    ''' <summary>
    ''' Indexes of this page's controls in gCtl.Ctl, one value, description and unit triple per
    ''' gauge. The buttons come last so one test (Is &gt;= BTNESC) covers both, and last is the
    ''' count: 21 labels plus 2 buttons give last = 23, so CtlSetup passes 22 and its loop runs 0 to
    ''' 22.
    ''' </summary>
    Private Enum CTL
        LBLRF = 0
        LBLRFDES
        LBLRFUDM

        LBLOI
        LBLOIDES
        LBLOIUDM

        LBLOI2
        LBLOI2DES
        LBLOI2UDM

        LBLOO
        LBLOODES
        LBLOOUDM

        LBLTR
        LBLTRDES
        LBLTRUDM

        LBLPB
        LBLPBDES
        LBLPBUDM

        LBLTB
        LBLTBDES
        LBLTBUDM

        BTNESC
        BTNOK

        last
    End Enum

    ''' <summary>
    ''' Keys of the standby page as app_OnKey hands them on: Esc and Enter as the buttons on the
    ''' ESC and OK slots, the keypad's function keys as their key codes (F1 Database, F2 Automatic,
    ''' F3 Recovery, F4 Vacuum, F5 Charge, F6 Help, F7 Menu; see uKeypad).
    ''' </summary>
    Private Enum CMD
        ''' <summary>
        ''' ESCAPE and OK reuse the button indexes 21 and 22, so a click on a button and the
        ''' matching key arrive as the same intIndx. The function keys take Keys codes, which lie
        ''' far above the control indexes, so the two ranges never meet in the INPUT Select.
        ''' </summary>
        ESCAPE = CTL.BTNESC
        OK = CTL.BTNOK
        MENUDBASE = Keys.F1
        STARTAUTO = Keys.F2
        CARICOBOMBOLA = Keys.F3
        CARICOSISTEMA = Keys.F4
        RECUPEROREF = Keys.F5
        SERVICEPWD = Keys.F6
        MENUMAIN = Keys.F7
    End Enum

    ''' <summary>
    ''' Identificatori controlli statici della finestra principale
    ''' </summary>
    Public Enum CTLBASE
        ''' <summary>
        ''' All identifiers are negative, apart from the 0-based page indexes in CTL. Each counts
        ''' down from the one before: PICLOGO and BTNESC are both -1, BTNTEST -2, LBLCOUNT -4,
        ''' LBLMSGBOTTOM -5, LBLDBG -10, PNLMSGBOX -11, LBLMSGBOX -14, PGB -15, then one step each
        ''' down to PICTOP at -21. The skipped values -3, -6 to -9, -12 and -13 belong to no member.
        ''' </summary>
        PICLOGO = -1
        BTNESC = PICLOGO
        BTNTEST = BTNESC - 1

        LBLCOUNT = BTNTEST - 2
        LBLMSGBOTTOM = LBLCOUNT - 1
        LBLDBG = LBLMSGBOTTOM - 5
        PNLMSGBOX = LBLDBG - 1

        LBLMSGBOX = PNLMSGBOX - 3
        PGB = LBLMSGBOX - 1

        LBLDBG1 = PGB - 1
        LBLDBG2 = LBLDBG1 - 1
        LBLDBGSTRING = LBLDBG2 - 1

        PICDXP = LBLDBGSTRING - 1
        PICBOTTOM = PICDXP - 1
        PICTOP = PICBOTTOM - 1
    End Enum

    Private Enum PWDSEL
        SERVICE = 0
        PRODUZIONE
    End Enum

    ''' <summary>
    ''' Parameter of IOPROC.SERVICE that runs the power-on sensor test.
    ''' </summary>
    Private Enum StartupTest
        startup_test = 2
    End Enum

    ''' <summary>
    ''' Warning codes in the low 16 bits of _WARNING messages: the power-on sensor test and the
    ''' remote (IXTEVIO) task.
    ''' </summary>
    Private Enum Errori
        ''' <summary>
        ''' Codes 0 to 7 are read while wStby_Automa is in ONSTARTUP, with the parameter used as it
        ''' arrives; codes 3 and 7 also request hose clearing, and 7 shows no message at all.
        ''' </summary>
        err_startup_pb_leak = 0
        err_startup_pb_leak_offset = 1
        err_startup_pres_leak = 2
        err_startup_pres_leak_offset = 3
        err_startup_psp_leak = 4
        err_startup_psp_leak_offset = 5
        err_startup_airpurge = 6
        err_startup_cylinderfull = 7
        ''' <summary>
        ''' Codes 8 to 11 are read in the INPUT state after masking to the low 16 bits; 8 and 11
        ''' open a message box, while 9 and 10 are matched and left without action.
        ''' </summary>
        err_IXTEVIO_cylinderempty = 8
        err_IXTEVIO_lowlowpressure = 9
        err_IXTEVIO_pbvalmalfunct = 10
        err_IXTEVIO_airpurge = 11
    End Enum
    ' Corpo
    Private Const LAY_YBASE As Integer = 70
    ''' <summary>
    ''' Works out to 200, the bottom of the gauge area; CtlSetup divides the 130 pixels between 70
    ''' and 200 by 5 into hMax = 26.
    ''' </summary>
    Private Const LAY_YBOTTOM As Integer = LAY_YBASE + 130

    Private Const LAY_NUMxCOL As Integer = 5
    Private Const LAY_CTLDX As Integer = 3
    Private Const LAY_CTLX As Integer = 167
    Private Const LAY_CTLUX As Integer = LAY_CTLX + LAY_CTLDX + 94

    Private Const OIL_CENTER_X As Integer = 160
    Private Const OIL_CENTER_Y_DES As Integer = 148
    ''' <summary>
    ''' Derived rows: values at 148 + 25 - 3 = 170 and units at 170 + 18 - 15 = 173.
    ''' </summary>
    Private Const OIL_CENTER_Y_VAL As Integer = OIL_CENTER_Y_DES + 25 - 3
    Private Const OIL_CENTER_Y_UDM As Integer = OIL_CENTER_Y_VAL + 18 - 15

    Private Const OIL_W_DES As Integer = 80
    Private Const OIL_W_VAL As Integer = 55
    Private Const OIL_W_UDM As Integer = 30

    Private Const OIL_H_DES As Integer = 25
    Private Const OIL_H_VAL As Integer = 25
    Private Const OIL_H_UDM As Integer = 15

    Private Const REF_H_SPACE_UP As Integer = 10

    Private Const OIL_W_SPACE As Integer = 15
    Private Const OIL_W_SPACE10 As Integer = 10
    Private Const OIL_W_SPACE20 As Integer = 20
    Private Const OIL_W_SPACE30 As Integer = 30
    Private Const OIL_H_SPACE_UP As Integer = 10
    Private Const OIL_H_SPACE_UP40 As Integer = 25
    Private Const OILS_H_TOP As Integer = 40

    ''' <summary>
    ''' Current state of wStby_Automa. Calls with mode 1 or 2 overwrite it before the loop starts,
    ''' and the done state sets it to -1, a value no Case matches, so calls that reach this module
    ''' after a hand-over do nothing until the state is set again.
    ''' </summary>
    Public intStsMain As STSMAIN
    Private idPwdsel As PWDSEL = -1
    ''' <summary>
    ''' Minute last used to repaint date and time; STBYENTRY puts it back to -1 so the first
    ''' ORARIO1SEC tick in INPUT always repaints, since no clock minute equals -1.
    ''' </summary>
    Private intMinut As Integer = -1
    Private lngOrario As Long = -1
    ''' <summary>
    ''' Esc timing: blnEsci is armed by a first Esc press, lngTimeEsc keeps that press's DateTime
    ''' ticks, and lng holds the milliseconds elapsed when the next Esc arrives.
    ''' </summary>
    Private blnEsci As Boolean
    Private lngTimeEsc As Long
    Private lng As Long
    Private blnEulaVisible As Boolean = False
    Private blnGoInstall As Boolean = False
    ''' <summary>
    ''' True from the moment the standby loop starts the air purge procedure until the board reports
    ''' PROCEDURECOMPLETE; while set, the separator pressure is drawn in disabled style and the
    ''' purge counter does not advance.
    ''' </summary>
    Private blnOnAirPurge As Boolean = False
    ''' <summary>
    ''' Count of one-second ticks in INPUT without a purge; STBYENTRY and the end of a purge set it
    ''' to 0, and the tick that takes it past 300 starts the purge.
    ''' </summary>
    Private intCountAirPurge As Integer = -1
    Private intCountAmbiente As Integer = -1
    Private intCountBombola As Integer = -1


    ''' <summary>
    ''' Passed to app_ValVideo for the weight and capacity gauges; CtlSetup sets it to the opposite
    ''' of gblnIde, so it is True outside the IDE and False inside it.
    ''' </summary>
    Private blnUsareTara As Boolean
    ''' <summary>
    ''' Page opened by a power-on check (INITPAGE, UL0, I10, INSTALL or MENUTARATURE); the reset
    ''' state reads it, while gblnOnInitMain is set, to decide which step runs after that page gives
    ''' control back.
    ''' </summary>
    Private PagOnInit As PAG = PAG.init

    ''' <summary>
    ''' Text shared by the message boxes of the sensor test, the remote warnings and the password
    ''' prompt.
    ''' </summary>
    Private str As String
#End Region

#Region "public variables"
    ''' <summary>
    ''' Logo picture box loaded from logoBT.bmp; CtlSetup disposes any earlier one and makes a new
    ''' one whenever gblnBTFunctionEnable is set, and the done state takes it off the form.
    ''' </summary>
    Public picLogoBT As PictureBox = Nothing

    ''' <summary>
    ''' Callback that CtlSetup registers for EVNT.UDMPRESSIONI when gidMetrica is EN. param2 picks
    ''' the target: 0 rewrites the unit label of the LBLPB gauge with the unit text for param1, 1
    ''' redraws the separator pressure field at (107, 199) with a dots placeholder, passing param1
    ''' on. Other codes and other param2 values change nothing.
    ''' </summary>
    Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        Select Case code
            Case EVNT.UDMPRESSIONI
                Select Case param2
                    Case 0 ' termometri e manometri in bar o psi
                        gCtl.Ctl(CTL.LBLPBUDM).ctl.Text = app_GetsUdm(param1)

                    Case 1 ' s/u separatore 
                        ' questa funzione cancella automaticamente il contenuto vecchio
                        app_PaintPressureSeparator(107, 200 - 1, GMODEDRAW.FONDOTESTO, "...", param1)

                End Select
        End Select
    End Sub

#End Region

#Region "Control Layout"
    ''' <summary>
    ''' Builds every control of the standby page: fills texts from the current readings and language
    ''' strings, places them with app_LayoutAndSetCtl, adds them to fMain and sets their visibility.
    ''' INIT_DONE, reset and the TUV paths call it, the latter two right after app_TogliControlli
    ''' has removed the previous controls. A gauAdc reading of -9999 is shown as dots.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Integer
        Dim intYBase As Integer = LAY_YBASE
        Dim hMax As Integer = (LAY_YBOTTOM - intYBase) \ 5
        ' Day-month-year with two-digit padding; the 00 pattern pads single digits but never cuts
        ' a number, so the year keeps all its digits.
        Dim strFmt As String = "{0:00}-{1:00}-{2:00}"
        ' CTL.last is 23, so 22, the index of BTNOK, is passed as the highest index before any
        ' control text is written.
        app_InitCtls(CInt(CTL.last) - 1)
        '------------------------------------------------------------------------------------------
        '-                                       data e ora                                       -
        '------------------------------------------------------------------------------------------
        gstrData = String.Format(strFmt, Now.Day, Now.Month, Now.Year)
        ' Only the EN metric with the USA market switches to month/day/year with slashes and,
        ' below, to the culture's short time instead of the 24-hour hour and minute built from
        ' Now.Hour and Now.Minute.
        If gidMetrica = GMETRICA.EN And gidMarket = GMARKET.USA Then
            strFmt = "{0:00}/{1:00}/{2:00}"
            gstrData = String.Format(strFmt, Now.Month, Now.Day, Now.Year)
        End If
        strFmt = "{0:00}:{1:00}"
        gstrOra = String.Format(strFmt, Now.Hour, Now.Minute)
        If gidMetrica = GMETRICA.EN And gidMarket = GMARKET.USA Then
            gstrOra = Now.ToShortTimeString
        End If
        '------------------------------------------------------------------------------------------
        ' Tank mass Manometro 1
        '------------------------------------------------------------------------------------------
        i = CTL.LBLPBDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Bombola)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DESMINI, 218, 209, 102, 18, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        i = CTL.LBLPB
        ' -9999 in the a field marks a reading not yet available, and the label then shows dots.
        ' IIf evaluates both arguments, so app_ValVideo is called in that case as well and only
        ' its result is dropped.
        gCtl.Ctl(i).Text = IIf(gauAdc(4).a <> -9999, app_ValVideo(DIMENSION.PRESSIONE, gauAdc(4).s, False, -1, 0, -1), "....")
        ' The value sits at x 160 and y 148 - 3 = 145, with its unit 65 pixels to the right at x
        ' 225, y 148.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VALMINI, OIL_CENTER_X, OIL_CENTER_Y_DES - 3, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        i = CTL.LBLPBUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PRESSIONE)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDMMINI, OIL_CENTER_X + 65, OIL_CENTER_Y_DES, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        ' Tank battery Manometro 2
        '------------------------------------------------------------------------------------------
        i = CTL.LBLTBDES
        ' Fixed text, not taken from lng_Gets, so it reads the same in every language.
        gCtl.Ctl(i).Text = "T Amb"
        ' x works out to 70 + 15 * 12 = 250 and y to 5; the third argument is LAY_YBASE, 70.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DESMINI, 70 + (OIL_W_SPACE * 12), 5, LAY_YBASE, 18, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        i = CTL.LBLTB
        gCtl.Ctl(i).Text = IIf(gauAdc(8).a <> -9999, app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(8).s, False, -1, 0, -1), "....")
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VALMINI, 240, 20, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        i = CTL.LBLTBUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.TEMPERATURA)
        ' x = 70 + 15 * 15 = 295, on row 22 beside the value placed at (240, 20).
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDMMINI, 70 + (OIL_W_SPACE * 15), 22, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        ' Digital scale Bilancia 
        '------------------------------------------------------------------------------------------
        i = CTL.LBLRF
        ' The refrigerant labels only get their text here; their positions come in the block
        ' below, which uses the overload taking Point, Size and colours.
        gCtl.Ctl(i).Text = IIf(gauAdc(ADCVAL.B1_REFRIGERANTE).a <> -9999, app_ValVideo(DIMENSION.PESOK05, gauAdc(ADCVAL.B1_REFRIGERANTE).s, False, -1, 0, -1), "......")
        i = CTL.LBLRFDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Refrigerante)
        i = CTL.LBLRFUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PESOK)

        ' LAYOUT DIMENSIONI FINESTRA PRINCIPALE
        '------------------------------------------------------------------------------------------
        i = CTL.LBLRFDES
        ' Description band across the top at (20, 70), 280 by 30, centred both ways.
        app_LayoutAndSetCtl(i, 15, New Point(20, LAY_YBASE), New Size(280, 30), gColForeColor, gColBackground, False, False, Nothing,
                            StringAlignment.Center, StringAlignment.Center, 20, False, BTNHORMAP.last)
        i = CTL.LBLRF
        ' The value box spans x 85 to 235 and y 105 to 145, 150 wide and OILS_H_TOP high; the unit
        ' label's coordinates (225, 129) fall inside it, which is why the visibility loop brings
        ' that label to the front.
        app_LayoutAndSetCtl(i, 15, New Point(85, 105), New Size(150, OILS_H_TOP), gColForeValuesUdm, gColBackValuesUdm, False, False, Nothing,
                            StringAlignment.Center, StringAlignment.Center, 30, False, BTNHORMAP.last)
        i = CTL.LBLRFUDM
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 225, 129, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        '------------------------------------------------------------------------------------------
        ' LAYOUT OLI E DESCRIZIONE
        '------------------------------------------------------------------------------------------
        'Capacita raccolta Manometro 3
        ' Oil 1
        '------------------------------------------------------------------------------------------
        i = CTL.LBLOI
        ' Three gauges share one row: values at y 210 and x 18, 118, 218, descriptions at y 188,
        ' units at x 77, 177, 277, so each column lies 100 pixels right of the one before.
        gCtl.Ctl(i).Text = IIf(gauAdc(ADCVAL.B2_OLIOIN).a <> -9999, app_ValVideo(DIMENSION.CAPACITA, gauAdc(ADCVAL.B2_OLIOIN).s, False, -1, 0, -1), "....")
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VALMINI, 18, 210, OIL_W_VAL, 25, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        i = CTL.LBLOIDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Olio) + " 1"
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, OIL_W_SPACE20, 188, OIL_W_DES, 25, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopCenter)
        i = CTL.LBLOIUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.CAPACITA)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 77, 213, 30, 15, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        ' Oil 2
        '------------------------------------------------

        i = CTL.LBLOI2
        gCtl.Ctl(i).Text = IIf(gauAdc(ADCVAL.B5_OLIOIN2).a <> -9999, app_ValVideo(DIMENSION.CAPACITA, gauAdc(ADCVAL.B5_OLIOIN2).s, False, -1, 0, -1), "....")
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VALMINI, 118, 210, OIL_W_VAL, 25, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        i = CTL.LBLOI2DES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Olio) + " 2"
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 120, 188, OIL_W_DES, 25, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopCenter)
        i = CTL.LBLOI2UDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.CAPACITA)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 177, 213, 30, 15, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        ' Tracciante
        '------------------------------------------------------------------------------------------
        i = CTL.LBLTR
        gCtl.Ctl(i).Text = IIf(gauAdc(ADCVAL.B4_TRACCIANTE).a <> -9999, app_ValVideo(DIMENSION.CAPACITA, gauAdc(ADCVAL.B4_TRACCIANTE).s, False, -1, 0, -1), "....")
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VALMINI, 218, 210, OIL_W_VAL, 25, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        i = CTL.LBLTRDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Tracciante)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 220, 188, OIL_W_DES, 25, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopCenter)
        i = CTL.LBLTRUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.CAPACITA)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 277, 213, 30, 15, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        ' Olio io
        '------------------------------------------------------------------------------------------
        i = CTL.LBLOO
        ' The used-oil gauge stands alone on the left: value at x -2, y 145, description at y 123,
        ' unit at x 55 \ 2 + 30 = 57 (integer division), y 148.
        gCtl.Ctl(i).Text = IIf(gauAdc(ADCVAL.B3_OLIOOUT).a <> -9999, app_ValVideo(DIMENSION.CAPACITA, gauAdc(ADCVAL.B3_OLIOOUT).s, False, -1, 0, -1), "....")
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VALMINI, -2, OIL_CENTER_Y_DES - 3, OIL_W_VAL, 25, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        i = CTL.LBLOODES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Olio_usato)
        ' app_LayoutAndSetCtl returns the index of the created label in glbl, used here to give
        ' only this description a 10-point regular font.
        Dim pnl As Integer = app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 0, OIL_CENTER_Y_DES - 25, OIL_W_DES, 25, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        Dim fnt As Font = New Font(gstrFontUsed, 10, FontStyle.Regular)
        glbl(pnl).Font = fnt
        i = CTL.LBLOOUDM
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.CAPACITA)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, OIL_W_VAL \ 2 + 30, OIL_CENTER_Y_DES, 30, 15, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        ' Bottoni esc e ok
        '------------------------------------------------------------------------------------------
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        ' Buttons pass -1 for position and size and get their place from the ESC and OK slots of
        ' BTNHORMAP.
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        '------------------------------------------------------------------------------------------
        ' Visualizzo i controlli
        '------------------------------------------------------------------------------------------
        fMain.SuspendLayout()
        ' Both buttons (indexes 21 and 22) start hidden, and so does the LBLPBDES description;
        ' every other control, LBLPBUDM included through Case Else, starts visible. Each control
        ' is added to fMain even when hidden, with layout suspended meanwhile.
        For i = 0 To CTL.last - 1
            Select Case i
                Case Is >= CTL.BTNESC
                    gCtl.Ctl(i).ctl.Visible = False
                Case CTL.LBLPB
                    gCtl.Ctl(i).ctl.Visible = True
                Case CTL.LBLPBDES
                    gCtl.Ctl(i).ctl.Visible = False
                Case CTL.LBLTB
                    gCtl.Ctl(i).ctl.Visible = True
                Case CTL.LBLTBDES
                    gCtl.Ctl(i).ctl.Visible = True
                Case CTL.LBLTBUDM
                    gCtl.Ctl(i).ctl.Visible = True
                Case CTL.LBLOI, CTL.LBLOIDES, CTL.LBLOIUDM,
                     CTL.LBLOO, CTL.LBLOODES, CTL.LBLOOUDM, CTL.LBLOI2, CTL.LBLOI2DES, CTL.LBLOI2UDM,
                     CTL.LBLTR, CTL.LBLTRDES, CTL.LBLTRUDM
                    gCtl.Ctl(i).ctl.Visible = True
                ' The refrigerant unit label lies inside the value box, so it is brought to the
                ' front where the box cannot cover it.
                Case CTL.LBLRFUDM
                    gCtl.Ctl(i).ctl.Visible = True
                    gCtl.Ctl(i).ctl.BringToFront()
                Case Else
                    gCtl.Ctl(i).ctl.Visible = True
            End Select
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        '------------------------------------------------------------------------------------------

        blnUsareTara = Not gblnIde

        ' In the IDE the unit labels start green; since blnUsareTara is then False, the first
        ' ADCVALUECHANGED for each gauge turns its unit label yellow. Outside the IDE they stay
        ' white.
        If gblnIde Then
            gCtl.Ctl(CTL.LBLRFUDM).ctl.ForeColor = Color.Green
            gCtl.Ctl(CTL.LBLOIUDM).ctl.ForeColor = Color.Green
            gCtl.Ctl(CTL.LBLOI2UDM).ctl.ForeColor = Color.Green
            gCtl.Ctl(CTL.LBLOOUDM).ctl.ForeColor = Color.Green
            gCtl.Ctl(CTL.LBLTRUDM).ctl.ForeColor = Color.Green
        Else
            gCtl.Ctl(CTL.LBLRFUDM).ctl.ForeColor = Color.White
            gCtl.Ctl(CTL.LBLOIUDM).ctl.ForeColor = Color.White
            gCtl.Ctl(CTL.LBLOI2UDM).ctl.ForeColor = Color.White
            gCtl.Ctl(CTL.LBLOOUDM).ctl.ForeColor = Color.White
            gCtl.Ctl(CTL.LBLTRUDM).ctl.ForeColor = Color.White
        End If
        ' inserimento controlli nuovi qui
        CType(gCtl.Ctl(CTL.LBLTBDES).ctl, Label).TextAlign = ContentAlignment.TopCenter
        ' Both descriptions were laid out with TopRight alignment; these lines switch them to
        ' TopCenter after they were added to the form.
        CType(gCtl.Ctl(CTL.LBLPBDES).ctl, Label).TextAlign = ContentAlignment.TopCenter

        ' The earlier logo, with its image, is taken off the form and disposed before a new one is
        ' made, so repeated CtlSetup calls keep a single instance; the new one is 16 by 20 at
        ' (195, 5) and starts hidden.
        If gblnBTFunctionEnable Then
            If picLogoBT IsNot Nothing Then
                fMain.Controls.Remove(picLogoBT)
                If picLogoBT.Image IsNot Nothing Then picLogoBT.Image.Dispose()
                picLogoBT.Dispose()
            End If
            picLogoBT = New PictureBox
            picLogoBT.Width = 16
            picLogoBT.Height = 20
            picLogoBT.Image = ce_GetBitmapFromFile(App.strPath & "logoBT.bmp")
            picLogoBT.Left = 180 + 15
            picLogoBT.Top = 5
            picLogoBT.SizeMode = PictureBoxSizeMode.StretchImage
            picLogoBT.Visible = False
            fMain.Controls.Add(picLogoBT)
        End If

        ' ResumeLayout(False) ends the suspension without an immediate layout pass.
        fMain.ResumeLayout(False)
        ' The handler is registered only for the EN metric, and the done state unregisters it
        ' under the same condition.
        If gidMetrica = GMETRICA.EN Then
            app_EventLayout(CInt(EVNT.UDMPRESSIONI), AddressOf OnEvent_AppLayout, True)
        End If
    End Function
#End Region

#Region "automa"
    ''' <summary>
    ''' Entry point of the standby automaton. intMode 0 runs the current state, 1 restarts from
    ''' init, 2 forces state intParam, 3 hands in a key or button index as intParam, 4 hands in
    ''' board message intParam with parameter intOption. intIndx and idmsg are locals, so a key or
    ''' message lives for this call only, but it stays set across every pass of the loop within the
    ''' call.
    ''' </summary>
    Public Sub wStby_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1,
                                                Optional ByVal intOption As Integer = -1)
        ' Records the state that the last state-changing pass ran, written at the bottom of the
        ' loop.
        Static stsMain As STSMAIN = STSMAIN.init

        Dim blnPolling As Boolean
        Dim intSelection As STSMAIN
        Dim pagNext As PAG = PAG.init
        Dim intIndx As Integer = -1
        Dim idmsg As IOMSG = -1
        Dim idparam As Integer = -1
        ' True while the sensor-test message box is up, so the panel colour is set once per box
        ' sequence and put back when the test completes.
        Static blnOnMsgBoxView As Boolean = False
        ' Set when the hose clearing page is started; when control comes back through reset it
        ' sends the automaton to INIT_TUVPOWERON instead of straight to STBYENTRY, and the path
        ' that then reaches standby rebuilds the controls and clears it.
        Static blnTuvFilterLeakCheck As Boolean = False
        Static Contatore As Integer = 0
        Dim ind As Integer
        Dim val As String
        Dim strFmt As String
        Dim actualTime As DateTime

        'date per calcolo decadimento pressione
        Dim strYear, strMonth, strDay As String
        Dim dtCurrentDate As DateTime
        Dim dtDBDate As DateTime
        Dim valPESO05, valPRESSIONE As String
        Dim flaValPESO05, flaValCapacità As Single
        Dim msgBoxResult As Boolean
        Dim blnNowCheckSteadyState As Boolean
        Dim a As SYSTEMTIME
        Dim b As SYSTEMTIME

        ' Modes are tested one by one; mode 4 also copies intOption into idparam, and
        ' ADCVALUECHANGED reads intOption directly as the channel number.
        If intMode = 1 Then intStsMain = STSMAIN.init
        If intMode = 2 Then intStsMain = intParam
        If intMode = 3 Then intIndx = intParam
        If intMode = 4 Then idmsg = intParam : idparam = intOption

        ' Each pass runs one state. A state that sets blnPolling lets the next state run within
        ' the same call; otherwise the call returns and the machine waits for the next one.
        ' Application.DoEvents at the top can run event handlers, and through them further calls
        ' of this Sub, before the state is read.
        Do
            blnPolling = False
            Application.DoEvents()
            ' State at the start of the pass, compared at the bottom to see whether the pass
            ' changed it.
            intSelection = intStsMain
            Select Case intStsMain
                '------------------------------------------------------------------------------------------
                '-                                 INIT PROGRAMMA PRINCIPALE                              -
                '------------------------------------------------------------------------------------------
                Case STSMAIN.init
                    ' Page bookkeeping and form set-up; the I/O thread starts only when gblnIoOk
                    ' is set.
                    SetPag(PAG.STBY)
                    fMain.Init()
                    If gblnIoOk Then io_VaiThread(True)
                    blnPolling = True
                    gblnRequestChangeOilFromStdby = False
                    blnTuvFilterLeakCheck = False
                    intStsMain = STSMAIN.layoutinit

                ' Hides every control already on fMain before LayoutInit, so the form is laid out
                ' with nothing showing.
                Case STSMAIN.layoutinit
                    gblnStsLayEvent = STSEVENT.none
                    fMain.SuspendLayout()
                    For Each objCtl As Control In fMain.Controls
                        objCtl.Visible = False
                    Next
                    fMain.ResumeLayout(True)
                    fMain.LayoutInit()
                    blnPolling = True
                    intStsMain = STSMAIN.waitpaint

                ' No work and no polling, so the call returns here; the automaton stays in
                ' waitpaint until intStsMain is moved on from outside, through mode 2 or the
                ' public field.
                Case STSMAIN.waitpaint
                    '------------------------------------------------------------------------------------------
                Case STSMAIN.okpaint
                    ' Enabled controls are shown; disabled ones are re-enabled but stay hidden in
                    ' this pass. gblnOnInitMain turns on here and stays on through the power-on
                    ' checks, which is what lets reset route by PagOnInit.
                    fMain.SuspendLayout()
                    For Each objCtl As Control In fMain.Controls
                        If objCtl.Enabled = True Then
                            objCtl.Visible = True
                        Else
                            objCtl.Enabled = True
                        End If
                    Next
                    fMain.ResumeLayout(True)
                    gblnOnInitMain = True
                    gauDat(6).a = 0

                    ' With the production test requested at boot and no checksum error, the
                    ' production test page is chosen, the request is cleared so it runs once, and
                    ' done starts that page. pagNext is a local that starts as PAG.init on every
                    ' call, so its test passes here.
                    If gblnProductionTestOnBoot Then
                        If pagNext = PAG.init And Not gblnChecksumError Then
                            pagNext = app_GotoPag(PAG.PRODUCTIONTEST)
                            fSplash.Visible = False
                            Application.DoEvents()
                            gblnProductionTestOnBoot = False
                            intStsMain = STSMAIN.done
                        End If
                    Else
                        ' A serial number error only sets the gauDat(6) flag; the checks go on
                        ' with INIT_CHKSUM.
                        If gblnSNError = True Then
                            gauDat(6).a = 1
                        End If
                        intStsMain = STSMAIN.INIT_CHKSUM
                    End If
                    blnPolling = True

                ' A checksum error opens the init page in CHKERROR mode and records it in
                ' PagOnInit, so that reset later sends the unit to MENUTARATURE; without the error
                ' the digital pot check follows.
                Case STSMAIN.INIT_CHKSUM
                    If gblnChecksumError Then
                        fSplash.Visible = False
                        Application.DoEvents()
                        intStsMain = STSMAIN.done

                        uInitPage.gInitPageMode = uInitPage.INITPAGEMODE.CHKERROR

                        ' PAGE INIT PAGE WITH CHECKSUM ERROR MESSAGE
                        pagNext = app_GotoPag(PAG.INITPAGE)
                        PagOnInit = pagNext
                    Else
                        intStsMain = STSMAIN.INIT_DPOT
                    End If
                    blnPolling = True

                ' Units in EULA or USER status skip this check. Others whose digital pot is not in
                ' TARATO state get the UL0 page, from which reset later returns to INIT_EULA.
                Case STSMAIN.INIT_DPOT
                    If Not (gUS = GUNITSTATUS.EULA) And Not (gUS = GUNITSTATUS.USER) Then
                        If gDigitalPot <> GDPSTATUS.TARATO Then
                            fSplash.Visible = False
                            Application.DoEvents()
                            intStsMain = STSMAIN.done
                            pagNext = app_GotoPag(PAG.UL0)
                            PagOnInit = pagNext
                        Else
                            intStsMain = STSMAIN.INIT_EULA
                        End If
                    Else
                        intStsMain = STSMAIN.INIT_EULA
                    End If
                    blnPolling = True
                ' When the EULA is required, the current time becomes the factory time, operating
                ' hours and minutes restart from 0, the serial number is written and product
                ' registration is cleared, all before the EULA page I10 opens. An EEPROM write
                ' that fails only shows an alarm box and the sequence goes on.
                Case STSMAIN.INIT_EULA
                    If gblnEulaRequired Then
                        ' impostazione data e ora attuale come data fabbrica 
                        ' salvataggio in eprom
                        Dim st As String
                        Dim r As DateTime = Now
                        st = String.Format("{0:00}-{1:00}-{2:00}", r.Day, r.Month, r.Year)
                        st = String.Format("{0:00}:{1:00}", r.Hour, r.Minute)
                        ' Only day, month, year, hour and minute are filled in the structure
                        ' passed to eepromSetFactoryTime.
                        a.Day = r.Day
                        a.Month = r.Month
                        a.Year = r.Year
                        a.Hour = r.Hour
                        a.Minute = r.Minute

                        If Not eepromSetFactoryTime(a) Then _
                            app_MsgBox(True, MSGBOXTYP.ALARM, "EEPROM : " & lng_Gets(IDS.Errore), 2000, False, "")

                        ' Reset ore di funzionamento
                        gOreSpan = 0
                        gMinutiSpan = 0
                        b.Hour = gOreSpan
                        b.Minute = gMinutiSpan
                        If Not eepromSetTimeSpan(b) Then _
                            app_MsgBox(True, MSGBOXTYP.ALARM, "EEPROM : " & lng_Gets(IDS.Errore), 1500, False, "")

                        ' A failed serial number write marks the unit as not activated, so
                        ' INIT_ACTIVATION later opens the activation page when the status is EULA
                        ' or above.
                        If Not SetSerialNumber(gstrSerialNumber) Then gblnUnitACActivated = False

                        If Not eepromSetProductRegistration(False) Then
                            app_MsgBox(True, MSGBOXTYP.ALARM, "EEPROM : " & lng_Gets(IDS.Errore), 2000, False, "")
                        End If

                        fSplash.Visible = False
                        Application.DoEvents()
                        intStsMain = STSMAIN.done

                        ' VISUALIZZAZIONE EULA 
                        pagNext = app_GotoPag(PAG.I10)
                        PagOnInit = pagNext
                    Else
                        intStsMain = STSMAIN.INIT_ACTIVATION
                    End If
                    blnPolling = True
                Case STSMAIN.INIT_ACTIVATION
                    ' The >= test relies on the member order of GUNITSTATUS: every status from
                    ' EULA onward counts.
                    If (gUS >= GUNITSTATUS.EULA) And Not gblnUnitACActivated Then
                        fSplash.Visible = False
                        ' Calls that DoEvents runs meanwhile (board messages) must not open the page a second time.
                        intStsMain = -1
                        Application.DoEvents()
                        intStsMain = STSMAIN.done

                        uInitPage.gInitPageMode = uInitPage.INITPAGEMODE.ACTIVATION

                        ' PAGINA NON ATTIVATA
                        pagNext = app_GotoPag(PAG.INITPAGE)
                        PagOnInit = pagNext
                    Else
                        intStsMain = STSMAIN.INIT_DONE
                    End If
                    blnPolling = True

                ' Clears gblnOnInitMain so later reset passes skip the PagOnInit routing, then
                ' builds the page. A checksum error goes straight to STBYENTRY and leaves the
                ' sensor test out.
                Case STSMAIN.INIT_DONE
                    gblnOnInitMain = False

                    ' Layout principale
                    CtlSetup()
                    blnEulaVisible = False
                    blnGoInstall = False
                    blnPolling = True
                    intStsMain = STSMAIN.STARTUP

                    If gblnChecksumError Then
                        intStsMain = STSMAIN.STBYENTRY
                    End If
                ' The splash stays up with a waiting message while the board runs the sensor test;
                ' in the IDE the test is left out and standby starts at once. ONSTARTUP then waits
                ' for the test's messages.
                Case STSMAIN.STARTUP
                    fSplash.Visible = True
                    Application.DoEvents()
                    gstrDbgLog = "waiting for sensor check..."
                    io_DebugString(gstrDbgLog, False)
                    fSplash.lblMsg.Text = gstrDbgLog
                    fSplash.lblMsg.Refresh()
                    Application.DoEvents()
                    blnOnMsgBoxView = False

                    If gblnIde Then
                        intStsMain = STSMAIN.STBYENTRY
                        blnPolling = True
                    Else
                        intStsMain = STSMAIN.ONSTARTUP
                        blnPolling = True
                        io_GoProcedure(IOPROC.SERVICE, StartupTest.startup_test)
                    End If

                Case STSMAIN.ONSTARTUP

                    ' Only messages handed in through mode 4 act here; idparam is used as it
                    ' arrives, without the 16-bit mask that INPUT applies.
                    Select Case idmsg
                        Case IOMSG._WARNING
                            ' Default text for an unknown code, the code number after a question
                            ' mark; each known code replaces it with its language string.
                            str = "? " & idparam
                            Select Case idparam
                                Case Errori.err_startup_pb_leak
                                    str = lng_Gets(IDS.Pressione_bombola_bassa)
                                Case Errori.err_startup_pb_leak_offset
                                    str = lng_Gets(IDS.Pressione_bombola_alta)
                                Case Errori.err_startup_pres_leak
                                    str = lng_Gets(IDS.Pressione_LP_bassa)
                                Case Errori.err_startup_pres_leak_offset
                                    str = lng_Gets(IDS.Pressione_LP_alta)
                                    ' Besides its message, an LP pressure offset warning marks
                                    ' hose clearing as needed, which INIT_HOSECLEARING acts on
                                    ' after the test.
                                    gblnStartupHoseClearing = True
                                Case Errori.err_startup_psp_leak
                                    str = lng_Gets(IDS.Pressione_separatore_bassa)
                                Case Errori.err_startup_psp_leak_offset
                                    str = lng_Gets(IDS.Pressione_separatore_alta)
                                Case Errori.err_startup_airpurge
                                    str = lng_Gets(IDS.Errore_pulizia_aria)
                                Case Errori.err_startup_cylinderfull
                                    gblnStartupHoseClearing = True

                            End Select

                            ' A full cylinder only marks hose clearing: the jump to the label at
                            ' the end of this Case skips the box and leaves the state at
                            ' ONSTARTUP, waiting for further messages.
                            If idparam = Errori.err_startup_cylinderfull Then
                                GoTo empty
                            End If


                            fSplash.Visible = False
                            Application.DoEvents()
                            ' The panel colour changes only on the first box of a sequence;
                            ' blnOnMsgBoxView blocks repeats until the test completes.
                            If Not blnOnMsgBoxView Then
                                blnOnMsgBoxView = True

                                'mette anche panel di colore bianco
                                fMain.pnlMsgBox.BackColor = gcolApplication
                            End If
                            str = lng_Gets(IDS.Controllo_sensori) & vbLf & str

                            ' The box waits for OK; ONSTARTUP_USER then takes the key,
                            ' acknowledges it to the board and comes back here.
                            app_MsgBox(True, MSGBOXTYP.INFO, str, -1, True, lng_Gets(IDS.Premere_OK_per_continuare))

                            Application.DoEvents()
                            intStsMain = STSMAIN.ONSTARTUP_USER
empty:

                        Case IOMSG.PROCEDURECOMPLETE

                            ' Completion restores the white panel if a box was shown and moves on
                            ' to hose clearing within the same call.
                            If blnOnMsgBoxView Then
                                blnOnMsgBoxView = False
                                ' colora background di sfondo come pannello dei pulsanti
                                fMain.pnlMsgBox.BackColor = System.Drawing.Color.White

                            End If

                            blnPolling = True
                            intStsMain = STSMAIN.INIT_HOSECLEARING

                        ' Errors during the test take no action here.
                        Case IOMSG._ERROR

                    End Select
                Case STSMAIN.ONSTARTUP_USER
                    ' Any key or button index counts as the acknowledgement: an open box is
                    ' closed, AD_USER 1 goes to the board and the splash returns while ONSTARTUP
                    ' waits for the next warning or the completion. No polling is set, so the call
                    ' returns.
                    If intIndx > -1 Then
                        If gblnMsgBoxView Then
                            app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                        End If
                        io_SetValue(IOTODLL.AD_USER, 1)
                        intStsMain = STSMAIN.ONSTARTUP
                        fSplash.Visible = True
                        Application.DoEvents()
                        fMain.Focus()
                        Application.DoEvents()

                    End If


                ' Runs when the state is set to reset. While gblnOnInitMain is set, the old
                ' controls are removed and PagOnInit decides the next step: I10 leads to INSTALL,
                ' INSTALL makes the status USER, saves it as ini entry 8 and checks activation,
                ' UL0 returns to INIT_EULA, INITPAGE depends on its mode and MENUTARATURE asks for
                ' a restart.
                Case STSMAIN.reset
                    blnPolling = True
                    If gblnOnInitMain Then
                        app_TogliControlli(fMain, False)
                        Select Case PagOnInit
                            Case PAG.INITPAGE

                                Select Case uInitPage.gInitPageMode
                                    Case uInitPage.INITPAGEMODE.CHKERROR
                                        ' After the checksum error page the MENUTARATURE page
                                        ' opens, and its return then lands in the MENUTARATURE
                                        ' case below.
                                        intStsMain = STSMAIN.done
                                        pagNext = app_GotoPag(PAG.MENUTARATURE)
                                        PagOnInit = PAG.MENUTARATURE


                                    Case uInitPage.INITPAGEMODE.SNERROR
                                        ' Setting gShutDown leaves the state at reset, so the
                                        ' block after this Select rebuilds standby, and CloseApp
                                        ' runs on the first ORARIO1SEC tick that INPUT receives
                                        ' once the standby procedure has started.
                                        gShutDown = SHUTDOWN.ERROR_SN

                                    Case uInitPage.INITPAGEMODE.ACTIVATION
                                        ' The unit continues when production time is above zero or
                                        ' it is activated; otherwise it shuts down with
                                        ' ERROR_ACTIVATION by the same route.
                                        If app_GetTimeProduction() > 0 Or gblnUnitACActivated Then

                                            intStsMain = STSMAIN.INIT_DONE
                                        Else
                                            gShutDown = SHUTDOWN.ERROR_ACTIVATION

                                        End If

                                End Select
                            Case PAG.I10
                                intStsMain = STSMAIN.done
                                pagNext = app_GotoPag(PAG.INSTALL)
                                ' gblnOnInitMain is set again so the INSTALL page's return is
                                ' still routed here.
                                gblnOnInitMain = True
                                PagOnInit = PAG.INSTALL

                                ' Da UL0 va a fine Eula
                            Case PAG.UL0
                                intStsMain = STSMAIN.INIT_EULA

                                ' Accettato utente, a tutto sulla pagina di installazione
                            Case PAG.INSTALL
                                gUS = GUNITSTATUS.USER
                                gauIni(8).Val = gUS
                                app_IniWriteVal(8)
                                intStsMain = STSMAIN.INIT_ACTIVATION
                            Case PAG.MENUTARATURE
                                ' Shows the message and sets ERROR_CHKSUM, which ends the program
                                ' by the same route as the other shutdown codes.
                                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Taratura_completata) & vbLf & lng_Gets(IDS.Riavviare_l_unita), 2000, False, "")
                                gShutDown = SHUTDOWN.ERROR_CHKSUM

                            Case Else
                        End Select
                    End If
                    ' Reached when no routing changed the state. Abort flags are cleared; a TUV
                    ' check pending after hose clearing goes on to INIT_TUVPOWERON, otherwise the
                    ' IXTEVIO service area is cleared, the page rebuilt, standby entered and the
                    ' Esc flag reset.
                    If intStsMain = STSMAIN.reset Then
                        gblnAbortUser = False
                        gblnAbortProc = False
                        If blnTuvFilterLeakCheck Then
                            intStsMain = STSMAIN.INIT_TUVPOWERON
                        Else
                            app_PaintIXTEVIOService(GMODEDRAW.FONDO)
                            app_TogliControlli(fMain, False)
                            CtlSetup()
                            intStsMain = STSMAIN.STBYENTRY
                            blnEsci = False
                        End If

                    End If


                ' Hides the splash. When the sensor test asked for hose clearing, the
                ' STARTUPHOSECLEARING page opens over standby and blnTuvFilterLeakCheck is set so
                ' its return continues with the TUV checks; otherwise those checks run now.
                Case STSMAIN.INIT_HOSECLEARING
                    fSplash.Visible = False
                    Application.DoEvents()
                    gblnViewRecoverWeight = False
                    If gblnStartupHoseClearing Then
                        intStsMain = STSMAIN.done
                        gPag = PAG.STBY
                        blnTuvFilterLeakCheck = True
                        pagNext = app_GotoPag(PAG.STARTUPHOSECLEARING)

                    Else
                        intStsMain = STSMAIN.INIT_TUVPOWERON
                    End If

                    blnPolling = True

                Case STSMAIN.INIT_TUVPOWERON
                    ' TUV checks run only in TUV mode for a unit in USER status. gintTUVflag 1
                    ' opens the filter leak check page; any other value leads to the pressure
                    ' decay test below, and the fallback is standby.
                    If gblnTUVmode And gUS = GUNITSTATUS.USER Then
                        intStsMain = STSMAIN.done
                        gPag = PAG.STBY
                        If gintTUVflag = 1 Then
                            blnTuvFilterLeakCheck = False
                            pagNext = app_GotoPag(PAG.TUVFILTERLEAKCHECK)

                        Else

                            msgBoxResult = False
                            io_GetData(TYPEDATA.VALUE, 66, flaValPESO05, flaValCapacità)

                            ' A pending decay test is looked for only when the first value read
                            ' exceeds 0.1 and no test is flagged yet; the date of the last test
                            ' comes from R1234YF_values.ini under the name of
                            ' fTUVDateDecayTestPressure.
                            If flaValPESO05 > 0.1 And gblnTuvPressureDecay = False Then

                                ' INFO : Parti relative al decadimento pressioni
                                Dim valOFDateDecay As IOSETUPVAL = IOSETUPVAL.fTUVDateDecayTestPressure
                                Dim strOFDateDecay As String = io_IniGetValueString("R1234YF_values.ini", Nothing, valOFDateDecay.ToString)
                                dtCurrentDate = Now

                                ' The stored string gives the date by position: characters 1 and 2
                                ' are the year digits that follow the first two digits of the
                                ' current year, 3 and 4 the month, 5 and 6 the day.
                                strYear = Left(CStr(dtCurrentDate.Year), 2) & Left(strOFDateDecay, 2)
                                strMonth = Mid(strOFDateDecay, 3, 2)
                                strDay = Mid(strOFDateDecay, 5, 2)

                                Dim dtToday As DateTime = System.DateTime.Now

                                ' Strings that do not form a valid date throw, and the fallback of
                                ' today minus 11 days makes the span 11 days, over the 10-day
                                ' limit, so a decay test gets flagged.
                                Try
                                    dtDBDate = New Date(strYear, strMonth, strDay)

                                Catch ex As Exception
                                    dtDBDate = dtToday.AddDays(-11)

                                End Try

                                Dim span As TimeSpan = dtToday.Subtract(dtDBDate)
                                ' Ten or more days, fractions included, since the last test flag
                                ' it; a span of 9.5 days does not.
                                If span.TotalDays >= 10 Then

                                    gblnTuvPressureDecay = True
                                End If
                            End If


                            blnNowCheckSteadyState = False
                            valPESO05 = app_ValVideo(DIMENSION.PESOK05, gauAdc(ADCVAL.B1_REFRIGERANTE).s, True, ADCVAL.B1_REFRIGERANTE, 0, -1)

                            valPRESSIONE = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(4).s, False, -1, 0, -1)

                            ' Steady state needs more than 1.1 in displayed weight and more than 2
                            ' in displayed pressure, both parsed back from the formatted screen
                            ' text in its display units.
                            If CType(valPESO05, Single) > 1.1 And CType(valPRESSIONE, Single) > 2 Then
                                blnNowCheckSteadyState = True
                            End If

                            ' The decay page opens only with a flagged test, no production test at
                            ' boot and steady state; otherwise standby follows, rebuilding the
                            ' controls first when the hose clearing page was shown.
                            If gblnTuvPressureDecay And gblnProductionTestOnBoot = False And blnNowCheckSteadyState Then
                                ' mostro pagina solo in modalita servizio
                                blnTuvFilterLeakCheck = False
                                pagNext = app_GotoPag(PAG.TUVPRESSUREDECAYLEAKCHECK)

                            Else

                                If blnTuvFilterLeakCheck Then
                                    blnTuvFilterLeakCheck = False
                                    app_TogliControlli(fMain, False)
                                    CtlSetup()

                                End If

                                intStsMain = STSMAIN.STBYENTRY
                            End If

                        End If

                    Else
                        ' se blnTuvFilterLeakCheck è attivo fa il layout
                        If blnTuvFilterLeakCheck Then
                            blnTuvFilterLeakCheck = False
                            app_TogliControlli(fMain, False)
                            CtlSetup()

                        End If

                        intStsMain = STSMAIN.STBYENTRY

                    End If

                    ' Polling is set on every branch, so done or STBYENTRY runs within this same
                    ' call.
                    blnPolling = True

                Case STSMAIN.STBYENTRY
                    ' Fresh entry to standby: the minute cache at -1 forces a date and time
                    ' repaint on the first tick, and the purge counter starts again from 0.
                    gblnOnChangePag = False
                    gstrTitleProcedure = PAG.STBY.ToString()
                    intMinut = -1 : lngOrario = -1
                    blnOnAirPurge = False

                    intCountAirPurge = 0 : Contatore = 0
                    blnPolling = True
                    intStsMain = STSMAIN.STARTPROCEDURE

                Case STSMAIN.STARTPROCEDURE
                    blnPolling = True
                    intStsMain = STSMAIN.RUNPROCEDURE

                    ' The board's standby procedure gets parameter 1 in the EMEA market and 0 in
                    ' every other one; done clears gblnOpenAllKeys again.
                    Select Case gidMarket
                        Case GMARKET.EMEA
                            io_GoProcedure(IOPROC.STANDBY, 1)
                        Case Else
                            io_GoProcedure(IOPROC.STANDBY, 0)
                    End Select
                    gblnOpenAllKeys = True


                Case STSMAIN.RUNPROCEDURE
                    ' Waits for the board to confirm the start. A gintProductionTest beyond the
                    ' last index of aEmeaProductionTestsSequence, with app_GetProdGetLastTest
                    ' returning -1, asks the ship mode question; with 5 entries the last index is
                    ' 4, so a value of 5 or more triggers it.
                    If idmsg = IOMSG.PROCEDURESTART Then
                        intStsMain = STSMAIN.INPUT
                        If gintProductionTest > (aEmeaProductionTestsSequence.Length - 1) Then
                            If app_GetProdGetLastTest() = -1 Then

                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Impostazione_Ship_Mode_QUESTION), -1, False, "")
                                intStsMain = STSMAIN.INPUT_POST_PRODTEST

                            End If
                        End If

                    End If
                Case STSMAIN.airpurgeoff
                    ' Puts back the background of the seven value labels that the purge greyed,
                    ' clears both abort flags and restarts the standby procedure through
                    ' STARTPROCEDURE.
                    ind = CTL.LBLRF
                    gCtl.Ctl(ind).ctl.BackColor = gColBackValuesUdm

                    ind = CTL.LBLOI
                    gCtl.Ctl(ind).ctl.BackColor = gColBackValuesUdm

                    ind = CTL.LBLOI2
                    gCtl.Ctl(ind).ctl.BackColor = gColBackValuesUdm

                    ind = CTL.LBLOO
                    gCtl.Ctl(ind).ctl.BackColor = gColBackValuesUdm

                    ind = CTL.LBLTR
                    gCtl.Ctl(ind).ctl.BackColor = gColBackValuesUdm

                    ind = CTL.LBLTB
                    gCtl.Ctl(ind).ctl.BackColor = gColBackValuesUdm

                    ind = CTL.LBLPB
                    gCtl.Ctl(ind).ctl.BackColor = gColBackValuesUdm

                    gblnAbortUser = False : gblnAbortProc = False
                    blnPolling = True
                    intStsMain = STSMAIN.STARTPROCEDURE

                ' ---- after input procedure
                Case STSMAIN.INPUT_POST_PRODTEST
                    ' Answer to the ship mode question: Esc sets gintProductionTest to -1, which
                    ' is never above the last index, so RUNPROCEDURE does not ask again; OK sets
                    ' ship mode and asks for a restart. Other indexes are ignored and the question
                    ' stays up.
                    If intIndx > -1 Then
                        Select Case intIndx
                            Case CMD.ESCAPE
                                ' click su no   
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                gintProductionTest = -1
                                intStsMain = STSMAIN.INPUT
                            Case CMD.OK
                                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                app_SetShipMode()
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Riavviare_l_unita), 1000, False, "")
                                intStsMain = STSMAIN.INPUT
                        End Select

                    End If


                ' No work and no polling: once ship mode has sent the automaton here it no longer
                ' reacts to keys or board messages.
                Case STSMAIN.idle

                Case STSMAIN.INPUT
                    ' Ship mode shows its restart message and parks the automaton in idle, though
                    ' the rest of this pass still runs.
                    If gblnShipMode Then
                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Impostazione_Ship_Mode) & vbLf & lng_Gets(IDS.Riavviare_l_unita), -1, False, "")
                        intStsMain = STSMAIN.idle
                    End If

                    ' se il file dei valori non esiste viene richiesto se lavora con refrigerante r134a o hfo-1234yf
                    If gExistINIValues = INIVALUES.NOTPRESENT Then
                        gExistINIValues = INIVALUES.WAIT_SETTING
                        app_InputBox(True, INPUTBOXTYP.NUMERIC,
                                     lng_Gets(IDS.Set_refrigerant_type) & vbLf & "1 = HFO-1234YF , 0 = R134a", 1, False, "")
                    End If
                    If intIndx > -1 Then

                        If gExistINIValues = INIVALUES.WAIT_SETTING And intIndx = CMD.OK Then

                            gExistINIValues = INIVALUES.PRESENT

                            app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Refrigerant_set) & " : " & IIf(gblnRefrigerantType, "HFO-1234yf", "R-134a"), 2000, False, "")

                        End If

                        ' Every key first sends AD_USER 4 to the board, before any of the
                        ' filtering below.
                        io_SetValue(IOTODLL.AD_USER, 4)
                        ' In ship mode or after a TUV shutdown, every key but Esc only shows the
                        ' restart message; setting intIndx to -1 makes the Select below match
                        ' nothing.
                        If gblnShipMode And intIndx <> CMD.ESCAPE Then
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Impostazione_Ship_Mode) & vbLf & lng_Gets(IDS.Riavviare_l_unita), 800, False, "")
                            intIndx = -1
                        End If
                        If (gblnTUVShutdown = True) And intIndx <> CMD.ESCAPE Then
                            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Riavviare_l_unita), 1000, False, "")
                            intIndx = -1
                        End If


                        Select Case intIndx
                            Case CMD.ESCAPE
                                ' A first Esc arms blnEsci and stores the time; the next Esc
                                ' measures the gap and disarms it when more than 2 seconds passed.
                                ' DateTime ticks are 100 ns, so dividing by 10,000 gives
                                ' milliseconds: a second press 2.5 s later gives 25,000,000 ticks,
                                ' 2,500 ms, and clears the flag, while a press within 2 s leaves
                                ' flag and stored time as they were.
                                If blnEsci Then
                                    actualTime = Now
                                    lng = actualTime.Ticks - lngTimeEsc
                                    lng = lng / 10000
                                    If lng > 2000 Then
                                        blnEsci = False
                                    End If
                                Else
                                    blnEsci = True
                                    actualTime = Now
                                    lngTimeEsc = actualTime.Ticks
                                End If

                            Case CMD.OK
                                ' OK closes an open message box and sends AD_USER 1 to the board.
                                If gblnMsgBoxView Then
                                    app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                End If
                                io_SetValue(IOTODLL.AD_USER, 1)
                            Case CMD.CARICOBOMBOLA
                                ' Function keys change page only when no message box is on screen;
                                ' the done state, run within the same call, starts the chosen
                                ' page.
                                If Not gblnMsgBoxView Then
                                    intStsMain = STSMAIN.done
                                    pagNext = app_GotoPag(PAG.RECUPERO)
                                    blnPolling = True
                                End If
                            Case CMD.CARICOSISTEMA
                                If Not gblnMsgBoxView Then
                                    intStsMain = STSMAIN.done
                                    pagNext = app_GotoPag(PAG.VUOTO)
                                    blnPolling = True

                                End If
                            Case CMD.RECUPEROREF
                                If Not gblnMsgBoxView Then
                                    intStsMain = STSMAIN.done
                                    pagNext = app_GotoPag(PAG.CARICA)
                                    blnPolling = True

                                End If
                            Case CMD.STARTAUTO
                                If Not gblnMsgBoxView Then
                                    intStsMain = STSMAIN.done
                                    pagNext = app_GotoPag(PAG.AUTOMATICA)
                                    blnPolling = True

                                End If
                            Case CMD.MENUDBASE
                                If Not gblnMsgBoxView Then
                                    ' Database needs gblnDbOnLine; aKeySelected is recreated empty
                                    ' with indexes 0 to 123 before the page opens.
                                    If Not gblnDbOnLine Then
                                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Nessun_DB_presente), 800, False, "")
                                    Else
                                        ReDim aKeySelected(123)
                                        pagNext = app_GotoPag(PAG.MENUDBASE)
                                        intStsMain = STSMAIN.done : blnPolling = True
                                    End If
                                End If
                            Case CMD.MENUMAIN
                                If Not gblnMsgBoxView Then
                                    intStsMain = STSMAIN.done
                                    ReDim aKeySelected(123)
                                    pagNext = app_GotoPag(PAG.MENUMAIN)
                                    blnPolling = True
                                End If
                            Case CMD.SERVICEPWD
                                ' F6 acts only while a message box is visible: it acknowledges the
                                ' board, closes the box, hides OK and Esc and opens a password
                                ' input sized to the expected password's length, then waits in
                                ' WAITUSER_PASSWORD.
                                If gblnMsgBoxView Then
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                    app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                    str = lng_Gets(IDS.Inserire_password)
                                    app_InputBox(True, INPUTBOXTYP.ALFANUMERIC, str, "PASSWORD".Length, True, "")
                                    intStsMain = STSMAIN.WAITUSER_PASSWORD
                                    blnPolling = True
                                End If

                        End Select

                    Else
                        ' With no key, board messages handed in through mode 4 are handled.
                        If idmsg > -1 Then
                            ' Counts ADCVALUECHANGED messages; every one-second tick resets it to
                            ' 0.
                            Static intContAdcEvent As Integer = 0

                            Select Case idmsg
                                ' Remote requests open the matching page with gblnIXTEVIOTask set
                                ' and its data cleared: DXPSERVICE the AUTOMATICA page, DXPEVAC
                                ' CARICA, DXPEMPTY VUOTO, DXPRECOVERY RECUPERO, DXPFLUSHING
                                ' FLUSHING. Each of them is ignored while a message box is
                                ' visible.
                                Case IOMSG.DXPSERVICE
                                    If Not gblnMsgBoxView Then
                                        gblnIXTEVIOTask = True
                                        Clear_DatiIXTEVIO()
                                        intStsMain = STSMAIN.done
                                        pagNext = app_GotoPag(PAG.AUTOMATICA)
                                        blnPolling = True
                                    End If

                                Case IOMSG.DXPEVAC

                                    If Not gblnMsgBoxView Then
                                        gblnIXTEVIOTask = True
                                        Clear_DatiIXTEVIO()
                                        intStsMain = STSMAIN.done
                                        pagNext = app_GotoPag(PAG.CARICA)
                                        blnPolling = True

                                    End If
                                Case IOMSG.DXPEMPTY

                                    If Not gblnMsgBoxView Then
                                        gblnIXTEVIOTask = True
                                        Clear_DatiIXTEVIO()
                                        intStsMain = STSMAIN.done
                                        pagNext = app_GotoPag(PAG.VUOTO)
                                        blnPolling = True

                                    End If
                                Case IOMSG.DXPRECOVERY
                                    If Not gblnMsgBoxView Then
                                        gblnIXTEVIOTask = True
                                        Clear_DatiIXTEVIO()
                                        intStsMain = STSMAIN.done
                                        pagNext = app_GotoPag(PAG.RECUPERO)
                                        blnPolling = True
                                    End If
                                Case IOMSG.DXPFLUSHING
                                    If Not gblnMsgBoxView Then
                                        gblnIXTEVIOTask = True
                                        Clear_DatiIXTEVIO()
                                        intStsMain = STSMAIN.done
                                        pagNext = app_GotoPag(PAG.FLUSHING)
                                        blnPolling = True
                                    End If
                                Case IOMSG._WARNING
                                    ' Only the low 16 bits carry the code: 65544 And 65535 gives
                                    ' 8, the empty cylinder warning.
                                    idparam = idparam And 65535

                                    Select Case idparam
                                        Case Errori.err_IXTEVIO_cylinderempty
                                            If Not gblnMsgBoxView Then

                                                str = lng_Gets(IDS.Sorgente_serbatoio_vuoto)
                                                str = str & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                                                app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                            End If
                                        Case Errori.err_IXTEVIO_lowlowpressure
                                        Case Errori.err_IXTEVIO_pbvalmalfunct


                                        Case Errori.err_IXTEVIO_airpurge
                                            If Not gblnMsgBoxView Then
                                                str = lng_Gets(IDS.Errore_pulizia_aria)
                                                str = str & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                                                app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")

                                            End If

                                        Case Else
                                    End Select


                                Case IOMSG._ERROR
                                    idparam = idparam And 65535
                                    ' Errors appear only once the splash has been closed and no
                                    ' box is open; after the error is shown AD_FLOATVALUE2 is set
                                    ' to 1.
                                    If Not gblnOkSplash Then
                                        If Not gblnMsgBoxView Then
                                            ShowMessageError(idparam, 0, IDS.Premere_OK_per_continuare)
                                            io_SetValue(IOTODLL.AD_FLOATVALUE2, 1)
                                        End If
                                    End If
                                Case IOMSG.PROCEDURECOMPLETE
                                    ' Completion while a purge runs ends it: the counter restarts
                                    ' and the state becomes airpurgeoff. blnPolling stays false,
                                    ' so airpurgeoff runs on the next call.
                                    If blnOnAirPurge Then
                                        idmsg = -1
                                        intCountAirPurge = 0
                                        blnOnAirPurge = False
                                        intStsMain = STSMAIN.airpurgeoff

                                    End If


                                Case IOMSG.ORARIO1SEC
                                    ' The first tick after startup closes the splash, moving it to
                                    ' x 3000 first.
                                    If gblnOkSplash Then
                                        gblnOkSplash = False
                                        fSplash.Left = 3000
                                        fSplash.Visible = False
                                        fSplash.Close()
                                        Application.DoEvents()

                                    End If

                                    ' A pending shutdown code ends the program here; Return leaves
                                    ' before any other work of this tick.
                                    If gShutDown <> SHUTDOWN.NORMAL Then
                                        CloseApp()
                                        Return
                                    End If

                                    ' Counts ticks without a purge; the 301st tick after the
                                    ' counter was reset starts the air purge and greys the seven
                                    ' value labels until airpurgeoff restores them.
                                    If Not blnOnAirPurge Then
                                        intCountAirPurge = intCountAirPurge + 1
                                        If intCountAirPurge > 300 Then
                                            blnOnAirPurge = True
                                            io_GoProcedure(IOPROC.AIRPURGE, 0)

                                            ind = CTL.LBLRF
                                            gCtl.Ctl(ind).ctl.BackColor = Color.Gray

                                            ind = CTL.LBLOI
                                            gCtl.Ctl(ind).ctl.BackColor = Color.Gray

                                            ind = CTL.LBLOI2
                                            gCtl.Ctl(ind).ctl.BackColor = Color.Gray

                                            ind = CTL.LBLOO
                                            gCtl.Ctl(ind).ctl.BackColor = Color.Gray

                                            ind = CTL.LBLTR
                                            gCtl.Ctl(ind).ctl.BackColor = Color.Gray

                                            ind = CTL.LBLPB
                                            gCtl.Ctl(ind).ctl.BackColor = Color.Gray

                                            ind = CTL.LBLTB
                                            gCtl.Ctl(ind).ctl.BackColor = Color.Gray

                                        End If
                                    End If

                                    intContAdcEvent = 0
                                    ' Wireless state is checked once per tick.
                                    app_CheckWireless()

                                    actualTime = Now
                                    ind = actualTime.Minute
                                    ' Date and time are rebuilt and repainted only when the minute
                                    ' changes, with the same EN and USA formats CtlSetup uses.
                                    If ind <> intMinut Then
                                        intMinut = ind

                                        gstrData = String.Format("{0:00}-{1:00}-{2:00}", Now.Day, Now.Month, Now.Year)
                                        If gidMetrica = GMETRICA.EN And gidMarket = GMARKET.USA Then
                                            strFmt = "{0:00}/{1:00}/{2:00}"
                                            gstrData = String.Format(strFmt, Now.Month, Now.Day, Now.Year)
                                        End If

                                        strFmt = "{0:00}:{1:00}"
                                        gstrOra = String.Format(strFmt, Now.Hour, Now.Minute)
                                        If gidMetrica = GMETRICA.EN And gidMarket = GMARKET.USA Then
                                            gstrOra = Now.ToShortTimeString
                                        End If

                                        app_PaintDataOra(GMODEDRAW.FONDOTESTO)

                                    End If


                                Case IOMSG.ADCVALUECHANGED

                                    intContAdcEvent = intContAdcEvent + 1

                                    ' intOption carries the changed channel. The weight and
                                    ' capacity gauges pass blnUsareTara and their channel, and the
                                    ' refrigerant weight also passes gTankDeadSpace. In the IDE
                                    ' each update colours the unit label white when blnUsareTara
                                    ' is set and yellow when not.
                                    Select Case intOption

                                        Case ADCVAL.B1_REFRIGERANTE
                                            val = app_ValVideo(DIMENSION.PESOK05, gauAdc(ADCVAL.B1_REFRIGERANTE).s, blnUsareTara, ADCVAL.B1_REFRIGERANTE, 0, gTankDeadSpace)
                                            gCtl.Ctl(CTL.LBLRF).ctl.Text = val
                                            If gblnIde Then
                                                If blnUsareTara Then
                                                    gCtl.Ctl(CTL.LBLRFUDM).ctl.ForeColor = Color.White
                                                Else
                                                    gCtl.Ctl(CTL.LBLRFUDM).ctl.ForeColor = Color.Yellow
                                                End If

                                            End If

                                        Case ADCVAL.B2_OLIOIN

                                            val = app_ValVideo(DIMENSION.CAPACITA, gauAdc(ADCVAL.B2_OLIOIN).s, blnUsareTara, ADCVAL.B2_OLIOIN, 0, -1)
                                            gCtl.Ctl(CTL.LBLOI).ctl.Text = val

                                            If gblnIde Then
                                                If blnUsareTara Then
                                                    gCtl.Ctl(CTL.LBLOIUDM).ctl.ForeColor = Color.White
                                                Else
                                                    gCtl.Ctl(CTL.LBLOIUDM).ctl.ForeColor = Color.Yellow
                                                End If

                                            End If


                                            ' oio2
                                        Case ADCVAL.B5_OLIOIN2

                                            val = app_ValVideo(DIMENSION.CAPACITA, gauAdc(ADCVAL.B5_OLIOIN2).s, blnUsareTara, ADCVAL.B5_OLIOIN2, 0, -1)
                                            gCtl.Ctl(CTL.LBLOI2).ctl.Text = val
                                            If gblnIde Then
                                                If blnUsareTara Then
                                                    gCtl.Ctl(CTL.LBLOI2UDM).ctl.ForeColor = Color.White
                                                Else
                                                    gCtl.Ctl(CTL.LBLOI2UDM).ctl.ForeColor = Color.Yellow
                                                End If

                                            End If
                                        Case ADCVAL.B3_OLIOOUT

                                            val = app_ValVideo(DIMENSION.CAPACITA, gauAdc(ADCVAL.B3_OLIOOUT).s, blnUsareTara, ADCVAL.B3_OLIOOUT, 0, -1)
                                            gCtl.Ctl(CTL.LBLOO).ctl.Text = val
                                            If gblnIde Then
                                                If blnUsareTara Then
                                                    gCtl.Ctl(CTL.LBLOOUDM).ctl.ForeColor = Color.White
                                                Else
                                                    gCtl.Ctl(CTL.LBLOOUDM).ctl.ForeColor = Color.Yellow
                                                End If

                                            End If


                                        Case ADCVAL.B4_TRACCIANTE
                                            val = app_ValVideo(DIMENSION.CAPACITA, gauAdc(ADCVAL.B4_TRACCIANTE).s, blnUsareTara, ADCVAL.B4_TRACCIANTE, 0, -1)
                                            gCtl.Ctl(CTL.LBLTR).ctl.Text = val
                                            If gblnIde Then
                                                If blnUsareTara Then
                                                    gCtl.Ctl(CTL.LBLTRUDM).ctl.ForeColor = Color.White
                                                Else
                                                    gCtl.Ctl(CTL.LBLTRUDM).ctl.ForeColor = Color.Yellow
                                                End If

                                            End If


                                        ' Channels 4, 8 and 5 are matched by number: 4 fills the
                                        ' LBLPB pressure and 8 the LBLTB temperature.
                                        Case 4
                                            val = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(4).s, False, -1, 0, -1)
                                            gCtl.Ctl(CTL.LBLPB).ctl.Text = val

                                        Case 8
                                            val = app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(8).s, False, -1, 0, -1)

                                            ' A temperature that formats as NaN is shown as three
                                            ' dashes.
                                            val = val.Replace("NaN", "---")
                                            gCtl.Ctl(CTL.LBLTB).ctl.Text = val

                                        Case 5
                                            ' The separator pressure has no label; it is painted
                                            ' at (107, 199), in disabled style while a purge runs.
                                            val = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(5).s, False, -1, 1, -1)

                                            If blnOnAirPurge Then
                                                app_PaintPressureSeparator(107, 200 - 1, GMODEDRAW.FONDODISABLED, val, -1)
                                            Else
                                                app_PaintPressureSeparator(107, 200 - 1, GMODEDRAW.FONDOTESTO, val, -1)

                                            End If


                                    End Select


                            End Select


                        End If

                    End If
                Case STSMAIN.done
                    ' Hand-over to another page: the all-keys flag is cleared, the layout event
                    ' removed, the version, date and time and separator areas cleared and the logo
                    ' taken off the form. The state becomes -1 before app_StartPag, so calls that
                    ' arrive while the new page starts match no state and return at once.
                    gblnOpenAllKeys = False
                    If gidMetrica = GMETRICA.EN Then
                        app_EventLayout(CInt(EVNT.UDMPRESSIONI), AddressOf OnEvent_AppLayout, False)
                    End If
                    app_PaintVersion(GMODEDRAW.FONDO)
                    app_PaintDataOra(GMODEDRAW.FONDO)
                    app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDO, "...", -1)
                    If gblnBTFunctionEnable Then
                        fMain.Controls.Remove(picLogoBT)
                    End If
                    app_ControlNameApp()

                    gauDat(0).a = 1
                    intStsMain = -1
                    app_StartPag(CInt(gPag), -1, CInt(pagNext))
                Case STSMAIN.WAITUSER_PASSWORD
                    ' Esc closes the input and returns to INPUT; with polling on, that INPUT pass
                    ' within the same call sees the same Esc index and runs the Esc timing.
                    If intIndx > -1 Then
                        If intIndx = CMD.ESCAPE Then
                            app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")
                            intStsMain = STSMAIN.INPUT : blnPolling = True
                        End If
                        If intIndx = CMD.OK Then
                            Dim inpLen As Integer = "PASSWORD".Length
                            Dim psw As String = "PASSWORD"
                            Dim inp As String = txtMobInput.Text
                            ' Input of another length is ignored and the box stays open. At the
                            ' expected length, a match opens MENUSERVICE and anything else returns
                            ' to INPUT; intIndx is cleared so the INPUT pass run in this call does
                            ' not take this OK as a standby key.
                            If inp.Length = inpLen Then
                                app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "", -1, False, "")
                                If inp = psw Then
                                    pagNext = app_GotoPag(PAG.MENUSERVICE)
                                    intStsMain = STSMAIN.done
                                Else
                                    intStsMain = STSMAIN.INPUT
                                End If
                                intIndx = -1 : blnPolling = True
                            End If
                        End If
                    End If
                Case STSMAIN.WAITUSER_OK_BUTTON
                    ' OK returns to INPUT; intIndx is not cleared, so the INPUT pass in this call
                    ' also runs its OK branch, closing any open box and sending AD_USER 1.
                    If intIndx > -1 Then
                        Select Case intIndx
                            Case CMD.OK
                                blnPolling = True
                                intStsMain = STSMAIN.INPUT
                        End Select
                    End If


            End Select

            ' Only a pass that changed the state updates the static record of the state it ran.
            If intSelection <> intStsMain Then stsMain = intSelection
            ' A state that did not ask for polling ends the call.
            If Not blnPolling Then Exit Do

        Loop
    End Sub

#End Region

#Region "CloseApp"
    ''' <summary>
    ''' Ends the program: the board is put in CPU mode and then idle, the shutdown code is shown,
    ''' painted areas and controls are cleared, the I/O thread is stopped and fMain is finished and
    ''' closed. wStby_Automa calls it only when gShutDown is not NORMAL, so from there the code
    ''' display below always runs.
    ''' </summary>
    Private Sub CloseApp()
        Dim r As Rectangle

        gblnOnChangePag = True

        ' A white 25 by 10 rectangle at (1, 1) clears that corner before END is written over it in
        ' blue.
        r = New Rectangle(1, 1, 25, 10)
        gGra.FillRectangle(gBruWhite, r)
        gGra.DrawString("END", gFnt, New SolidBrush(Color.Blue), 3, -1, New StringFormat(StringFormatFlags.NoClip))

        goSplash()

        Application.DoEvents()
        fSplash.lblVer.Text = "shutdown"
        fSplash.lblVer.Refresh()

        io_IoUtility(IOUTILITY.CPUMODE, "", -1, -1, -1)
        io_GoProcedure(IOPROC.IDLE, -1)
        ' The shutdown code's name is shown, and the 5.5-second sleep keeps it on screen long
        ' enough to read.
        If gShutDown <> SHUTDOWN.NORMAL Then
            fSplash.lblMsg.Text = gShutDown.ToString
            fSplash.lblMsg.Refresh()
            ' Mono puts a refreshed label on the screen only at the next pass of the message loop.
            Application.DoEvents()
            Threading.Thread.Sleep(5500)

        End If

        gstrDbgLog = "close library..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        ' Half a second for the close message before the painted areas are cleared and the
        ' controls removed.
        Threading.Thread.Sleep(500)
        Application.DoEvents()
        app_PaintVersion(GMODEDRAW.FONDO)
        app_PaintDataOra(GMODEDRAW.FONDO)
        app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDO, "...", -1)
        app_TogliControlli(fMain, False)

        ' The I/O thread stops only after the board has been sent to IDLE.
        io_VaiThread(False)

        ' fMain is moved to x 30000, off screen, before Done and Close; a 1.5-second sleep follows
        ' Close.
        fMain.Left = 30000
        Application.DoEvents()
        gstrDbgLog = "main done..."
        io_DebugString(gstrDbgLog, False)
        fSplash.lblMsg.Text = gstrDbgLog
        fSplash.lblMsg.Refresh()
        fMain.Done()
        Application.DoEvents()
        fMain.Close()
        Threading.Thread.Sleep(1500)

    End Sub
#End Region

End Module
