''' <summary>
''' Drives the screen for the filter leak check: it builds the page's labels and buttons, starts the
''' leak check procedure through the IO layer and reacts to the messages that procedure sends back.
''' wTUVFilterLeakCheck_Automa is one state machine entered from the system timer, from page
''' navigation, from key presses and from IO messages, and intMode says which of these made the
''' call. Each call first decodes its input, then runs the current state, looping back through
''' nextState while a state asks for immediate follow-up. CtlSetup runs once from the LAYOUT state,
''' and OnEvent_AppLayout is registered there for the EN metric and removed again in the done state.
''' State lives in module fields and in statics inside the automa, so it carries from one call to
''' the next until done resets it.
''' </summary>
Module wTUVFilterLeakCheck

    ''' <summary>
    ''' Control ids double as indexes into gCtl.Ctl. CtlSetup adds ids 0 to last - 1 to the form,
    ''' and the key checks accept only values below last, so any new control must go before last.
    ''' Index 0, the title, is the only one shown right after setup.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        LBLMSGVAL
        BTNESC
        BTNOK
        LBLTIMEDES
        LBLTIME
        LBLTIMEUDM
        last
    End Enum

    ''' <summary>
    ''' init, LAYOUT and STARTPROCEDURE run in sequence, RUNPROCEDURE waits for the procedure to
    ''' start, and WAITPHASE idles while IO messages drive the screen. The WAITUSER states wait for
    ''' a key, and LAYOUTFINALE and WAITFINALE lead to done, which leaves the page.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        WAITUSER
        WAITUSER_PAUSA
        WAITUSER_CHANGEOIL
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

    ''' <summary>
    ''' Survives between calls. The done state sets it to -1, which matches no Case, so the automa
    ''' does nothing until a call with intMode 1 or 2 sets it again.
    ''' </summary>
    Private intSts As STS
    Private intNumVoci As Integer
    ''' <summary>
    ''' Turned on only when the operator confirms with OK in one of the WAITUSER states, and turned
    ''' off again in done. While it is off, the per-call repaint of the live separator pressure is
    ''' skipped.
    ''' </summary>
    Private blnViewSeparatorOn As Boolean = False

#Region " Variables"

    ''' <summary>
    ''' Selects which value a DATVALUECHANGED message updates. DATA_TIME is the only member, and the
    ''' timer phase sets it.
    ''' </summary>
    Private Enum STSVALUE
        DATA_TIME
    End Enum

    ''' <summary>
    ''' Codes in the low 16 bits of _WARNING messages, and the bit numbers of the OK and Esc
    ''' permissions in the upper 16 bits.
    ''' </summary>
    Private Enum FSEXITR
        STEP2_FILTER_ERROR = 0
        STEP2_FILTER_ERROR_PRESSURE = 1
        NEEDED_CHANGE_OIL = 2
        USER_SELECT_PAUSE = 3
        ''' <summary>
        ''' Example: a _WARNING with lParam &amp;H00030002 leaves 2 (NEEDED_CHANGE_OIL) in the low
        ''' half and sets bits 16 and 17, so both OK and Esc become visible.
        ''' </summary>
        VIEW_OKPERMIT = 16
        VIEW_ESCPERMIT = 17
    End Enum

    ''' <summary>
    ''' Operator answer sent with IOTODLL.AD_USER: ONE continues, TWO stops.
    ''' </summary>
    Private Enum LOGIC
        ONE = 1
        TWO = 2
    End Enum

    Private intStsValue As STSVALUE
    Private strMsg As String
    ''' <summary>
    ''' iMin and sng hold the minutes and the raw seconds while the time label is formatted.
    ''' </summary>
    Private iMin As Integer
    Private sngLimRef As Single
    Private sng As Single

#End Region

