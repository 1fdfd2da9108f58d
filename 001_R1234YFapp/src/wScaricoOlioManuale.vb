''' <summary>
''' Runs the manual oil discharge screen as a state machine that moves forward a little on each call
''' to wScaricoOlioManuale_Automa, driven by INIT or GOTOSTS requests, button presses and IOPARAM
''' messages from the I/O layer. Each call first decodes any message, which can set the state
''' directly (a FASE_START for the discharge phase, or PROCEDURECOMPLETE), and then runs the state
''' loop. The states build the controls with CtlSetup, start the I/O procedure, let the operator
''' toggle the separator drain valve with OK, then show the outcome and wait for a press before
''' handing over through app_GotoPag and app_StartPag. The state and the valve toggle persist across
''' calls in a module field and Static locals.
''' </summary>
Module wScaricoOlioManuale

    ''' <summary>
    ''' Values are indices into gCtl.Ctl; last is the control count, used as the loop bound and as
    ''' the upper limit when checking a pressed index.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        LBLMSGVAL

        BTNESC
        BTNOK

        last
    End Enum

    ''' <summary>
    ''' Kept at module level so the state survives between calls; each call resumes from it.
    ''' </summary>
    Private intSts As STS
    Private Enum STS
        init = 0
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        WAITUSER
        WAITUSER_TOGGLE

        LAYOUTFINALE
        WAITFINALE

        done = 9
    End Enum
    ''' <summary>
    ''' Button flags in the upper 16 bits of _ERROR, _WARNING and FASE_START messages.
    ''' </summary>
    Private Enum WIN_PARAM_BTN
        OK = &H10000
        ESC = &H20000
    End Enum
    ''' <summary>
    ''' io_GetString index of the library debug text.
    ''' </summary>
    Private Enum IOTOAPP
        DBGSTRING = 0
    End Enum
    ''' <summary>
    ''' Operator answer sent with IOTODLL.AD_USER.
    ''' </summary>
    Private Enum USER_CHOICE
        OP_CONFERMA = 1
        OP_UNDO = 2
        OP_VALVOLA_SCARICO_SEPARATORE_OLIO_APRI = 3
        OP_VALVOLA_SCARICO_SEPARATORE_OLIO_CHIUDI = 4
    End Enum

    Private str As String
    Private i As Integer
    Private sngLimRef As Single
    Private sng As Single

    Private Function CtlSetup() As Integer
        Dim c As Integer, res As Integer

        ' CTL.last - 1 is 3, the highest control index.
        Call app_InitCtls(CTL.last - 1)

        c = CTL.LBLTITLE
        gCtl.Ctl(c).Text = lng_Gets(IDS.Scarico_Olio_Manuale)
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.TITLE, 10, 10 * 4 + 2, -1, 45)

        c = CTL.LBLMSGVAL
        gCtl.Ctl(c).Text = ""
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.MSG, 10, 90, -1, 70)

        c = CTL.BTNESC
        gCtl.Ctl(c).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        c = CTL.BTNOK
        gCtl.Ctl(c).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(c, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        'Rende visibili solo i controlli del SubLayout
        fMain.SuspendLayout()
        ' Every control is added hidden; the message label and buttons are shown later by message
        ' handling.
        For c = 0 To CTL.last - 1
            gCtl.Ctl(c).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(c).ctl)
        Next
        ' Index 0 is LBLTITLE, so only the title is visible after setup.
        gCtl.Ctl(0).ctl.Visible = True
        fMain.ResumeLayout(False)

        Return res
    End Function


    Public Sub wScaricoOlioManuale_Automa(Optional ByVal intMode As Integer = Automa.NOP, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Starts at -2 so it differs from every state, including the -1 set when the machine
        ' finishes.
        Static stsOld As Integer = -2
        ' Tracks whether the last OK opened the valve; reset in STS.init so a new run starts with
        ' an open command.
        Static tgOK As Boolean = False
        Dim fOk As Boolean, intBtnPress As Integer
        Dim pagRet As PAG
        Dim msg As IOMSG, fsidCur As FSID, idAnn As Integer
        Dim option0 As Integer, option1 As Integer

        'INIT
        pagRet = PAG.init
        intBtnPress = -1
        msg = -1
        option0 = -1 : option1 = -1

        If intMode = Automa.INIT Then intSts = STS.init
        ' intParam becomes the state as given, without a range check.
        If intMode = Automa.GOTOSTS Then intSts = intParam

        If intMode = Automa.BTNPRESSED Then intBtnPress = intParam

        If intMode = Automa.IOPARAM Then
            msg = intParam
            option0 = intOption
        End If

        ' These pressure readouts refresh on every call, whatever the mode.
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA)

        'MESSAGGI TRATTAMENTO
        If msg > -1 AndAlso msg <> IOMSG.ORARIO1SEC Then

        End If

        If msg = IOMSG.FASE_START Then
            ' The upper 16 bits carry button flags and the lower 16 the phase id; for example
            ' &H30005 gives idAnn &H30000, showing both ESC and OK, and option0 5.
            idAnn = option0 And &HFFFF0000
            option0 = option0 And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (idAnn And WIN_PARAM_BTN.ESC) > 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (idAnn And WIN_PARAM_BTN.OK) > 0
        End If

        ' Relies on the block above having stripped the button bits from option0 before it is read
        ' as a phase id.
        If msg = IOMSG.FASE_START Then
            fsidCur = option0

            app_GetProcPhase_RemoteAssistance(fsidCur)

            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

            'Stampa Fase corrente
            io_DebugString("       *app PHA: " & fsidCur.ToString)

            io_GetString(IOTOAPP.DBGSTRING, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)

            Select Case fsidCur
                Case FSID.SCARICO_OLIO_MANUALE
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Per_depressurizzare_il_separatore_olio_premere_il_tasto_ok)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    ' Jumps past WAITPHASE straight into the valve toggle state.
                    intSts = STS.WAITUSER_TOGGLE

            End Select
        End If

        If msg = IOMSG.INTERVALTIME Then
            ' The total is kept as text so ORARIO1SEC updates can show it as "elapsed/total".
            gstrTTime = CStr(option0)
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, option0)
        End If
        If msg = IOMSG.ORARIO1SEC And gblnPrgBarView = True Then
            fMain.lblDbg2.Text = option0 & "/" & gstrTTime
            app_ProgressBar(True, PROGRESSTYP.VALUE, option0)
        End If
        If msg = IOMSG.DATVALUECHANGED Then
        End If

        If msg = IOMSG.PROCEDURECOMPLETE Then
            ' Codes 2 and above count as a non-software abort unless the user already aborted; for
            ' example option0 = 3 sets gblnAbortProc with id 3, while 0 or 1 leads to the
            ' completion message.
            If option0 >= 2 AndAlso gblnAbortUser = False Then 'Esce per cause "differenti" da SW
                gblnAbortProc = True
                gblnAbortProcId = option0
            End If
            ' Taken from any state, so completion also ends a wait on the operator.
            intSts = STS.LAYOUTFINALE
        End If

        If msg = IOMSG._ERROR Or msg = IOMSG._WARNING Then
            idAnn = option0 And &HFFFF0000
            option0 = option0 And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (idAnn And WIN_PARAM_BTN.ESC) > 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (idAnn And WIN_PARAM_BTN.OK) > 0
        End If
        Select Case msg
            Case IOMSG._ERROR
            Case IOMSG._WARNING
        End Select

        'PROGRAMMA A STATI
        Do
            fOk = False
            ' Pending UI events are processed here and may call this routine again before the
            ' state is read.
            Application.DoEvents()
            If intSts <> stsOld Then
                stsOld = intSts
            End If

            Select Case intSts
                Case STS.init  'Intialize----------------------------------------------
                    app_TogliControlli(fMain)
                    tgOK = False
                    fOk = True
                    ' fOk keeps the loop going, so the layout is built in this same call.
                    intSts = STS.LAYOUT
                    '--------------------------------------------------------------------
                Case STS.LAYOUT  'Layout------------------------------------------------
                    CtlSetup()
                    gblnOnChangePag = False
                    fOk = True
                    intSts = STS.STARTPROCEDURE
                Case STS.STARTPROCEDURE  'STARTPROCEDURE-------------------------------
                    ' The state is advanced before the call, so any re-entry during io_GoProcedure
                    ' already finds RUNPROCEDURE.
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.SCARICOOLIOMANUALE)
                    '--------------------------------------------------------------------
                Case STS.RUNPROCEDURE  'RUNPROCEDURE-----------------------------------
                    ' Only a PROCEDURESTART delivered in this same call advances the state.
                    If msg = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If
                    '--------------------------------------------------------------------
                Case STS.WAITPHASE  'WAITPHASE-----------------------------------------
                    '--------------------------------------------------------------------
                Case STS.WAITUSER  'WAITUSER-------------------------------------------
                    ' A press counts only if its index is in range and the control is visible, so
                    ' hidden buttons are ignored.
                    If intBtnPress > -1 And intBtnPress < CTL.last Then
                        If gCtl.Ctl(intBtnPress).ctl.Visible = True Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "")
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            End If
                            Select Case intBtnPress
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, USER_CHOICE.OP_CONFERMA)
                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, USER_CHOICE.OP_UNDO)
                            End Select
                            intSts = STS.WAITPHASE
                        End If
                    End If
                    '--------------------------------------------------------------------
                Case STS.WAITUSER_TOGGLE
                    If intBtnPress > -1 And intBtnPress < CTL.last Then
                        If gCtl.Ctl(intBtnPress).ctl.Visible = True Then
                            Select Case intBtnPress
                                Case CTL.BTNOK
                                    ' Each OK alternates the command: the first press sends open,
                                    ' the second close, the third open again.
                                    tgOK = Not tgOK
                                    If tgOK Then
                                        io_SetValue(IOTODLL.AD_USER, USER_CHOICE.OP_VALVOLA_SCARICO_SEPARATORE_OLIO_APRI)
                                    Else
                                        io_SetValue(IOTODLL.AD_USER, USER_CHOICE.OP_VALVOLA_SCARICO_SEPARATORE_OLIO_CHIUDI)
                                    End If
                                Case CTL.BTNESC
                                    ' The state stays unchanged; hiding both buttons makes later
                                    ' presses fail the visibility check until a message shows them
                                    ' again.
                                    io_SetValue(IOTODLL.AD_USER, USER_CHOICE.OP_UNDO)
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            End Select
                        End If
                    End If
                Case STS.LAYOUTFINALE 'LAYOUTFINALE------------------------------------------------
                    intSts = STS.WAITFINALE
                    ' OK is shown so WAITFINALE has a visible control that the operator can press.
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    If gblnAbortUser Or gblnAbortProc Then
                        ShowMessageError(gblnAbortProcId, gblnAbortUser, IDS.Procedura_annullata)
                    Else
                        str = lng_Gets(IDS.Procedura_completata) & vbLf _
                            & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, , , "")
                    End If
                    '--------------------------------------------------------------------
                Case STS.WAITFINALE
                    ' Any visible control in range ends the wait, not only OK.
                    If intBtnPress > -1 And intBtnPress < CTL.last Then
                        If gCtl.Ctl(intBtnPress).ctl.Visible = True Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            fOk = True
                            intSts = STS.done
                            ' Because fOk is set, the done state runs in this same call and passes
                            ' pagRet to app_StartPag.
                            pagRet = CInt(app_GotoPag(gPagp))
                        End If
                    End If
                    '--------------------------------------------------------------------
                Case STS.done  'done---------------------------------------------------
                    'Termina bene
                    fOk = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    io_GoProcedure(IOPROC.IDLE)

                    ' No case matches -1, so later calls do nothing in the loop until INIT,
                    ' GOTOSTS or a message sets a state again.
                    intSts = -1
                    stsOld = -2
                    app_StartPag(CInt(gPag), , pagRet)
                    '--------------------------------------------------------------------
            End Select

            If fOk = False Then Exit Do
            ' Clears the press so a chained state in the same call does not see it a second time.
            intBtnPress = -1
        Loop
    End Sub

End Module
