''' <summary>
''' Drives the helium test page as a state machine held in intSts. wTestElio_Automa is called with
''' an init request, with a pressed control index, or with a message code and parameter from the
''' procedure layer, and each call moves the automa forward from where the previous call left it.
''' The first pass clears the screen and builds the title, message label and ESC/OK buttons through
''' CtlSetup. It then either asks the operator to confirm a production test or starts the
''' TESTELIOUSA procedure directly. Phase-start, error and warning messages set the message text,
''' button visibility and a wait state, and a press on a visible button in that state is forwarded
''' as AD_USER.OK or AD_USER.ESCAPE. PROCEDURECOMPLETE leads to a result screen that sets
''' gintProductionTestStatus, and the done state idles the procedure and starts the page in gPag.
''' </summary>
Module wTestElio
    Private Enum CTL As Integer   'ATTENZIONE l'ordine dei controlli dipende dall'enum BTNHORMAP
        LBLTITLE = 0
        LBLMSGVAL = 1
        BTNESC = 2  'ESC deve essere 0 !
        BTNOK = 3   'OK deve essere 1 !
        last = 4
    End Enum


    ''' <summary>
    ''' The current state is kept in intSts between calls, so a call that carries only a key or a
    ''' message resumes from the state the previous call left.
    ''' </summary>
    Private Enum STS As Integer
        init = 0
        LAYOUT
        STARTPRODTEST
        WAITUSERPRODTEST
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        WAITUSER
        WAITUSER_TOGGLE
        WAITUSER_PAUSA
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum
    ' intMode of the automa.
    Private Const ASK_AUTOMA_INIT As Integer = 1
    ''' <summary>
    ''' In this mode intParam is stored straight into intSts, so it should be one of the STS values;
    ''' any other number matches no Case and the state loop does nothing.
    ''' </summary>
    Private Const ASK_AUTOMA_CHANGESTS As Integer = 2
    ''' <summary>
    ''' In this mode intParam is an index in the CTL order, not a button code, and the automa acts
    ''' on it only if the control at that index is visible.
    ''' </summary>
    Private Const ASK_AUTOMA_KEY As Integer = 3
    ''' <summary>
    ''' In this mode intParam is the IOMSG code and intOption its parameter; for error, warning and
    ''' phase-start messages the parameter packs button flags in its high word.
    ''' </summary>
    Private Const ASK_AUTOMA_MSG As Integer = 4
    ''' <summary>
    ''' Operator answer sent with IOTODLL.AD_USER.
    ''' </summary>
    Private Enum AD_USER As Integer
        OK = 1
        ESCAPE = 2
    End Enum
    ''' <summary>
    ''' Shared by every call of wTestElio_Automa; only an ASK_AUTOMA_INIT call sets it back to
    ''' STS.init.
    ''' </summary>
    Private intSts As STS

    ''' <summary>
    ''' Reused as the text buffer for every message box built below.
    ''' </summary>
    Private str As String 'stringa generica
    Private i As Integer     'contatore generico  
    Private sngLimRef As Single 'limite limite di riferimento
    Private sng As Single


    ''' <summary>
    ''' Builds the four page controls in the CTL order and adds them to fMain hidden, leaving only
    ''' the title shown; the automa shows the message label and the buttons later, according to the
    ''' phase and the button flags.
    ''' </summary>
    Private Function CtlSetup() As Integer 'result integer
        Dim c As Integer
        'INIZIALIZZO STRUTTURA CONTROLLI
        app_InitCtls(CTL.last - 1)


        'set control: TITLE
        c = CTL.LBLTITLE
        gCtl.Ctl(c).Text = lng_Gets(IDS.Test_elio) 'TEST ELIO
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.TITLE, 10, 42, -1, 45, BTNHORMAP.last, CODCOLOR.BLACK, , "", ContentAlignment.MiddleCenter)

        'set control: Message
        c = CTL.LBLMSGVAL
        gCtl.Ctl(c).Text = ""
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.MSG, 10, 90, , 70, BTNHORMAP.last, CODCOLOR.BLACK, , "", ContentAlignment.MiddleCenter)

        'set control: ESC
        c = CTL.BTNESC
        gCtl.Ctl(c).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, CODCOLOR.BLACK, , "", ContentAlignment.MiddleCenter)

        'set control: OK
        c = CTL.BTNOK
        gCtl.Ctl(c).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK, CODCOLOR.BLACK, , "", ContentAlignment.MiddleCenter)


        'add controls to form

        fMain.SuspendLayout()

        ' Indices 0 to CTL.last - 1 cover exactly the four CTL members, the same bound passed to
        ' app_InitCtls above, so every prepared control is added to the form.
        For c = 0 To CTL.last - 1
            gCtl.Ctl(c).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(c).ctl)
        Next c

        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

        ' ResumeLayout(False) ends the batch of additions without forcing an immediate layout
        ' pass.
        fMain.ResumeLayout(False)

    End Function


    ''' <summary>
    ''' Each call first decodes its request into intBtnIdPrs, or into msgId and par1, then applies
    ''' message effects to labels and state, then runs the state loop; intBtnIdPrs and msgId stay -1
    ''' when the call carries no key or message.
    ''' </summary>
    Public Sub wTestElio_Automa(Optional intMode As Integer = 0, Optional intParam As Integer = -1, Optional intOption As Integer = -1)

        Const cnstPageCloseId = 98745  'CAMBIA IL NUMERO OGNI VOLTA CHE MODIFICHI LE VARIABILI CHIUSURA PAG

        ' Keeps the last state seen by the loop across calls; it starts at -2 and STS.done sets it
        ' back to -2, so it never matches a real state at the next start.
        Static intStsOld As Integer = -2
        Dim phaseFsid As FSID
        Dim blnAgain As Boolean
        ' Holds the page returned by app_GotoPag. It stays PAG.init unless a navigation happened
        ' in this same call, and STS.done hands it to app_StartPag.
        Dim f As PAG
        Dim intBtnIdPrs As Integer
        Dim msgId As IOMSG
        Dim par1 As Integer
        Dim par2 As Integer

        f = PAG.init
        intBtnIdPrs = -1
        msgId = -1

        par1 = -1
        par2 = -1

        'INIZIALIZZO PROGRAMMA
        If intMode = ASK_AUTOMA_INIT Then
            intSts = STS.init
        End If

        'IMPONGO UNO STATUS ( es: errore irreversibile )
        If intMode = ASK_AUTOMA_CHANGESTS Then
            intSts = intParam
        End If

        'PRENDO ORDINE KEY PREMUTO
        If intMode = ASK_AUTOMA_KEY Then  'Se e' pagina periferica non gestisce i tasti

            intBtnIdPrs = intParam
        End If


        'PRENDO ORDINE MESSAGGIO IOMSG
        If intMode = ASK_AUTOMA_MSG Then
            msgId = intParam
            par1 = intOption
        End If


        ' The three pressure readings are refreshed on every call, whatever the mode; a phase
        ' start in the same call then overwrites them with an ellipsis.
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE) 'pressione sep
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP) 'pressione linea

        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA) 'pressione bombola

        If msgId = IOMSG._ERROR Or msgId = IOMSG._WARNING Or msgId = IOMSG.FASE_START Then
            ' The high word carries the button flags and the low word the code. For example,
            ' intOption = &H30005 gives par2 = &H30000 and par1 = 5, so ESC (&H20000) and OK
            ' (&H10000) both become visible and 5 is the code used below.
            par2 = par1 And CInt(&HFFFF0000)
            par1 = par1 And &HFFFF

            'interpreto seconda word
            ' b16   abilita bottone esc 
            If ((par2 And CInt(&H20000)) <> 0) Then
                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
            Else
                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
            End If
            ' b15   abilita OK 
            If ((par2 And CInt(&H10000)) <> 0) Then
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
            Else
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
            End If
        End If

        If msgId = IOMSG.FASE_START Then
            ' The low word is the phase id. It is also stored in gblnAbortProcId, so
            ' ShowMessageError receives it in STS.LAYOUTFINALE unless a PROCEDURECOMPLETE code
            ' replaces it.
            phaseFsid = par1

            app_GetProcPhase_RemoteAssistance(phaseFsid)

            ' A progress bar left over from the previous phase is closed before the new phase text
            ' is shown.
            If gblnPrgBarView Then
                app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            End If

            gblnAbortProcId = par1
            ' Cleared on every phase start; in this module only a PROCEDURECOMPLETE code of 2 or
            ' more sets it again.
            gblnAbortProc = False

            io_DebugString("       *app PHA: " & phaseFsid.ToString, False)
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)

            ' Phases that are not listed keep the previous message text and state; each listed
            ' phase shows its text and picks the wait state that will receive operator keys.
            Select Case phaseFsid

                Case FSID.TESTELIO_MSG1
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Premere_OK_per_aprire_le_elettrovalvole)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER

                Case FSID.TESTELIO
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Premere_ok_per_accendere_il_compressore)   'PREMERE OK PER ACCENDERE IL COMPRESSORE
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    ' TESTELIO uses the toggle state, where OK presses keep being forwarded
                    ' instead of switching to WAITPHASE after the first one.
                    intSts = STS.WAITUSER_TOGGLE

                Case FSID.TESTELIOUSA_EVACUATE_UNIT
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Evacuate_Unit)  'Evacuazione unita
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    ' ESC is forced visible after the flag handling above, so this phase offers it
                    ' whatever the high-word flag says.
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    intSts = STS.WAITUSER

                Case FSID.TESTELIOUSA_CHECK_PRESSURE
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Controllo_pressioni) & vbLf & lng_Gets(IDS.Attendere_prego)  'Controllo pressioni...attendere prego
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER

                Case FSID.TESTELIOUSA_CIRCULATE_UNIT
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Unit_circulation)  'Circolazione unita
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER

                Case FSID.TESTELIOUSA_VENT_UNIT
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Vent_unit)  'Ventilazione unita
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER
            End Select

        End If

        If msgId = IOMSG.INTERVALTIME Then
            ' Here par1 is the whole, unmasked intOption, taken as the total time; it is kept as
            ' text for the counter label and used as the progress bar maximum.
            gstrTTime = CStr(par1)
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, par1)
        End If

        If msgId = IOMSG.ORARIO1SEC Then
            ' One-second ticks update the bar only while it is shown, so ticks that arrive after
            ' it was closed have no effect.
            If (gblnPrgBarView) Then
                fMain.lblDbg2.Text = CStr(par1) & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, par1, 100)
            End If
        End If

        If msgId = IOMSG.PROCEDURECOMPLETE Then

            ' Codes 0 and 1 leave the abort flags as they are. A code of 2 or more records the
            ' code for ShowMessageError and marks a procedure abort unless the operator had
            ' already aborted, so a user abort is reported as SKIPPED rather than FAILED.
            If par1 >= 2 Then
                gblnAbortProcId = par1
                If Not gblnAbortUser Then
                    gblnAbortProc = True
                End If
            End If

            ' Set whatever the code is; the loop below then builds the result screen in this same
            ' call.
            intSts = STS.LAYOUTFINALE

        End If


        ' Each listed error or warning code shows an alarm box and moves to a wait state, so the
        ' next visible button press is sent to the procedure; unlisted codes only get the button
        ' flags applied above.
        Select Case msgId

            Case IOMSG._ERROR

                Select Case par1
                    Case 208
                        str = lng_Gets(IDS.Errore_Alta_Pressione)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.WAITUSER

                End Select

            Case IOMSG._WARNING
                Select Case par1

                    Case 97
                        str = lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.WAITUSER


                    Case 98
                        str = lng_Gets(IDS.Apply_Low_Pressure) & vbLf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.WAITUSER

                    Case 99
                        str = lng_Gets(IDS.Apply_High_Pressure) & vbLf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.WAITUSER

                    Case 100
                        str = lng_Gets(IDS.ACC_Pressure_Error) & vbLf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.WAITUSER

                    Case 101
                        str = lng_Gets(IDS.LS_Pressure_Error) & vbLf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.WAITUSER

                    Case 102
                        str = lng_Gets(IDS.Tank_Pressure_Error) & vbLf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str)
                        intSts = STS.WAITUSER

                    Case 209
                        str = lng_Gets(IDS.Pausa_Test_Elio) ' PAUSA TEST ELIO
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        intSts = STS.WAITUSER_PAUSA
                        ' Clearing the user abort flag means an abort recorded before the pause no
                        ' longer turns the final result into SKIPPED.
                        gblnAbortUser = False

                End Select


        End Select

        'LOOP AUTOMA
        Do ' again
            ' The loop runs one state per pass. A state that sets blnAgain lets the next state run
            ' in the same call; otherwise the call ends and the automa waits for the next key or
            ' message.
            blnAgain = False

            Application.DoEvents()

            'DisplayEntry
            If intSts <> intStsOld Then
                intStsOld = intSts
            End If

            'AUTOMA
            Select Case intSts

                Case STS.init
                    'TOLGO CONTORLLI DA SCHERMO
                    app_TogliControlli(fMain, False)
                    blnAgain = True
                    ' blnAgain is set here and in LAYOUT, so the init call also builds the layout
                    ' and shows the first prompt or starts the procedure.
                    intSts = STS.LAYOUT


                Case STS.LAYOUT

                    CtlSetup()
                    ' QUI AZZERA FLAG DI ONCHANGE PAGINA!!!
                    gblnOnChangePag = False 'abilito contatore 1 sec

                    blnAgain = True
                    ' A non-negative gintProductionTest means a production run, which first asks
                    ' the operator to confirm; otherwise the procedure starts straight away.
                    If gintProductionTest >= 0 Then
                        intSts = STS.STARTPRODTEST
                    Else
                        intSts = STS.STARTPROCEDURE
                    End If

                Case STS.STARTPRODTEST
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True

                    str = lng_Gets(IDS.Helium_test_prn) & vbLf &
                          lng_Gets(IDS.Inizio_procedura) & vbLf &
                          lng_Gets(IDS.Premere_OK_per_eseguire_il_test) & vbLf &
                          lng_Gets(IDS.Premere_ESC_per_terminare)
                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                    intSts = STS.WAITUSERPRODTEST

                Case STS.WAITUSERPRODTEST
                    ' The range check keeps the index inside the control array, and the visibility
                    ' check ignores keys for hidden buttons; the other wait states repeat the same
                    ' guard.
                    If intBtnIdPrs > -1 And intBtnIdPrs < CTL.last Then
                        If gCtl.Ctl(intBtnIdPrs).ctl.Visible Then
                            'VAI PAGINA DI PLACCAGGIO

                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "")
                            End If

                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            Select Case intBtnIdPrs
                                Case CTL.BTNESC
                                    intSts = STS.done
                                    ' ESC skips the test: the state goes to done with blnAgain
                                    ' set, so STS.done runs in this same call and starts the page
                                    ' returned here.
                                    f = app_GotoPag(gPagp)

                                    blnAgain = True
                                    gintProductionTestStatus = TEST_STATUS.SKIPPED

                                Case CTL.BTNOK
                                    ' OK does not set blnAgain, so the procedure starts on the
                                    ' next call of the automa, whatever that call carries.
                                    intSts = STS.STARTPROCEDURE

                            End Select

                        End If
                    End If

                Case STS.STARTPROCEDURE

                    ' RUNPROCEDURE then waits for the PROCEDURESTART message before moving to
                    ' WAITPHASE.
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.TESTELIOUSA)

                Case STS.RUNPROCEDURE
                    ' This fires only on a call that carries PROCEDURESTART as its message.
                    If msgId = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If

                ' Nothing runs here; the next phase, error, warning or completion message sets the
                ' following state before the loop runs.
                Case STS.WAITPHASE


                Case STS.WAITUSER

                    If intBtnIdPrs > -1 And intBtnIdPrs < CTL.last Then
                        If gCtl.Ctl(intBtnIdPrs).ctl.Visible Then

                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "")
                            End If

                            Select Case intBtnIdPrs
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, AD_USER.OK)
                                    If gblnAbortUser Then
                                        gblnAbortUser = False
                                    End If

                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, AD_USER.ESCAPE)

                            End Select

                            ' After OK or ESC has been forwarded, the state returns to WAITPHASE,
                            ' so further presses are ignored until the procedure sends another
                            ' message.
                            intSts = STS.WAITPHASE
                        End If
                    End If

                Case STS.WAITUSER_PAUSA

                    If intBtnIdPrs > -1 And intBtnIdPrs < CTL.last Then
                        If gCtl.Ctl(intBtnIdPrs).ctl.Visible Then

                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "")
                            End If

                            Select Case intBtnIdPrs
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, AD_USER.OK)
                                    If gblnAbortUser Then
                                        gblnAbortUser = False
                                    End If
                                    ' Unlike WAITUSER, OK after a pause also hides both buttons,
                                    ' so they stay hidden until a later message flag shows them
                                    ' again.
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False


                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, AD_USER.ESCAPE)

                            End Select

                            intSts = STS.WAITPHASE
                        End If
                    End If

                Case STS.WAITUSER_TOGGLE

                    Static blnToggle As Boolean = False

                    ' The state does not change here: each visible press is forwarded, OK as many
                    ' times as it is pressed, until the procedure sends the next phase message.
                    If intBtnIdPrs > -1 And intBtnIdPrs < CTL.last Then
                        If gCtl.Ctl(intBtnIdPrs).ctl.Visible Then

                            Select Case intBtnIdPrs
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, AD_USER.OK)

                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, AD_USER.ESCAPE)
                                    ' ESC hides both buttons, and because hidden buttons are
                                    ' ignored, no further answer is sent in this state.
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            End Select

                        End If
                    End If


                Case STS.LAYOUTFINALE
                    ' The state moves to WAITFINALE without blnAgain, so the result stays on
                    ' screen until a visible button is pressed.
                    intSts = STS.WAITFINALE

                    ' Only OK is made visible here; ESC keeps whatever visibility the last message
                    ' flags gave it.
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

                    ' A user abort gives SKIPPED and a procedure abort alone gives FAILED, and
                    ' both show the abort message with the recorded code; otherwise the result is
                    ' PASSED.
                    If gblnAbortUser Or gblnAbortProc Then
                        If gblnAbortUser Then
                            gintProductionTestStatus = TEST_STATUS.SKIPPED
                        Else
                            gintProductionTestStatus = TEST_STATUS.FAILED
                        End If

                        ShowMessageError(gblnAbortProcId, gblnAbortUser, IDS.Procedura_annullata)
                    Else
                        gintProductionTestStatus = TEST_STATUS.PASSED
                        str = lng_Gets(IDS.Test_elio_completato) & vbLf & 'TEST ELIO COMPLETATO
                              lng_Gets(IDS.Premere_OK_per_terminare) 'PREMERE OK PER TERMINARE
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                    End If

                Case STS.WAITFINALE

                    If intBtnIdPrs > -1 And intBtnIdPrs < CTL.last Then
                        If gCtl.Ctl(intBtnIdPrs).ctl.Visible Then
                            'VAI PAGINA DI PLACCAGGIO

                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "")
                            End If

                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            ' blnAgain lets STS.done run now and start the page returned by
                            ' app_GotoPag.
                            blnAgain = True
                            intSts = STS.done

                            f = app_GotoPag(gPagp)

                        End If
                    End If


                ' Closes the page: hides the debug labels and any message box or progress bar,
                ' returns the procedure to IDLE and starts the page in gPag with f.
                Case STS.done
                    blnAgain = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False

                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "")
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If

                    io_GoProcedure(IOPROC.IDLE)

                    ' -1 matches no state, so later calls only refresh the labels and apply
                    ' message effects until a call sets a new state, such as ASK_AUTOMA_INIT; -2
                    ' restores the starting value of intStsOld.
                    intSts = -1 : intStsOld = -2

                    '20100204 funzione esegue start pagina parametrica
                    app_StartPag(gPag, , f)

            End Select

            If blnAgain = False Then Exit Do
            ' The key is consumed on the first pass, so a state reached through blnAgain does not
            ' see the same press again.
            intBtnIdPrs = -1

        Loop

    End Sub



End Module