#Region " OnEvent"

    ''' <summary>
    ''' For a UDMPRESSIONI event with param2 = 0, repaints the separator pressure area at 107,199
    ''' with a placeholder and passes param1 through. Other codes and other param2 values do
    ''' nothing.
    ''' </summary>
    Public Sub OnEvent_AppLayout(ByVal code As modApp.EVNT, ByVal param1 As Integer, ByVal param2 As Integer)

        Select Case code
            Case modApp.EVNT.UDMPRESSIONI
                Select Case param2
                    Case 0
                        app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...", param1)
                End Select
        End Select

    End Sub

#End Region

#Region " Layout"
    ''' <summary>
    ''' Builds the page's seven controls. It sets each text from the language table, places the
    ''' control through app_LayoutAndSetCtl, and then adds them all to fMain hidden, so the automa
    ''' decides which ones to reveal as the phases change.
    ''' </summary>
    Private Function CtlSetup() As Integer

        Dim ctlId As Integer
        Dim voidReturn As Integer

        app_InitCtls(CTL.last - 1)

#Region " Labels"

        ctlId = CTL.LBLTITLE
        gCtl.Ctl(ctlId).Text = lng_Gets(IDS.TUV_Filter_Leak_check)
        app_LayoutAndSetCtl(ctlId, CTLLAYOUTTYPE.TITLE, 10, 42, -1, 45, BTNHORMAP.last, _
            CODCOLOR.BLACK, , , System.Drawing.ContentAlignment.TopRight)

        ctlId = CTL.LBLMSGVAL
        ' Starts empty. The FASE_START handling in the automa fills it with the text for each
        ' phase.
        gCtl.Ctl(ctlId).Text = ""
        app_LayoutAndSetCtl(ctlId, CTLLAYOUTTYPE.MSG, 10, 90, -1, 70, BTNHORMAP.last, _
            CODCOLOR.BLACK, , , System.Drawing.ContentAlignment.TopRight)

#End Region

#Region " Buttons"

        ctlId = CTL.BTNESC
        gCtl.Ctl(ctlId).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(ctlId, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, _
            CODCOLOR.BLACK, , , System.Drawing.ContentAlignment.TopRight)

        ctlId = CTL.BTNOK
        gCtl.Ctl(ctlId).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(ctlId, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK, _
            CODCOLOR.BLACK, , , System.Drawing.ContentAlignment.TopRight)

#End Region

#Region " Time"

        ctlId = CTL.LBLTIMEDES
        gCtl.Ctl(ctlId).Text = lng_Gets(IDS.tempo)
        app_LayoutAndSetCtl(ctlId, CTLLAYOUTTYPE.DES, 3, 160, 110, -1, BTNHORMAP.last, CODCOLOR.BLACK, , , System.Drawing.ContentAlignment.TopRight)

        ctlId = CTL.LBLTIME
        ' Filled by DATVALUECHANGED messages while the time row is in use.
        gCtl.Ctl(ctlId).Text = ""
        app_LayoutAndSetCtl(ctlId, CTLLAYOUTTYPE.VAL, 167, 160, , , BTNHORMAP.last, CODCOLOR.BLACK, , , System.Drawing.ContentAlignment.TopRight)

        ctlId = CTL.LBLTIMEUDM
        gCtl.Ctl(ctlId).Text = lng_Gets(IDS.sec_DOT)
        app_LayoutAndSetCtl(ctlId, CTLLAYOUTTYPE.UDM, 264, 168, , , BTNHORMAP.last, CODCOLOR.BLACK, , , System.Drawing.ContentAlignment.TopRight)

#End Region

#Region " Add controls"

        ' Layout is suspended while the controls are added as one batch, then resumed without
        ' forcing a relayout.
        fMain.SuspendLayout()

        For ctlId = 0 To CTL.last - 1
            gCtl.Ctl(ctlId).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(ctlId).ctl)
        Next ctlId

        ' Only the title is visible at this point. The message, time and button controls stay
        ' hidden until IO messages show them.
        gCtl.Ctl(0).ctl.Visible = True

        fMain.ResumeLayout(False)

