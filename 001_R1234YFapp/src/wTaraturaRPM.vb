''' <summary>
''' Runs the RPM calibration page as a state machine that is called once per event, whether an init
''' or goto request, a key press or an IO message. The current state lives in module fields between
''' calls. The first call builds the controls and starts the calibration procedure. IO messages then
''' show progress, the live reading, warnings and errors, and they move the state forward. Key
''' handlers either answer the procedure or store an offset-corrected reading. The run ends by
''' recording a pass, fail or skip result and returning to another page.
''' </summary>
Module wTaraturaRPM
    '—————————————————————————————————————————————————————————————————————
    Private Enum CTL
        LBLTITLE
        LBLMSGVAL
        LBLDES
        LBLTEMP
        LBLUDM
        BTNESC
        BTNOK
        ''' <summary>
        ''' last is a count rather than a control: the control loop runs from 0 to last-1, and in
        ''' WAITUSER any key code at or above last is ignored.
        ''' </summary>
        last
    End Enum
    '—————————————————————————————————————————————————————————————————————
    Private Enum STS
        init
        LAYOUT
        STARTPROCEDURE
        INPUTZERO
        WAITPHASE
        WAITUSER
        LAYOUTFINALE
        WAITFINALE
        ''' <summary>
        ''' After done, intSts is set to -1. That value matches no case, so later calls change
        ''' nothing until an INIT or GOTOSTS request arrives.
        ''' </summary>
        done
    End Enum

    ''' <summary>
    ''' Keeps its value between calls. Only INIT or GOTOSTS requests, IO message handling or the
    ''' state cases below change it.
    ''' </summary>
    Private intSts As STS
    Private sng As Single
    Private str As String, strTitle As String = "(title)", strMsgVal As String = "(msgval)"
    Private strVal As String
    Private blnOkInput As Boolean = False
    Private sngVal As Single, sngVal2 As Single, sngRPMOffset As Single

    ''' <summary>
    ''' Called once from the LAYOUT state. It fills the texts and places every control, with each
    ''' text set before its layout call. It then makes all controls visible and adds them to the
    ''' main form.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim intRes As Integer
        Dim intCtl As Integer
        Dim intTop As Integer

        'ini testi
        strTitle = lng_Gets(IDS.Air_Flow_Calibration)
        strMsgVal = ""
        'assegna le props ai controlli
        app_InitCtls(CTL.last - 1)
        'intestazione
        intCtl = CTL.LBLTITLE
        gCtl.Ctl(intCtl).Text = strTitle
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.TITLE, 10, 35, , , BTNHORMAP.last)
        'messaggio di prompt
        intCtl = CTL.LBLMSGVAL
        gCtl.Ctl(intCtl).Text = strMsgVal
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.MSG, 10, 65, , 60)
        'TARATURA RPM
        intTop = 130
        intCtl = CTL.LBLDES
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.RPM)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.DES, 3, intTop)
        intCtl = CTL.LBLTEMP
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.punct_ELLIPSIS)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.VAL, 167, intTop)
        intCtl = CTL.LBLUDM
        gCtl.Ctl(intCtl).Text = app_GetsUdm(DIMENSION.FREQUENZA)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.UDM, 264, intTop + 8)
        '
        intCtl = CTL.BTNESC
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)
        '
        intCtl = CTL.BTNOK
        gCtl.Ctl(intCtl).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(intCtl, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        ' Suspending layout while the controls are added lets the form avoid a relayout per
        ' control. ResumeLayout(False) does not force an immediate layout pass.
        fMain.SuspendLayout()
        For intCtl = 0 To CTL.last - 1
            'imposta visibilità
            gCtl.Ctl(intCtl).ctl.Visible = True

            'aggiungi il controllo alla collection dei controlli visibili
            fMain.Controls.Add(gCtl.Ctl(intCtl).ctl)
        Next
        fMain.ResumeLayout(False)

        Return intRes
    End Function
    '———————————————————————————————————————————————————————————————————————————————
    Sub wTaraturaRPM_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Starts at -2, which no state and not -1 can equal, so the first pass always logs the
        ' state.
        Static intStsOld As Integer = -2
        Dim blnStsChanged As Boolean
        Dim intIdFase As FSID
        Dim intKey As Integer
        Dim intVal As Integer
        Dim intValMsg As Integer
        Dim intIdMsg As IOMSG
        Dim intPagPrevious As PAG

        ' -1 means no key, message or value arrived in this call, so each handler below is skipped
        ' unless its event came in.
        intKey = -1
        intIdMsg = -1
        intVal = -1
        'gestione messaggi
        If intMode = AUTOMA.INIT Then intSts = STS.init
        If intMode = AUTOMA.GOTOSTS Then intSts = intParam
        If intMode = AUTOMA.KEYPC Then intKey = intParam
        If intMode = AUTOMA.IOMESSAGE Then
            intIdMsg = intParam
            intVal = intOption
        End If

        If intIdMsg > -1 Then io_DebugString("     !app MSG: " & intIdMsg.ToString)
        ' A completion value of 2 marks a program abort unless the user has already aborted.
        ' Either way the flow goes to LAYOUTFINALE, where these flags pick the result. For
        ' example, value 2 with no user abort sets gblnAbortProc, which gives FAILED.
        If (intIdMsg = IOMSG.PROCEDURECOMPLETE) Then 'fase del ciclo di lavorazione terminata
            If (intVal = 2) Then
                If (Not gblnAbortUser) Then
                    gblnAbortProc = True
                End If
            End If
            intSts = STS.LAYOUTFINALE
        End If
        ' Each new phase clears the abort flags and resets the debug labels. Only the RPM
        ' calibration phase changes the page: it shows a wait message, hides both buttons and
        ' waits.
        If (intIdMsg = IOMSG.FASE_START) Then 'inizio nuova fase lavorazione
            intIdFase = CType(intVal, FSID) 'identificatore fase iniziata
            app_GetProcPhase_RemoteAssistance(intIdFase)
            If (gblnPrgBarView) Then
                app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            End If
            gblnAbortProcId = intVal
            gblnAbortProc = False
            io_DebugString("       *app PHA: " & intIdFase.ToString)
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll 'mostra il testo passato dalla DLL
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)
            Select Case intIdFase
                Case FSID.TARATURARPM_CALIBRATION
                    app_PageSign("RPM")
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Calibration_in_progress_DOT) & vbLf & lng_Gets(IDS.Attendere_prego)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    intSts = STS.WAITPHASE
            End Select
        End If
        If (intIdMsg = IOMSG.ADCVALUECHANGED) Then
            ' Shows the first gauDat entry as it stands, with no offset applied. INPUTZERO later
            ' recomputes sngVal before storing it.
            sngVal = gauDat(0).s
            gCtl.Ctl(CTL.LBLTEMP).ctl.Text = CStr(sngVal)
        End If

        'gestione messaggio di errore nella comunicazione
        If (intIdMsg = IOMSG._ERROR) Or (intIdMsg = IOMSG._WARNING) Then
            ' The high word carries button flags and the low word the message code. For example,
            ' &H30000 Or 110 makes both buttons visible and leaves intVal at 110.
            intValMsg = intVal And &HFFFF0000
            intVal = intVal And &HFFFF&
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (intValMsg And &H20000) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (intValMsg And &H10000) <> 0
        End If
        If intIdMsg = IOMSG._ERROR Then
            Select Case intVal
                ' Error 108 raises an alarm. The user's OK or ESC is then passed to the procedure
                ' from WAITUSER.
                Case 108
                    str = lng_Gets(IDS.Air_Flow_Calibration_error) & vbLf & lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)
                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    intSts = STS.WAITUSER
            End Select
        End If

        If (intIdMsg = IOMSG._WARNING) Then
            ' Warnings 109 and 111 wait for an OK or ESC answer. Warning 110 goes to INPUTZERO, so
            ' OK stores the offset. Warning 112 only closes the message box.
            Select Case intVal
                Case 109
                    'premere OK per iniziare la procedura
                    str = lng_Gets(IDS.Air_Flow_Calibration) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                    intSts = STS.WAITUSER
                Case 110
                    str = lng_Gets(IDS.Air_Flow_Calibration_completed) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                    intSts = STS.INPUTZERO
                Case 111
                    str = lng_Gets(IDS.Air_Flow_Calibration) & vbLf & lng_Gets(IDS.Self_Check)
                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                    intSts = STS.WAITUSER
                Case 112
                    app_MsgBox(False, MSGBOXTYP.INFO, "")
            End Select
        End If

