''' <summary>
''' Runs the calibration-check page as a state machine that is re-entered on each call to
''' wCalibrationCheck_Automa with a mode that carries either a reset, a forced state, a soft-key
''' press or a message from the procedure layer. The first calls clear the form, build the title and
''' ESC/OK controls through CtlSetup and start the calibration-check procedure. Later calls react to
''' phase, alarm, warning, timing and completion messages by showing message boxes and button pairs,
''' and they send the user's OK or stop back with io_SetValue. The state lives in the module-level
''' intSts, so it survives between calls. On completion the page restores the idle procedure and
''' hands control to the next page.
''' </summary>
Module wCalibrationCheck
    ''' <summary>
    ''' Pages of the automa. Each call runs the current state, and states set blnInterno to chain
    ''' into the next one without waiting for new input.
    ''' </summary>
    Private Enum STS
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
    End Enum
    ''' <summary>
    ''' Current automa state, kept across calls. It is set to -1 after done, which matches no case
    ''' until an OPEN call resets it to init.
    ''' </summary>
    Private intSts As STS
    Private str As String
    ''' <summary>
    ''' Indices into gCtl.Ctl for this page's controls. last is one past the highest index, so
    ''' CTL.last - 1 is 2 here.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum
    ''' <summary>
    ''' intMode of the automa.
    ''' </summary>
    Private Enum PAGE_MODE
        OPEN = 1
        SET_SUBMODE = 2
        KEY_SOFTMENU = 3
        EXTCALL = 4
    End Enum
    ''' <summary>
    ''' Codes in the low 16 bits of _ERROR (ALARM) and _WARNING (WARNING) messages.
    ''' </summary>
    Private Enum ALARM
        CALIBRATION_CHECK_ERROR = 0
        CALIBRATION_CHECK_REJECTED = 1
    End Enum
    ''' <summary>
    ''' Codes in the low 16 bits of _WARNING messages, read in WAITPHASE after the high bits have
    ''' been masked off.
    ''' </summary>
    Private Enum WARNING
        CALIBRATION_CHECK_PAN_ON_SCALE = 0
        CALIBRATION_CHECK_STARTED = 1
        CALIBRATION_CHECK_COMPLETE = 2
    End Enum
    Private i As Integer
    Private sngFilterWeight As Single
    Private Function CtlSetup() As Integer
        ' CTL.last - 1 is the highest control index. The loop that adds controls to fMain uses the
        ' same bound.
        app_InitCtls(CTL.last - 1)
        Dim c As Integer = CTL.LBLTITLE
        gCtl.Ctl(c).Text = lng_Gets(IDS.Calibration_check)
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.TITLE, 10, 42, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK)
        c = CTL.BTNESC
        gCtl.Ctl(c).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, CODCOLOR.BLACK)
        c = CTL.BTNOK
        gCtl.Ctl(c).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK, CODCOLOR.BLACK)
        ' Controls are added hidden, inside one suspended layout. Their visibility is switched
        ' later by incoming messages and states.
        fMain.SuspendLayout()
        For c = 0 To CTL.last - 1
            gCtl.Ctl(c).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(c).ctl)
        Next
        fMain.ResumeLayout(False)
    End Function
    Public Sub wCalibrationCheck_Automa(Optional ByVal intMode As Integer = 0, _
                                    Optional ByVal intParam As Integer = -1, _
                                    Optional ByVal intOption As Integer = -1)
        ' Holds the last state written to the debug log, so a line is logged only when the state
        ' changes. It is reset to -2 at done so that the next run logs again.
        Static STScur As Integer = -2
        'Parametri Locali
        Dim blnInterno As Boolean
            'Standard

            Dim btn As Integer = BTNHORMAP.no_map
            Dim msg As IOMSG = -1
            Dim opt As Integer = -1
            Dim cfg As Integer = -1
            Dim pagp As PAG = PAG.init
        'Inizializza variabili statiche 
            If intMode = PAGE_MODE.OPEN Then
                intSts = STS.init
            End If
            If intMode = PAGE_MODE.SET_SUBMODE Then
                intSts = intParam
            End If
            'Eventuale pressione softkey
            If intMode = PAGE_MODE.KEY_SOFTMENU Then btn = intParam
            'Eventuale richiesta dell'automa
            If intMode = PAGE_MODE.EXTCALL Then
                msg = intParam
                opt = intOption
            End If

            'se e' arrivato qualche messaggio per aggiornare l'interfaccia
            'Visualizzazione Debug
            fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999, False)
            fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999, False)
            fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999, False)
            'Visualizza nelle linee di debug quello che riceve
            If msg > -1 Then
                ' The one-second tick is left out of the log because it arrives continuously.
                If msg <> IOMSG.ORARIO1SEC Then
                    io_DebugString("     !app MSG: " & msg.ToString)
                End If
            End If
            'Gestione e debug dei messaggi che arrivano dalla seriale             
            If msg = IOMSG._ERROR Or msg = IOMSG._WARNING Or msg = IOMSG.FASE_START Then
                ' The high 16 bits carry button flags, and the low 16 bits carry the code. For
                ' example, opt = &H30001 gives cfg = &H30000, with both bit 17 (ESC) and bit 16
                ' (OK) set, so both buttons show, and opt becomes 1.
                cfg = (opt And &HFFFF0000)
                opt = (opt And &HFFFF)
                gCtl.Ctl(CTL.BTNESC).ctl.Visible = (cfg And 131072)
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = (cfg And 65536) 'OK                                                
            End If

            If msg = IOMSG.FASE_START Then
                Dim strTmp As String
                Dim fs As FSID = opt
                app_GetProcPhase_RemoteAssistance(fs)

                'Reset della progress bar qui perche sicuramente arriva INIZIO PROCEDURA!
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                ' The phase name is logged and the debug labels are reset to an ellipsis until new
                ' readings overwrite them on the next call.
                strTmp = fs.ToString
                io_DebugString("       *app PHA: " & strTmp)
                io_GetString(0, gstrMsgFromDll)
                fMain.lblDbgString.Text = gstrMsgFromDll
                fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
                fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
                fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
                fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)

                Select Case fs

                    Case FSID.CALIBRATION_CHECK_START
                        app_PageSign("CC0")
                        ' Only the title stays visible at the start of the check. The buttons wait
                        ' for an alarm or warning to enable them.
                        For i = 0 To CTL.last - 1
                            gCtl.Ctl(i).ctl.Visible = False
                        Next
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                        intSts = STS.WAITPHASE

                    Case Else
                        ' CStr of the enum gives its number, so phase 7 signs the page "?7??" and
                        ' shows the phase name in the title.
                        str = "?" & CStr(fs).PadRight(3, "?")
                        app_PageSign(str)
                        gCtl.Ctl(0).ctl.Text = fs.ToString
                        gCtl.Ctl(0).ctl.Visible = True

                End Select
            End If
            If msg = IOMSG.INTERVALTIME Then
                'Attiva progress bar inderminata
                gstrTTime = opt
                fMain.lblDbg2.Text = gstrTTime
                app_ProgressBar(True, PROGRESSTYP.SETUP, 0, opt)
            End If
            If msg = IOMSG.ORARIO1SEC Then
                'aggiorna la progress bar
                If gblnPrgBarView Then
                    ' Only updates while the bar is shown. opt is the elapsed count out of the
                    ' stored total.
                    fMain.lblDbg2.Text = opt & "/" & gstrTTime
                    app_ProgressBar(True, PROGRESSTYP.VALUE, opt, 100)
                End If
            End If
            'Se arriva MSGFINE
            If msg = IOMSG.PROCEDURECOMPLETE Then
                ' Option 2 marks a procedure abort, unless the user has already aborted, so
                ' LAYOUTFINALE can name the cause.
                If opt = 2 Then
                    If Not gblnAbortUser Then gblnAbortProc = True
                End If
                intSts = STS.LAYOUTFINALE
            End If
            ' Each pass runs one state. When blnInterno is set, the loop repeats at once with the
            ' new state. The button is cleared at the loop's end so one press is not reused, while
            ' msg keeps its value for the repeated pass.
            Do
                blnInterno = False
                Application.DoEvents()
                If STScur <> intSts Then
                    STScur = intSts
                    io_DebugString("   #app STS: " & intSts.ToString)
                End If
                Select Case intSts

                    Case STS.init
                        app_TogliControlli(fMain)
                        blnInterno = True
                        intSts = STS.LAYOUT

                    Case STS.LAYOUT
                        CtlSetup()
                        gblnOnChangePag = False
                        blnInterno = True
                        intSts = STS.STARTPROCEDURE

                    Case STS.STARTPROCEDURE
                        ' The state moves on before the procedure is requested, so the request is
                        ' made once. No blnInterno is set, so the call returns and waits for
                        ' PROCEDURESTART.
                        intSts = STS.RUNPROCEDURE
                        io_GoProcedure(IOPROC.CALIBRATION_CHECK)

                    Case STS.RUNPROCEDURE
                        If msg = IOMSG.PROCEDURESTART Then
                            'Qui va il setup di variabili che poi verrano poi cambiate durante l'elaborazione
                            gsngOlioRecuperato = 0
                            intSts = STS.WAITPHASE
                        End If

                    Case STS.WAITPHASE
                        ' Each alarm or warning shows its box and moves to EWID_WAITUSER. Which
                        ' buttons the user sees was already set from the cfg bits above.
                        If msg = IOMSG._ERROR Then
                            Select Case opt
                                Case ALARM.CALIBRATION_CHECK_ERROR
                                    str = lng_Gets(IDS.Errore) & vbLf & _
                                          lng_Gets(IDS.Errore_di_calibrazione)
                                    app_MsgBox(True, MSGBOXTYP.ALARM, str, , False)
                                    intSts = STS.EWID_WAITUSER
                                Case ALARM.CALIBRATION_CHECK_REJECTED
                                    str = lng_Gets(IDS.Errore) & vbLf & _
                                          lng_Gets(IDS.Calibrazione_rifiutata)
                                    app_MsgBox(True, MSGBOXTYP.ALARM, str, , False)
                                    intSts = STS.EWID_WAITUSER
                            End Select
                        End If
                        If msg = IOMSG._WARNING Then
                            Select Case opt
                                Case WARNING.CALIBRATION_CHECK_PAN_ON_SCALE
                                    str = lng_Gets(IDS.Calibration_check) & _
                                          vbLf & _
                                          lng_Gets(IDS.Appoggiare_il_peso_di_riferimento_sulla_bilancia) & _
                                          vbLf & _
                                          lng_Gets(IDS.Premere_OK_per_eseguire_il_test) & _
                                          vbLf & _
                                          lng_Gets(IDS.Premere_ESC_per_terminare)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, , True)
                                    intSts = STS.EWID_WAITUSER
                                ' A started warning matches, but it leaves the state and the
                                ' screen unchanged.
                                Case WARNING.CALIBRATION_CHECK_STARTED
                                Case WARNING.CALIBRATION_CHECK_COMPLETE
                                    str = lng_Gets(IDS.Procedura_completata) & _
                                         vbLf & _
                                         lng_Gets(IDS.Premere_OK_per_confermare)
                                    app_MsgBox(True, MSGBOXTYP.INFO, str, , False)
                                    intSts = STS.EWID_WAITUSER
                            End Select
                        End If
#Region "Aspetta Input utente"
                    Case STS.INPUT_USER
                        If btn > BTNHORMAP.no_map And btn < BTNHORMAP.last Then
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            Select Case btn
                                Case BTNHORMAP.OK
                                    ' OK returns to WAITPHASE and closes the box. ESC sends the
                                    ' stop value 2 without changing the state.
                                    gCtl.Ctl(CTL.BTNOK).ctl.Focus()
                                    intSts = STS.WAITPHASE
                                    io_SetValue(IOTODLL.AD_USER, 1)  'O.K. per proseguire la procedura
                                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", , False)
                                Case BTNHORMAP.ESC
                                    io_SetValue(IOTODLL.AD_USER, 2)
                            End Select

                        End If
#End Region
#Region "Aspetta risposta dopo l'errore"
                    Case STS.EWID_WAITUSER
                        If btn > BTNHORMAP.no_map And btn < BTNHORMAP.last Then
                            'Toglie il messaggio
                            If gCtl.Ctl(btn).ctl.Visible Then
                                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", , False)
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                ' Any valid button other than OK is sent as stop. btn is the button's own id
                                ' (app_OnKey gives the control mapped to the key).
                                If btn = CTL.BTNOK Then
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                Else
                                    io_SetValue(IOTODLL.AD_USER, 2)
                                End If
                                intSts = STS.WAITPHASE
                            End If
                        End If
#End Region
#Region "Attende la finale della procedura"
                    Case STS.LAYOUTFINALE
                        ' On abort, the page waits in WAITFINALE with only OK shown until the user
                        ' confirms. Otherwise it picks the next page and chains straight into
                        ' done.
                        intSts = STS.WAITFINALE
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                        'Se utente o procedura hanno richiesto di abortire allora visualizza messaggio e rimane in attesa
                        If gblnAbortUser Or gblnAbortProc Then
                            str = lng_Gets(IDS.Procedura_annullata) & vbLf & _
                                    "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")"
                            app_MsgBox(True, MSGBOXTYP.ALARM, str, , False)
                        Else
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            blnInterno = True
                            intSts = STS.done
                            pagp = app_GotoPag(gPagp)
                        End If
                    Case STS.WAITFINALE
                        If btn > BTNHORMAP.no_map And btn < BTNHORMAP.last Then
                            'Toglie il messaggio
                            If gCtl.Ctl(btn).ctl.Visible Then
                                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", , False)
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                blnInterno = True
                                intSts = STS.done
                                pagp = app_GotoPag(gPagp)
                            End If
                        End If
#End Region
                    Case STS.done
                        'sembra inutile ma e' stato aggiunto per lo sblocco del double messaggio da togliere
                        'nel caso lo faccio dopo...
                        If blnInterno Then io_DebugString("Aiuto: blnInterno settato!!")
                        ' blnInterno is cleared here so the loop exits after done, and no further
                        ' state runs in this call.
                        blnInterno = False
                        fMain.lblDbg.Visible = False
                        fMain.lblCount.Visible = False
                        fMain.lblDbg1.Visible = False
                        fMain.lblDbg2.Visible = False
                        If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", , False)
                        'Spegne progres bar
                        If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                        ' The procedure layer returns to idle before the next page starts.
                        io_GoProcedure(IOPROC.IDLE)
                        ' -1 matches no state, so later calls do nothing in the Select until an
                        ' OPEN call. STScur at -2 makes the next state change get logged.
                        intSts = -1
                        STScur = -2
                        app_StartPag(gPag, , pagp)
                End Select
                If Not blnInterno Then Exit Do
                btn = BTNHORMAP.no_map
            Loop
    End Sub
End Module