#End Region

        ' Registers OnEvent_AppLayout for the EN metric. The done state makes the same call with
        ' False, so the two calls stay paired.
        If gidMetrica = GMETRICA.EN Then
            voidReturn = 0
            Dim evntH As New evnt_AppLayoutEventHandler(AddressOf OnEvent_AppLayout)
            app_EventLayout(voidReturn, evntH, True)
        End If

        If gblnViewSeparator Then
            ' Setting the previous value to -9999 makes the next comparison in the automa see a
            ' change. The real pressure then replaces the placeholder as soon as the live repaint
            ' is on.
            gsngPressureSeparatorPrec = -9999
            app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...")
        End If

    End Function
#End Region

#Region " Automa"
    '-------------------------------------------------------------------------------------
    ' <Automa (name: TUVFILTERLEAKCHECK_Automa)>
    '-------------------------------------------------------------------------------------
    Public Sub wTUVFilterLeakCheck_Automa(Optional ByVal intMode As Integer = 0, _
                                         Optional ByVal intParam As Integer = -1, _
                                         Optional ByVal intOption As Integer = -1)

        ' Static, so the phase announced by FASE_START is still known on later calls, for example
        ' when INTERVALTIME decides whether to drive the progress bar.
        Static fsid As FSID
        Dim intGotoPag As PAG = PAG.init
        ' intBtnHit and IOMSG start at -1 on each call, so only the input named by this call's
        ' intMode is processed.
        Dim intBtnHit As Integer = -1
        Dim IOMSG As IOMSG = -1
        Dim lParam As Integer = -1
        Dim lParam1 As Integer = -1
        Dim voidReturn As Integer

        Static intStsPrec As Integer = -2 'STS

        'A seconda della modalita` di chiamata dell'automa eseguo
        'azioni specifiche
        'NOTE: I parametri intMode,intParam e intOption sono
        'opzionali e possono essere utilizzati con valori specifici
        'per chiamare l'automa in modi particolari.
        'Le modalita` previste sono:
        '			intMode = 0	(default) Automa chiamato da Timer Sistema
        '								- intParam <not used>
        '								-	intOption <not used>
        '			intMode = 1	Automa chiamato da app_GotoPage()
        '								- intParam	<not used>
        '								- intOption	<not used>
        '						2	Automa chiamato con stato da impostare:
        '								- intParam	= Stato
        '								- intOption	<not used>
        '						3	Automa chiamato da Routine evnt_AppOnTimer() x 'ctl tastiera'
        '								- intParam	= Id pulsante
        '								- intOption	= not used
        '						4	Automa chiamato da Routine OnEvent_IoMsg()
        '								- intParam	= Messaggio ricevuto da PcDuino
        '								- intOption	= Ulteriore parametro: varia a seconda del messaggio

        Dim blnExec As Boolean
        Static strStateLbl As String = ""
        ' Set by the two filter failure warnings and by the oil change warning, and cleared by
        ' init. While it is set, LAYOUTFINALE skips the abort path, so those endings close without
        ' the cancel message.
        Static blnToStby As Boolean = False

        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam

        If intMode = 3 Then intBtnHit = intParam

        If intMode = 4 Then

            IOMSG = intParam
            lParam = intOption

        End If


        ' The debug labels show the three raw pressures on every call. FASE_START overwrites them
        ' with an ellipsis, but the next call writes the values back.
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999, False)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999, False)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999, False)


        ' For these three messages the parameter packs two halves: the upper 16 bits hold the OK
        ' and Esc permissions and the lower 16 bits hold the phase id or warning code. Button
        ' visibility is updated here, before lParam is used as a code.
        If IOMSG = IOMSG._ERROR Or IOMSG = IOMSG._WARNING Or IOMSG = IOMSG.FASE_START Then
            lParam1 = lParam And &HFFFF0000
            lParam = lParam And &HFFFF

            gCtl.Ctl(CTL.BTNESC).ctl.Visible = CBool(lParam1 And (1 << FSEXITR.VIEW_ESCPERMIT))
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = CBool(lParam1 And (1 << FSEXITR.VIEW_OKPERMIT))
        End If

        If IOMSG = IOMSG.FASE_START Then
            fsid = lParam

            app_GetProcPhase_RemoteAssistance(fsid)

            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

            ' Each new phase records its id in gblnAbortProcId and clears gblnAbortProc, so an
            ' abort flagged in an earlier phase does not carry over. PROCEDURECOMPLETE can
            ' overwrite both.
            gblnAbortProcId = lParam
            gblnAbortProc = False

            io_DebugString("       *app PHA: " & fsid.ToString, False)

            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll

            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)

            ' Each known phase sets its page sign, its message and whether the time row is shown,
            ' then returns to WAITPHASE. An unknown phase id gets only the common steps above.
            Select Case fsid

                Case FSID.TUVFILTERLEAKCHECK

                    strStateLbl = "TU1"
                    app_PageSign(strStateLbl)

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.TUV_Filter_Leak_check_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    intSts = STS.WAITPHASE

                Case FSID.TUVFILTERLEAKCHECK_TIMER

                    strStateLbl = "TU2"
                    app_PageSign(strStateLbl)

                    ' Chooses the time value for DATVALUECHANGED updates. DATA_TIME is also the
                    ' enum's default value, so those updates are handled in the other phases too,
                    ' even though the time row is hidden there.
                    intStsValue = STSVALUE.DATA_TIME
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.TUV_Filter_Leak_check_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Text = lng_Gets(IDS.tempo)
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIME).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = True
                    intSts = STS.WAITPHASE

                Case FSID.TUVFILTERLEAKCHECK_PRESSURING

                    strStateLbl = "TU3"
                    app_PageSign(strStateLbl)

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pressurizing_unit_for_system_leak_test) _
                                                        & vbLf & lng_Gets(IDS.Attendere_prego)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    intSts = STS.WAITPHASE

            End Select

        End If

        If IOMSG = IOMSG.INTERVALTIME Then

            ' Keeps the interval length as text in gstrTTime for the "elapsed/total" debug label.
            ' In every phase except the timer phase, it also sets the progress bar range to 0
            ' through lParam; the timer phase shows its time in LBLTIME instead.
            gstrTTime = lParam
            fMain.lblDbg2.Text = gstrTTime
            If fsid <> FSID.TUVFILTERLEAKCHECK_TIMER Then
                app_ProgressBar(True, PROGRESSTYP.SETUP, 0, lParam)
            End If

        End If

        ' Once per second the elapsed count moves the progress bar, but only while a progress bar
        ' is on screen. For example, lParam 30 with a 120 interval shows "30/120".
        If IOMSG = IOMSG.ORARIO1SEC Then

            If gblnPrgBarView Then
                fMain.lblDbg2.Text = lParam & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, lParam)
            End If

        End If

        ' Repaints the separator pressure only when the reading differs from the last painted one,
        ' so the area is not redrawn on every timer tick.
        If gblnViewSeparator And blnViewSeparatorOn Then
            If gsngPressureSeparatorPrec <> gauAdc(ADCVAL.P2_SEPARATORE).s Then
                gsngPressureSeparatorPrec = gauAdc(ADCVAL.P2_SEPARATORE).s
                Dim strPres As String = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(ADCVAL.P2_SEPARATORE).s, False)
                app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, strPres)
            End If
        End If


        If IOMSG = IOMSG.DATVALUECHANGED Then

            Select Case intStsValue

                Case STSVALUE.DATA_TIME
                    sng = gauDat(DAT.TUV_TEMPO_FILTERLEAK).s

                    ' Seconds are shown as m:ss. For example, sng = 125 gives iMin = 2 and the
                    ' text "2:05". The remainder is floored, so 125.6 also shows "2:05".
                    iMin = Math.Floor(sng / 60)
                    Dim strTime As String = iMin & ":" & String.Format("{0,0:d2}", CInt(Math.Floor(sng Mod 60)))

                    Try
                        ' Only intOption 0 updates the label, and other option values are ignored.
                        ' Any exception while setting the text is only written to the debug log.
                        Select Case intOption
                            Case 0

                                gCtl.Ctl(CTL.LBLTIME).ctl.Text = strTime

                        End Select
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wHoseFlush_Automa()](b)")
                    End Try

            End Select

        End If

        If IOMSG = IOMSG.PROCEDURECOMPLETE Then


            ' Here lParam is an exit reason, not a phase id. Values of 2 and up are stored as the
            ' abort id and set gblnAbortProc unless the operator has already aborted; lower values
            ' leave both untouched. Every completion moves to LAYOUTFINALE.
            If lParam >= 2 Then 'lParam is not fsid, but fsexitr
                gblnAbortProcId = lParam
                If Not gblnAbortUser Then gblnAbortProc = True
            End If

            intSts = STS.LAYOUTFINALE
        End If

        ' The warning code selects the alarm text and the next state. The two filter failures only
        ' wait for the procedure to finish, while the oil change and pause warnings wait for a
        ' key. Unknown codes change nothing.
        Select Case IOMSG
            Case IOMSG._WARNING
                Select Case lParam
                    Case FSEXITR.STEP2_FILTER_ERROR
                        strMsg = lng_Gets(IDS.Filter_Leak_Test_Failed) & vbLf & lng_Gets(IDS.Turn_unit_off_remove_shroud_and_inspect_filter_connection)
                        app_MsgBox(True, MSGBOXTYP.ALARM, strMsg)
                        blnToStby = True
                        intSts = STS.WAITPHASE
                    Case FSEXITR.STEP2_FILTER_ERROR_PRESSURE
                        strMsg = lng_Gets(IDS.Filter_Leak_Test_Failed) & vbLf & lng_Gets(IDS.Turn_unit_off_remove_shroud_and_search_for_leaks_with_an_electronic_leak_detector)
                        app_MsgBox(True, MSGBOXTYP.ALARM, strMsg)
                        blnToStby = True
                        intSts = STS.WAITPHASE
                    Case FSEXITR.NEEDED_CHANGE_OIL
                        strMsg = lng_Gets(IDS.Vacuum_pump_oil_change_raccomanded) & vbLf & lng_Gets(IDS.Press_OK_to_change_Press_ESC_to_Skip)
                        app_MsgBox(True, MSGBOXTYP.ALARM, strMsg)
                        blnToStby = True
                        intSts = STS.WAITUSER_CHANGEOIL
                    Case FSEXITR.USER_SELECT_PAUSE
                        strMsg = lng_Gets(IDS.Pausa_TUV)
                        app_MsgBox(True, MSGBOXTYP.INFO, strMsg)
                        ' Pause clears gblnAbortUser and, unlike the failures, leaves blnToStby
                        ' unchanged. An abort after a pause therefore still reaches the cancel
                        ' path in LAYOUTFINALE.
                        intSts = STS.WAITUSER_PAUSA
                        gblnAbortUser = False

                End Select

        End Select


