''' <summary>
''' Runs the vacuum procedure page as a state machine that the rest of the program drives through
''' wVacuum_Automa, with calls for initialisation, a jump to a state, a key index or an IO message
''' from the backend. Backend messages select phases (FASE_START) and report timing, value changes,
''' warnings, errors and completion. Each phase handler picks which of the controls built by
''' CtlSetup are visible and sets the next state. User keys are answered by writing AD_USER values
''' back to the backend (1 for OK, 2 for ESC), and entered times go out through io_SetValue or
''' io_SetData. State kept at module level (intSts, intOldSts, intStsValue and scratch fields) lives
''' on between calls, so a run starts with AUTOMA.INIT, which builds the page, and ends in the done
''' state, which puts the backend in idle and starts the next page.
''' </summary>
Module wVacuum

#Region "Layout"
    ''' <summary>
    ''' Indices into gCtl.Ctl for this page's controls. CtlSetup loops from LBLTITLE up to last - 1,
    ''' and every key check accepts only indices below last, so last is a count sentinel and must
    ''' stay after the real controls when a control is added.
    ''' </summary>
    Private Enum CTL
        LBLTITLE = 0
        LBLTIME
        LBLTIMEDES
        LBLTIMEUDM
        TXTVAL
        LBLVALUDM
        LBLMSGVAL
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' States of the page automaton held in intSts. The numeric value matters: intOldSts is tested
    ''' with "&gt; 0" before a saved state is resumed, and init is 0, so a saved init means there is
    ''' nothing to go back to.
    ''' </summary>
    Private Enum STS
        init = 0        ' Fase di inizializzazione automa.
        LAYOUT          ' Fase del layout della pagina.
        STARTPRODTEST
        WAITUSERPRODTEST
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE       ' start fase vuoto
        CHECKOIL_PHASE
        CHANGEOIL
        CLEARUNIT
        DRAINOLDOIL

        ''' <summary>
        ''' Entered after the operator confirms a valid vacuum time; it only reacts to warning 12,
        ''' which asks about the leak test.
        ''' </summary>
        CHECKLEAK
        CHECKLEAK_MSGBOX_WAITUSER

        CHECKPRESSIONI_PHASE
        VACUUMTIMEINPUT_VALUE_WAITUSER
        VUOTO_PHASE
        VUOTO_PAUSE
        VUOTO_ABORT
        LEAKTEST_PHASE
        ''' <summary>
        ''' Generic wait after a message box: the OK or ESC press is forwarded to the backend, then
        ''' the page waits for the next phase or resumes a state saved by a pause.
        ''' </summary>
        EWID_WAITUSER
        EWID_WAITUSER_INSERT_TIME
        LAYOUTFINALE    ' Fase di finalizzazione layout.
        WAITFINALE      ' Fase di attesa della pressione del tasto Ok dopo il completamento...
        done            ' Fase di completamento (control after command).
    End Enum
    ''' <summary>
    ''' Chooses how an IOMSG.DATVALUECHANGED payload is formatted and where it is shown. Phase
    ''' handlers set it, and it is kept at module level, so the last phase's choice stays in force
    ''' until another phase changes it.
    ''' </summary>
    Private Enum STSVALUE
        DATA_CHANGE_OIL     ' messaggio cambio valore olio 
        DATA_CHANGE_TIME    ' messaggio cambio valore minuti
        DATA_CHANGE_TIME_LP ' messaggio cambio valore in minuti + pressione
        DATA_CHANGE_TIME_LP_VACUUM ' messaggio cambio valore in minuti + pressione assoluta o calcolata
    End Enum

    ''' <summary>
    ''' Vacuum time confirmed by the operator. In this module it is written only on a valid OK in
    ''' VACUUMTIMEINPUT_VALUE_WAITUSER and keeps -9999 until then.
    ''' </summary>
    Public gsngTempoVuoto As Single = -9999
    ''' <summary>
    ''' Leak test outcome, written only on successful completion in LAYOUTFINALE: true when
    ''' gauDat(0) is above zero at that moment.
    ''' </summary>
    Public gblnEsitoLeakTest As Boolean = False
    ''' <summary>
    ''' Set when any of the four leak-test start phases arrives and cleared each time STARTPROCEDURE
    ''' starts a new backend procedure.
    ''' </summary>
    Public gblnExecLeakTest As Boolean = False

    ''' <summary>
    ''' Current automaton state. Both incoming messages and state handlers change it, and done sets
    ''' it to -1 so that no state case matches until the next INIT or GOTOSTS call.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Written by warning 209 with the running state. It is resumed and reset to init on OK in
    ''' VUOTO_PAUSE, EWID_WAITUSER or EWID_WAITUSER_INSERT_TIME when it is above init, and ESC in
    ''' VUOTO_PAUSE discards it.
    ''' </summary>
    Private intOldSts As STS  'usato per mettere in pausa (assoluta) la macchina (ad es vuoto)

    Private intStsValue As STSVALUE

    ''' <summary>
    ''' Callback for pressure unit-of-measure changes. CtlSetup registers it when the metric is EN
    ''' and the done state removes it. Only param2 = 0 is handled: the separator is repainted at the
    ''' same position the automaton uses, with param1 passed straight through.
    ''' </summary>
    Public Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Int32, ByVal param2 As Integer)
        Select Case code
            Case EVNT.UDMPRESSIONI
                'CAMBIATO UDM
                Select Case param2
                    Case 0
                        app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...", param1)

                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Creates every control of the page. For each one it sets the text, then type, position, size
    ''' and alignment through app_LayoutAndSetCtl. All controls go onto fMain hidden, so only the
    ''' phase handlers in wVacuum_Automa decide what shows. The LAYOUT state calls it once, after
    ''' init has cleared the form's controls.
    ''' </summary>
    Private Function CtlSetup() As Integer

        Dim i As Integer

        ' CTL.last - 1 is the highest control index (8 with the current enum); the add loop below
        ' covers the same range.
        app_InitCtls(CTL.last - 1)

        ' Titolo della pagina.
        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Procedura_vuoto)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, _
                            42, -1, -1, BTNHORMAP.last, CODCOLOR.black, _
                            -1, "", ContentAlignment.TopRight)

        ' Testo del messaggio
        i = CTL.LBLMSGVAL
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, _
                            90, -1, 40, BTNHORMAP.last, CODCOLOR.black, -1, "", ContentAlignment.TopRight)

        ' Testo per tempo
        i = CTL.TXTVAL
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TXT, 170, _
                            150, 90, -1, BTNHORMAP.last, CODCOLOR.black, 3, "", ContentAlignment.TopRight)
        ' TXTVAL is the only numeric entry field. The time request phase uses it for the vacuum
        ' time; later phases make it read-only and reuse it to show pressure.
        CType(gCtl.Ctl(i).ctl, clsEditMobile).Numeric = True

        ' Unità Di Misura Del valore editabile
        i = CTL.LBLVALUDM
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 263, _
                            158, -1, -1, BTNHORMAP.last, CODCOLOR.black, _
                            -1, "", ContentAlignment.TopRight)

        ' Descrizione Tempo.
        i = CTL.LBLTIMEDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.tempo)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 3, _
                            140, 110, -1, BTNHORMAP.last, CODCOLOR.black, _
                            -1, "", ContentAlignment.TopRight)

        ' Valore Tempo.
        i = CTL.LBLTIME
        gCtl.Ctl(i).Text = ""
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 167, _
                            140, -1, -1, BTNHORMAP.last, CODCOLOR.black, _
                            -1, "", ContentAlignment.TopRight)

        ' Udm tempo
        i = CTL.LBLTIMEUDM
        ' The "hh:mm" text is only the starting value. Phase handlers overwrite it with a seconds
        ' label or a pressure unit and move it next to TXTVAL.
        gCtl.Ctl(i).Text = "hh:mm"
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 264, _
                            148, -1, -1, BTNHORMAP.last, CODCOLOR.black, _
                            -1, "", ContentAlignment.TopRight)

        ' Tasto Esc.
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, _
                            -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.black, _
                            -1, "", ContentAlignment.TopRight)

        ' Tasto Ok.
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, _
                            -1, -1, -1, BTNHORMAP.OK, CODCOLOR.black, _
                            -1, "", ContentAlignment.TopRight)

        ' Personalizzazione.

        fMain.SuspendLayout()
        ' Layout is suspended while the controls are added so fMain does not lay out after each
        ' Add. Each control is hidden first, so nothing appears until a phase handler makes it
        ' visible.
        For i = CTL.LBLTITLE To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        ' Adds a 24×24 stretched picture at the top left only when gblnCoWoProcedurePDF is set. It
        ' goes straight into fMain.Controls and is not part of gCtl, so the automaton's visibility
        ' changes do not touch it.
        If gblnCoWoProcedurePDF Then
            Dim ctlPicLogo As New PictureBox()

            ctlPicLogo.Width = 24
            ctlPicLogo.Height = 24

            ctlPicLogo.Image = ce_GetBitmapFromFile(App.strPath & "logoIXTEVIO.bmp")

            ctlPicLogo.Left = 30
            ctlPicLogo.Top = 10

            ctlPicLogo.SizeMode = PictureBoxSizeMode.StretchImage
            ctlPicLogo.Visible = True

            fMain.Controls.Add(ctlPicLogo)

        End If

        fMain.ResumeLayout(False)
        ' In EN metric the page subscribes to pressure unit changes through OnEvent_AppLayout; the
        ' done state passes False with the same callback to remove it.
        If gidMetrica = GMETRICA.EN Then
            Dim typ As EVNT = EVNT.UDMPRESSIONI
            app_EventLayout(typ, AddressOf OnEvent_AppLayout, True)
        End If
        ' Setting the last painted value to -9999 makes the next automaton pass see a changed
        ' UDM_ref reading and repaint the separator with a real value; until then it shows "...".
        If gblnViewSeparator Then
            gsngPressureSeparatorPrec = -9999
            app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...", -1)
        End If

    End Function

#End Region

#Region "Variabili locali"
    ''' <summary>
    ''' Scratch values shared by the automaton's states: sng holds the latest reading or entry being
    ''' converted, and str holds the latest message text. States overwrite them freely, so they hold
    ''' nothing that must survive from one state to the next.
    ''' </summary>
    Private sng As Single
    Private sng1 As Single

    Private str As String

    Private int As Integer
    ''' <summary>
    ''' Default vacuum time, read from gauDat(0) when the time request phase starts and shown in
    ''' TXTVAL as the starting entry.
    ''' </summary>
    Private intTimeVuotoDefault As Integer

    ''' <summary>
    ''' Result of validating the vacuum time entry. It is reset to False on every OK before parsing,
    ''' so a failed parse always leads to the alarm below.
    ''' </summary>
    Private blnOkInput As Boolean = False