' When a case sets blnStsChanged, control jumps back here and runs the new state in the same call.
' Init, LAYOUT and STARTPROCEDURE therefore run in a single call, because STARTPROCEDURE leaves
' the flag cleared.
nextsts:
        blnStsChanged = False

        ' Lets pending window messages be processed before the current state is handled.
        Application.DoEvents()

        If intSts <> intStsOld Then
            intStsOld = intSts
            io_DebugString(("   #app STS: " & intSts.ToString))
        End If

        Select Case intSts

            Case STS.init
                'nasconde tutti controlli
                app_TogliControlli(fMain, False)
                blnStsChanged = True
                intSts = STS.LAYOUT

            Case STS.LAYOUT
                'crea controlli
                CtlSetup()
                gblnOnChangePag = False
                intSts = STS.STARTPROCEDURE
                blnStsChanged = True

            Case STS.STARTPROCEDURE
                intSts = STS.WAITPHASE
                io_GoProcedure(IOPROC.TARATURARPM)
                gCtl.Ctl(CTL.LBLTEMP).ctl.Focus()

            Case STS.INPUTZERO
                ' Any key closes an open message box, but only an enabled OK stores the value.
                ' Other keys leave the state at INPUTZERO.
                If (intKey > -1) Then
                    If (gblnMsgBoxView) Then
                        app_MsgBox(False, MSGBOXTYP.INFO, "")
                    End If
                    Select Case intKey
                        Case CTL.BTNOK
                            If (gCtl.Ctl(CTL.BTNOK).ctl.Enabled) Then
                                ' Data item 41 fills sngRPMOffset, and the stored value is the
                                ' live reading minus that offset. For example, 850.5 − 50.25 gives
                                ' 800.25, formatted as "800.25".
                                io_GetData(TYPEDATA.VALUE, 41, sngRPMOffset, sngVal2)
                                sngVal = gauDat(0).s - sngRPMOffset
                                str = String.Format("{0:F2}", sngVal)
                                blnOkInput = False
                                If (str <> "") Then
                                    If (app_IsNumericString(str)) Then
                                        blnOkInput = True
                                        strVal = String.Format("{0:F2}", sngVal)
                                    End If
                                End If
                                If (Not blnOkInput) Then
                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Il_valore_non_e_corretto), 2000)
                                    gCtl.Ctl(CTL.LBLTEMP).ctl.Focus()
                                Else
                                    ' gblnSAE selects which setup slot, 33 or 53, and which ini
                                    ' key receive the value. Sending AD_USER 1 afterwards lets the
                                    ' procedure continue.
                                    If (gblnSAE) Then
                                        io_SetData(TYPEDATA.VALUE, 33, sngVal)
                                        io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.fMinRpmAirFlow.ToString, strVal)
                                    Else
                                        io_SetData(TYPEDATA.VALUE, 53, sngVal)
                                        io_IniWriteValueString("R1234YF_values.ini", Nothing, IOSETUPVAL.fMinRpmAirFlow_VDA.ToString, strVal)
                                    End If
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                    intSts = STS.WAITPHASE
                                End If
                            End If
                    End Select
                End If
            Case STS.WAITPHASE
                'aspetta completamento fase

            Case STS.WAITUSER
                ' Hidden controls are ignored, so a button hidden by the message flags cannot be
                ' answered. OK sends 1 and ESC sends 2. Any other visible control returns to
                ' WAITPHASE without sending anything.
                If (intKey > -1 And intKey < CTL.last) Then
                    If (gCtl.Ctl(intKey).ctl.Visible) Then
                        If (gblnMsgBoxView) Then
                            app_MsgBox(False, MSGBOXTYP.INFO, "")
                        End If
                        Select Case intKey
                            Case CTL.BTNOK
                                io_SetValue(IOTODLL.AD_USER, 1)
                            Case CTL.BTNESC
                                io_SetValue(IOTODLL.AD_USER, 2)
                        End Select
                        intSts = STS.WAITPHASE
                    End If
                End If

            ' A user abort takes priority over a program abort, giving SKIPPED instead of FAILED.
            ' With neither flag set the result is PASSED. Only ESC stays visible so the user can
            ' leave.
            Case STS.LAYOUTFINALE
                'fase finale dopo aborted o completata
                intSts = STS.WAITFINALE
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                If (gblnAbortUser Or gblnAbortProc) Then
                    If (gblnAbortUser) Then
                        gintProductionTestStatus = TEST_STATUS.SKIPPED
                    Else
                        gintProductionTestStatus = TEST_STATUS.FAILED
                    End If
                    str = lng_Gets(IDS.Taratura_annullata) & vbLf & _
                          strTitle & vbLf & _
                          "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")"
                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                Else
                    gintProductionTestStatus = TEST_STATUS.PASSED
                    str = lng_Gets(IDS.Taratura_completata) & vbLf & _
                          strTitle
                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                End If

            Case STS.WAITFINALE
                ' Any key finishes the run. The value returned by app_GotoPag is kept as the
                ' previous page, and the set flag makes done run in this same call.
                If (intKey > -1) Then
                    blnStsChanged = True
                    intSts = STS.done
                    intPagPrevious = CInt(app_GotoPag(gPagp))
                End If

            ' Closes any message box or progress bar, returns the IO side to IDLE and parks the
            ' machine at -1. The new page is started last.
            Case STS.done
                blnStsChanged = False
                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "")
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                io_GoProcedure(IOPROC.IDLE)
                intSts = -1
                app_StartPag(gPag, , intPagPrevious)

        End Select


        'gestione cambio stato
        If (blnStsChanged) Then GoTo nextsts

        Exit Sub
    End Sub
    '—————————————————————————————————————————————————————————————————————
End Module