nextState:

        blnExec = False

        ' Lets the form process pending input and painting between chained states.
        Windows.Forms.Application.DoEvents()


        '<state machine>

        If intSts <> intStsPrec Then
            intStsPrec = intSts
        End If


        Select Case intSts

            'Inizializzazione:
            '	-	fa partire eventuali procedure preliminari
            '	-	determina il prossimo stato
            '	-	esce con blnExec = True per eseguire il prossimo stato
            '		senza attendere il giro successivo
            '	-	il blocco Case di questo stato DEVE terminare OBBLIGATORIAMENTE
            '		con l'impostazione del prossimo stato e l'assegnazione blnExec = TRUE
            Case STS.init

                'Spengo tutti i controlli
                app_TogliControlli(fMain)

                blnExec = True
                blnToStby = False
                intSts = STS.LAYOUT

            Case STS.LAYOUT

                ' Builds the page after init has removed the previous controls. gblnOnChangePag is
                ' cleared once the new layout is in place.
                CtlSetup()

                gblnOnChangePag = False
                blnExec = True
                intSts = STS.STARTPROCEDURE

            Case STS.STARTPROCEDURE

                ' The state moves to RUNPROCEDURE before the request is sent, and blnExec stays
                ' False, so the automa waits for a later call to see PROCEDURESTART.
                intSts = STS.RUNPROCEDURE
                io_GoProcedure(IOPROC.TUVFILTERLEAKCHECK, 0)


            Case STS.RUNPROCEDURE
                ' Leaves only on PROCEDURESTART. A FASE_START that arrives first also moves the
                ' state to WAITPHASE in the decoding above.
                If IOMSG = IOMSG.PROCEDURESTART Then intSts = STS.WAITPHASE


                '-------------------------------------------------------
                '------------ IDLE ATTENDO FINE [3.1] ------------------
                '-------------------------------------------------------

            Case STS.WAITPHASE

            Case STS.WAITUSER_PAUSA
                ' A key id is accepted only inside the CTL range and only for a visible control,
                ' so a key for a hidden OK or Esc is ignored until the procedure permits it. The
                ' range test comes first because the visibility test indexes gCtl.Ctl.
                If intBtnHit > -1 And intBtnHit < CTL.last Then
                    If gCtl.Ctl(intBtnHit).ctl.Visible Then

                        If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)

                        Select Case intBtnHit

                            Case CTL.BTNOK

                                '[LOGR27] USERCONTINUE
                                io_SetValue(IOTODLL.AD_USER, LOGIC.ONE)
                                ' OK sends ONE to the procedure and clears any pending user abort.
                                ' When the separator display is enabled, it also starts the live
                                ' pressure repaint from a placeholder.
                                If gblnAbortUser Then gblnAbortUser = False


                                If gblnViewSeparator And Not blnViewSeparatorOn Then
                                    gsngPressureSeparatorPrec = -9999
                                    blnViewSeparatorOn = True
                                    app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...")
                                End If

                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False


                            Case CTL.BTNESC
                                '[LOGR26] USERSTOP
                                io_SetValue(IOTODLL.AD_USER, LOGIC.TWO)
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            Case Else
                        End Select
                        ' Any visible control, including one that matches neither case, returns
                        ' the state to WAITPHASE. The next step comes from the procedure's next
                        ' message.
                        intSts = STS.WAITPHASE
                    End If
                End If


            Case STS.WAITUSER
                If intBtnHit > -1 And intBtnHit < CTL.last Then
                    If gCtl.Ctl(intBtnHit).ctl.Visible Then

                        ' Unlike the pause state, this state hides the buttons here only when a
                        ' message box was open. Otherwise the OK and Esc branches hide them.
                        If gblnMsgBoxView Then
                            app_MsgBox(False, MSGBOXTYP.INFO)
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        End If

                        Select Case intBtnHit

                            Case CTL.BTNOK

                                '[LOGR27] USERCONTINUE
                                io_SetValue(IOTODLL.AD_USER, LOGIC.ONE)
                                If gblnAbortUser Then gblnAbortUser = False


                                If gblnViewSeparator And Not blnViewSeparatorOn Then
                                    gsngPressureSeparatorPrec = -9999
                                    blnViewSeparatorOn = True
                                    app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...")
                                End If

                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False


                            Case CTL.BTNESC
                                '[LOGR26] USERSTOP
                                io_SetValue(IOTODLL.AD_USER, LOGIC.TWO)
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            Case Else
                        End Select
                        intSts = STS.WAITPHASE
                    End If
                End If
            Case STS.WAITUSER_CHANGEOIL
                If intBtnHit > -1 And intBtnHit < CTL.last Then
                    If gCtl.Ctl(intBtnHit).ctl.Visible Then

                        If gblnMsgBoxView Then
                            app_MsgBox(False, MSGBOXTYP.INFO)
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        End If

                        Select Case intBtnHit

                            Case CTL.BTNOK

                                '[LOGR27] USERCONTINUE
                                io_SetValue(IOTODLL.AD_USER, LOGIC.ONE)
                                If gblnAbortUser Then gblnAbortUser = False

                                If gblnViewSeparator And Not blnViewSeparatorOn Then
                                    gsngPressureSeparatorPrec = -9999
                                    blnViewSeparatorOn = True
                                    app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...")
                                End If

                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                                'Request procedure which should cancel all other tasks in queue....
                                gblnRequestChangeOilFromStdby = True

                            Case CTL.BTNESC
                                '[LOGR26] USERSTOP
                                io_SetValue(IOTODLL.AD_USER, LOGIC.TWO)
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            Case Else
                        End Select
                        intSts = STS.WAITPHASE
                    End If
                End If

            Case STS.LAYOUTFINALE
                intSts = STS.WAITFINALE
                ' OK is shown so that, on the abort path, the operator has a key to confirm the
                ' error before WAITFINALE leaves the page.
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

                ' The cancel message appears only when the operator or the procedure aborted the
                ' run and no warning set blnToStby. In that case the state waits in WAITFINALE for
                ' a key.
                If Not blnToStby And (gblnAbortUser Or gblnAbortProc) Then

                    'Aborted!
                    ShowMessageError(gblnAbortProcId, gblnAbortUser, IDS.Procedura_annullata)
                    ' intGotoPag is a local, so the target chosen here is lost when this call
                    ' ends. WAITFINALE picks STBY again in the call that reaches done.
                    intGotoPag = app_GotoPag(PAG.STBY)

                Else

                    blnExec = True
                    intSts = STS.done

                    ' On this path done runs in the same call, so it receives the intGotoPag
                    ' chosen below.
                    If gblnRequestChangeOilFromStdby Then 'Request OIL change

                        'Request procedure che cancel all other task in queue....:
                        intGotoPag = app_GotoPag(PAG.U80)

                    Else 'No Request for change oil

                        ' A normal finish clears the fTUVflag setup value both in the procedure
                        ' data and in R1234YF_values.ini. The text is 0.0 formatted with two
                        ' decimals under the current culture, for example "0.00".
                        Dim strVal As String = String.Format("{0:F2}", 0.0)
                        io_SetData(TYPEDATA.VALUE, IOSETUPVAL.fTUVflag, 0, -1)
                        io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.fTUVflag.ToString, strVal)

                        intGotoPag = app_GotoPag(PAG.STBY)
                    End If


                End If


            Case STS.WAITFINALE

                ' Any visible control ends the wait. It closes the message box, hides the buttons
                ' and chains straight into done with the standby page as the target.
                If intBtnHit > -1 And intBtnHit < CTL.last Then
                    If gCtl.Ctl(intBtnHit).ctl.Visible Then
                        If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)

                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False


                        blnExec = True
                        intSts = STS.done
                        intGotoPag = app_GotoPag(PAG.STBY)
                    End If
                End If


                '-------------------------------------------------------
                '------------- DONE: USCITA ----------------------------
                '-------------------------------------------------------
            Case STS.done

                ' Removes the handler that CtlSetup registered, using the same call with False.
                If gidMetrica = GMETRICA.EN Then
                    voidReturn = 0
                    Dim evntH As New evnt_AppLayoutEventHandler(AddressOf OnEvent_AppLayout)
                    app_EventLayout(voidReturn, evntH, False)
                End If

                ' Turns off the live separator repaint and resets the previous value, so the next
                ' comparison starts fresh. The area is then repainted with the plain background
                ' style.
                If gblnViewSeparator Then
                    blnViewSeparatorOn = False
                    gsngPressureSeparatorPrec = -9999
                    app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDO, "...")
                End If

                blnExec = False

                fMain.lblDbg.Visible = False
                fMain.lblCount.Visible = False
                fMain.lblDbg1.Visible = False
                fMain.lblDbg2.Visible = False

                'Spengo ProgressBar e MsgBox se attivi
                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)

                ' Puts the IO procedure back to idle before the page is left.
                io_GoProcedure(IOPROC.IDLE)

                ' -1 matches no state, so later timer calls do nothing until page navigation
                ' resets the state to init. intStsPrec returns to its initial -2.
                intSts = -1
                intStsPrec = -2

                ' Leaves for the page chosen earlier in this same pass. blnExec is False here, so
                ' the loop below ends.
                app_StartPag(gPag, , intGotoPag)


        End Select
        '</state machine>


        'Se richiesto riesegue lo stato successivo senza attendere
        'il giro successivo dell'Automa
        '
        If blnExec Then
            ' Clearing the key before looping keeps a single press from being handled again by the
            ' chained state.
            intBtnHit = -1
            GoTo nextState
        End If


    End Sub
#End Region

End Module
