' Runs the flushing screen as a state machine in wFlush_Automa: it builds the controls, starts the
' flush procedure in the IO layer and then reacts to the messages that layer sends. Phase-start
' messages redraw the shared controls for each vacuum, leak-test, charge, recovery or oil-drain
' phase. Value-changed messages refresh the readings chosen by intStsValue. Error and warning
' messages open a message box and wait for OK or ESC, which go back as AD_USER 1 or 2. A
' completion message leads to the closing layout, then to idle and the next page; after that
' intSts is -1, so a new run needs AUTOMA.INIT.
Imports R1234YFapp.modApp
Imports R1234YFapp.modLingue
Imports R1234YFapp.modIo
Imports R1234YFapp.modAppLayout

Module wFlush
    ''' <summary>
    ''' Charged amount per cycle, indexed by intIdCaricato and written by the recovery
    ''' pressure-check phase outside pre-charge. Every slot starts at -9999 and is zeroed in
    ''' STS.LAYOUT. With four slots, the counter must be 0 to 3 whenever that phase writes here.
    ''' </summary>
    Public gsngRefrigeranteCaricatoFlush() As Single = New Single() {-9999, -9999, -9999, -9999}
    ''' <summary>
    ''' Current state of wFlush_Automa. It is set by AUTOMA.INIT or GOTOSTS, by the phase-start and
    ''' alarm handlers before the state loop, and by the loop itself. After STS.done it holds -1,
    ''' which matches no state, so the loop does nothing until the next INIT.
    ''' </summary>
    Private intSts As STS
    Private intNumVoci As Integer
    ''' <summary>
    ''' Gates the separator-pressure repaint. An OK answer switches it on when gblnViewSeparator is
    ''' set, and STS.done switches it off again.
    ''' </summary>
    Private blnViewSeparatorOn As Boolean = False
    ''' <summary>
    ''' Slot indexes into gCtl.Ctl for this page. BTNESC and BTNOK also serve as the key codes that
    ''' arrive in intParam with AUTOMA.KEYPC. last is the slot count, so the loops from 0 to
    ''' CTL.last - 1 cover all 14 slots.
    ''' </summary>
    Private Enum CTL As Integer
        LBLTITLE = 0
        LBLVAL = 1
        LBLVALDES = 2
        LBLVALUDM = 3
        TXTVAL = 4
        LBLTIMEDES = 5
        LBLTIME = 6
        LBLTIMEUDM = 7
        LBLMSGVAL = 8
        LBLVALLP = 9
        LBLDESLP = 10
        LBLUDMLP = 11
        BTNESC = 12
        BTNOK = 13
        last = 14
    End Enum
    ''' <summary>
    ''' init, LAYOUT and STARTPROCEDURE chain inside a single call. RUNPROCEDURE waits for the
    ''' procedure-start message, and WAITPHASE idles while phase messages drive the screen. The
    ''' *_WAITUSER states wait for a key. LAYOUTFINALE, WAITFINALE and done close the page.
    ''' </summary>
    Private Enum STS As Integer
        init
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        CHECKOIL_PHASE
        CHECKPRESSIONI_PHASE
        USEROPTION_WAITUSER
        EWID_WAITUSER
        EWID_WAITUSER_PAUSA
        VACUUMTIMEINPUT_VALUE_WAITUSER
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum
    ''' <summary>
    ''' Chooses how an IOMSG.DATVALUECHANGED message is read and shown: charged weight, a time, or a
    ''' time with low-side pressure. A phase-start handler sets it, and it holds until another phase
    ''' changes it.
    ''' </summary>
    Private Enum STSVALUE As Integer
        DATA_TIME
        DATA_TIME_LP
        DATA_TIME_LP_VACUUM
        DATA_CHANGE_GAS
        DATA_CHANGE_RECOVER_GAS_TIME
        DATA_CHANGE_RECOVER_GAS_TIME_LP
    End Enum
    ''' <summary>
    ''' Codes in the low 16 bits of _ERROR (ERR) and _WARNING (WARN, WAR) messages. They share one
    ''' range so that no code is handled twice; 1 (filter) and 65 (full tank) are matched as numbers.
    ''' </summary>
    Private Enum ERR As Integer
        LEAKTEST_FAILED_RECOVER_EMPTY_VOIDROOM = 2
        VACUUMLEAK_TEST_SUCCESS = 3
        VACUUMLEAK_TEST_FAIL = 4
        SOLENOID_VALVE = 5
        FLUSH_CLEAR_FILTER_FAILED = 6
        CHARGE_FAILED_SLOW = 7
        HIGH_PRESSURE_DURING_CHARGE = 8
        FILTER_MAXLIFEREACHED = 9
        DRAIN_OIL_FAILED = 10
        LeakTestHighPressurePhase_REAR_EVAPORATOR_PURGE = 11
        LEAKTEST_FAIL = 12
        LEAKTEST_VDA_FAILED = 13
        LEAKTEST_VDA_FAILED_GO_RECOVER = 14
        PREVACUUM_LEAKTEST_FAIL = 15
        PREVACUUM_LEAKTEST_FAIL1 = 16
        LEAKTEST_FAILED_RECOVER_EMPTY = 17
        IDENTIFIER_TOUCH_BOTTLE = 18
        AUTOMATIC_POPup = 19
        RECOVER_PRESSURE_TOO_LOW = 20
        OPERATION_ABORTED = 21
    End Enum
    ''' <summary>
    ''' Codes matched in warning messages, with one exception: HIGHPRESSURE is also matched against
    ''' an error message by STS.CHECKPRESSIONI_PHASE.
    ''' </summary>
    Private Enum WARN As Integer
        HIGHPRESSURE = 22
        PRESSIONE_SISTEMA_MOLTO_ALTA = 23
        UNVALIDCHARGEVALUE_DATA0 = 24
        DYE_MISSING = 25
        DRAINEDOILBOTTLE_LOW = 26
        CONNECT_SERVICE_HOSES_AND_VALVE = 27
        FILTER_CLOGGED_POSSIBLE_REPLACE_it = 28
        REPLACE_FILTER = 29
        IVD_LEAK_TEST_SERVICE_COND = 30
        IVD_LEAK_TEST_SERVICE_COND_LEAK_FOUND = 31
        IVD_LEAK_TEST_SERVICE_COND_IS_AUX_EVAPORATOR_PRESENT = 32
        IVD_LEAK_TEST_SERVICE_COND_AUXILIARY_EVAPORATOR = 33
        IVD_LEAK_TEST_SERVICE_COND_ISFAILED_GO_RECOVER = 34
        LEAKTEST_FAILED = 35
    End Enum
    ''' <summary>
    ''' The only code here is matched by STS.CHECKOIL_PHASE against a warning.
    ''' </summary>
    Private Enum WAR As Integer
        OIL_VACUUMPUMP = 36
    End Enum
    Private intStsValue As STSVALUE
    Private sng, sng1 As Single
    Private str As String
    Private strVal As String
    Private int As Integer
    ''' <summary>
    ''' Set only when the typed vacuum time parses as a number of zero or more.
    ''' </summary>
    Private blnOkInput As Boolean = False
    Private blnEditOn As Boolean = False
    Private intEditOn As Integer = -1
    ''' <summary>
    ''' Counts the completed charge cycles outside pre-charge. It is reset to 0 in STS.LAYOUT and at
    ''' every vacuum start. The recovery pressure check advances it, and the clear-filter recovery
    ''' takes one back. Phase texts show it either raw or plus one.
    ''' </summary>
    Private intIdCaricato As Integer = 0
    ''' <summary>
    ''' True from PRECARICA_START_REFRIGERANTE until the next CARICA_START_REFRIGERANTE;
    ''' FLUSH_START_HELP also clears it. While it is set, phase texts omit the cycle number, the
    ''' cycle counter does not move, and the first-charge leak result is not re-read.
    ''' </summary>
    Private blnFlushPreCharge As Boolean = False
    ''' <summary>
    ''' Default vacuum time shown in the edit field, taken from gauDat(0).s when the time request
    ''' phase starts.
    ''' </summary>
    Private intTimeVuotoDefault As Integer
    ''' <summary>
    ''' Font that LBLMSGVAL had before FLUSH_START_HELP swapped in fontLabel2.
    ''' FLUSH_START_CHECK_PRESSURE restores it, and so does STS.done while fontLabel2 is still set.
    ''' </summary>
    Private fontLabel As Font
    Private fontLabel2 As Font
    ''' <summary>
    ''' Filled by io_GetData through ADJ_FILTER for the filter message tied to code 1, in both
    ''' errors and warnings.
    ''' </summary>
    Private sngRefFiltered As Single
    ''' <summary>
    ''' Callback that CtlSetup registers for EVNT.UDMPRESSIONI under the EN metric; STS.done
    ''' unregisters it. Only param2 = 0 acts: it repaints the separator-pressure placeholder and
    ''' hands param1 on to app_PaintPressureSeparator.
    ''' </summary>
    Public Sub OnEvent_AppLayout(ByVal code As EVNT, _
                                 ByVal param1 As Integer, _
                                 ByVal param2 As Integer)
        Select Case code
            Case EVNT.UDMPRESSIONI
                Select Case param2
                    Case 0
                        Call app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...", param1)
                End Select
        End Select

    End Sub
    Private Structure DATICARICA
        Dim v As Single
        Dim sel As Boolean
    End Structure
    ''' <summary>
    ''' Fills gCtl with this page's controls, each with its starting text and layout, and adds all
    ''' of them to fMain hidden. Phase handlers later only change visibility, text and position, and
    ''' they read every slot, so each CTL slot needs a control from here.
    ''' </summary>
    Private Function CtlSetup() As Integer
        'setup all controls used 
        Const _DOY0 As Integer = 35
        Const _DOY1 As Integer = 205
        Dim _dy, _x, _y, yline As Integer
        Dim dy As Integer = (_DOY1 - _DOY0) \ 6
        Dim i, x As Integer
        'set valori di default
        x = 20
        _y = 120

        Call app_InitCtls(CTL.last - 1)
        intNumVoci = 5
        _dy = 0
        _x = 10
        _y = 120
        yline = 120
        If intNumVoci < 5 Then
            yline = 240
            _dy = 20
            If intNumVoci < 3 Then
                _x = 50
            End If
        End If

        'titolo
        i = CTL.LBLTITLE
        ' Default title. Each phase replaces it with gstrProcedureInProgress when that string is
        ' not empty.
        gCtl.Ctl(i).Text = lng_Gets(IDS.Flushing)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, _DOY0 + 7, -1, 45, BTNHORMAP.last)

        'capacita recupero
        i = CTL.LBLVAL
        gCtl.Ctl(i).Text = lng_Gets(IDS.punct_ELLIPSIS)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 167, 140, -1, -1, BTNHORMAP.last)

        i = CTL.LBLVALDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.Caricato)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 3, 140, 110, -1, BTNHORMAP.last)

        i = CTL.TXTVAL
        ' Starts empty and numeric-only. It takes the vacuum time, and the vacuum phases later
        ' make it read-only to show pressure.
        gCtl.Ctl(i).Text = ""
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TXT, 170, 150, 90, -1, BTNHORMAP.last, , 3)
        CType(gCtl.Ctl(i).ctl, clsEditMobile).Numeric = True

        i = CTL.LBLVALUDM
        ' Filled per phase: minutes for the vacuum time, the LP captions during vacuum, and the
        ' weight unit during charge and recovery.
        gCtl.Ctl(i).Text = ""
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 270, 158, , , BTNHORMAP.last)

        i = CTL.LBLTIMEDES
        gCtl.Ctl(i).Text = lng_Gets(IDS.tempo)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 3, 140, 110, -1, BTNHORMAP.last)

        i = CTL.LBLTIME
        gCtl.Ctl(i).Text = ""
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 167, 140, -1, -1, BTNHORMAP.last)

        i = CTL.LBLTIMEUDM
        gCtl.Ctl(i).Text = lng_Gets(IDS.hh_mm)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 264, 148, , , BTNHORMAP.last)

        i = CTL.LBLMSGVAL
        ' Main message area; each phase writes its description here.
        gCtl.Ctl(i).Text = ""
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 85, , 115, BTNHORMAP.last)

        i = CTL.LBLVALLP
        gCtl.Ctl(i).Text = lng_Gets(IDS.punct_ELLIPSIS)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.VAL, 140, 175, 91, -1, BTNHORMAP.last)

        i = CTL.LBLUDMLP
        ' Starts on the pressure unit. RECUPERO_VUOTO picks the unit by metric, and the value
        ' handler swaps it for EN when the sign changes.
        gCtl.Ctl(i).Text = app_GetsUdm(DIMENSION.PRESSIONE)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 270, 178, 35, , BTNHORMAP.last)

        i = CTL.LBLDESLP
        gCtl.Ctl(i).Text = lng_Gets(IDS.LP)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, 40, 175, 73, -1, BTNHORMAP.last)

        'esc
        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        'ok
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        Call app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        'layout
        Call fMain.SuspendLayout()
        For i = 0 To CTL.last - 1
            If Not IsNothing(gCtl.Ctl(i).ctl) Then
                fMain.Controls.Add(gCtl.Ctl(i).ctl)
                gCtl.Ctl(i).ctl.Visible = False
            End If
        Next
        ' The picture is added straight to fMain and is not in gCtl, so the visibility loops in
        ' the phase handlers never hide it.
        If gblnCoWoProcedurePDF Then
            Dim logo As New PictureBox
            logo.Width = 24
            logo.Height = 24
            logo.Image = ce_GetBitmapFromFile(App.strPath + "logoIXTEVIO.bmp")
            logo.Left = 30
            logo.Top = 10
            logo.SizeMode = PictureBoxSizeMode.StretchImage
            logo.Visible = True
            fMain.Controls.Add(logo)
        End If
        Call fMain.ResumeLayout(False)

        'pressure separtor view
        If gidMetrica = GMETRICA.EN Then
            Call app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, True)
        End If
    End Function
    ''' <summary>
    ''' Single entry point for this page. INIT resets the state, and GOTOSTS takes intParam as the
    ''' new state. KEYPC passes a key, which is a CTL index. IOMESSAGE passes an IO message in
    ''' intParam with its data in intOption. The message is handled first; the state loop then runs
    ''' once, and again while a state sets blnInterno.
    ''' </summary>
    Public Sub wFlush_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Last state written to the debug log, so a log line appears only when the state changes.
        ' STS.done resets it to -2, so the first state of the next run is logged.
        Static intStsOld As Integer = -2
        Dim blnInterno As Boolean
        Dim blnVisible As Boolean
        Dim i, intCtl As Integer
        Dim intPage As PAG = PAG.init
        Dim intKey As Integer = -1
        Dim intMsgIo As IOMSG = -1
        Dim idFase As FSID
        Dim intNewPage As Integer = -1
        Dim intMask As Integer
        ' Last page sign stored by a phase, kept between calls. The pause popup reads it to choose
        ' the charge, vacuum or recovery text.
        Static strSigla As String = ""
        If intMode = AUTOMA.INIT Then
            intSts = STS.init
        End If
        If intMode = AUTOMA.GOTOSTS Then
            intSts = intParam
        End If
        If intMode = AUTOMA.KEYPC Then
            intKey = intParam
        End If
        If intMode = AUTOMA.IOMESSAGE Then
            'se io non deve lavorare deve uscire subito
            If intSts = STS.init Or intSts = STS.WAITFINALE Then
                Trace.WriteLine("wFlush IO canc")
                Exit Sub
            Else
                ' For IO messages, intOption carries the data: a phase id, a time, an end code, or
                ' an alarm code packed with button flags.
                intMsgIo = intParam
                intNewPage = intOption
            End If
        End If


        io_DebugString("++wflush " & intSts.ToString & " - Mode: " & intMode.ToString)

        ' Debug readouts for separator, low-side and bottle pressure, refreshed on every call
        ' whatever the mode.
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999)


        If intMsgIo > -1 Then
            ' The once-per-second tick is left out of the log; every other message is logged.
            If intMsgIo <> IOMSG.ORARIO1SEC Then
                io_DebugString("     !app MSG: " & intMsgIo.ToString)
            End If
        End If


        ' A phase-start message carries the phase id in intOption. Each case below hides or shows
        ' the shared controls and sets their text. Some cases also set intSts or intStsValue,
        ' which decide how later keys and value messages are handled.
        If intMsgIo = IOMSG.FASE_START Then
            idFase = intNewPage
            Call app_GetProcPhase_RemoteAssistance(idFase)
            ' Before the new phase is drawn, the progress bar is closed, the IO layer's phase
            ' string is copied into gstrMsgFromDll, and the four debug labels are blanked.
            If gblnPrgBarView Then
                Call app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            End If

            io_DebugString("       *app PHA: " & idFase.ToString)

            Call io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll

            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)

            Select Case idFase
                ' First flush screen. It shows the preparation steps in a bold italic size-10 font
                ' and waits for OK in EWID_WAITUSER.
                Case FSID.FLUSH_START_HELP
                    strSigla = "F00"
                    Call app_PageSign(strSigla)
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next


                    ' The title is gstrProcedureInProgress when that string is set, otherwise the
                    ' flushing text. Every phase below repeats this choice.
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Prima_di_procedere_leggere_il_manuale_d_uso_del_flushing_attentamente) & vbLf & _
                        lng_Gets(IDS.Svuotare_la_bottiglia_di_scarico_olio) & vbLf & _
                        lng_Gets(IDS.Collegare_il_tubo_HP_ed_il_flushing_al_sistema_AC_e_il_tubo_LP_al_filtro_del_flushing) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_continuare)

                    ' The original font is saved before the swap so it can be put back later. The
                    ' new font belongs to this module and is disposed when the original is
                    ' restored.
                    fontLabel = gCtl.Ctl(CTL.LBLMSGVAL).ctl.Font
                    fontLabel2 = New Font(gstrFontUsed, 10, FontStyle.Bold Or FontStyle.Italic)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Font = fontLabel2

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    blnFlushPreCharge = False
                    intSts = STS.EWID_WAITUSER

                Case FSID.FLUSH_START_CHECK_PRESSURE
                    strSigla = "F01"
                    Call app_PageSign(strSigla)

                    ' Restores the font saved by FLUSH_START_HELP and disposes the bold one. This
                    ' relies on FLUSH_START_HELP having run earlier in the same procedure, because
                    ' that is where fontLabel2 is created.
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Font = fontLabel
                    fontLabel2.Dispose()

                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Controllo_pressione)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True


                ' Moves to CHECKOIL_PHASE so the state loop can catch the vacuum-pump oil warning.
                ' ESC stays available.
                Case FSID.VUOTO_CHECKOIL
                    'visua titolo
                    Call app_PageSign("V01")
                    intSts = STS.CHECKOIL_PHASE
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Controllo_olio)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True


                ' Moves to CHECKPRESSIONI_PHASE, where the state loop catches a high-pressure
                ' error. Both buttons are hidden.
                Case FSID.VUOTO_CHECK_PRESSURE
                    'visua titolo
                    Call app_PageSign("V05")
                    intSts = STS.CHECKPRESSIONI_PHASE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False


                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Controllo_pressioni_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True


                ' Asks for the vacuum time. The default from gauDat(0).s is stored as an Integer
                ' and padded to three characters, so 15 shows as "15 ".
                ' VACUUMTIMEINPUT_VALUE_WAITUSER handles the answer.
                Case FSID.VUOTO_TIME_REQUESTE
                    strSigla = "V06"
                    'visua titolo
                    Call app_PageSign(strSigla)

                    intTimeVuotoDefault = gauDat(0).s
                    intSts = STS.VACUUMTIMEINPUT_VALUE_WAITUSER

                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Tempo_di_vuoto) & vbLf & lng_Gets(IDS.Inserire_il_tempo_di_vuoto)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.TXTVAL).ctl.Text = CType(intTimeVuotoDefault, String).PadRight(3, " "c)
                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = lng_Gets(IDS.min)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True

                    gCtl.Ctl(CTL.TXTVAL).ctl.Focus()

                ' Vacuum with the elapsed time shown. TXTVAL is moved to top 177 and made
                ' read-only, so the value handler can write the pressure into it. In this phase
                ' TXTVAL and both unit labels stay hidden; only the time and its caption show.
                Case FSID.VUOTO_START
                    Dim sngLp, sngLp1 As Single
                    'visua titolo
                    Call app_PageSign("V07")
                    intSts = STS.WAITPHASE
                    intStsValue = STSVALUE.DATA_TIME_LP

                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False


                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Vuoto_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    ' These positions persist on the shared controls, so later phases find TXTVAL
                    ' and its labels where the last vacuum phase left them.
                    gCtl.Ctl(CTL.TXTVAL).ctl.Top = 177
                    CType(gCtl.Ctl(CTL.TXTVAL).ctl, clsEditMobile).NoEditabled = True
                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Left = 70
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Top = gCtl.Ctl(CTL.TXTVAL).ctl.Top + 3
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = lng_Gets(IDS.LP)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Top = gCtl.Ctl(CTL.TXTVAL).ctl.Top + 3

                    ' The live low-side reading picks the unit: under the EU metric, a reading
                    ' above 0.1 shows mBar, otherwise the normal pressure unit. The value handler
                    ' uses the same 0.1 test to pick the number format, so the two must match.
                    io_GetData(TYPEDATA.VALUE, IOTODLL.AD_LP, sngLp, sngLp1)
                    If gidMetrica = GMETRICA.EU Then
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = IIf(sngLp > 0.1, lng_Gets(IDS.mBar), app_GetsUdm(DIMENSION.PRESSIONE))
                    Else
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                    End If

                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Focus()

                    intIdCaricato = 0

                ' Like VUOTO_START, but it shows the pressure instead of the time. TXTVAL sits at
                ' top 147 and is visible, and the time labels are hidden.
                Case FSID.VUOTO_START2
                    Dim sngLp, sngLp1 As Single
                    'visua titolo
                    Call app_PageSign("V11")
                    intSts = STS.WAITPHASE
                    intStsValue = STSVALUE.DATA_TIME_LP

                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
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

                    io_GetData(TYPEDATA.VALUE, IOTODLL.AD_LP, sngLp, sngLp1)
                    ' Above 0.1 the caption becomes the absolute-LP text in a wider label moved
                    ' left (width 120 at left 40). Otherwise it is the short LP caption at width
                    ' 35, left 70.
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = IIf(sngLp > 0.1, lng_Gets(IDS.LP_assoluta), lng_Gets(IDS.LP))
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Width = IIf(sngLp > 0.1, 120, 35)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Left = IIf(sngLp > 0.1, 40, 70)

                    If gidMetrica = GMETRICA.EU Then
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = IIf(sngLp > 0.1, lng_Gets(IDS.mBar), app_GetsUdm(DIMENSION.PRESSIONE))
                    Else
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                    End If
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Focus()

                    intIdCaricato = 0

                ' Same layout as VUOTO_START2. intStsValue is DATA_TIME_LP_VACUUM, so a reading at
                ' or below the 0.1 threshold is shown in the vacuum-pressure format.
                Case FSID.VUOTO_START_VACUUM_WAIT
                    Dim sngLp, sngLp1 As Single
                    'visua titolo
                    Call app_PageSign("V11")
                    intSts = STS.WAITPHASE
                    intStsValue = STSVALUE.DATA_TIME_LP_VACUUM

                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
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

                    io_GetData(TYPEDATA.VALUE, IOTODLL.AD_LP, sngLp, sngLp1)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = IIf(sngLp > 0.1, lng_Gets(IDS.LP_assoluta), lng_Gets(IDS.LP))
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Width = IIf(sngLp > 0.1, 120, 35)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Left = IIf(sngLp > 0.1, 40, 70)

                    If gidMetrica = GMETRICA.EU Then
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = IIf(sngLp > 0.1, lng_Gets(IDS.mBar), app_GetsUdm(DIMENSION.PRESSIONE))
                    Else
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                    End If
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Focus()

                    intIdCaricato = 0

                ' Shows both the pressure, with TXTVAL at top 177, and the time. Values use the
                ' DATA_TIME_LP_VACUUM formatting.
                Case FSID.VUOTO_START_VACUUM
                    Dim sngLp, sngLp1 As Single
                    'visua titolo
                    Call app_PageSign("V07")
                    intSts = STS.WAITPHASE
                    intStsValue = STSVALUE.DATA_TIME_LP_VACUUM

                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False


                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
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


                    io_GetData(TYPEDATA.VALUE, IOTODLL.AD_LP, sngLp, sngLp1)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = IIf(sngLp > 0.1, lng_Gets(IDS.LP_assoluta), lng_Gets(IDS.LP))
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Width = IIf(sngLp > 0.1, 120, 35)
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Left = IIf(sngLp > 0.1, 40, 70)

                    If gidMetrica = GMETRICA.EU Then
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = IIf(sngLp > 0.1, lng_Gets(IDS.mBar), app_GetsUdm(DIMENSION.PRESSIONE))
                    Else
                        gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                    End If
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Focus()


                    intIdCaricato = 0

                ' The four leak-test phases share this layout and differ only in the message text.
                ' They set gblnExecLeakTest and show the elapsed time through DATA_TIME. Unlike
                ' most phases, this one does not hide all controls first, so only the controls
                ' named here change.
                Case FSID.VUOTO_LEAK_START, FSID.VUOTO_LEAK_START1, FSID.VUOTO_LEAK_START2, FSID.VUOTO_LEAK_START3
                    strSigla = "V09"
                    'visua titolo
                    Call app_PageSign(strSigla)

                    intSts = STS.WAITPHASE
                    intStsValue = STSVALUE.DATA_TIME


                    gblnExecLeakTest = True

                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False

                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True



                    Select Case idFase
                        Case FSID.VUOTO_LEAK_START
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Test_tenuta_in_corso)
                        Case FSID.VUOTO_LEAK_START1
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.First_Vacuum_Leak_Test_in_progress)
                        Case FSID.VUOTO_LEAK_START2
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Second_Vacuum_Leak_Test_in_progress)
                        Case FSID.VUOTO_LEAK_START3
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Third_Vacuum_Leak_Test_in_progress)
                    End Select
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True
                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Width = 35
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False

                ' The charge number shown is intIdCaricato + 1, the cycle about to run. After one
                ' completed cycle the text ends in 2.
                Case FSID.CARICA_AIRPURGE_START
                    strSigla = "C05"
                    'visua titolo
                    Call app_PageSign(strSigla)
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next


                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Carica_in_corso) & " " & CType(intIdCaricato + 1, String) & vbCrLf & _
                                                    lng_Gets(IDS.Spurgo_aria)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True


                ' Resets gsngRefrigeranteCaricato, then processes pending window messages so the
                ' new text is painted at once.
                Case FSID.CARICA_ISV_CONDITION
                    'visual titolo
                    Call app_PageSign("C06")

                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next


                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Conditioning_internal_tank_for_charge)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                    gsngRefrigeranteCaricato = 0
                    Call Application.DoEvents()

                Case FSID.CARICA_AFTRE_SLOW_CHARGE_RETRY
                    ' Writes the stored leak-test outcome back into gauDat(0).s as 1.0 or 0.0.
                    ' That is the slot the charge-start phases read the outcome from.
                    gauDat(0).s = IIf(gblnEsitoLeakTest = True, 1.0, 0.0)

                ' Shows the charged weight, which DATA_CHANGE_GAS value messages keep updating.
                ' Only on the first cycle outside pre-charge is gauDat(0).s read as the leak-test
                ' outcome, where a value above 0.0 means True. This phase then ends pre-charge
                ' mode.
                Case FSID.CARICA_START_REFRIGERANTE
                    strSigla = "C07"
                    'visua titolo
                    Call app_PageSign(strSigla)
                    intStsValue = STSVALUE.DATA_CHANGE_GAS
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next


                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Carica_in_corso) & " " & CType(intIdCaricato + 1, String) & vbCrLf & _
                                                    lng_Gets(IDS.HP_side)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                    ' Moves LBLVALUDM back to the weight column, level with LBLVAL, replacing any
                    ' position a vacuum phase left on it.
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Left = 270
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Top = gCtl.Ctl(CTL.LBLVAL).ctl.Top + 3
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.Caricato)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True

                    If intIdCaricato = 0 And blnFlushPreCharge = False Then
                        'leggere un valore di confronto (pre carica 0)
                        sng = gauDat(0).s
                        gblnEsitoLeakTest = IIf(sng > 0.0, True, False)
                    End If

                    blnFlushPreCharge = False


                ' Pre-charge. It always takes the leak-test outcome from gauDat(0).s and sets
                ' blnFlushPreCharge, which holds the cycle counter until the next
                ' CARICA_START_REFRIGERANTE. The weight fields are visible only when gblnSAE is
                ' set.
                Case FSID.PRECARICA_START_REFRIGERANTE
                    strSigla = "C07"
                    'visua titolo
                    Call app_PageSign(strSigla)
                    intStsValue = STSVALUE.DATA_CHANGE_GAS
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next


                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pre_Carica_Leak_Test)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Left = 270
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Top = gCtl.Ctl(CTL.LBLVAL).ctl.Top + 3
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.Caricato)
                    If gblnSAE = False Then
                        gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False
                        gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False
                        gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    Else
                        gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = True
                        gCtl.Ctl(CTL.LBLVAL).ctl.Visible = True
                        gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = True
                    End If
                    'leggere un valore di confronto (pre carica 0)
                    sng = gauDat(0).s
                    If sng > 0.0 Then
                        gblnEsitoLeakTest = True
                    Else
                        gblnEsitoLeakTest = False
                    End If
                    blnFlushPreCharge = True

                ' Shows the elapsed time through DATA_TIME; intSts is left as it was.
                Case FSID.CARICA_PRESSURE_CHECK
                    'visua titolo
                    Call app_PageSign("C11")

                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pre_Carica_Leak_Test)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True
                    gCtl.Ctl(CTL.TXTVAL).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    intStsValue = STSVALUE.DATA_TIME

                Case FSID.RECUPERO_CHKFILTER
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    strSigla = "R01"
                    'visua titolo
                    Call app_PageSign(strSigla)

                    intSts = STS.WAITPHASE

                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True


                    ' Outside pre-charge, the text ends in intIdCaricato, the number of cycles
                    ' completed so far.
                    If blnFlushPreCharge Then
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Test_filtri)
                    Else
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Test_filtri) & " " & CType(intIdCaricato, String)
                    End If
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                ' Same screen as RECUPERO_CHKFILTER.
                Case FSID.RECUPERO_CHKFILTER_FLUSH
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    strSigla = "R01"
                    'visua titolo
                    Call app_PageSign(strSigla)

                    intSts = STS.WAITPHASE

                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True


                    If blnFlushPreCharge Then
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Test_filtri)
                    Else
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Test_filtri) & " " & CType(intIdCaricato, String)
                    End If
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                ' Pressure check after recovery. Outside pre-charge, it records gauDat(0).s as
                ' this cycle's charged amount at slot intIdCaricato and then advances the counter.
                ' With the counter at 0, the value goes to slot 0, the counter becomes 1, and
                ' later recovery texts end in 1.
                Case FSID.RECUPERO_CHKPRESSURE, FSID.RECUPERO_CHKPRESSURE_CLEAR_FILTER
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    strSigla = "R02"
                    'visua titolo
                    Call app_PageSign(strSigla)

                    intSts = STS.WAITPHASE
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    ' The clear-filter variant shows the filter-cleaning text instead of a cycle
                    ' number, but it still stores a value and advances the counter further down.
                    If idFase = FSID.RECUPERO_CHKPRESSURE_CLEAR_FILTER Then
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pulizia) & " " & lng_Gets(IDS.Filtro)
                    Else
                        If blnFlushPreCharge Then
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Verifica_Pressioni_in_corso)
                        Else
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Verifica_Pressioni_in_corso) & " " & CType(intIdCaricato + 1, String)
                        End If
                    End If
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    ' intIdCaricato must be 0 to 3 here, the index range of
                    ' gsngRefrigeranteCaricatoFlush.
                    If blnFlushPreCharge = False Then
                        gsngRefrigeranteCaricatoFlush(intIdCaricato) = gauDat(0).s
                        intIdCaricato += 1
                    End If


                ' Self-cleaning after recovery; the clear-filter variant shows the filter-cleaning
                ' text. No readings are shown, and intStsValue is left as it was.
                Case FSID.RECUPERO_CLEARING, FSID.RECUPERO_CLEARING_CLEAR_FILTER
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    strSigla = "R03"
                    'visua titolo
                    Call app_PageSign(strSigla)

                    'controllo recupero da 2 filtri
                    intSts = STS.WAITPHASE
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    If idFase = FSID.RECUPERO_CLEARING Then
                        If blnFlushPreCharge Then
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Autopulizia)
                        Else
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Autopulizia) & " " & CType(intIdCaricato, String)
                        End If
                    Else
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pulizia) & " " & lng_Gets(IDS.Filtro)
                    End If
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                ' Recovery. The readings are hidden, but intStsValue becomes DATA_CHANGE_GAS, so
                ' value messages still update LBLVAL and gsngRefrigeranteCaricato. In the normal
                ' variant, gauDat(4).a receives the current cycle count.
                Case FSID.RECUPERO, FSID.RECUPERO_CLEAR_FILTER
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    strSigla = "R04"
                    'visua titolo
                    Call app_PageSign(strSigla)
                    intStsValue = STSVALUE.DATA_CHANGE_GAS

                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    If idFase = FSID.RECUPERO Then
                        If blnFlushPreCharge Then
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Recupero_in_corso)
                        Else
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Recupero_in_corso) & " " & CType(intIdCaricato, String)
                        End If

                        gauDat(4).a = intIdCaricato

                    Else
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pulizia) & " " & lng_Gets(IDS.Filtro)
                        ' Outside pre-charge, the clear-filter recovery takes one back from the
                        ' count. The pressure-check phase advances the count for its clear-filter
                        ' variant too when not in pre-charge, so a filter-cleaning pass is not
                        ' counted as a charge cycle.
                        If blnFlushPreCharge = False Then
                            ' Example: with the counter at 1, the clear-filter pressure check
                            ' writes slot 1 and moves the counter to 2. This line brings it back
                            ' to 1, so the next real check overwrites slot 1.
                            intIdCaricato -= 1
                        End If
                    End If

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Text = app_GetsUdm(DIMENSION.PESOK)
                    gCtl.Ctl(CTL.LBLVAL).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.recuperato)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                ' Recovery under vacuum. It shows the elapsed time, and
                ' DATA_CHANGE_RECOVER_GAS_TIME_LP writes the low-side pressure into LBLVALLP,
                ' whose labels stay hidden in this phase.
                Case FSID.RECUPERO_VUOTO, FSID.RECUPERO_VUOTO_CLEAR_FILTER
                    'in incremento
                    strSigla = "R05"
                    'visua titolo
                    Call app_PageSign(strSigla)
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    intStsValue = STSVALUE.DATA_CHANGE_RECOVER_GAS_TIME_LP

                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    If idFase = FSID.RECUPERO_VUOTO Then
                        If blnFlushPreCharge Then
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Recupero_in_corso)
                        Else
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Recupero_in_corso) & " " & CType(intIdCaricato, String)
                        End If
                    Else
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pulizia) & " " & lng_Gets(IDS.Filtro)
                    End If
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True
                    ' The EN metric starts on the positive-pressure unit, and the value handler
                    ' swaps it when the reading changes sign.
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

                ' Final clearing; the clear-filter variant shows the filter-cleaning text.
                ' intStsValue is DATA_CHANGE_GAS while the weight fields stay hidden.
                Case FSID.RECUPERO_FINAL_CLEARING, FSID.RECUPERO_FINAL_CLEARING_CLEAR_FILTER
                    'controllo recupero da 2 filtri
                    strSigla = "R06"
                    'visua titolo
                    Call app_PageSign(strSigla)
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    intStsValue = STSVALUE.DATA_CHANGE_GAS

                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    If idFase = FSID.RECUPERO_FINAL_CLEARING Then
                        If blnFlushPreCharge Then
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pulizia)
                        Else
                            gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pulizia) & " " & CType(intIdCaricato, String)
                        End If
                    Else
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pulizia) & " " & lng_Gets(IDS.Filtro)
                    End If
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Text = lng_Gets(IDS.recuperato)
                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False


                ' Pressure-rise test. Only the elapsed time is shown, taken from gauDat(1).s
                ' through DATA_CHANGE_RECOVER_GAS_TIME.
                Case FSID.RECUPERO_VDA_TEST
                    'in incremento
                    'visua titolo
                    Call app_PageSign("R07")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    intStsValue = STSVALUE.DATA_CHANGE_RECOVER_GAS_TIME

                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    If blnFlushPreCharge Then
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pressure_rise_test_in_progress)
                    Else
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pressure_rise_test_in_progress) & " " & CType(intIdCaricato, String)
                    End If
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLVALDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLVALUDM).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True


                ' Oil drain. The progress bar is opened when gblnPrgBarView is set, and
                ' INTERVALTIME and ORARIO1SEC messages then move it forward.
                Case FSID.DRAIN_OIL, FSID.DRAIN_OIL_CHKBOTT
                    strSigla = "D01"
                    'visua titolo
                    Call app_PageSign(strSigla)

                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    If gblnPrgBarView Then
                        Call app_ProgressBar(True, PROGRESSTYP.SETUP, 0, 100)
                    End If


                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Flushing)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress
                    End If
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Scarico_olio_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                ' Leaves for gPagp with gblnRequestChangeOil set; the state loop then runs
                ' STS.done in this same call. On the next flush start, STS.STARTPROCEDURE passes 1
                ' to io_GoProcedure and clears the flag.
                Case FSID.VACUUM_CALL_CHANGEOIL
                    gblnRequestChangeOil = True
                    intSts = STS.done
                    intPage = app_GotoPag(gPagp)
                    blnInterno = True

                Case Else
                    ' Unknown phase. The page sign is "?" plus the phase number padded with "?" to
                    ' three characters, so phase 7 gives "?7??". The title shows the enum name.
                    str = "?" & CStr(CInt(idFase)).PadRight(3, "?"c)
                    Call app_PageSign(str)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = idFase.ToString
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
            End Select
        End If

        ' Sets the total for the progress bar; ORARIO1SEC then reports the elapsed count. With a
        ' total of 300 and a tick of 120, the debug label reads "120/300".
        If intMsgIo = IOMSG.INTERVALTIME Then
            gstrTTime = CType(intNewPage, String)
            fMain.lblDbg2.Text = gstrTTime
            Call app_ProgressBar(True, PROGRESSTYP.SETUP, 0, intNewPage)
        End If
        If intMsgIo = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = CType(intNewPage, String) & "/" & gstrTTime
                Call app_ProgressBar(True, PROGRESSTYP.VALUE, intNewPage, 100)
            End If
        End If
        'view pressure separator 
        If gblnViewSeparator Then
            ' Repaints only when gauAdc(5).s differs from the last painted value. The -9999
            ' written whenever the display is switched on forces the first paint.
            If blnViewSeparatorOn Then
                If gsngPressureSeparatorPrec <> gauAdc(5).s Then
                    gsngPressureSeparatorPrec = gauAdc(5).s
                    strVal = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(5).s)
                    Call app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, strVal)
                End If
            End If
        End If

        ' What is read from gauDat, and which control shows it, depends on the intStsValue set by
        ' the last phase. Each display write sits in a Try block that only logs a failure.
        If intMsgIo = IOMSG.DATVALUECHANGED Then
            Select Case intStsValue
                Case STSVALUE.DATA_CHANGE_GAS
                    ' Also stores the weight in gsngRefrigeranteCaricato, so the shared global
                    ' follows the reading, not just the screen.
                    gsngRefrigeranteCaricato = gauDat(0).s
                    strVal = app_ValVideo(DIMENSION.PESOK05, gsngRefrigeranteCaricato)
                    Try
                        gCtl.Ctl(CTL.LBLVAL).ctl.Text = strVal
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wFlush_Automa()]")
                    End Try

                Case STSVALUE.DATA_CHANGE_RECOVER_GAS_TIME
                    ' gauDat(1).s is split by 60 into a whole quotient and a two-digit remainder.
                    ' 125 shows as "2:05", and 59.7 shows as "0:59".
                    sng = gauDat(1).s
                    i = Math.Floor(sng / 60)
                    strVal = CType(i, String) & ":" & String.Format("{0,0:d2}", CType(Math.Floor(sng Mod 60), Int32))
                    Try
                        gCtl.Ctl(CTL.LBLTIME).ctl.Text = strVal
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wFlush_Automa()](b)")
                    End Try

                ' Same time display as DATA_CHANGE_RECOVER_GAS_TIME, plus gauDat(2).s written as
                ' the low-side pressure into LBLVALLP.
                Case STSVALUE.DATA_CHANGE_RECOVER_GAS_TIME_LP
                    sng = gauDat(1).s
                    i = Math.Floor(sng / 60)
                    strVal = CType(i, String) & ":" & String.Format("{0,0:d2}", CType(Math.Floor(sng Mod 60), Int32))
                    sng = gauDat(2).s
                    gCtl.Ctl(CTL.LBLVALLP).ctl.Text = app_ValVideo(DIMENSION.PRESSIONE, sng)
                    ' For EN, the unit follows the sign: a negative reading turns "psi" into the
                    ' negative-pressure unit, and a reading of zero or more turns "inHg" back. The
                    ' label changes only when its current text is exactly one of those two.
                    If gidMetrica = GMETRICA.EN Then
                        If sng < 0 And gCtl.Ctl(CTL.LBLUDMLP).ctl.Text = "psi" Then
                            gCtl.Ctl(CTL.LBLUDMLP).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENNEG)
                        ElseIf sng >= 0 And gCtl.Ctl(CTL.LBLUDMLP).ctl.Text = "inHg" Then
                            gCtl.Ctl(CTL.LBLUDMLP).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                        End If
                    End If
                    Try
                        gCtl.Ctl(CTL.LBLTIME).ctl.Text = strVal
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wFlush_Automa()](b)")
                    End Try

                Case STSVALUE.DATA_TIME
                    ' Elapsed time comes from gauDat(0).s here, split by 60 as in the recovery
                    ' handlers.
                    sng = gauDat(0).s
                    i = Math.Floor(sng / 60)
                    strVal = CType(i, String) & ":" & String.Format("{0,0:d2}", CType(Math.Floor(sng Mod 60), Int32))
                    Try
                        ' The time is written only when intOption is 0; any other value leaves
                        ' LBLTIME as it is.
                        Select Case intOption
                            Case 0
                                gCtl.Ctl(CTL.LBLTIME).ctl.Text = strVal
                        End Select
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wFlush_Automa()](b)")
                    End Try


                ' Both vacuum displays share this handler. They differ only when the live LP
                ' reading is not above 0.1 or the metric is not EU, where each uses its own
                ' pressure format.
                Case STSVALUE.DATA_TIME_LP, STSVALUE.DATA_TIME_LP_VACUUM
                    Dim sngLp, sngLp1 As Single
                    sng = gauDat(0).s
                    i = Math.Floor(sng / 60)
                    strVal = CType(i, String) & ":" & String.Format("{0,0:d2}", CType(Math.Floor(sng Mod 60), Int32))
                    ' Without gblnSAE, 1.01325 is added to gauDat(1).s before display; with
                    ' gblnSAE, the value is used as sent.
                    If gblnSAE = False Then
                        sng = gauDat(1).s + 1.01325
                    Else
                        sng = gauDat(1).s
                    End If
                    Call io_GetData(TYPEDATA.VALUE, IOTODLL.AD_LP, sngLp, sngLp1)
                    ' With the EU metric and a live LP reading above 0.1, the value is shown as a
                    ' whole number of thousandths, never below 1. 0.25 shows as "250", while
                    ' 0.0004 rounds to 0 and is raised to "1".
                    If sngLp > 0.1 And gidMetrica = GMETRICA.EU Then
                        Dim ss As String
                        ss = CType(CInt(sng * 1000I), String)
                        If ss < 1 Then ss = CType(1, String)
                        gCtl.Ctl(CTL.TXTVAL).ctl.Text = ss
                    ElseIf intStsValue = STSVALUE.DATA_TIME_LP Then
                        gCtl.Ctl(CTL.TXTVAL).ctl.Text = app_ValVideo(DIMENSION.PRESSIONE, sng)
                    Else
                        gCtl.Ctl(CTL.TXTVAL).ctl.Text = app_ValVideo(DIMENSION.PRESSIONE_VUOTO, sng)
                    End If

                    ' Same sign rule as the recovery LP label, applied here to LBLTIMEUDM.
                    If gidMetrica = GMETRICA.EN Then
                        If sng < 0 And gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = "psi" Then
                            gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENNEG)
                        ElseIf sng >= 0 And gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = "inHg" Then
                            gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Text = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                        End If
                    End If

                    Try
                        ' As with DATA_TIME, the time is written only when intOption is 0.
                        Select Case intOption
                            Case 0
                                gCtl.Ctl(CTL.LBLTIME).ctl.Text = strVal
                        End Select
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wFlush_Automa()](b)")
                    End Try

            End Select

        End If

        If intMsgIo = IOMSG.PROCEDURECOMPLETE Then
            ' intOption carries the end code. A code below 2 leaves the abort flags alone. A code
            ' of 2 or more is stored in gblnAbortProcId and, unless the user already aborted,
            ' marks a program abort. Either way, the closing layout runs in this same call.
            If intNewPage >= 2 Then
                gblnAbortProcId = intNewPage
                If gblnAbortUser = False Then
                    gblnAbortProc = True
                End If
            End If


            intSts = STS.LAYOUTFINALE

            ' Copies gauDat slots 0 and 1 into gsngTempoVuoto and gsngOlioRecuperato.
            ' gblnOilDrainSucceded is True only when slot 2 is above 0.0.
            gsngTempoVuoto = gauDat(0).s
            gsngOlioRecuperato = gauDat(1).s
            sng = gauDat(2).s
            gblnOilDrainSucceded = IIf(sng > 0.0, True, False)

        End If

        'se warning o errore:
        If intMsgIo = IOMSG._ERROR Or intMsgIo = IOMSG._WARNING Then
            ' intOption packs two parts: the low 16 bits hold the code matched below and in the
            ' state loop, and bits 16 and 17 choose whether OK and ESC are visible. &H30019 gives
            ' code 25 with both buttons shown; &H10019 gives the same code with only OK.
            intMask = intNewPage And &HFFFF0000
            intNewPage = intNewPage And &HFFFF
            'inserire una qualsiasi opzione
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (intMask And &H20000) <> 0

            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (intMask And &H10000) <> 0

        End If

        ' Codes not listed here show no message. The phase-specific cases, high pressure while
        ' checking pressures and vacuum-pump oil, are matched by the state loop instead.
        Select Case intMsgIo
            Case IOMSG._ERROR
                Select Case intNewPage

                    Case 1
                        ' Filter change required. The filtered quantity comes from io_GetData
                        ' through ADJ_FILTER, and the box type is the number 2 cast to MSGBOXTYP,
                        ' where the warning with the same code uses 1.
                        io_GetData(TYPEDATA.USERDEFINITED, IOTODLL.ADJ_FILTER, sngRefFiltered, i)
                        i = 2
                        str = app_ValVideo(DIMENSION.PESOK, sngRefFiltered) & " " & app_GetsUdm(DIMENSION.PESOK) & _
                                    " " & lng_Gets(IDS.Filtrato) & vbLf & _
                                    lng_Gets(IDS.Cambio_filtro_necessario)
                        Call app_MsgBox(True, CType(i, MSGBOXTYP), str)

                        intSts = STS.EWID_WAITUSER
                    ' Most errors follow one pattern: build the text, open the message box and
                    ' wait in EWID_WAITUSER for OK or ESC. This code and the next go back to
                    ' WAITPHASE instead, where keys are not acted on.
                    Case ERR.LEAKTEST_FAILED_RECOVER_EMPTY_VOIDROOM
                        str = lng_Gets(IDS.Check_for_system_leaks) & vbLf & _
                            lng_Gets(IDS.Refers_to_user_manual_for_troubleshooting)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.WAITPHASE
                    Case ERR.VACUUMLEAK_TEST_SUCCESS
                        str = lng_Gets(IDS.Vacuum_Leak_Test_OK) & vbLf & _
                            lng_Gets(IDS.System_can_be_filled)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.WAITPHASE
                    Case ERR.VACUUMLEAK_TEST_FAIL
                        str = lng_Gets(IDS.Vacuum_Leak_Test_Failed) & vbLf & _
                            lng_Gets(IDS.Check_for_system_leaks) & vbLf & _
                            lng_Gets(IDS.Refers_to_user_manual_for_troubleshooting) & vbLf & _
                            lng_Gets(IDS.Premere_OK_per_continuare)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.EWID_WAITUSER
                    Case ERR.SOLENOID_VALVE
                        ' Answers for the user: closes any message box, sends AD_USER 1 at once
                        ' and goes back to waiting for phases.
                        Call app_MsgBox(False, MSGBOXTYP.INFO)
                        Call io_SetValue(IOTODLL.AD_USER, 1)
                        intSts = STS.WAITPHASE

                    Case ERR.FLUSH_CLEAR_FILTER_FAILED
                        str = lng_Gets(IDS.Errore_pulizia_aria)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        ' For the unit configuration tested here, the alarm text is appended to
                        ' gstrMsgAlarm with a "#" after it. gstrDateAlarm is then stamped as
                        ' year/month/day and hour:minute, each part followed by ";". A text
                        ' already present is not added again, and the stamp is left unchanged.
                        If gUnitConfiguration = UNITCONFIGRATION.PSA Then
                            'aggiunge l'errore alle note del veicolo
                            If gstrMsgAlarm.IndexOf(lng_Gets(IDS.Errore_pulizia_aria)) < 0 Then
                                gstrMsgAlarm = gstrMsgAlarm & lng_Gets(IDS.Errore_pulizia_aria) & "#"
                                gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & _
                                    String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"
                            End If
                        End If


                        intSts = STS.EWID_WAITUSER

                    Case ERR.CHARGE_FAILED_SLOW
                        str = lng_Gets(IDS.Errore_carica_lenta) & vbLf & _
                              lng_Gets(IDS.Riprovare_QUESTION)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.EWID_WAITUSER
                    Case ERR.HIGH_PRESSURE_DURING_CHARGE

                        str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & _
                              lng_Gets(IDS.Attendere) & vbLf & _
                              lng_Gets(IDS.Premere_OK_per_continuare)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.EWID_WAITUSER
                    Case ERR.FILTER_MAXLIFEREACHED
                        ' No text is built here; the page queries ADJ_FILTER and waits in
                        ' EWID_WAITUSER.
                        io_GetData(TYPEDATA.USERDEFINITED, IOTODLL.ADJ_FILTER, CType(9, Single), i)
                        blnInterno = True
                        intSts = STS.EWID_WAITUSER
                    Case ERR.DRAIN_OIL_FAILED
                        str = lng_Gets(IDS.Scarico_fallito)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.EWID_WAITUSER
                    Case ERR.LeakTestHighPressurePhase_REAR_EVAPORATOR_PURGE
                        str = lng_Gets(IDS.Recovery_error) & vbLf & _
                              lng_Gets(IDS.Pressure_rise_test) & vbLf & _
                              lng_Gets(IDS.Check_system_for_leak) & vbLf & _
                              lng_Gets(IDS.Premere_OK_per_continuare)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.EWID_WAITUSER
                    Case ERR.LEAKTEST_FAIL
                        str = lng_Gets(IDS.Test_tenuta_fallito)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.EWID_WAITUSER
                    Case ERR.LEAKTEST_VDA_FAILED
                        str = lng_Gets(IDS.Pressure_decay_test_failed) & vbLf & _
                              lng_Gets(IDS.Test_fallito) & vbLf & _
                              lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.EWID_WAITUSER
                    Case ERR.LEAKTEST_VDA_FAILED_GO_RECOVER
                        str = lng_Gets(IDS.Pressure_decay_test_failed) & vbLf & _
                               lng_Gets(IDS.Carica_annullata) & vbLf & _
                               lng_Gets(IDS.Premere_OK_per_continuare)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        ' Sets gblnChargeGoToRecovery, as the two pre-vacuum leak failures below
                        ' also do; nothing in this page clears it.
                        gblnChargeGoToRecovery = True
                        intSts = STS.EWID_WAITUSER
                    Case ERR.PREVACUUM_LEAKTEST_FAIL
                        str = lng_Gets(IDS.Leak_Test_Fallito) & vbLf & _
                              lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        gblnChargeGoToRecovery = True
                        intSts = STS.EWID_WAITUSER
                    Case ERR.PREVACUUM_LEAKTEST_FAIL1
                        str = lng_Gets(IDS.Leak_Test_Fallito) & vbLf & _
                              lng_Gets(IDS.check_system_for_leak_with_an_electronic_leak_detector) & vbLf & _
                              lng_Gets(IDS.Premere_OK_per_terminare)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        gblnChargeGoToRecovery = True
                        intSts = STS.EWID_WAITUSER

                    Case 65
                        ' Logged to gstrMsgAlarm in the same way as code 6 when the unit
                        ' configuration matches.
                        str = lng_Gets(IDS.Errore_Bombola_Piena)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        If gUnitConfiguration = UNITCONFIGRATION.PSA Then
                            'aggiunge l'errore alle note del veicolo
                            If gstrMsgAlarm.IndexOf(lng_Gets(IDS.Errore_Bombola_Piena)) < 0 Then
                                gstrMsgAlarm = gstrMsgAlarm & lng_Gets(IDS.Errore_Bombola_Piena) & "#"
                                gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & _
                                    String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"
                            End If
                        End If
                        intSts = STS.EWID_WAITUSER

                    Case ERR.LEAKTEST_FAILED_RECOVER_EMPTY
                        str = lng_Gets(IDS.Recupero) & vbLf & _
                              lng_Gets(IDS.Test_fallito) & vbLf & _
                              lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.EWID_WAITUSER
                    Case ERR.IDENTIFIER_TOUCH_BOTTLE
                        str = lng_Gets(IDS.Identifier_solenoid) & vbLf & _
                             lng_Gets(IDS.Test_fallito) & vbLf & _
                              lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.EWID_WAITUSER
                End Select
            Case IOMSG._WARNING
                Select Case intNewPage
                    Case ERR.AUTOMATIC_POPup
                        ' The pause text follows the first letter of strSigla: "C" gives charge,
                        ' "V" gives vacuum, anything else gives recovery, and a sign shorter than
                        ' two characters falls back to charge. Phases that pass a literal sign
                        ' (V01, V05, V07, V11, C06, C11, R07) leave strSigla unchanged, so the
                        ' choice follows the last stored sign. EWID_WAITUSER_PAUSA handles the
                        ' answer.
                        If strSigla.Length > 1 Then
                            If Left(strSigla, 1) = "C" Then
                                str = lng_Gets(IDS.Pausa_Carica)
                            ElseIf Left(strSigla, 1) = "V" Then
                                str = lng_Gets(IDS.Pausa_Vuoto)
                            Else
                                str = lng_Gets(IDS.Pausa_Recupero)
                            End If
                        Else
                            str = lng_Gets(IDS.Pausa_Carica)
                        End If
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER_PAUSA
                        gblnAbortUser = False
                    Case ERR.RECOVER_PRESSURE_TOO_LOW
                        str = lng_Gets(IDS.Recupero) & vbLf & _
                              lng_Gets(IDS.Pressione_di_recupero_bassa) & vbLf & _
                              lng_Gets(IDS.Controllare_le_connessioni) & vbLf & _
                              lng_Gets(IDS.Recuperare_ugualmente_QUESTION)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str, , True)
                        intSts = STS.EWID_WAITUSER
                    Case ERR.OPERATION_ABORTED
                        str = lng_Gets(IDS.Recupero) & vbLf & _
                              lng_Gets(IDS.System_pressure_Too_low_to_continue) & vbLf & _
                             lng_Gets(IDS.Controllare_le_connessioni) & vbLf & _
                             lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER
                    Case 1
                        ' Same filter message as error code 1, but as a question, with box type 1
                        ' cast to MSGBOXTYP.
                        io_GetData(TYPEDATA.USERDEFINITED, IOTODLL.ADJ_FILTER, sngRefFiltered, i)
                        i = 1
                        str = app_ValVideo(DIMENSION.PESOK, sngRefFiltered) & " " & app_GetsUdm(DIMENSION.PESOK) & _
                                    " " & lng_Gets(IDS.Filtrato) & vbLf & _
                                    lng_Gets(IDS.Cambiare_il_filtro_QUESTION)
                        Call app_MsgBox(True, CType(i, MSGBOXTYP), str)

                        intSts = STS.EWID_WAITUSER
                    Case WARN.HIGHPRESSURE
                        Dim strUdm As String
                        ' The unit follows the metric: the positive-pressure unit for EN,
                        ' otherwise the normal pressure unit. gauDat(0).s is the pressure shown.
                        If gidMetrica = GMETRICA.EN Then
                            strUdm = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                        Else
                            strUdm = app_GetsUdm(DIMENSION.PRESSIONE)
                        End If
                        sng = gauDat(0).s
                        str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & _
                              app_ValVideo(DIMENSION.PRESSIONE, sng) & " " & strUdm & vbLf & _
                              lng_Gets(IDS.Controllare_collegamenti_DOT)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.EWID_WAITUSER

                    Case WARN.PRESSIONE_SISTEMA_MOLTO_ALTA
                        str = lng_Gets(IDS.System_under_pressure) & vbLf & _
                              lng_Gets(IDS.It_must_be_covered_before_flush_can_be_confirmed) & vbLf & _
                              lng_Gets(IDS.Premere_OK_per_terminare)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER
                    Case WARN.UNVALIDCHARGEVALUE_DATA0

                        ' Shows the tank amount from gauDat(0).s against the minimum from
                        ' gauDat(1).s, both in the weight unit.
                        strVal = app_ValVideo(DIMENSION.PESOK, gauDat(0).s)
                        str = lng_Gets(IDS.Refrigerante_insuff) & vbLf & _
                                  lng_Gets(IDS.Refrigerant_in_tank_COLON) & strVal & " " & app_GetsUdm(DIMENSION.PESOK) & vbLf & _
                                  lng_Gets(IDS.Must_have_min_COLON) & app_ValVideo(DIMENSION.PESOK, gauDat(1).s) & " " & _
                                  app_GetsUdm(DIMENSION.PESOK) & vbLf & _
                                  lng_Gets(IDS.Premere_OK_per_terminare)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                        'aggiunge l'errore alle note del veicolo
                        If gUnitConfiguration = UNITCONFIGRATION.PSA Then
                            If gstrMsgAlarm.IndexOf(lng_Gets(IDS.Refrigerante_insuff)) < 0 Then
                                gstrMsgAlarm = gstrMsgAlarm & lng_Gets(IDS.Refrigerante_insuff) & "#"
                                gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & _
                                    String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"
                            End If
                        End If
                        intSts = STS.EWID_WAITUSER

                    Case WARN.DYE_MISSING
                        ' The level comes from Io_strConvert as text and is converted to Single
                        ' for the capacity display. The duplicate check searches for the
                        ' Dye_Oil_low text, which the appended entry contains, so a repeat is
                        ' still skipped.
                        strVal = Io_strConvert(ADCVAL.B4_TRACCIANTE, -999999)
                        str = lng_Gets(IDS.Controllo_tracciante_boccetto) & vbLf & _
                              lng_Gets(IDS.Start_per_continuare) & vbLf & _
                              lng_Gets(IDS.Tracciante_COLON) & " " & app_ValVideo(DIMENSION.CAPACITA, CType(strVal, Single))
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                        'aggiunge l'errore alle note del veicolo
                        If gUnitConfiguration = UNITCONFIGRATION.PSA Then
                            If gstrMsgAlarm.IndexOf(lng_Gets(IDS.Dye_Oil_low)) < 0 Then
                                gstrMsgAlarm = gstrMsgAlarm & lng_Gets(IDS.Controllo_tracciante_boccetto) & ":" & lng_Gets(IDS.Dye_Oil_low) & "#"
                                gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & _
                                    String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"
                            End If

                        End If
                        intSts = STS.EWID_WAITUSER

                    Case WARN.DRAINEDOILBOTTLE_LOW
                        ' Also logged to gstrMsgAlarm when the unit configuration matches, with
                        ' the same containment check as the dye warning. The remote-assistance
                        ' layer is then told about the oil bottle check.
                        str = lng_Gets(IDS.Controllo_olio_boccetto) & vbLf & _
                              lng_Gets(IDS.Press_ok_to_continue)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        'aggiunge l'errore alle note del veicolo
                        If gUnitConfiguration = UNITCONFIGRATION.PSA Then
                            If gstrMsgAlarm.IndexOf(lng_Gets(IDS.Drained_Oil_low)) < 0 Then
                                gstrMsgAlarm = gstrMsgAlarm & lng_Gets(IDS.Controllo_olio_boccetto) & ":" & lng_Gets(IDS.Drained_Oil_low) & "#"
                                gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & _
                                    String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"
                            End If

                        End If
                        Call app_GetMsg_RemoteAssistance(TYPE_MSG_RA.CHECK_OIL_OUT_BOTTLE)
                        intSts = STS.EWID_WAITUSER

                    Case WARN.CONNECT_SERVICE_HOSES_AND_VALVE
                        str = vbLf & lng_Gets(IDS.Connect_both_service_hoses_and_open_both_coupler_valves) & vbLf & _
                        lng_Gets(IDS.Premere_OK_per_continuare)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER
                    Case WARN.FILTER_CLOGGED_POSSIBLE_REPLACE_it
                        str = vbLf & lng_Gets(IDS.Possible_clogged_flush_filter) & vbLf & _
                              lng_Gets(IDS.Press_OK_to_Replace_Press_ESC_to_Abort)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER

                    Case WARN.REPLACE_FILTER
                        str = vbLf & lng_Gets(IDS.Replace_flush_filter) & vbLf & _
                              lng_Gets(IDS.Premere_OK_per_continuare)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER

                    Case WARN.IVD_LEAK_TEST_SERVICE_COND
                        ' The leak-test prompts that follow each open a box and wait in
                        ' EWID_WAITUSER; OK or ESC goes back as AD_USER 1 or 2.
                        str = lng_Gets(IDS.Test_tenuta) & vbLf & lng_Gets(IDS.Turn_HVAC_Blower_on_high_AC_switch_off_air_distrib_set_to_floor) & vbLf & _
                              lng_Gets(IDS.Leak_test_system_with_J2913_compliant_leak_detector_set_at_14_gr_year_by_inserting_probe_into_center_floor_outlet_as_far_as_possible) & vbLf & _
                              lng_Gets(IDS.If_the_detector_alarms_a_leak_is_indicated_and_must_be_repaired) & vbLf & _
                              lng_Gets(IDS.Was_this_test_performed_QUESTION)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER

                    Case WARN.IVD_LEAK_TEST_SERVICE_COND_LEAK_FOUND
                        str = lng_Gets(IDS.Was_a_leak_found_QUESTION)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str, , True)
                        intSts = STS.EWID_WAITUSER

                    Case WARN.IVD_LEAK_TEST_SERVICE_COND_IS_AUX_EVAPORATOR_PRESENT
                        str = vbLf & lng_Gets(IDS.Is_there_an_auxiliary_evaporator_QUESTION)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str, , True)
                        intSts = STS.EWID_WAITUSER

                    Case WARN.IVD_LEAK_TEST_SERVICE_COND_AUXILIARY_EVAPORATOR
                        str = lng_Gets(IDS.Test_tenuta) & vbLf & lng_Gets(IDS.The_rear_evaporator_by_inserting_the_probe_of_the_J2913_leak_detector_set_at_14_grams_year_into_the_rear_outlet) & vbLf & _
                              lng_Gets(IDS.Was_auxiliary_evaporator_leak_test_performed_QUESTION)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER

                    Case WARN.IVD_LEAK_TEST_SERVICE_COND_ISFAILED_GO_RECOVER
                        str = lng_Gets(IDS.Leak_Test_Fallito) & vbLf & _
                               lng_Gets(IDS.Carica_annullata) & vbLf & _
                               lng_Gets(IDS.Repair_leak_and_repeat)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.EWID_WAITUSER

                    Case WARN.LEAKTEST_FAILED
                        str = lng_Gets(IDS.Check_for_system_leaks) & vbLf & _
                              lng_Gets(IDS.Refers_to_user_manual_for_troubleshooting) & vbLf & _
                              lng_Gets(IDS.Check_if_vacuum_pump_works_properly) & vbLf & _
                              lng_Gets(IDS.Premere_OK_per_continuare)
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.EWID_WAITUSER

                End Select
        End Select

        ' State loop. Each pass clears blnInterno first, and a state that sets it asks for another
        ' pass in the same call, so init, LAYOUT and STARTPROCEDURE run back to back. intKey is
        ' cleared after the first pass, so a key is acted on at most once.
        Do
            blnInterno = False
            System.Windows.Forms.Application.DoEvents()


            If intSts <> intStsOld Then
                intStsOld = intSts
                io_DebugString("   #app STS: " & intSts.ToString)
            End If
            Select Case intSts
                Case STS.init
                    ' Removes the previous page's controls from fMain before CtlSetup builds this
                    ' page's set.
                    Call app_TogliControlli(fMain)
                    blnInterno = True
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    ' Builds the controls, clears gblnOnChangePag, zeroes every charged-amount
                    ' slot and the cycle counter, then goes on to STARTPROCEDURE in the same call.
                    Call CtlSetup()
                    gblnOnChangePag = False
                    blnInterno = True
                    intSts = STS.STARTPROCEDURE
                    For i = 0 To gsngRefrigeranteCaricatoFlush.Length - 1
                        gsngRefrigeranteCaricatoFlush(i) = 0
                    Next
                    intIdCaricato = 0

                Case STS.STARTPROCEDURE

                    ' Resets the charged weight and the leak-test flag, then starts the flush in
                    ' the IO layer. The extra argument 1 is passed only while a change-oil request
                    ' is pending, and the request is used up here.
                    gsngRefrigeranteCaricato = 0
                    gblnExecLeakTest = False

                    intSts = STS.RUNPROCEDURE
                    If gblnRequestChangeOil Then
                        Call io_GoProcedure(IOPROC.FLUSH, 1)
                        gblnRequestChangeOil = False
                    Else
                        Call io_GoProcedure(IOPROC.FLUSH)
                    End If

                Case STS.RUNPROCEDURE
                    ' Waits for IOMSG.PROCEDURESTART. Phase-start handlers above the loop can also
                    ' move the state on directly.
                    If intMsgIo = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If

                ' Idle state: phases, values and alarms are handled above the loop, and keys are
                ' not acted on here.
                Case STS.WAITPHASE

                Case STS.CHECKOIL_PHASE
                    Select Case intMsgIo
                        Case IOMSG._WARNING

                            ' intNewPage already holds only the low 16 bits. The store-purge life
                            ' is divided by 60 and converted to whole hours: 1530 gives 25.5,
                            ' shown as 26. EWID_WAITUSER handles the OK or ESC answer.
                            If intNewPage = WAR.OIL_VACUUMPUMP Then
                                Call io_GetData(TYPEDATA.USERDEFINITED, IOTODLL.LIFE_STOREPURGE, sng, i)
                                i = CType(sng / 60I, Integer)
                                str = lng_Gets(IDS.Olio_fuori_limite) & vbLf & _
                                      CType(i, String) & " " & lng_Gets(IDS.ore) & vbLf & _
                                      lng_Gets(IDS.Sostituire_QUESTION) & vbLf & _
                                      lng_Gets(IDS.OK_to_change_ESC_to_ignore)
                                Call app_MsgBox(True, MSGBOXTYP.INFO, str, , True)
                                blnInterno = True
                                intSts = STS.EWID_WAITUSER
                            End If

                    End Select

                Case STS.CHECKPRESSIONI_PHASE
                    Select Case intMsgIo
                        Case IOMSG._ERROR

                            ' Code 22 is matched here against an error only while pressures are
                            ' being checked; the top-level warning branch handles the same number
                            ' as a warning.
                            If intNewPage = WARN.HIGHPRESSURE Then
                                Dim strUdm As String
                                sng = gauDat(0).s
                                If gidMetrica = GMETRICA.EN Then
                                    strUdm = app_GetsUdm(DIMENSION.PRESSIONE_ENPOS)
                                Else
                                    strUdm = app_GetsUdm(DIMENSION.PRESSIONE)
                                End If
                                str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & _
                                      String.Format("{0:F2}", app_ValVideo(DIMENSION.PRESSIONE, sng)) & " " & strUdm & vbLf & _
                                      lng_Gets(IDS.Controllare_collegamenti_DOT)
                                Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                                intSts = STS.EWID_WAITUSER
                            End If

                    End Select

                Case STS.USEROPTION_WAITUSER
                    'in attesa che l'utente prema un tasto
                    If intKey > -1 Then

                        If gblnMsgBoxView Then
                            Call app_MsgBox(False, MSGBOXTYP.INFO)
                            Exit Sub
                        End If
                        Select Case intKey
                            Case CTL.BTNESC
                                'usci
                                If blnEditOn Then
                                    i = intEditOn
                                    gCtl.Ctl(intCtl).ctl.ForeColor = Color.Black
                                    gCtl.Ctl(intCtl).ctl.BackColor = gColBackground
                                    gCtl.Ctl(i).ctl.Visible = blnVisible
                                    gCtl.Ctl(i + 1).ctl.Visible = blnVisible
                                    blnEditOn = False
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                    intEditOn = -1
                                    gCtl.Ctl(CTL.BTNESC).ctl.Focus()
                                Else
                                    Call io_SetValue(IOTODLL.AD_USER, 2)
                                    intSts = STS.WAITPHASE
                                End If

                            Case CTL.BTNOK
                                If blnEditOn Then
                                    Dim intEdit As Integer
                                    i = intEditOn
                                    intEdit = intEditOn
                                    str = gCtl.Ctl(intEditOn).ctl.Text.TrimEnd(" "c)
                                    If app_IsNumericString(str) Then
                                        gCtl.Ctl(intCtl).ctl.ForeColor = Color.White
                                        gCtl.Ctl(intCtl).ctl.BackColor = Color.Black
                                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                        blnEditOn = False
                                        intEditOn = -1
                                        gCtl.Ctl(CTL.BTNOK).ctl.Focus()
                                    End If
                                Else
                                    If gblnViewSeparator Then
                                        blnViewSeparatorOn = True
                                        gsngPressureSeparatorPrec = -9999
                                        Call app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...")
                                    End If
                                End If

                        End Select

                    End If

                Case STS.EWID_WAITUSER_PAUSA
                    ' A key counts only when it is inside the table and its control is visible. OK
                    ' resumes with AD_USER 1, starts the separator display if needed and hides
                    ' both buttons. ESC sends AD_USER 2. Either way, the page goes back to
                    ' WAITPHASE.
                    If intKey > -1 And intKey < CTL.last Then
                        If (gCtl.Ctl(intKey).ctl.Visible) Then
                            If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO)
                            Select Case intKey
                                Case CTL.BTNOK
                                    Call io_SetValue(IOTODLL.AD_USER, 1)
                                    If gblnAbortUser Then
                                        gblnAbortUser = False
                                    End If
                                    If gblnViewSeparator Then
                                        If blnViewSeparatorOn = False Then
                                            gsngPressureSeparatorPrec = -9999
                                            blnViewSeparatorOn = True
                                            Call app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...")
                                        End If
                                    End If


                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                                Case CTL.BTNESC
                                    Call io_SetValue(IOTODLL.AD_USER, 2)
                            End Select

                            intSts = STS.WAITPHASE
                        End If
                    End If


                Case STS.EWID_WAITUSER
                    ' Answers the open message: the box is closed, OK sends AD_USER 1 and ESC
                    ' sends 2, gstrMsgProcedure is cleared, and the page returns to WAITPHASE. A
                    ' key for a hidden button is ignored, so the flag bits of the alarm code
                    ' decide which answers are possible.
                    If intKey > -1 And intKey < CTL.last Then
                        If (gCtl.Ctl(intKey).ctl.Visible) Then
                            If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO)
                            Select Case intKey
                                Case CTL.BTNOK
                                    Call io_SetValue(IOTODLL.AD_USER, 1)
                                    If gblnAbortUser Then
                                        gblnAbortUser = False
                                    End If
                                    ' The first OK with gblnViewSeparator set starts the separator
                                    ' display; the -9999 forces the first paint.
                                    If gblnViewSeparator Then
                                        If blnViewSeparatorOn = False Then
                                            gsngPressureSeparatorPrec = -9999
                                            blnViewSeparatorOn = True
                                            Call app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...")
                                        End If
                                    End If
                                Case CTL.BTNESC
                                    Call io_SetValue(IOTODLL.AD_USER, 2)
                            End Select
                            gstrMsgProcedure = ""

                            intSts = STS.WAITPHASE
                        End If
                    End If


                Case STS.VACUUMTIMEINPUT_VALUE_WAITUSER
                    If intKey > -1 Then

                        ' If a message box is open, the key only closes it and returns focus to
                        ' the edit field; the value is not read.
                        If gblnMsgBoxView Then
                            Call app_MsgBox(False, MSGBOXTYP.INFO)
                            gCtl.Ctl(CTL.TXTVAL).ctl.Focus()
                            Exit Sub

                        End If
                        Select Case intKey
                            Case CTL.BTNESC
                                intSts = STS.WAITPHASE
                                Call io_SetValue(IOTODLL.AD_USER, 2)

                            Case CTL.BTNOK

                                ' Trailing spaces from the padded field are trimmed, and a comma
                                ' becomes a dot before the numeric check. Values of 0 or more are
                                ' accepted, and anything under 5 is raised to 5: "3" sends 5, and
                                ' "12,5" sends 12.5. The value goes out as AD_FLOATVALUE1 before
                                ' the OK code AD_USER 1.
                                str = gCtl.Ctl(CTL.TXTVAL).ctl.Text.TrimEnd(" "c)
                                str = str.Replace(",", ".")
                                blnOkInput = False
                                If str <> "" Then
                                    If app_IsNumericString(str) Then
                                        sng = CType(str, Single)
                                        If sng >= 0 Then
                                            blnOkInput = True
                                            If sng < 5 Then sng = 5
                                            Call io_SetValue(IOTODLL.AD_FLOATVALUE1, sng)
                                            gsngTempoVuoto = sng
                                        End If
                                    End If
                                End If
                                ' On bad input, the alarm is shown and the state is kept, so the
                                ' next OK reads the field again.
                                If blnOkInput = False Then
                                    Call app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Il_valore_non_e_corretto))
                                    Exit Sub
                                Else
                                    If blnOkInput Then
                                        Call io_SetValue(IOTODLL.AD_USER, 1)
                                        intSts = STS.WAITPHASE
                                    End If
                                End If
                        End Select

                    End If

                Case STS.LAYOUTFINALE
                    ' After a user or program abort, shows the cancelled-procedure alarm and waits
                    ' in WAITFINALE. OK is offered only while vehicle data is selected. Without an
                    ' abort, the page goes straight to STS.done and then to gPagp in the same
                    ' call.
                    If gblnAbortUser Or gblnAbortProc Then
                        intSts = STS.WAITFINALE

                        If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        Else
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        End If
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                        ' Any open input or message box is closed first, so the abort alarm is the
                        ' only box shown.
                        If gblnInputBoxView Then Call app_InputBox(False, INPUTBOXTYP.ALFANUMERIC)
                        If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO)

                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure Then
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf & _
                                  "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")" & vbLf & _
                                  lng_Gets(IDS.Cancellare_dati_veicolo) & "? " & lng_Gets(IDS.Esc) & " = " & lng_Gets(IDS.No) & "; " & lng_Gets(IDS.Ok) & " = " & lng_Gets(IDS.Si)
                        Else
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf & _
                                  "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")"
                        End If

                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    Else
                        blnInterno = True
                        intSts = STS.done
                        intPage = app_GotoPag(gPagp)
                    End If

                Case STS.WAITFINALE
                    ' Any key ends the page. With vehicle data selected, OK clears both selection
                    ' flags and ESC keeps them, matching the question in the abort text.
                    If intKey > -1 Then
                        If gblnDbAutoSelected Or gblnDbPersonalSelected Then
                            Select Case intKey
                                Case CTL.BTNOK
                                    gblnDbAutoSelected = False
                                    gblnDbPersonalSelected = False
                            End Select
                        End If
                        blnInterno = True
                        intSts = STS.done
                        intPage = app_GotoPag(gPagp)
                    End If

                Case STS.done
                    ' Undoes the setup: unregisters the EN callback, blanks the separator display,
                    ' hides the debug labels, closes open boxes and the progress bar, and restores
                    ' the message font. It then puts the IO layer back to idle and starts the page
                    ' held in intPage.
                    If blnInterno Then
                        Call io_DebugString("Aiuto: blnInterno settato!!")
                    End If
                    If gidMetrica = GMETRICA.EN Then
                        Call app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, False)
                    End If

                    If gblnViewSeparator Then
                        blnViewSeparatorOn = False
                        gsngPressureSeparatorPrec = -9999
                        Call app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDO, "...")
                    End If
                    blnInterno = False


                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then
                        Call app_MsgBox(False, MSGBOXTYP.INFO)
                    End If


                    If gblnPrgBarView Then Call app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

                    If Not IsNothing(fontLabel2) Then
                        gCtl.Ctl(CTL.LBLMSGVAL).ctl.Font = fontLabel
                        fontLabel2.Dispose()
                        fontLabel2 = Nothing
                    End If

                    Call io_GoProcedure(IOPROC.IDLE)
                    ' -1 matches no state, so later calls do nothing in the loop. -2 makes the
                    ' next state change log again.
                    intSts = -1
                    intStsOld = -2
                    ' intPage comes from app_GotoPag(gPagp) in the state that led here. When done
                    ' is reached through GOTOSTS, it is still PAG.init.
                    Call app_StartPag(gPag, -1, intPage)
            End Select

            ' The loop ends unless the state just handled asked for another pass.
            If blnInterno = False Then Exit Do
            intKey = -1
        Loop

    End Sub
End Module
