''' <summary>
''' Runs the HP pressure test page as a state machine that the application drives by calling
''' wHpPressureTest_Automa over and over with a mode: 1 resets it, 2 forces a state, 3 passes a
''' clicked control index, and 4 passes an IO message with its sequence value. Each call first
''' reacts to the message itself (phase start, progress timing, completion) and then steps the
''' machine. A step that sets blnInterno runs the next state in the same call; otherwise the call
''' returns and waits for the next message or click. Warnings 85 to 88 show a message box and wait
''' for OK or ESC, and the answer goes back as 1 or 2. When the procedure completes, the result is
''' stored as the production test status; after the final click the machine sets the IO side to idle
''' and opens the next page.
''' </summary>
Module wHPPressureTest
    ''' <summary>
    ''' Indices into gCtl.Ctl. last is a count, so loops run from 0 to last - 1, and a click index
    ''' is accepted only below last.
    ''' </summary>
    Private enum CTL as integer
        LBLTITLE
        BTNESC
        BTNOK
        last
    end enum
    Private enum STS as integer
        init
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        EWID_WAITUSER
        INPUT_USER
        LAYOUTFINALE
        WAITFINALE
        done
    end enum
    ''' <summary>
    ''' Holds the machine's position between calls. After done it is -1, which matches no Case, so
    ''' later calls return at once until mode 1 or a FASE_START or PROCEDURECOMPLETE message sets it
    ''' again.
    ''' </summary>
    Private intSts As STS
    Private str As String, i As Integer
    Dim sngFilterWeight As Single
    ''' <summary>
    ''' Sets the text and layout of the title, ESC and OK controls, then adds all three to fMain
    ''' hidden. Later messages decide which ones to show.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim idx As CTL

        app_InitCtls(CTL.last - 1)

        '--- TITOLO ---
        idx = CTL.LBLTITLE
        gCtl.Ctl(idx).Text = lng_Gets(IDS.HP_Pressure_Test)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.TITLE, 10, 42, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        '--- BOTTONE DI ESC ---
        idx = CTL.BTNESC
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        '--- BOTTONE DI OK ---
        idx = CTL.BTNOK
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        ' Layout is suspended while the controls are added, so fMain lays out once instead of once
        ' per control.
        fMain.SuspendLayout()
        For idx = 0 To CTL.last - 1
            gCtl.Ctl(idx).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(idx).ctl)
        Next
        fMain.ResumeLayout(False)
    End Function
    ''' <summary>
    ''' Mode 0 with the default arguments only refreshes the readouts and runs the current state
    ''' once with no message and no click.
    ''' </summary>
    Public Sub wHpPressureTest_Automa(Optional intMode As Integer = 0, Optional intParam As Integer = -1, Optional intOption As Integer = -1)

        Dim intMsgId As Integer
        Dim lngMsg As modIo.IOMSG
        Dim lngSeq As Integer
        Dim intExtendedOption As Integer
        ' Static, so the last logged state survives between calls. Its start value of -2 matches
        ' no state, so the first pass always logs.
        Static intSeqOld As Integer = -2
        Dim blnInterno As Boolean

        Dim intPagNext As modApp.PAG


        Dim intAux As Integer


        ' -1 in these variables means this call carries no click, no message and no sequence
        ' value.
        intPagNext = modApp.PAG.init
        intMsgId = -1
        lngMsg = -1
        lngSeq = -1
        intExtendedOption = -1

        '--- AZIONI FUORI DALLA MACCHINA A STATI ---

        If intMode = 1 Then
            '--- INIZIALIZZAZIONE DA RESETTARE MANUALMENTE ---
            intSts = STS.init
        End If

        If intMode = 2 Then '--- LET THE MACHINE WORK ---
            intSts = intParam
        End If

        If intMode = 3 Then '--- user input ---
            intMsgId = intParam
        End If

        If intMode = 4 Then '--- app message from application to the state machine ---
            lngMsg = intParam
            lngSeq = intOption
        End If
        ' The three debug labels are refreshed on every call with readings converted by
        ' io_strConvert. A FASE_START message later in the same call overwrites them with an
        ' ellipsis.
        fMain.lblDbg.Text = "Sep=" & io_strConvert(ADCVAL.P2_SEPARATORE, -999999, False)
        fMain.lblCount.Text = "Lp=" & io_strConvert(ADCVAL.P1_LP, -999999, False)
        fMain.lblDbg1.Text = "Pb=" & io_strConvert(ADCVAL.P3_BOMBOLA, -999999, False)

        ' Every message except the one-second tick is logged, so the log is not flooded once per
        ' second.
        If lngMsg > -1 AndAlso lngMsg <> IOMSG.ORARIO1SEC Then
            io_DebugString("     !app MSG: " & lngMsg.ToString, False)
        End If

        '--- FINE GESTIONE FUORI DALLA MACCHINA A STATI ---

        If lngMsg = IOMSG._ERROR Or lngMsg = IOMSG._WARNING Or lngMsg = IOMSG.FASE_START Then
            ' For these messages the upper 16 bits carry button flags and the lower 16 bits carry
            ' the code. For example, &H20055 shows ESC, hides OK and leaves code 85 (&H55) for
            ' WAITPHASE.
            intAux = lngSeq And &HFFFF0000
            lngSeq = lngSeq And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (intAux And &H20000) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (intAux And &H10000) <> 0
        End If

        If lngMsg = IOMSG.FASE_START Then

            Dim Pha As FSID
            '--- distinguo il comportamento a seconda della fase ---
            Pha = lngSeq
            ' Pha is passed to app_GetProcPhase_RemoteAssistance before the Select, so any change
            ' that call makes to it decides which branch runs below.
            Call app_GetProcPhase_RemoteAssistance(Pha)
            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            io_DebugString("       *app PHA: " & Pha.ToString, False)
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)
            Select Case Pha
                Case FSID.HP_PRESSSURE_TEST_START
                    ' For the start phase every control is hidden and only the title at index 0 is
                    ' shown again. The machine then waits in WAITPHASE for warnings.
                    app_PageSign("HT0")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(0).ctl.Visible = True
                    intSts = STS.WAITPHASE
                Case Else
                    ' Unknown phases get a page sign of "?" plus the number padded to three
                    ' characters with "?". For example, phase 7 gives "?7??".
                    str = "?" & CStr(CInt(Pha)).PadRight(3, "?"c)
                    app_PageSign(str)
                    gCtl.Ctl(0).ctl.Text = Pha.ToString
                    gCtl.Ctl(0).ctl.Visible = True
            End Select

        ElseIf lngMsg = IOMSG.INTERVALTIME Then
            ' The total time is kept in gstrTTime so that each one-second tick can show progress
            ' as "elapsed/total", for example "30/120".
            gstrTTime = lngSeq
            fMain.lblDbg2.Text = gstrTTime
            '--- carico intervallo di tempo dell'orario 1 sec per la progress bar ---
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, lngSeq)

        ElseIf lngMsg = IOMSG.ORARIO1SEC AndAlso gblnPrgBarView Then
            fMain.lblDbg2.Text = lngSeq & "/" & gstrTTime
            app_ProgressBar(True, PROGRESSTYP.VALUE, lngSeq, 100)

        ElseIf lngMsg = IOMSG.PROCEDURECOMPLETE Then
            ' Values 0 and 1 count as a normal end. A value of 2 or more is kept as the abort id,
            ' and it is counted as a procedure abort only when the user has not already aborted.
            If lngSeq >= 2 Then
                gblnAbortProcId = lngSeq
                If gblnAbortUser = False Then
                    gblnAbortProc = True
                End If
            End If
            ' Completion moves to LAYOUTFINALE whatever state the machine is in.
            intSts = STS.LAYOUTFINALE
        End If

        '======================================================================
        While True

            ' The loop repeats only when a state sets blnInterno. In any other case the call
            ' returns after one state and waits for the next call.
            blnInterno = False
            Application.DoEvents() '<<<<<<<<<<<<<<<<<<<<<<<<<<<<< DO EVENTS


            ' A state is logged only when it differs from the last one logged, so repeated calls
            ' in the same state add nothing to the log.
            If intSts <> intSeqOld Then intSeqOld = intSts : io_DebugString("   #app STS: " & intSts.ToString, False)

            Select Case intSts

                '==============
                Case STS.init
                    app_TogliControlli(fMain, False)
                    blnInterno = True
                    intSts = STS.LAYOUT
                    '==============
                Case STS.LAYOUT

                    ' The controls are built only on this pass, so a reset through mode 1 rebuilds
                    ' them after app_TogliControlli has removed them.
                    Call CtlSetup()
                    gblnOnChangePag = False
                    blnInterno = True
                    intSts = STS.STARTPROCEDURE


                Case STS.STARTPROCEDURE


                    ' The state is advanced before io_GoProcedure is called. The call then returns
                    ' without blnInterno set, so the next message is handled in RUNPROCEDURE.
                    intSts = STS.RUNPROCEDURE
                    Call io_GoProcedure(IOPROC.HP_PRESSURE_TEST, 0)



                    '==============
                Case STS.RUNPROCEDURE
                    '--- attendo che PLC confermi inizio della procedura ---
                    If lngMsg = IOMSG.PROCEDURESTART Then
                        ' The recovered oil counter is cleared only once the PLC confirms that the
                        ' procedure has started.
                        gsngOlioRecuperato = 0
                        intSts = STS.WAITPHASE
                    End If
                    '==============
                Case STS.WAITPHASE
                    Select Case lngMsg
                        Case IOMSG._WARNING

                            ' Each of these codes shows its own message and then waits for the
                            ' user. Any other warning code leaves the machine in WAITPHASE.
                            Select Case lngSeq
                                Case 85
                                    str = lng_Gets(IDS.HP_Pressure_Test) : str &= vbLf
                                    str &= lng_Gets(IDS.Inizio_procedura) : str &= vbLf
                                    str &= lng_Gets(IDS.Premere_OK_per_eseguire_il_test) : str &= vbLf
                                    str &= lng_Gets(IDS.Premere_ESC_per_terminare)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.EWID_WAITUSER
                                Case 86
                                    str = lng_Gets(IDS.HP_Pressure_Test_switch_open) : str &= vbLf
                                    str &= lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.EWID_WAITUSER
                                Case 87
                                    str = lng_Gets(IDS.HP_Test_Pressurizing_unit) : str &= vbLf
                                    str &= lng_Gets(IDS.ESC_to_quit)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.EWID_WAITUSER
                                Case 88
                                    str = lng_Gets(IDS.HP_Test_Vent_Unit) : str &= vbLf
                                    str &= lng_Gets(IDS.ESC_to_quit)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                                    intSts = STS.EWID_WAITUSER
                            End Select

                        Case IOMSG._ERROR
                            Select Case lngSeq

                            End Select

                    End Select


                Case STS.INPUT_USER
                    '===============================
                    If intMsgId > -1 And intMsgId < CTL.last Then
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        ' OK answers 1 and goes back to WAITPHASE. ESC answers 2 but stays in
                        ' INPUT_USER, and both buttons are hidden either way.
                        Select Case intMsgId
                            Case CTL.BTNOK
                                gCtl.Ctl(CTL.BTNOK).ctl.Focus()
                                intSts = STS.WAITPHASE
                                io_SetValue(IOTODLL.AD_USER, 1)
                                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            Case CTL.BTNESC
                                io_SetValue(IOTODLL.AD_USER, 2)
                        End Select
                    End If


                Case STS.EWID_WAITUSER
                    '===============================
                    If intMsgId > -1 And intMsgId < CTL.last Then
                        ' Clicks on hidden controls are ignored. Any visible control other than OK
                        ' answers 2, the same as ESC.
                        If gCtl.Ctl(intMsgId).ctl.Visible Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            If intMsgId = CTL.BTNOK Then
                                io_SetValue(IOTODLL.AD_USER, 1)
                            Else
                                io_SetValue(IOTODLL.AD_USER, 2)
                            End If
                            intSts = STS.WAITPHASE
                        End If
                    End If

                ' This state runs once and then returns without blnInterno set. A user abort gives
                ' SKIPPED, a procedure abort gives FAILED, and otherwise the result is PASSED with
                ' a completion message.
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    If gblnAbortUser Or gblnAbortProc Then
                        If gblnAbortUser Then
                            gintProductionTestStatus = modApp.TEST_STATUS.SKIPPED
                        Else
                            gintProductionTestStatus = modApp.TEST_STATUS.FAILED
                        End If
                        Call ShowMessageError(gblnAbortProcId, modApp.gblnAbortUser, IDS.Procedura_annullata)
                    Else
                        gintProductionTestStatus = modApp.TEST_STATUS.PASSED
                        str = lng_Gets(IDS.HP_pressure_test_completato) : str &= vbLf
                        str &= lng_Gets(IDS.Premere_OK_per_terminare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                    End If


                Case STS.WAITFINALE
                    '===============================
                    If intMsgId > -1 And intMsgId < CTL.last Then
                        If gCtl.Ctl(intMsgId).ctl.Visible Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            ' blnInterno lets done run in this same call. The next page is taken
                            ' from app_GotoPag before the cleanup.
                            blnInterno = True
                            intSts = STS.done
                            intPagNext = app_GotoPag(gPagp)
                        End If
                    End If

                Case STS.done
                    '===============================
                    If blnInterno Then io_DebugString("Aiuto: blnInterno settato!!", False)
                    blnInterno = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    io_GoProcedure(IOPROC.IDLE, 0)
                    ' intSts is set to -1 so later calls do nothing, and intSeqOld is set to -2 so
                    ' the next run logs its first state.
                    intSts = -1
                    intSeqOld = -2
                    app_StartPag(gPag, -1, intPagNext)
                    Exit Sub
                    '===============================
            End Select

            If Not blnInterno Then Exit Sub
            intMsgId = -1

        End While

    End Sub

End Module
