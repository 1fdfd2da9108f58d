''' <summary>
''' Runs an operator-guided UL calibration page as a state machine driven by messages from the
''' procedure library. CtlSetup builds a title, a value field, a unit label, a message label and
''' OK/ESC buttons on fMain. wCalUL_Automa is then called over and over; each call brings a reset, a
''' forced state, a control click or a library message. Library messages set which buttons show,
''' which phase page is signed and how the progress bar moves, while the module-level intSts
''' advances from setup to a waiting loop. In that loop warnings and errors open message boxes,
''' operator answers go back through io_SetValue, and on completion a pass, skip or fail test status
''' is recorded before the next page opens.
''' </summary>
Module wSetUL

    ''' <summary>
    ''' Values are indices into gCtl.Ctl and also the click codes in uch, so their order must match
    ''' the layout in CtlSetup; last equals the control count, giving loops 0 to last - 1 and click
    ''' checks uch &lt; last.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        TXTVALPOT
        LBMSG
        LBUNIT
        BTNESC
        BTNOK


        last
    End Enum

    ''' <summary>
    ''' States held in intSts between calls; init and LAYOUT chain straight on in the same call,
    ''' while the others wait for the next message or click.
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
    ''' Codes in the low 16 bits of _WARNING and _ERROR messages of the UL calibration.
    ''' </summary>
    Private Enum ECD
        CAL_MIN = 0
        CAL_CONFIRM = 1
        CAL_MEASUREMENT = 2
        WAITSENSOR_RESET = 3
        ERR_NO_POT = 4
        ERR_OVER_LIMIT = 5
        ERR_WRONG_CALIBRATION_WEIGHT = 6
    End Enum
    ''' <summary>
    ''' io_GetString index of the library message text.
    ''' </summary>
    Private Enum IOD
        MSG_PREVENT = 0
    End Enum
    ''' <summary>
    ''' Operator answer sent with IOTODLL.AD_USER.
    ''' </summary>
    Private Enum IO_USER
        OK = 1
        ESC = 2
    End Enum
    Private intSts As STS
    ''' <summary>
    ''' Shared scratch text for message boxes and page signs, and a module-level loop index, reused
    ''' by every pass of wCalUL_Automa.
    ''' </summary>
    Private str As String
    Private i As Integer
    Private sngFilterWeight As Single

    ''' <summary>
    ''' Creates the six page controls hidden; the return value is always 0 because intRe is never
    ''' assigned.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim intRe As Integer
        Dim ictl As Integer

        ' Receives the highest control index, which is 5 for the six controls above.
        app_InitCtls(CTL.last - 1)

        ictl = 0
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Taratura_DIGITAL_POT_UL)
        app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.TITLE, 10, 42)

        ictl = CTL.LBMSG
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Valore_UL)
        app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.DESMINI, 10, 310, 230)

        ictl = CTL.TXTVALPOT
        gCtl.Ctl(ictl).Text = "0"
        app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.VAL, 110, 110, 100, , , , 10)

        ictl = CTL.LBUNIT
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.punti)
        app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.UDMMINI, 220, 110, 30)

        ictl = CTL.BTNESC
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

        ictl = CTL.BTNOK
        gCtl.Ctl(ictl).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(ictl, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        ' Adding the hidden controls inside a suspended layout avoids repeated relayouts;
        ' wCalUL_Automa later makes them visible from the library's flags.
        fMain.SuspendLayout()
        For ictl = 0 To CTL.last - 1
            gCtl.Ctl(ictl).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(ictl).ctl)
        Next ictl
        fMain.ResumeLayout(False)

        Return intRe
    End Function


    ''' <summary>
    ''' intMode 1 restarts at init, 2 forces the state in intParam, 3 passes a clicked control index
    ''' in intParam, and 4 passes a library message in intParam with its payload in intOption; any
    ''' other mode just reruns the current state with no input.
    ''' </summary>
    Public Sub wCalUL_Automa(Optional ByVal intMode As Integer = 0, _
                        Optional ByVal intParam As Integer = -1, _
                        Optional ByVal intOption As Integer = -1)
        ' Keeps the last logged state across calls so each change is logged once; -2 matches no
        ' state, so the first state of a run is always logged.
        Static s_intFase As Integer = -2


        Dim pags As PAG = PAG.init

        Dim bln As Boolean
        Dim phase As FSID
        Dim intTime As Integer
        Dim params As Integer
        Dim msgCode As IOMSG
        Dim uch As Integer

        ' -1 marks "no click, no message, no payload", so the checks below ignore whatever the
        ' mode did not supply.
        uch = -1
        msgCode = -1
        intTime = -1
        params = -1

        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then uch = intParam
        ' In a single-line If the statement after the colon is also in the Then part, so intTime
        ' is set only in mode 4.
        If intMode = 4 Then msgCode = intParam : intTime = intOption


        fMain.lblDbg.Text = "Sep=" & io_strConvert(ADCVAL.P2_SEPARATORE)
        fMain.lblCount.Text = "Lp=" & io_strConvert(ADCVAL.P1_LP)
        fMain.lblDbg1.Text = "Pb=" & io_strConvert(ADCVAL.P3_BOMBOLA)
        If msgCode > -1 AndAlso msgCode <> IOMSG.ORARIO1SEC Then
            io_DebugString("     !app MSG: " & msgCode.ToString)
        End If
        ' The high 16 bits carry button flags and the low 16 bits the code; for example &H30001
        ' gives params &H30000, so both ESC and OK show, and intTime 1, which is CAL_CONFIRM.
        If msgCode = IOMSG._ERROR Or msgCode = IOMSG._WARNING Or msgCode = IOMSG.FASE_START Then
            params = intTime And CType(&HFFFF0000, Int32)
            intTime = intTime And CType(&HFFFF, Int32)
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (params And &H20000) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (params And &H10000) <> 0
        End If

        ' A phase start clears the debug labels to an ellipsis, closes any progress bar and shows
        ' the library's text from io_GetString.
        If msgCode = IOMSG.FASE_START Then
            phase = intTime
            app_GetProcPhase_RemoteAssistance(phase)
            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)
            io_DebugString("       *app PHA: " & phase.ToString)
            io_GetString(IOD.MSG_PREVENT, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)

            Select Case phase
                Case FSID.CAL_UL_START
                    app_PageSign("UL0")
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next i
                    ' The potentiometer field shows the value stored in gauDat at the TXTVALPOT
                    ' index; every control was hidden just before, including buttons the flags
                    ' above turned on.
                    gCtl.Ctl(CTL.TXTVALPOT).ctl.Text = CType(gauDat(CTL.TXTVALPOT).a, String)
                    gCtl.Ctl(CTL.TXTVALPOT).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    ' Jumping past the shared code keeps the configured title instead of
                    ' overwriting it with the phase name.
                    intSts = STS.WAITPHASE
                    GoTo Label1008

                Case FSID.CAL_UL_PROCEDURE
                    app_PageSign("UL1")
                    gCtl.Ctl(CTL.TXTVALPOT).ctl.Text = CType(gauDat(CTL.TXTVALPOT).a, String)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.TXTVALPOT).ctl.Visible = True

                    intSts = STS.WAITPHASE
                    GoTo Label1008
                Case Else
                    ' An unknown phase is signed with "?" plus its number padded with "?" to three
                    ' characters; phase 7 gives "?7??".
                    str = "?" & CStr(CInt(phase)).PadRight(3, "?"c)
                    app_PageSign(str)
            End Select

            gCtl.Ctl(CTL.LBLTITLE).ctl.Text = phase.ToString
            gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

        End If

Label1008:
        ' INTERVALTIME gives the total duration, kept in gstrTTime so the one-second ticks can
        ' show elapsed/total.
        If msgCode = IOMSG.INTERVALTIME Then
            gstrTTime = CType(intTime, String)
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, intTime)
        End If
        If msgCode = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = CType(intTime, String) & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, intTime, 100)
            End If
        End If
        If msgCode = IOMSG.PROCEDURECOMPLETE Then
            ' A completion code of 2 counts as a program abort unless the operator already
            ' aborted, which decides SKIPPED versus FAILED later.
            If intTime = 2 AndAlso Not gblnAbortUser Then gblnAbortProc = True
            intSts = STS.LAYOUTFINALE
        End If

' Each pass clears bln; a state sets it again only when the next state must run at once, and that
' state then sees uch cleared so a click is used once.
Loop_sts:
        bln = False
        Application.DoEvents()

        If intSts <> s_intFase Then
            s_intFase = intSts
            io_DebugString("   #app STS: " & intSts.ToString)
        End If

        Select Case intSts
            Case STS.init
                app_TogliControlli(fMain, False)

                bln = True
                intSts = STS.LAYOUT

            Case STS.LAYOUT
                CtlSetup()
                gblnOnChangePag = False

                bln = True
                intSts = STS.STARTPROCEDURE


            ' No bln here, so the call ends and RUNPROCEDURE is tested only when the next message
            ' arrives.
            Case STS.STARTPROCEDURE
                intSts = STS.RUNPROCEDURE
                io_GoProcedure(IOPROC.CAL_UL, 0)

            Case STS.RUNPROCEDURE
                ' Until the library confirms the start, every other message is ignored.
                If msgCode = IOMSG.PROCEDURESTART Then
                    gsngOlioRecuperato = 0
                    intSts = STS.WAITPHASE
                End If

            Case STS.WAITPHASE
                Select Case msgCode
                    Case IOMSG._WARNING
                        Select Case intTime
                            Case ECD.CAL_MIN
                                ' The prompt includes the sample weight from gauDat(0) in weight
                                ' units, and the operator's answer is awaited in EWID_WAITUSER.
                                str = lng_Gets(IDS.Add_UL_Calibration_Weight) & ChrW(10) & lng_Gets(IDS.UL_sample_weight_is) & ChrW(10) & app_ValVideo(DIMENSION.PESOK, gauDat(0).s) & " " & app_GetsUdm(DIMENSION.PESOK)
                                app_MsgBox(True, MSGBOXTYP.INFO, str, , True)
                                intSts = STS.EWID_WAITUSER

                            Case ECD.CAL_CONFIRM
                                str = lng_Gets(IDS.Salvare_il_valore_del_UL_QUESTION)
                                app_MsgBox(True, MSGBOXTYP.INFO, str)
                                intSts = STS.EWID_WAITUSER

                            ' These two codes stay in WAITPHASE; the sensor-reset code closes the
                            ' box and shows only OK.
                            Case ECD.CAL_MEASUREMENT
                                str = lng_Gets(IDS.Attendere_prego)
                                app_MsgBox(True, MSGBOXTYP.ALARM, str)

                            Case ECD.WAITSENSOR_RESET
                                app_MsgBox(False, MSGBOXTYP.INFO)
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        End Select

                    Case IOMSG._ERROR
                        ' Each error code shows an alarm and waits for the operator; an unknown
                        ' code changes nothing.
                        Select Case intTime
                            Case ECD.ERR_NO_POT
                                str = lng_Gets(IDS.Errore) & ChrW(10) & lng_Gets(IDS.Funzioni_Digital_POT_non_presenti_EXCLAMATION)
                                app_MsgBox(True, MSGBOXTYP.ALARM, str)
                                intSts = STS.EWID_WAITUSER

                            Case ECD.ERR_OVER_LIMIT
                                str = lng_Gets(IDS.Errore) & ChrW(10) & lng_Gets(IDS.Superato_limite_massimo_UL_EXCLAMATION)
                                app_MsgBox(True, MSGBOXTYP.ALARM, str)
                                intSts = STS.EWID_WAITUSER

                            Case ECD.ERR_WRONG_CALIBRATION_WEIGHT
                                str = lng_Gets(IDS.Errore) & ChrW(10) & lng_Gets(IDS.Wrong_UL_sample_weight_EXCLAMATION)
                                app_MsgBox(True, MSGBOXTYP.ALARM, str)
                                intSts = STS.EWID_WAITUSER

                        End Select

                    Case IOMSG.DATVALUECHANGED
                        ' The stored value is rounded by CInt, so 12.6 shows as 13 and 2.5 as 2,
                        ' and the field changes only when intOption names TXTVALPOT.
                        Dim val As Single
                        val = gauDat(CTL.TXTVALPOT).s
                        str = CInt(val)
                        Try
                            Select Case intOption
                                Case CTL.TXTVALPOT
                                    gCtl.Ctl(CTL.TXTVALPOT).ctl.Text = str
                            End Select
                        Catch ex As Exception
                            io_DebugString("------- IOMSG.DATVALUECHANGED [wVacuum_Automa()](b)")
                        End Try


                    ' These messages need no action while waiting for a phase.
                    Case IOMSG.IDLE, IOMSG.ORARIO1SEC, IOMSG.INTERVALTIME, _
                         IOMSG.PROCEDURESTART, IOMSG.FASE_START, IOMSG.PROCEDURECOMPLETE
                End Select

            Case STS.INPUT_USER

                ' OK hides the buttons, answers OK and returns to WAITPHASE; ESC answers ESC but
                ' stays in this state.
                If uch > -1 And uch < CTL.last Then
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                    Select Case uch
                        Case CTL.BTNOK
                            gCtl.Ctl(CTL.BTNOK).ctl.Focus()
                            intSts = STS.WAITPHASE
                            io_SetValue(IOTODLL.AD_USER, IO_USER.OK)
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)

                        Case CTL.BTNESC
                            io_SetValue(IOTODLL.AD_USER, IO_USER.ESC)

                    End Select
                End If

            Case STS.EWID_WAITUSER
                ' Clicks on hidden controls are ignored; any visible control other than OK is
                ' answered as ESC.
                If uch > -1 And uch < CTL.last Then
                    If gCtl.Ctl(uch).ctl.Visible Then
                        If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        If uch = CTL.BTNOK Then
                            io_SetValue(IOTODLL.AD_USER, IO_USER.OK)
                        Else
                            io_SetValue(IOTODLL.AD_USER, IO_USER.ESC)
                        End If
                        intSts = STS.WAITPHASE

                    End If
                End If


            ' No bln is set, so the result box stays up until a later click reaches WAITFINALE.
            Case STS.LAYOUTFINALE
                intSts = STS.WAITFINALE
                gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                If gblnAbortUser Or gblnAbortProc Then
                    If gblnAbortUser Then
                        gintProductionTestStatus = TEST_STATUS.SKIPPED
                    Else
                        gintProductionTestStatus = TEST_STATUS.FAILED
                    End If
                    str = lng_Gets(IDS.Procedura_annullata) & ChrW(10) & "(" & _
                        IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")"
                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                Else
                    gintProductionTestStatus = TEST_STATUS.PASSED
                    str = lng_Gets(IDS.Procedura_completata) & ChrW(10) & _
                    lng_Gets(IDS.Remove_UL_Calibration_Weight)
                    app_MsgBox(True, MSGBOXTYP.INFO, str)

                    ' The filter is disabled with argument 2 only after a successful run.
                    io_IoUtility(IOUTILITY.DISABLE_FILTER, "", 2)

                End If
            Case STS.WAITFINALE
                If uch > -1 And uch < CTL.last Then
                    If gCtl.Ctl(uch).ctl.Visible Then
                        If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        bln = True
                        intSts = STS.done
                        ' The page chosen here is passed to app_StartPag when done runs in the
                        ' same call.
                        pags = app_GotoPag(gPagp)

                    End If

                End If
            Case STS.done
                If bln Then
                    io_DebugString("Aiuto: blnInterno settato!!")

                End If

                ' Clearing bln ends the loop after cleanup.
                bln = False
                fMain.lblDbg.Visible = False
                fMain.lblCount.Visible = False
                fMain.lblDbg1.Visible = False
                fMain.lblDbg2.Visible = False

                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)

                io_GoProcedure(IOPROC.IDLE, 0)

                ' -1 matches no case, so later calls do nothing until intMode 1 or 2 sets a state;
                ' s_intFase is reset so the next run logs its first state.
                intSts = -1
                s_intFase = -2

                app_StartPag(gPag, -1, pags)


        End Select

        If bln Then
            uch = -1
            GoTo Loop_sts
        End If
    End Sub
End Module
