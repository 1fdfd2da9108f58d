''' <summary>
''' Runs the vent-unit procedure screen as a state machine that wVentUnit_Automa re-enters on every
''' call, keeping the current state in module fields between calls. Each call first applies its
''' mode, which can be a reset, a forced state, a key code or a message from the IO layer. It then
''' reacts to that message: phase starts, timing ticks and procedure completion, which may change
''' the state. The Do loop runs one state step and repeats only while the step asks for a fast
''' transition. The usual order is init, LAYOUT (CtlSetup), STARTPROCEDURE, RUNPROCEDURE, then
''' WAITPHASE alternating with EWID_WAITUSER for operator answers, then LAYOUTFINALE, WAITFINALE and
''' done, which stops the procedure and opens the next page.
''' </summary>
Module wVentUnit
#Region " Enumeratori "
    ''' <summary>
    ''' Indexes into gCtl.Ctl; last is the control count, so loops run from 0 to last - 1.
    ''' </summary>
    Private Enum CTL As Integer
        LBLTITLE = 0
        BTNESC
        BTNOK
        last
    End Enum
    ''' <summary>
    ''' Only init, LAYOUT and WAITFINALE (after a valid key) set blnFast; every other state waits
    ''' for a later call to move on.
    ''' </summary>
    Private Enum STS As Integer
        init   'automa non inizializzato, stato impossibile
        LAYOUT     'controlli vengono inizializzati e ne viene messo uno sotto controllo timer
        STARTPROCEDURE       'termine giro procedure start/stop
        RUNPROCEDURE
        WAITPHASE
        EWID_WAITUSER
        INPUT_USER
        LAYOUTFINALE 'termine procedure
        WAITFINALE 'termine procedure
        done   'automa concluso
    End Enum
    ''' <summary>
    ''' Key codes accepted as commands: the control indexes of Esc and OK, between none and last.
    ''' </summary>
    Private Enum CMDINPUT As Integer
        ''' <summary>
        ''' With none = 0 and last = 3, the strict range checks below accept only 1 (Esc) and 2
        ''' (OK).
        ''' </summary>
        none = CTL.LBLTITLE
        ESC = CTL.BTNESC
        OK = CTL.BTNOK
        last = CTL.last
    End Enum
    ''' <summary>
    ''' Operator answer sent with IOTODLL.AD_USER.
    ''' </summary>
    Private Enum USER_INPUT As Integer
        ENTER = 1
        ESC = 2
    End Enum
#End Region

#Region " Variabili "
    ''' <summary>
    ''' Kept between calls so each message continues where the previous call stopped; done sets it
    ''' to -1, which matches no case until an init or forced state.
    ''' </summary>
    Private intSts As STS
    Private str As String
    Private i As Integer   'indice di ciclo
    Private sngFilterWeight As Single
#End Region

#Region " Funzioni e sub "

    ''' <summary>
    ''' Calls app_InitCtls with CTL.last - 1, sets the texts and layouts of the title and both
    ''' buttons, then adds all three controls to fMain hidden. Later messages decide which controls
    ''' appear. Layout is suspended while they are added, so the form is laid out once instead of
    ''' once per control.
    ''' </summary>
    Private Function CtlSetup() As Integer   ' crea e dimensiona i controlli della pagina e imposta le label
        Dim intCtl As CTL
        Dim intRet As Integer

        ' init controlli
        app_InitCtls(CTL.last - 1)

        ' controlli standard
        ' titolo
        intCtl = CTL.LBLTITLE : gCtl.Ctl(intCtl).Text = lng_Gets(IDS.Vent_unit)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.TITLE, 10, 42, , , BTNHORMAP.last)
        ' pulsante ESC
        intCtl = CTL.BTNESC : gCtl.Ctl(intCtl).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)
        ' pulsante OK
        intCtl = CTL.BTNOK : gCtl.Ctl(intCtl).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        ' sospende layout
        fMain.SuspendLayout()

        ' crea e aggiunge tutti i controlli di questa form
        For intCtl = 0 To CTL.last - 1
            gCtl.Ctl(intCtl).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(intCtl).ctl)
        Next

        ' riattiva layout
        fMain.ResumeLayout(False)

        Return intRet
    End Function

    ''' <summary>
    ''' intMode selects how intParam is read: init resets the state, AUTOMA.sts forces a state,
    ''' resCall passes a key code (a CTL index), and taskCmd passes an IOMSG with intOption as its
    ''' argument.
    ''' </summary>
    Public Sub wVentUnit_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        Const blnDebug As Boolean = False
        Dim blnFast As Boolean
        Dim resFs As modIo.FSID  'finestra
        ' Last state written to the debug log; -2 matches no state, so the first pass always logs.
        Static intSsts As Integer = -2
        Dim PAGNxt As PAG = PAG.init
        ' -1 means no key; it is set only in resCall mode.
        Dim talParam As Integer = -1
        Dim resTo As IOMSG = IOMSG.none
        Dim resOp As Integer = -1
        Dim resPa As Integer = -1

        ' procedure vent unit
        '

        ' aggiornamento stato automa
        If intMode = AUTOMA.init Then intSts = STS.init
        If intMode = AUTOMA.sts Then intSts = intParam
        If intMode = AUTOMA.resCall Then talParam = intParam
        If intMode = AUTOMA.taskCmd Then
            resTo = intParam
            resOp = intOption
        End If

        ''''''''''''''''''''''''''''''''''''
        'VISUALIZZA AVANZAMENTO PROCEDURA
        ''''''''''''''''''''''''''''''''''''

        ' procedure
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(modIo.ADCVAL.P2_SEPARATORE, -999999)
        ' The readings are refreshed on every call whatever the mode; FASE_START replaces them
        ' with an ellipsis until the next call.
        fMain.lblCount.Text = "Lp=" & Io_strConvert(modIo.ADCVAL.P1_LP, -999999)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(modIo.ADCVAL.P3_BOMBOLA, -999999)

        ' cambio fase procedura
        If resTo > IOMSG.none AndAlso resTo <> IOMSG.ORARIO1SEC Then io_DebugString("     " & "!app MSG: " & resTo.ToString, blnDebug)

        ' se procedura fallita modifica i tasti di uscita
        If resTo = IOMSG._ERROR Or resTo = IOMSG._WARNING Or resTo = IOMSG.FASE_START Then

            ' dall'opzione estrae il flag visualizzazione pulsanti
            resPa = resOp And &HFFFF0000 : resOp = resOp And &HFFFF&
            ' The option packs button flags in the high word and a code in the low word. For resOp
            ' = &H30005, resPa = &H30000 shows both Esc (&H20000) and OK (&H10000), and resOp
            ' becomes 5. The phase and warning checks below compare only this low word.
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = ((resPa And &H20000) <> 0)
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = ((resPa And &H10000) <> 0)

        End If

        If resTo = IOMSG.FASE_START Then

            ' nome fase
            resFs = resOp

            app_GetProcPhase_RemoteAssistance(resFs)

            'reset progress bar
            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

            io_DebugString("       " & "*app PHA: " & resFs.ToString, blnDebug)

            ' outputs
            io_GetString(0, gstrMsgFromDll)
            ' Shows the DLL's text for the new phase.
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)

            Select Case resFs
                Case FSID.VENT_UNIT_START
                    app_PageSign("VU0")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(0).ctl.Visible = True
                    intSts = STS.WAITPHASE
                Case FSID.VENT_UNIT_PROCEDURE
                    app_PageSign("VU1")
                    For i = 0 To -12
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(0).ctl.Text = lng_Gets(IDS.Vent_unit_in_progress_ELLIPSIS)
                    gCtl.Ctl(0).ctl.Visible = True
                    intSts = STS.WAITPHASE

                Case Else
                    ' Unknown phase: the sign is "?" plus the numeric id padded to three
                    ' characters with "?", so phase 7 gives "?7??"; the state is left unchanged.
                    str = "?" & CStr(resFs).PadRight(3, "?"c)
                    app_PageSign(str)
                    gCtl.Ctl(0).ctl.Text = resFs.ToString
                    gCtl.Ctl(0).ctl.Visible = True
            End Select

        End If

        ' setta la progress bar
        If resTo = IOMSG.INTERVALTIME Then
            ' resOp carries the total time. It is kept in gstrTTime so the per-second ticks can
            ' show elapsed/total: after a total of 120, a tick of 30 shows "30/120".
            gstrTTime = CStr(resOp)   'aggiorna tempo impostato
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, CInt(resOp))
        End If

        ' aggiorna la progress bar ogni secondo
        If resTo = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = CStr(resOp) & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, CInt(resOp), 100)
            End If
        End If

        If resTo = IOMSG.PROCEDURECOMPLETE Then
            ' A completion code of 2 or more is kept as the abort id. The procedure abort flag is
            ' set only if the operator has not already aborted, so LAYOUTFINALE reports SKIPPED
            ' rather than FAILED in that case.
            If resOp >= 2 Then
                gblnAbortProcId = resOp
                If Not gblnAbortUser Then
                    gblnAbortProc = True
                End If
            End If
            intSts = STS.LAYOUTFINALE
        End If

        ' loop nel caso di cambio di stato fast
        Do
            blnFast = False

            ' a ogni giro di clock,  viene invocata la funzione DoEvents
            Application.DoEvents()

            ' debug
            If intSts <> intSsts Then
                intSsts = intSts
                io_DebugString("   " & "#app STS: " & intSts.ToString, blnDebug)
            End If
            ' select case su stati automa 
            Select Case intSts

                ' inizializza
                Case STS.init
                    'togli tutti i controlli
                    app_TogliControlli(fMain)
                    ' Fast transition: LAYOUT runs in this same call, and LAYOUT moves straight on
                    ' to STARTPROCEDURE.
                    blnFast = True
                    intSts = STS.LAYOUT

                    ' crea tutti i controlli
                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    blnFast = True
                    intSts = STS.STARTPROCEDURE

                    ' procedure vent unit
                    '
                Case STS.STARTPROCEDURE
                    ' No fast flag is set here, so RUNPROCEDURE waits for a later call that
                    ' carries PROCEDURESTART.
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.VENT_UNIT, 0)

                Case STS.RUNPROCEDURE
                    If resTo = IOMSG.PROCEDURESTART Then
                        gsngOlioRecuperato = 0
                        intSts = STS.WAITPHASE
                    End If

                Case STS.WAITPHASE
                    ' Only warnings with a handled low-word code open a message box and wait for
                    ' the operator. Other warnings and all errors leave the state unchanged,
                    ' because button visibility has already been set from the high word.
                    Select Case resTo

                        Case IOMSG._WARNING
                            Select Case resOp
                                Case FSID.EWID_PROCEDURE_REACHED_FILTER_END
                                    ' The buttons offered here are the ones that this warning's
                                    ' flags made visible.
                                    str = lng_Gets(IDS.Vent_unit) & ControlChars.Lf & lng_Gets(IDS.Inizio_procedura) & ControlChars.Lf & lng_Gets(IDS.Premere_OK_per_eseguire_il_test) & ControlChars.Lf & lng_Gets(IDS.Premere_ESC_per_terminare)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, True)
                                    intSts = STS.EWID_WAITUSER

                                Case FSID.EWID_PROCEDURE_COMPLETED

                                Case FSID.EWID_PROCEDURE_COMPLETED_STOP_MOTOR
                                    str = lng_Gets(IDS.Procedura_completata) & ControlChars.Lf & lng_Gets(IDS.Premere_OK_per_confermare)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                                    intSts = STS.EWID_WAITUSER

                                Case Else
                            End Select

                        Case IOMSG._ERROR
                            Select Case resOp
                                Case Else
                            End Select
                    End Select

                Case STS.INPUT_USER
                    ' tasto premuto?
                    If talParam > CMDINPUT.none And talParam < CMDINPUT.last Then

                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False : gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        Select Case talParam
                            Case CMDINPUT.OK
                                gCtl.Ctl(CTL.BTNOK).ctl.Focus()
                                intSts = STS.WAITPHASE
                                io_SetValue(IOTODLL.AD_USER, USER_INPUT.ENTER)
                                If gblnMsgBoxView Then
                                    app_MsgBox(False, MSGBOXTYP.INFO)
                                End If
                            Case CMDINPUT.ESC
                                io_SetValue(IOTODLL.AD_USER, USER_INPUT.ESC)
                        End Select

                    End If

                Case STS.EWID_WAITUSER
                    ' tasto premuto?
                    If talParam > CMDINPUT.none And talParam < CMDINPUT.last Then
                        ' A key counts only if its button is visible, so the operator can answer
                        ' only with the buttons the current warning offered. The answer goes out
                        ' as ENTER or ESC, and the screen then waits for the next phase message.
                        If gCtl.Ctl(talParam).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO)
                            End If
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False : gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            If talParam = CMDINPUT.OK Then
                                io_SetValue(IOTODLL.AD_USER, USER_INPUT.ENTER)
                            Else
                                io_SetValue(IOTODLL.AD_USER, USER_INPUT.ESC)
                            End If
                            intSts = STS.WAITPHASE
                        End If
                    End If
                    ' procedure vent unit
                    '
                Case STS.LAYOUTFINALE

                    'layout uscita
                    intSts = STS.WAITFINALE
                    ' OK is shown so the final message can be closed, since WAITFINALE accepts
                    ' only visible controls.
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

                    ' An operator abort takes precedence and gives SKIPPED even when the procedure
                    ' also failed. A procedure abort alone gives FAILED, and no abort gives
                    ' PASSED.
                    If gblnAbortUser Or gblnAbortProc Then
                        If gblnAbortUser Then
                            gintProductionTestStatus = TEST_STATUS.SKIPPED
                        Else
                            gintProductionTestStatus = TEST_STATUS.FAILED
                        End If

                        ' CInt converts True to -1 and False to 0.
                        ShowMessageError(gblnAbortProcId, CInt(gblnAbortUser), IDS.Procedura_annullata)
                    Else
                        gintProductionTestStatus = TEST_STATUS.PASSED
                        str = lng_Gets(IDS.Procedura_completata)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                    End If 'gblnAbortUser Or gblnAbortProc

                Case STS.WAITFINALE
                    ' tasto premuto?
                    If talParam > CMDINPUT.none And talParam < CMDINPUT.last Then
                        If gCtl.Ctl(talParam).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO)
                            End If
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False : gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            ' Fast transition, so done runs in this same call; the next page is
                            ' chosen from gPagp before done clears the screen.
                            blnFast = True
                            intSts = STS.done
                            PAGNxt = app_GotoPag(gPagp)

                        End If
                    End If

                Case STS.done
                    If blnFast Then io_DebugString("Aiuto: blnInterno settato!!")
                    blnFast = False

                    ' concludi

                    'rende invisibili  le labels 
                    fMain.lblDbg.Visible = False : fMain.lblCount.Visible = False : fMain.lblDbg1.Visible = False : fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)             ' togli il msgbox
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)      'togli la barra avanzamento

                    ' STOP PROCEDURE
                    io_GoProcedure(IOPROC.IDLE, 0)

                    ' intSsts returns to -2 so the next run logs its first state.
                    intSts = -1
                    intSsts = -2  'per debug

                    app_StartPag(gPag, , PAGNxt)

            End Select

            ' esce se non c'è stato un cambio di stato fast
            If blnFast = False Then Exit Do
            ' Clears the key before a fast repeat, so the next state does not handle the same key
            ' press again.
            talParam = -1

        Loop

    End Sub

#End Region

End Module