#End Region

    ''' <summary>
    ''' Single entry point for the page. INIT restarts at init, GOTOSTS jumps to state intParam,
    ''' KEYPC passes control index intParam as i, and IOMESSAGE passes message intParam with its
    ''' parameter intOption. The message is applied first, then the loop runs the current state. A
    ''' handler that sets blnInterno asks for one more pass in the same call, with the key cleared.
    ''' Key calls leave iomsg at -1.
    ''' </summary>
    Public Sub wVacuum_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        ' Last state seen by the loop. It survives between calls and is reset to -2 in done, so
        ' the first state after a restart differs from it.
        Static oldFase As Integer = -2

#Region "Variabili locali"
        Dim i As Integer = -1

        Dim intVal As Integer

        Dim ok As Single
        Dim oklp As Single
        Dim ok1 As Single
        Dim ok2 As Single

        Dim ok3 As Single
        Dim ok4 As Single

        Dim ok5 As Single
        Dim ok6 As Single

        Dim ok7 As Single
        Dim ok8 As Single

        Dim ok9 As Single
        Dim ok10 As Single

        Dim fs As Integer
        Dim sngTime As Single

        Dim phaseId As FSID

        Dim blnInterno As Boolean

        ' Page started by the done state. Whichever state leads to done computes it from gPagp,
        ' sometimes in an earlier pass of the same call; PAG.init is used when none did.
        Dim pagNext As PAG = PAG.init

#End Region

#Region "Variabili locali non necessariamente aggiornate ad ogni processamento"
        ' Ricezione dei messaggi (su automa o misure asincroni).
        Dim iomsg As IOMSG = CType(-1, IOMSG)
        ' -1 for par and err means no message parameter. On errors and warnings, err later holds
        ' the operator action bits and par the code.
        Dim par As Integer = -1
        Dim err As Integer = -1
        Dim strTmp As String = ""
#End Region

        ' These mode tests are separate Ifs, but intMode holds one value, so at most one of them
        ' applies per call.
        If intMode = AUTOMA.INIT Then
            ' Inizializzazione automa.
            intSts = STS.init
        End If

        If intMode = AUTOMA.GOTOSTS Then
            ' Vai alla fase indicata.
            intSts = CType(intParam, STS)
        End If

        ' Outside KEYPC calls i stays -1, so every "i > -1" test in the states below fails and no
        ' key action runs.
        If intMode = AUTOMA.KEYPC Then
            ' Pressione del tasto (0...n) da parte dell'utente.
            i = intParam
        End If

        If intMode = AUTOMA.IOMESSAGE Then
            ' Ricevuto messaggio da IO.
            iomsg = CType(intParam, IOMSG)
            par = intOption
            '-----------------------------------
        End If
        ' Phase start: par identifies the phase chosen by the backend. Each case sets the page
        ' sign, the state, the title and the visible controls. The loop below then runs the new
        ' state in the same call, with iomsg still FASE_START.
        If iomsg = IOMSG.FASE_START Then
            phaseId = CType(par, FSID)
            app_GetProcPhase_RemoteAssistance(phaseId)
            ' The progress bar is reset at each phase start; the next INTERVALTIME message sets it
            ' up again with the new duration.
            If gblnPrgBarView Then
                app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            End If
            io_DebugString("       *app wVacuum PHA: " & phaseId.ToString, False)
            ' The string read from the IO layer is shown in the debug label for the current phase.
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            Select Case phaseId

                Case FSID.VUOTO_CHECKOIL
                    app_PageSign("V01")

                    intSts = STS.CHECKOIL_PHASE
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    ' The title is the running procedure's name when gstrProcedureInProgress is
                    ' not empty, otherwise the default vacuum title; every phase case repeats this
                    ' choice.
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Controllo_olio)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                ' Change oil: DATVALUECHANGED values are now divided by 1000 and shown in LBLTIME
                ' next to the seconds label, with both buttons hidden; CHANGEOIL forwards any key
                ' as 1.
                Case FSID.VUOTO_CHANGE_OIL_INIT
                    app_PageSign("V02")

                    intSts = STS.CHANGEOIL
                    intStsValue = STSVALUE.DATA_CHANGE_OIL
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Cambio_olio)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Text = lng_Gets(IDS.Rimanente)
                    gCtl.Ctl(CTL.LBLTIME).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = lng_Gets(IDS.sec_DOT)

                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = True

                ' Unit cleaning: only title and message stay, and the time fields left by the
                ' change-oil phase are hidden.
                Case FSID.VUOTO_OILCLEARUNIT
                    app_PageSign("V03")

                    intSts = STS.CLEARUNIT
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pulizia_unita)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False


                Case FSID.VUOTO_DRAINOLDOIL
                    app_PageSign("V04")

                    intSts = STS.DRAINOLDOIL
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Scarico_olio_usato)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                ' The operator must decide here, so both buttons are shown; EWID_WAITUSER sends 1
                ' for OK or 2 for ESC to the backend.
                Case FSID.VUOTO_DRAINOLDOIL_ORSTOP
                    app_PageSign("V05")

                    intSts = STS.EWID_WAITUSER
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Scaricare_con_OK_e_ESC)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                Case FSID.VUOTO_CHECK_PRESSURE
                    ' Shares page sign V05 with the previous case; errors for this check are
                    ' handled in CHECKPRESSIONI_PHASE.
                    app_PageSign("V05")

                    intSts = STS.CHECKPRESSIONI_PHASE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If


                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Controllo_pressioni) & lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                ' Time request: puts the default into the editable TXTVAL with a minutes label and
                ' focuses it. OK in VACUUMTIMEINPUT_VALUE_WAITUSER validates the entry and sends
                ' it.
                Case FSID.VUOTO_TIME_REQUESTE
                    app_PageSign("V06")

                    ' gauDat(0).s is converted to a whole number: CType from Single to Int32
                    ' rounds to nearest, with halves going to the even number, so 29.6 gives 30
                    ' and 30.5 gives 30.
                    intTimeVuotoDefault = CType(gauDat(0).s, Int32)

                    intSts = STS.VACUUMTIMEINPUT_VALUE_WAITUSER
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Inserire_il_tempo_di_vuoto)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.TXTVAL).ctl.Text = CStr(intTimeVuotoDefault)
                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = lng_Gets(IDS.min)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True

                    gCtl.Ctl(CTL.TXTVAL).ctl.Focus()
                ' VUOTO_START shows only the time (LBLTIME, LBLTIMEDES). The pressure field and
                ' its unit labels are positioned and labelled but stay hidden.
                Case FSID.VUOTO_START
                    app_PageSign("V07")

                    intSts = STS.VUOTO_PHASE
                    intStsValue = STSVALUE.DATA_CHANGE_TIME
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If


                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Vuoto_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    ' TXTVAL is moved and locked against editing, and the unit labels are set 3
                    ' pixels lower so they line up with its text: Top 177 puts the labels at 180.
                    gCtl.Ctl(CTL.TXTVAL).ctl.Top = 177
                    CType(gCtl.Ctl(CTL.TXTVAL).ctl, clsEditMobile).NoEditabled = True

                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Left = 70
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Top = gCtl.Ctl(CTL.TXTVAL).ctl.Top + 3
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = lng_Gets(IDS.LP)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Top = gCtl.Ctl(CTL.TXTVAL).ctl.Top + 3
                    ' When the first Pressure_UDM output is above 0.1, EU metric uses the millibar
                    ' label, otherwise the configured pressure unit. EN always starts with the
                    ' positive-pressure unit, and DATVALUECHANGED may switch it later by sign.
                    io_GetData(TYPEDATA.VALUE, DAT.Pressure_UDM, ok, ok1)
                    If gidMetrica = GMETRICA.EU Then
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = CType(IIf(ok > 0.1, lng_Gets(IDS.mBar), app_GetsUdm(DIMENSION.PRESSIONE)), String)
                    Else
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                    End If
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Focus()

                ' Shows pressure instead of time: TXTVAL higher at 147 and relative formatting
                ' (DATA_CHANGE_TIME_LP), with the time labels hidden.
                Case FSID.VUOTO_START2
                    app_PageSign("V11")

                    intSts = STS.VUOTO_PHASE
                    intStsValue = STSVALUE.DATA_CHANGE_TIME_LP
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Vuoto_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.TXTVAL).ctl.Top = 147
                    CType(gCtl.Ctl(CTL.TXTVAL).ctl, clsEditMobile).NoEditabled = True

                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Top = gCtl.Ctl(CTL.TXTVAL).ctl.Top + 3
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Top = gCtl.Ctl(CTL.TXTVAL).ctl.Top + 3
                    io_GetData(TYPEDATA.VALUE, DAT.Pressure_UDM, oklp, ok3)

                    ' The absolute label is longer, so it gets width 120 at left 40 instead of
                    ' width 35 at left 70; the three IIf lines must use the same test or text and
                    ' size disagree.
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = CType(IIf(oklp > 0.1, lng_Gets(IDS.LP_assoluta), lng_Gets(IDS.LP)), String)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Width = CType(IIf(oklp > 0.1, 120, 35), Int32)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Left = CType(IIf(oklp > 0.1, 40, 70), Int32)
                    If gidMetrica = GMETRICA.EU Then
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = CType(IIf(oklp > 0.1, lng_Gets(IDS.mBar), app_GetsUdm(DIMENSION.PRESSIONE)), String)
                    Else
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                    End If
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False


                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Focus()

                ' Same layout as VUOTO_START2, and also page sign V11, but values are formatted as
                ' vacuum pressure (DATA_CHANGE_TIME_LP_VACUUM).
                Case FSID.VUOTO_START_VACUUM_WAIT
                    app_PageSign("V11")

                    intSts = STS.VUOTO_PHASE
                    intStsValue = STSVALUE.DATA_CHANGE_TIME_LP_VACUUM
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Vuoto_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.TXTVAL).ctl.Top = 147
                    CType(gCtl.Ctl(CTL.TXTVAL).ctl, clsEditMobile).NoEditabled = True

                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Top = gCtl.Ctl(CTL.TXTVAL).ctl.Top + 3
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Top = gCtl.Ctl(CTL.TXTVAL).ctl.Top + 3
                    io_GetData(TYPEDATA.VALUE, DAT.Pressure_UDM, ok2, ok4)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = CType(IIf(ok2 > 0.1, lng_Gets(IDS.LP_assoluta), lng_Gets(IDS.LP)), String)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Width = CType(IIf(ok2 > 0.1, 120, 35), Int32)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Left = CType(IIf(ok2 > 0.1, 40, 70), Int32)
                    If gidMetrica = GMETRICA.EU Then
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = CType(IIf(ok2 > 0.1, lng_Gets(IDS.mBar), app_GetsUdm(DIMENSION.PRESSIONE)), String)
                    Else
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                    End If
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Focus()

                ' Shows both time and pressure, with the pressure field lower at 177 so it sits
                ' under the time line.
                Case FSID.VUOTO_START_VACUUM
                    app_PageSign("V07")

                    intSts = STS.VUOTO_PHASE
                    intStsValue = STSVALUE.DATA_CHANGE_TIME_LP_VACUUM
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Vuoto_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True


                    gCtl.Ctl(CTL.TXTVAL).ctl.Top = 177
                    CType(gCtl.Ctl(CTL.TXTVAL).ctl, clsEditMobile).NoEditabled = True

                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Top = gCtl.Ctl(CTL.TXTVAL).ctl.Top + 3
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Top = gCtl.Ctl(CTL.TXTVAL).ctl.Top + 3
                    io_GetData(TYPEDATA.VALUE, DAT.Pressure_UDM, ok8, ok6)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = CType(IIf(ok8 > 0.1, lng_Gets(IDS.LP_assoluta), lng_Gets(IDS.LP)), String)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Width = CType(IIf(ok8 > 0.1, 120, 35), Int32)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Left = CType(IIf(ok8 > 0.1, 40, 70), Int32)
                    If gidMetrica = GMETRICA.EU Then
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = CType(IIf(ok8 > 0.1, lng_Gets(IDS.mBar), app_GetsUdm(DIMENSION.PRESSIONE)), String)
                    Else
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                    End If
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Focus()

                ' Pause from the backend: only the buttons, title and the continue-or-exit text
                ' remain; VUOTO_PAUSE forwards the choice.
                Case FSID.VUOTO_PAUSE
                    app_PageSign("V08")

                    intSts = STS.VUOTO_PAUSE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False


                ' The four leak-test starts share one layout and differ only in the message text;
                ' the global flag records that a leak test ran in this procedure.
                Case FSID.VUOTO_LEAK_START, FSID.VUOTO_LEAK_START1, FSID.VUOTO_LEAK_START2, FSID.VUOTO_LEAK_START3
                    app_PageSign("V09")

                    intSts = STS.LEAKTEST_PHASE
                    intStsValue = STSVALUE.DATA_CHANGE_TIME_LP_VACUUM
                    gblnExecLeakTest = True


                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    Select Case phaseId
                        Case FSID.VUOTO_LEAK_START
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Test_tenuta_in_corso)
                        Case FSID.VUOTO_LEAK_START1
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.First_Vacuum_Leak_Test_in_progress)
                        Case FSID.VUOTO_LEAK_START2
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Second_Vacuum_Leak_Test_in_progress)
                        Case FSID.VUOTO_LEAK_START3
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Third_Vacuum_Leak_Test_in_progress)
                    End Select

                    gCtl.Ctl(CTL.TXTVAL).ctl.Top = 177
                    CType(gCtl.Ctl(CTL.TXTVAL).ctl, clsEditMobile).NoEditabled = True

                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Top = gCtl.Ctl(CTL.TXTVAL).ctl.Top + 3
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Top = gCtl.Ctl(CTL.TXTVAL).ctl.Top + 3
                    io_GetData(TYPEDATA.VALUE, DAT.Pressure_UDM, ok5, ok7)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = CType(IIf(ok5 > 0.1, lng_Gets(IDS.LP_assoluta), lng_Gets(IDS.LP)), String)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Width = CType(IIf(ok5 > 0.1, 120, 35), Int32)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Left = CType(IIf(ok5 > 0.1, 40, 70), Int32)
                    If gidMetrica = GMETRICA.EU Then
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = CType(IIf(ok5 > 0.1, lng_Gets(IDS.mBar), app_GetsUdm(DIMENSION.PRESSIONE)), String)
                    Else
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                    End If
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Focus()


                ' After this case only the title is left visible: buttons, value fields, time
                ' labels and, after its text is set, the message label all end hidden.
                Case FSID.VUOTO_ABORT
                    app_PageSign("V10")

                    intSts = STS.VUOTO_ABORT
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Vuoto_cancellata_EXCLAMATION)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = False

                ' Change-oil request: sets the global request flag and moves straight to done,
                ' which in this same call leaves for the page computed from gPagp.
                Case FSID.VACUUM_CALL_CHANGEOIL

                    gblnRequestChangeOil = True

                    intSts = STS.done

                    pagNext = CType(app_GotoPag(gPagp), PAG)
                    ' The loop clears this flag at its top, but the move still happens because the
                    ' first pass runs the done state directly.
                    blnInterno = True

                ' Unknown phase: the state is left unchanged, the phase name is shown as the
                ' message, and the page sign is "?" plus the number padded to three characters
                ' with '?'; phase 7 gives "?7??", phase 42 gives "?42?".
                Case Else

                    str = "?" & CStr(CInt(phaseId)).PadRight(3, "?"c)

                    app_PageSign(str)
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vuoto)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = phaseId.ToString
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

            End Select
        End If
        ' Inizio azioni solo al comando.

        If iomsg = IOMSG.INTERVALTIME Then
            ' Tempo previsto per l'avvenimento in corso.

            gstrTTime = CType(par, String)
            fMain.lblDbg2.Text = gstrTTime

            ' par is the expected duration of the current step. It is kept as text for the debug
            ' label and used as the bar's maximum; ORARIO1SEC then feeds progress values.
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, par)

        End If
        ' Periodic tick: the progress bar and its debug text are updated only while the bar is
        ' shown, but the wireless check runs on every tick.
        If iomsg = IOMSG.ORARIO1SEC Then
            ' Orario di sistema (512 ms)

            If gblnPrgBarView Then
                fMain.lblDbg2.Text = CType(par, String) & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, par, 100)
            End If
            app_CheckWireless()

        End If
        ' Runs on every call, message or not. The separator is repainted only when the UDM_ref
        ' reading differs from the last painted one; -9999 forces a repaint after setup and after
        ' done.
        If gblnViewSeparator AndAlso
            gsngPressureSeparatorPrec <> gauAdc(ADCVAL.UDM_ref).s Then
            'solo separatore pressioni
            gsngPressureSeparatorPrec = gauAdc(ADCVAL.UDM_ref).s
            strTmp = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(ADCVAL.UDM_ref).s)
            app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, strTmp)
        End If
        ' A parameter of 2 or more, or -1, sets the abort flags. gblnAbortProc is set only when the
        ' user has not already aborted, so the final page can say who cancelled: user or program.
        If iomsg = IOMSG.PROCEDURECOMPLETE Then
            ' Fine procedura.

            ' Occupazione del parametro
            '   1 = macchina si è completata
            '   2 = macchina si è completata per aver premuto il tasto di ESC.
            '   -1 = macchina si è completata per un errore.
            If par >= 2 OrElse par = -1 Then
                gblnAbortProcId = par
                If gblnAbortUser = False Then
                    gblnAbortProc = True
                End If
            End If
            ' Every completion goes to LAYOUTFINALE. With par 0 or 1 the abort flags are left as
            ' they are, so the final result depends only on whether an abort was already recorded.
            intSts = STS.LAYOUTFINALE
        End If

        ' Errors and warnings both carry operator action bits in the upper half and a code in the
        ' lower half; after the split, par holds the code that the message and state handlers
        ' compare.
        If iomsg = IOMSG._ERROR Or iomsg = IOMSG._WARNING Then

            ' Errore/warning provenienti dall'automa. Occupazione del parametro: bit [31...16]=abilitazioni azioni
            ' operatore; bit [15...0]=codice errore.

            err = (par And &HFFFF0000)
            ' For example, par &H3000A gives err &H30000 and par 10, so ESC (bit &H20000) and OK
            ' (bit &H10000) both become visible; &H1000A shows only OK.
            par = par And &HFFFF

            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (err And &H20000) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (err And &H10000) <> 0
        End If

        ' The loop repeats only while a handler sets blnInterno. Each pass first handles the
        ' message for all states, then runs the current state.
        While True

            blnInterno = False

            ' Lets the form process pending events, including painting the changes just made,
            ' before each pass.
            Application.DoEvents()

            ' oldFase only follows the state; no action depends on it here.
            If CInt(intSts) <> oldFase Then
                oldFase = CInt(intSts)
            End If
            ' Messages handled here apply in every state and run before the state handler. A state
            ' chosen here is run in the same pass by the state Select below.
            Select Case iomsg  'IOMSG EVENTI ASINCRONI DAL BACKEND

                Case IOMSG._WARNING
                    '*******************************************************

                    If par = 209 Then  ''VACUUM PAUSE
                        ' Warning 209 pauses the page: it closes any open input box, shows the
                        ' pause info, saves the running state so OK in VUOTO_PAUSE can resume it,
                        ' and clears the user-abort flag.
                        str = lng_Gets(IDS.Pausa_Vuoto)
                        If gblnInputBoxView Then
                            app_InputBox(False, INPUTBOXTYP.ALFANUMERIC, "")
                        End If

                        app_MsgBox(True, MSGBOXTYP.INFO, str)

                        intOldSts = intSts
                        intSts = wVacuum.STS.VUOTO_PAUSE
                        gblnAbortUser = False

                    End If
                    ' Warnings 6, 7 and 11 replace whatever state is running with EWID_WAITUSER so
                    ' the operator's OK or ESC reaches the backend; intOldSts is not touched, so a
                    ' saved pause state is still resumed afterwards.
                    If par = 6 Then
                        'mostrare il messaggio warning VACUUM TEST
                        str = lng_Gets(IDS.Test_vuoto) & vbLf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)

                        app_MsgBox(True, MSGBOXTYP.INFO, str)

                        intSts = STS.EWID_WAITUSER
                    End If


                    If par = 7 Then
                        str = lng_Gets(IDS.Test_vuoto_completed) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)

                        app_MsgBox(True, MSGBOXTYP.INFO, str)

                        intSts = STS.EWID_WAITUSER
                    End If
                    If par = 16 Then
                        ''EWID_VACUUM_TEST_TIME_INSERT
                        Dim okTime As Single = 0
                        Dim intTime As Integer = 0
                        ' The current leak test time, read with id 113, prefills the numeric input
                        ' box; EWID_WAITUSER_INSERT_TIME validates the entry against 1..120.
                        io_GetData(TYPEDATA.VALUE, 113, okTime, intTime)
                        str = lng_Gets(IDS.Insert_Leak_Test_time) + vbLf + "(" + lng_Gets(IDS.minuti) + ")" + vbLf + lng_Gets(IDS.Premere_OK_per_continuare)
                        app_InputBox(True, INPUTBOXTYP.NUMERIC, str, 3)
                        txtMobInput.Text = okTime.ToString

                        intSts = STS.EWID_WAITUSER_INSERT_TIME
                    End If
                    If par = 11 Then
                        str = lng_Gets(IDS.Check_for_system_leaks) + vbLf _
                         + lng_Gets(IDS.Refers_to_user_manual_for_troubleshooting) + vbLf _
                         + lng_Gets(IDS.Check_if_vacuum_pump_works_properly) + vbLf _
                         + lng_Gets(IDS.Premere_OK_per_continuare)

                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.EWID_WAITUSER

                    End If

                    '***************************************************************************************
                Case IOMSG.DATVALUECHANGED
                    ' il valore del data slab della fase in corso è cambiato (vedi gVALUECHANGED_S e gVALUECHANGED_ID).

                    Select Case intStsValue

                        ' Oil value: divided by 1000 and rounded to a whole number, e.g. 2600
                        ' gives 2.6 and "3". CType rounds halves to even, so 2500 gives "2".
                        Case STSVALUE.DATA_CHANGE_OIL       'Valore Olio
                            sng = gauDat(0).s
                            sng = sng / 1000 ' volume olio
                            intVal = CType(sng, Int32)
                            strTmp = CStr(intVal)

                        ' Time plus pressure: strTmp gets the time from gauDat(0) as quotient and
                        ' remainder by 60, and TXTVAL gets the pressure from gauDat(1) directly.
                        Case STSVALUE.DATA_CHANGE_TIME_LP, STSVALUE.DATA_CHANGE_TIME_LP_VACUUM

                            sng = gauDat(0).s

                            ' For example, sng = 125 gives Floor(125/60) = 2 and 125 Mod 60 = 5,
                            ' padded to two digits, so "2:05"; 3599 gives "59:59".
                            intVal = Math.Floor(sng / 60)
                            strTmp = CStr(intVal) & ":" & CStr(String.Format("{0,0:d2}", CInt(Math.Floor(sng Mod 60))))

                            ' Without gblnSAE the display adds 1.01325 to the backend reading,
                            ' e.g. -0.9 becomes 0.11325; with gblnSAE the reading is shown as is.
                            If Not gblnSAE Then
                                'o assoluta o SAE che lo calcolo da solo
                                sng = gauDat(1).s + 1.01325
                            Else
                                sng = gauDat(1).s
                            End If

                            io_GetData(TYPEDATA.VALUE, DAT.Pressure_UDM, ok9, ok10)
                            ' EU absolute display shows sng × 1000 as a whole number, e.g. 0.11325
                            ' gives 113. A result below 1, such as 0.0004 giving 0, is shown as 1,
                            ' so zero or negative values do not appear.
                            If ok9 > 0.1 And gidMetrica = GMETRICA.EU Then
                                'conversione a millibar = mbar
                                Dim intMbar As Integer = CType(sng * 1000, Int32)
                                If intMbar < 1 Then intMbar = 1
                                gCtl.Ctl(CTL.TXTVAL).ctl.Text = intMbar.ToString
                            Else
                                ' Relative-pressure formatting for DATA_CHANGE_TIME_LP,
                                ' vacuum-pressure formatting for the vacuum and leak-test
                                ' variants.
                                If intStsValue = STSVALUE.DATA_CHANGE_TIME_LP Then
                                    gCtl.Ctl(CTL.TXTVAL).ctl.Text = app_ValVideo(DIMENSION.PRESSIONE, sng)
                                Else
                                    gCtl.Ctl(CTL.TXTVAL).ctl.Text = app_ValVideo(DIMENSION.PRESSIONE_VUOTO, sng)
                                End If
                            End If
                            ' In EN metric the unit label follows the sign of sng: negative while
                            ' labelled "psi" switches to the negative-pressure unit, and zero or
                            ' above while labelled "inHg" switches back. The test compares those
                            ' exact label texts, so other label texts are left alone.
                            If gidMetrica = GMETRICA.EN Then
                                If (sng < 0 And gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = "psi") Then
                                    'lo shift nel backend è fatto correttamente a meno di errore sonda: -0,007 porterebbe -0,25 inHg, valore oltre la risoluzione
                                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENNEG)
                                ElseIf (sng >= 0 And gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = "inHg") Then
                                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                                End If
                            End If

                        ' Time only: fills strTmp and leaves the pressure field as it is.
                        Case STSVALUE.DATA_CHANGE_TIME
                            sng = gauDat(0).s
                            intVal = Math.Floor(sng / 60)
                            strTmp = CStr(intVal) & ":" & CStr(String.Format("{0,0:d2}", CInt(Math.Floor(sng Mod 60))))

                    End Select
                    ' The formatted strTmp goes to LBLTIME only when the message option
                    ' (intOption) is 0. A failure here is written to the debug log and the call
                    ' goes on to the state handler.
                    Try
                        ' Set / display nuovo valore dato.

                        app_CheckWireless()
                        Select Case intOption

                            Case 0
                                gCtl.Ctl(CTL.LBLTIME).ctl.Text = strTmp

                        End Select
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wVacuum_Automa()](b)", False)
                    End Try


            End Select ' Select Case iomsg (messaggi async)................................

            ' Fine gestione messaggi provenienti da IO.
            '********************************************************************************************************

            Select Case intSts

                    '**************************************************************************************************
                Case STS.init

                    ' init clears the form's controls and asks for another pass, so LAYOUT builds
                    ' the page in this same call.
                    app_TogliControlli(fMain)
                    blnInterno = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT

                    ' Builds the page controls; gblnOnChangePag is then cleared before the first
                    ' state that shows content.
                    CtlSetup()
                    'aggiunto per eseguire il backup dello screen nel controllo PDF (in remoto o per l'utente)
                    gblnOnChangePag = False
                    blnInterno = True
                    ' A production-test run (gintProductionTest >= 0) first asks the operator
                    ' whether to run the test; otherwise the procedure starts in the next pass.
                    If gintProductionTest >= 0 Then
                        intSts = STS.STARTPRODTEST
                    Else
                        intSts = STS.STARTPROCEDURE
                    End If

                    '**************************************************************************************************
                    ' Richiesta start Produzione.
                Case STS.STARTPRODTEST

                    ' Both buttons are made visible because WAITUSERPRODTEST accepts only keys
                    ' whose control is visible.
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True


                    str = lng_Gets(IDS.Vacuum_test_prn) + vbLf _
                           + lng_Gets(IDS.Inizio_procedura) + vbLf _
                           + lng_Gets(IDS.Premere_OK_per_eseguire_il_test) + vbLf _
                           + lng_Gets(IDS.Premere_ESC_per_terminare)

                    app_MsgBox(True, MSGBOXTYP.INFO, str)


                    intSts = wVacuum.STS.WAITUSERPRODTEST

                Case STS.WAITUSERPRODTEST

                    ' A key counts only if its index is inside the control range and its control
                    ' is visible, so presses on hidden buttons are ignored.
                    If i > -1 And i < CTL.last Then

                        If gCtl.Ctl(i).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO)
                            End If
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            Select Case i

                                Case CTL.BTNESC
                                    'saltato test
                                    intSts = STS.done
                                    pagNext = CType(app_GotoPag(gPagp), PAG)

                                    blnInterno = True
                                    ' A skipped test is recorded as SKIPPED; done then leaves for
                                    ' the page from gPagp without starting the backend.
                                    gintProductionTestStatus = TEST_STATUS.SKIPPED

                                ' OK does not ask for another pass, so STARTPROCEDURE runs on the
                                ' next call of the automaton, whatever message or key triggers it.
                                Case CTL.BTNOK
                                    'di seguito setup
                                    intSts = STS.STARTPROCEDURE
                            End Select

                        End If
                    End If
                    '**************************************************************************************************
                    ' Richiesta start procedura

                Case STS.STARTPROCEDURE

                    ' Set pagina.
                    gblnExecLeakTest = False
                    ' Connessione ad automa (richiesta fase iniziale '0').
                    intSts = STS.RUNPROCEDURE

                    ' Starts the backend: a non-normal gblnModeVacuum is passed on. Otherwise a
                    ' pending request to vacuum before air purge is used once, by clearing its
                    ' flag, and starts the automatic air-purge mode; without it the default vacuum
                    ' procedure starts.
                    If gblnModeVacuum <> LAUCHTESTPAGEVACUUM.NORMAL Then
                        io_GoProcedure(IOPROC.VACUUM, gblnModeVacuum)
                    Else
                        If gblnRequestVacuumBeforeAirPurge Then
                            gblnRequestVacuumBeforeAirPurge = False
                            io_GoProcedure(IOPROC.VACUUM, LAUCHTESTPAGEVACUUM.AIRPURGE_AUTOMATIC)
                        Else
                            io_GoProcedure(IOPROC.VACUUM)
                        End If
                    End If

                    '**************************************************************************************************
                Case STS.RUNPROCEDURE

                    ' Waits for the backend to confirm the start. From WAITPHASE on, phase start
                    ' messages set the state.
                    If iomsg = IOMSG.PROCEDURESTART Then
                        ' Dopo la partenza dell'automa...
                        intSts = STS.WAITPHASE
                    End If

                ' Idle: nothing happens here until a FASE_START, a global warning or a completion
                ' message changes intSts.
                Case STS.WAITPHASE

                    ' Attendo richiesta di far partire fasi...

                Case STS.CHECKOIL_PHASE

                    Select Case iomsg

                        Case IOMSG._WARNING

                            ' Warning 8: the remaining oil time from Oil_timeLeft is divided by 60
                            ' and rounded, e.g. 190 gives 3.17 and "3", then shown with the hours
                            ' label. The operator's choice is forwarded through EWID_WAITUSER.
                            If par = 8 Then
                                ' errore sull'olio: deve sostituire olio
                                io_GetData(TYPEDATA.VALUE, DAT.Oil_timeLeft, sng, intVal)
                                intVal = CInt(sng / 60)

                                str = lng_Gets(IDS.Olio_fuori_limite) & vbLf & CStr(intVal) & " " + lng_Gets(IDS.ore) & vbLf & lng_Gets(IDS.Sostituire_QUESTION) & vbLf & lng_Gets(IDS.OK_to_change_ESC_to_ignore)
                                app_MsgBox(True, MSGBOXTYP.INFO, str)
                                blnInterno = True
                                intSts = STS.EWID_WAITUSER
                            End If

                    End Select
                Case STS.CHANGEOIL
                    ' Every key index reported in this state is sent to the backend as value 1.
                    If i > -1 Then
                        'comunica al backend la pressione del tasto Ok
                        io_SetValue(IOTODLL.AD_USER, 1)

                    End If

                Case STS.DRAINOLDOIL
                    Select Case iomsg

                        Case IOMSG._WARNING

                            ' Warning 9: the message includes the fixed amount 140 in its text,
                            ' and the operator confirms through EWID_WAITUSER.
                            If par = 9 Then
                                str = lng_Gets(IDS.Scarico_vecchio_olio) & vbLf & lng_Gets(IDS.Aggiungere) & " " & CStr(140) & " gr " & lng_Gets(IDS.di_olio)
                                app_MsgBox(True, MSGBOXTYP.INFO, str)
                                blnInterno = True
                                intSts = STS.EWID_WAITUSER
                            End If

                    End Select
                Case STS.CHECKPRESSIONI_PHASE

                    Select Case iomsg

                        Case IOMSG._ERROR

                            ' Error code 10, after the bit split above: the pressure in gauDat(0)
                            ' is shown in display units with a unit label chosen by metric. The
                            ' operator's answer goes through EWID_WAITUSER.
                            If par = 10 Then
                                ' pressione troppo alta
                                sng = gauDat(0).s
                                Dim udmPressure As String
                                If gidMetrica = GMETRICA.EN Then
                                    udmPressure = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                                Else
                                    udmPressure = app_GetsUdm(DIMENSION.PRESSIONE)
                                End If

                                str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & String.Format("{0:F2}", app_ValVideo(DIMENSION.PRESSIONE, sng)) & " " & udmPressure & vbLf & lng_Gets(IDS.Controllare_collegamenti_DOT)
                                app_MsgBox(True, MSGBOXTYP.ALARM, str)
                                intSts = STS.EWID_WAITUSER
                            End If

                    End Select
                Case STS.VACUUMTIMEINPUT_VALUE_WAITUSER
                    'il vuoto vuole che l'utente inserisca il tempo
                    If i > -1 Then

                        ' While a message box is open, a key only closes it and refocuses the
                        ' entry, and nothing is sent, so the operator must press again to act.
                        If gblnMsgBoxView Then
                            app_MsgBox(False, MSGBOXTYP.INFO)
                            gCtl.Ctl(CTL.TXTVAL).ctl.Focus()
                            Return ' Se abbiamo premuto un tasto con msgbox attivo aborto l'operazione.
                        End If

                        Select Case i
                            ' ESC sends 2 and waits for the backend's next phase without
                            ' validating the entry.
                            Case CTL.BTNESC

                                intSts = STS.WAITPHASE
                                'comunica al backend il premere il tasto ESC
                                io_SetValue(IOTODLL.AD_USER, 2)

                            Case CTL.BTNOK
                                ' Trailing spaces are removed and commas become dots before the
                                ' numeric check, so "12,5 " becomes "12.5".
                                str = gCtl.Ctl(CTL.TXTVAL).ctl.Text.TrimEnd(" "c)
                                str = str.Replace(","c, "."c)
                                blnOkInput = False
                                If str <> "" AndAlso app_IsNumericString(str) Then
                                    sng = CType(str, Single)
                                    ' Out-of-range entries are corrected rather than rejected: the
                                    ' field is set to the nearest limit and the call returns
                                    ' without sending, so the operator sees the value and presses
                                    ' OK again. For example, 3 becomes "5" and 200 becomes "180".
                                    If sng < 5 Then ''Range as suggested from backend
                                        gCtl.Ctl(CTL.TXTVAL).ctl.Text = CStr(CInt(5))
                                        Return
                                    ElseIf sng > 180 Then ''Range as suggested from backend
                                        gCtl.Ctl(CTL.TXTVAL).ctl.Text = CStr(CInt(180))
                                        Return
                                    End If

                                    ' From here sng is within 5..180. The value goes to the
                                    ' backend as AD_FLOATVALUE1 and is also kept in gsngTempoVuoto
                                    ' for other pages.
                                    If sng >= 0 Then
                                        blnOkInput = True
                                        If sng < 5 Then
                                            sng = 5
                                        End If
                                        io_SetValue(IOTODLL.AD_FLOATVALUE1, sng)

                                        gsngTempoVuoto = sng
                                    End If

                                End If

                                ' Empty or non-numeric text shows an alarm and keeps this state,
                                ' so the operator can type again.
                                If Not blnOkInput Then
                                    ' Valore non corretto.

                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Il_valore_non_e_corretto))

                                    Return
                                End If
                                ' The value is sent before the OK key (AD_FLOATVALUE1 first, then
                                ' AD_USER 1). CHECKLEAK then waits for warning 12, with both
                                ' buttons ready for the answer.
                                If blnOkInput Then
                                    'comunica al backend il premere il tasto Ok
                                    io_SetValue(IOTODLL.AD_USER, 1)

                                    intSts = STS.CHECKLEAK
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                                End If
                        End Select
                    End If
                    '''''''''''''''''
                Case STS.CHECKLEAK
                    Select Case iomsg
                        Case IOMSG._WARNING
                            ' Warning 12 asks whether to run the leak test. The state is set
                            ' before the box is shown, so the answer goes through EWID_WAITUSER.
                            If par = 12 Then
                                blnInterno = True
                                intSts = STS.EWID_WAITUSER
                                str = lng_Gets(IDS.Test_tenuta_QUESTION)
                                app_MsgBox(True, MSGBOXTYP.INFO, str, , True)
                            End If
                    End Select

                Case STS.VUOTO_PHASE
                    ' Key calls have iomsg -1, so this block only reacts to IO messages.
                    If iomsg > -1 Then
                        Select Case iomsg
                            Case IOMSG._WARNING

                                ' Warning 10 here mirrors error 10 in CHECKPRESSIONI_PHASE: the
                                ' same pressure message, then EWID_WAITUSER.
                                If par = 10 Then
                                    ' pressione troppo alta
                                    sng = gauDat(0).s
                                    Dim udmPressure As String
                                    If gidMetrica = GMETRICA.EN Then
                                        udmPressure = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                                    Else
                                        udmPressure = app_GetsUdm(DIMENSION.PRESSIONE)
                                    End If

                                    str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & String.Format("{0:F2}", app_ValVideo(DIMENSION.PRESSIONE, sng)) & " " & udmPressure & vbLf & lng_Gets(IDS.Controllare_collegamenti_DOT)

                                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                                    intSts = STS.EWID_WAITUSER
                                End If

                        End Select
                    End If

                ' Pause answer: ESC sends 2, discards the saved state and waits. OK sends 1, hides
                ' both buttons and resumes the state saved by warning 209 when it is above init,
                ' otherwise it waits for the next phase.
                Case STS.VUOTO_PAUSE

                    If i > -1 And i < CTL.last Then

                        If gCtl.Ctl(i).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO)
                            End If
                            Select Case i

                                Case CTL.BTNESC

                                    io_SetValue(IOTODLL.AD_USER, 2)
                                    intSts = STS.WAITPHASE
                                    intOldSts = STS.init

                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                    intSts = STS.WAITPHASE
                                    If intOldSts > 0 Then
                                        ' Fase successiva...       
                                        intSts = intOldSts
                                        intOldSts = STS.init
                                        gblnAbortUser = False
                                    End If
                            End Select
                        End If
                    End If

                Case STS.LEAKTEST_PHASE
                    ' During the leak test only ESC is handled as a key: it sends 2 and waits for
                    ' the next phase.
                    If i > -1 Then
                        Select Case i

                            Case CTL.BTNESC
                                'comunica al backend il premere il tasto ESC
                                io_SetValue(IOTODLL.AD_USER, 2)
                                intSts = STS.WAITPHASE

                        End Select
                    End If
                    If iomsg > -1 Then
                        Select Case iomsg

                            Case IOMSG._ERROR

                                ' Errors 13 and 17 only show a message and keep the leak test
                                ' state. Error 14 moves to EWID_WAITUSER for confirmation. Error
                                ' 15 closes any box, confirms with 1 and waits for the next phase.
                                If par = 13 Then
                                    str = lng_Gets(IDS.Check_for_system_leaks) + vbLf _
                                     + lng_Gets(IDS.Refers_to_user_manual_for_troubleshooting)

                                    app_MsgBox(True, MSGBOXTYP.ALARM, str)

                                    intSts = STS.LEAKTEST_PHASE

                                End If

                                If par = 17 Then
                                    str = lng_Gets(IDS.Vacuum_Leak_Test_OK) + vbLf + lng_Gets(IDS.System_can_be_filled)

                                    app_MsgBox(True, MSGBOXTYP.INFO, str)

                                    intSts = STS.LEAKTEST_PHASE

                                End If
                                If par = 14 Then
                                    str = lng_Gets(IDS.Vacuum_Leak_Test_Failed) + vbLf _
                                     + lng_Gets(IDS.Check_for_system_leaks) + vbLf _
                                     + lng_Gets(IDS.Refers_to_user_manual_for_troubleshooting) + vbLf _
                                     + lng_Gets(IDS.Premere_OK_per_continuare)

                                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                                    intSts = STS.EWID_WAITUSER

                                End If

                                'end leaktest
                                If par = 15 Then
                                    'il vuoto e il leaktest OK
                                    app_MsgBox(False, MSGBOXTYP.INFO)
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                    intSts = STS.WAITPHASE

                                End If

                        End Select
                    End If

                    '********  EWID  EWID  EWID  EWID  EWID  EWID  EWID  EWID
                    '******************************************************
                Case STS.EWID_WAITUSER

                    ' Same key checks as the production-test prompt. An open message box is closed
                    ' before the answer is sent.
                    If i > -1 And i < CTL.last Then

                        If gCtl.Ctl(i).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO)
                            End If
                            Select Case i

                                Case CTL.BTNOK
                                    'comunica al backend il premere il tasto Ok
                                    io_SetValue(IOTODLL.AD_USER, 1)

                                Case CTL.BTNESC
                                    'comunica al backend il premere il tasto ESC
                                    io_SetValue(IOTODLL.AD_USER, 2)

                            End Select

                            ' Any accepted key leaves for WAITPHASE, or for the state saved by a
                            ' pause when intOldSts is above init. A visible control that is
                            ' neither button sends nothing but still leaves this state.
                            intSts = STS.WAITPHASE

                            If intOldSts > 0 Then
                                ' Fase successiva...       
                                intSts = intOldSts
                                intOldSts = STS.init
                                gblnAbortUser = False

                            End If

                        End If
                    End If

                Case STS.EWID_WAITUSER_INSERT_TIME

                    If i > -1 And i < CTL.last Then

                        If gCtl.Ctl(i).ctl.Visible Then

                            Select Case i

                                Case CTL.BTNOK
                                    ' The leak test time is read from the shared input box. Valid
                                    ' range is 1..120: outside it the text becomes the limit and
                                    ' the call returns, so OK must be pressed again. For example,
                                    ' 0.5 becomes "1" and 150 becomes "120".
                                    strTmp = txtMobInput.Text
                                    If app_IsNumericString(strTmp) Then
                                        sngTime = CType(strTmp, Single)

                                        If sngTime < 1 Then
                                            txtMobInput.Text = "1"
                                            Return
                                        ElseIf sngTime > 120 Then
                                            txtMobInput.Text = "120"
                                            Return
                                        End If
                                        ' A valid time is set as fLeakTimeTest and saved in the
                                        ' values ini file with two decimals (30 gives "30.00").
                                        ' The input box is then closed and OK is sent.
                                        io_SetData(TYPEDATA.VALUE, DAT.fLeakTimeTest, sngTime, fs)
                                        io_IniWriteValueString("R1234YF_values.ini", , IOSETUPVAL.fTimeLeakTest_VDA.ToString, String.Format("{0:F2}", sngTime))
                                        app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)
                                        ' comunica al backend il premere il tasto Ok
                                        io_SetValue(IOTODLL.AD_USER, 1)
                                        intSts = STS.WAITPHASE
                                    Else
                                        ' Non-numeric text is replaced by the current value read
                                        ' with id 113; the box stays open and nothing is sent.
                                        io_GetData(TYPEDATA.VALUE, 113, sngTime, fs)
                                        txtMobInput.Text = sngTime.ToString
                                    End If
                                    ' After OK, a state saved by a pause is resumed in both
                                    ' branches above, as long as the call did not return earlier.
                                    If intOldSts > 0 Then
                                        ' Fase successiva...       
                                        intSts = intOldSts
                                        intOldSts = STS.init
                                        gblnAbortUser = False
                                    End If
                            End Select

                        End If
                    End If
                Case STS.LAYOUTFINALE
                    ' Abort path: a user abort counts as SKIPPED and a program abort as FAILED.
                    ' The page waits in WAITFINALE, any open input or message box is closed, and
                    ' the alarm names who cancelled.
                    If gblnAbortUser Or gblnAbortProc Then
                        ' Procedura annullata.

                        ' La procedura e' stata abortita o c'e' stato un errore grave sulla procedura.
                        If gblnAbortUser Then
                            gintProductionTestStatus = TEST_STATUS.SKIPPED
                        Else
                            gintProductionTestStatus = TEST_STATUS.FAILED
                        End If
                        intSts = STS.WAITFINALE

                        ' Il pulsante Ok e' visibile solo per gestire la procedura abortita o in errore e l'app e' connesso con backend e db
                        If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                            ' OK is offered only when a database selection flag is set, because
                            ' only then does the message ask whether to clear vehicle data, with
                            ' OK meaning yes.
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        Else
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        End If
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                        If gblnInputBoxView Then
                            ' Per sicurezza...
                            app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)
                        End If

                        If gblnMsgBoxView Then
                            ' Per sicurezza...
                            app_MsgBox(False, MSGBOXTYP.INFO)
                        End If
                        ' With a database selected and the other procedure flag off, the message
                        ' adds the question with Esc = No and Ok = Yes; otherwise it only says who
                        ' cancelled.
                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) And
                            Not gblnAsanetProcedure Then
                            ' Procedura annullata.
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf _
                                   & "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")" & vbLf _
                                   & lng_Gets(IDS.Cancellare_dati_veicolo) & "? " & vbLf _
                                   & lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & "; " & lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)
                        Else
                            ' Procedura annullata.
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf _
                                   & "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")"

                        End If
                        ' Visualizzazione dell'allarme.
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)

                    Else
                        ' Success path: the result comes from gauDat(0), so 1.0 gives True and 0
                        ' or a negative value gives False. The page leaves at once for the page
                        ' from gPagp.
                        gintProductionTestStatus = TEST_STATUS.PASSED
                        intSts = STS.done

                        sng = gauDat(0).s
                        gblnEsitoLeakTest = CBool(IIf(sng > 0, True, False))
                        blnInterno = True
                        pagNext = CType(app_GotoPag(gPagp), PAG)
                    End If

                Case STS.WAITFINALE

                    ' Condizioni d'uscita di questa pagina.
                    If i > -1 Then
                        ' Any key leaves the page. OK with a database selected clears both
                        ' selection flags before leaving, while ESC keeps them.
                        If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                            'dopo la pressione del tasto ok su db selezionato
                            Select Case i

                                Case CTL.BTNOK
                                    gblnDbAutoSelected = False
                                    gblnDbPersonalSelected = False
                            End Select
                        End If
                        blnInterno = True
                        intSts = STS.done

                        pagNext = CType(app_GotoPag(gPagp), PAG)
                    End If


                ' done undoes what CtlSetup registered and painted, hides the debug labels, closes
                ' any message box and progress bar, sets the backend to idle and starts the next
                ' page.
                Case STS.done
                    If blnInterno Then
                        io_DebugString("Aiuto: blnInterno settato!!", False)
                    End If
                    ' Removes the EN unit-change callback registered in CtlSetup, using the same
                    ' event type and handler.
                    If gidMetrica = GMETRICA.EN Then
                        Dim typ As EVNT = EVNT.UDMPRESSIONI
                        app_EventLayout(typ, AddressOf OnEvent_AppLayout, False)
                    End If
                    If gblnViewSeparator Then
                        ' -9999 makes the next page's separator check repaint, and this call
                        ' paints the placeholder in FONDO mode.
                        gsngPressureSeparatorPrec = -9999
                        app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDO, "...", -1)
                    End If
                    ' la gestione del popMessages pressopage e la lingua è gestita globalmente in GPageKeysPressed
                    blnInterno = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO)
                    End If


                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If

                    ' The backend is set to idle before app_StartPag, so the next page starts with
                    ' no vacuum procedure running.
                    io_GoProcedure(IOPROC.IDLE, 0)  ' segnala fine con solo warning

                    ' -1 matches no state, so later calls only handle messages until INIT or
                    ' GOTOSTS. oldFase goes back to its starting value as well.
                    intSts = CType(-1, STS)
                    oldFase = -2
                    ' Starts pagNext, computed by the state that led here; it is PAG.init when
                    ' none set it.
                    app_StartPag(CType(gPag, Integer), -1, pagNext)


            End Select

            ' Without a request for another pass the call ends here and the page waits for the
            ' next key or message.
            If blnInterno = False Then
                ' Esce dal while.
                Exit While
            End If

            ' Clears the key so an extra pass does not handle the same press twice. iomsg and par
            ' keep their values, so the message branches see the same message again on that pass.
            i = -1

        End While

    End Sub

End Module
