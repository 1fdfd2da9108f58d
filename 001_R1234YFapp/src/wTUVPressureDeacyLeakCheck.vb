''' <summary>
''' Runs the pressure-decay leak-check page: it builds the page's controls, starts the leak-check
''' I/O procedure, and reacts to that procedure's messages until it ends and another page is
''' started. All work goes through the Automa routine, and the caller chooses one of four modes:
''' reset, force a state, report a touched control, or deliver an I/O message with its value. Each
''' call first turns the incoming message into label text, message boxes and a new module-level
''' state. It then runs a state loop that repeats while a state asks for another pass. Completion
''' writes the outcome to the setup values and the INI file, then starts the next page.
''' </summary>
Module wTUVPressureDeacyLeakCheck
    ''' <summary>
    ''' Current state of the page's state machine, kept across calls so that each message continues
    ''' from where the previous call stopped.
    ''' </summary>
    Dim intSts As STS
    Dim intNumVoci As Integer

    Dim intStsValue As STSVALUE

    ''' <summary>
    ''' Scratch text for the warning message boxes built in the _WARNING branch.
    ''' </summary>
    Dim str As String

    ''' <summary>
    ''' Whole minutes of elapsed time, recomputed on each DATVALUECHANGED message.
    ''' </summary>
    Dim i As Integer  'minuti  
    Dim sngLimRef As Single
    ''' <summary>
    ''' Elapsed test time in seconds, copied from gauDat before it is formatted as minutes and
    ''' seconds.
    ''' </summary>
    Dim sng As Single

    ''' <summary>
    ''' Becomes True on the first OK press when gblnViewSeparator is set, and only then does the
    ''' live separator pressure get repainted; the done state clears it.
    ''' </summary>
    Dim blnViewSeparatorOn As Boolean = False

    'descrive i controlli visibili in pagina e le funzionalità di ogni bottone
    Private Enum CTL As Integer
        'bottoni e messaggi
        LBLTITLE
        LBLMSGVAL
        BTNESC
        BTNOK
        LBLTIMEDES

        LBLTIME
        LBLTIMEUDM

        last        'numero di controlli
    End Enum

    'stato automa posizionamento 
    Private Enum STS As Integer
        init = 0
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        WAITUSER
        WAITUSER_PAUSA
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum
    Private Enum STSVALUE As Integer
        DATA_TIME
    End Enum
    ''' <summary>
    ''' intMode of the automa.
    ''' </summary>
    Private Enum Modalita As Integer
        Init = 1
        GestioneStp = 2
        gestioneLayout = 3
        messaggioIo = 4
    End Enum
    ''' <summary>
    ''' Slots of gauDat: the elapsed time in seconds, and the result flag in .a (2 passed, above 0
    ''' the system must be purged).
    ''' </summary>
    Private Enum DATO As Integer
        DTMINUTI = 0
        DTECC = 1
    End Enum
    ''' <summary>
    ''' Codes in the low 16 bits of _WARNING messages.
    ''' </summary>
    Private Enum WARNINGV As Integer
        __ATTIVA_ERRCONNESSIONE_ALIMENTAZIONE = 0
        __ATTIVA_OPERATION_FAILED = 1
        __ATTIVA_TOOLOWTEMPERATURE = 2
        __ATTIVA_TOOHIGHPRESSURE = 3
        __ATTIVA_TEST_PASSED = 4
        __ATTIVA_PAUSA = 5
    End Enum
    ''' <summary>
    ''' Values of the fTUVflag setting; the recovery page returns here when it reads PURGING.
    ''' </summary>
    Private Enum IOTUVstatus As Integer
        notset = 0
        PURGING = 3
    End Enum

    ''' <summary>
    ''' Layout-event handler registered by CtlSetup when the metric is EN. When param2 is 0 it
    ''' repaints the separator box, passing param1 through to the paint routine.
    ''' </summary>
    Public Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        Select Case code
            Case EVNT.UDMPRESSIONI
                Select Case param2
                    Case 0 'repaint
                        app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...", param1)
                End Select

        End Select
    End Sub

    ''' <summary>
    ''' Creates every control, lays it out, and adds it to fMain hidden except for the title. The
    ''' phase-start messages later decide which of the others show.
    ''' </summary>
    Private Function CtlSetup() As Integer
        ' Highest control index, since CTL.last is the count: seven controls give indices 0 to 6,
        ' and the loop below covers them all.
        Const intMaxCtl As Integer = CTL.last - 1

        app_InitCtls(intMaxCtl)

        Dim l As Integer = CTL.LBLTITLE
        gCtl.Ctl(l).Text = lng_Gets(IDS.Pressure_Decay_Leak_Check)
        app_LayoutAndSetCtl(l, CTLLAYOUTTYPE.TITLE, 10, 42, -1, 45)

        l = CTL.LBLMSGVAL
        gCtl.Ctl(l).Text = ""
        app_LayoutAndSetCtl(l, CTLLAYOUTTYPE.MSG, 10, 90, -1, 70)

        l = CTL.BTNESC
        gCtl.Ctl(l).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(l, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC)

        l = CTL.BTNOK
        gCtl.Ctl(l).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(l, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK)

        l = CTL.LBLTIMEDES
        gCtl.Ctl(l).Text = lng_Gets(IDS.tempo)
        app_LayoutAndSetCtl(l, CTLLAYOUTTYPE.DES, 3, 160, 110)

        l = CTL.LBLTIME
        gCtl.Ctl(l).Text = ""
        app_LayoutAndSetCtl(l, CTLLAYOUTTYPE.VAL, 167, 160)

        l = CTL.LBLTIMEUDM
        gCtl.Ctl(l).Text = lng_Gets(IDS.sec_DOT)
        app_LayoutAndSetCtl(l, CTLLAYOUTTYPE.UDM, 264, 168)


        ' Layout is suspended while all controls are added, so the form lays itself out once
        ' instead of once per control.
        fMain.SuspendLayout()

        For l = 0 To intMaxCtl
            gCtl.Ctl(l).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(l).ctl)
        Next
        gCtl.Ctl(0).ctl.Visible = True

        fMain.ResumeLayout(False)

        ' This registration is undone in the done state under the same metric condition, so the
        ' two must stay paired.
        If gidMetrica = GMETRICA.EN Then
            app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, True)
        End If

        If gblnViewSeparator Then
            ' Setting -9999 makes the next comparison against the live separator pressure differ,
            ' which forces a repaint of the real value.
            gsngPressureSeparatorPrec = -9999.0!
            app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...")
        End If

        CtlSetup = 0
    End Function


    ''' <summary>
    ''' State-machine entry point. intMode 1 resets, 2 sets the state to intParam, 3 passes the
    ''' touched control index in intParam, and 4 passes an I/O message in intParam with its value in
    ''' intOption.
    ''' </summary>
    Sub wTUVPressureDeacyLeakCheck_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        Dim pag As PAG
        ' Static, so the current phase survives between calls; the INTERVALTIME branch reads it to
        ' tell the leak phase apart from the others.
        Static idf As FSID
        Dim strVal As String
        Dim bln As Boolean

        ' pag is only meaningful when the done state runs in the same call that chose the target
        ' page, which happens because those states set bln to True.
        pag = PAG.init

        Dim iTouchCtl As Integer = -1
        Dim idm As IOMSG = -1
        Dim iva As Integer = -1
        Dim ivo As Integer = -1

        Static intStsPrec As Integer = -2
        Static strBuOld As String = ""

        If intMode = Modalita.Init Then
            intSts = STS.init
        End If
        If intMode = Modalita.GestioneStp Then
            intSts = intParam
        End If
        If intMode = Modalita.gestioneLayout Then
            iTouchCtl = intParam
        End If
        If intMode = Modalita.messaggioIo Then
            idm = intParam
            iva = intOption
        End If

        ' The debug labels show the raw separator, low-side and tank pressures on every call; a
        ' phase start overwrites them with an ellipsis.
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999, False)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999, False)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999, False)

        ' For errors, warnings and phase starts, the high 16 bits of the value carry button flags
        ' and the low 16 bits carry the code. For example, &H30004 shows both ESC and OK, with
        ' code 4.
        If idm = IOMSG._ERROR Or idm = IOMSG._WARNING Or idm = IOMSG.FASE_START Then
            ivo = (iva And &HFFFF0000)
            iva = (iva And &HFFFF)
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = ivo And &H20000
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = ivo And &H10000
        End If

        'inizio fase
        If idm = IOMSG.FASE_START Then
            idf = iva
            app_GetProcPhase_RemoteAssistance(idf) 'invia a remoto
            If gblnPrgBarView Then
                app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)   'uso
            End If
            ' Records the phase id as the abort id; a completion code of 2 or more later replaces
            ' it, and ShowMessageError receives the final value.
            gblnAbortProcId = iva
            gblnAbortProc = False

            io_DebugString("       *app PHA: " & idf.ToString)

            ' Fetches the I/O layer's current text into the shared message string and shows it in
            ' the debug label.
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll

            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)

            ' Each phase signs the page with its own tag and sets the message text. Only the
            ' leak-in-progress phase shows the elapsed-time labels, and every phase returns to
            ' WAITPHASE.
            Select Case idf
                Case FSID.TUVPRESSUREDECAY_INIT
                    gblnTuvPressureDecay = False

                    strBuOld = "TP1"
                    app_PageSign(strBuOld)

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Test_tenuta_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False  'valore tempopassato

                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False  'stringa timepassato

                    intSts = STS.WAITPHASE

                Case FSID.TUVPRESSUREDECAY_CLEARING
                    strBuOld = "TP2"
                    app_PageSign(strBuOld)

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Clearing_pressure_for_leak_test)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False

                    intSts = STS.WAITPHASE
                Case FSID.TUVPRESSUREDECAY_PRESSURIZING
                    strBuOld = "TP3"
                    app_PageSign(strBuOld)

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Test_tenuta_in_corso) & vbLf & lng_Gets(IDS.Pressurizzazione_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False

                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False

                    intSts = STS.WAITPHASE

                Case FSID.TUVPRESSUREDECAY_LEAKINPROGRESS
                    strBuOld = "TP4"
                    app_PageSign(strBuOld)
                    ' Selects the time display, so later DATVALUECHANGED messages write into
                    ' LBLTIME.
                    intStsValue = STSVALUE.DATA_TIME

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Test_tenuta_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Text = lng_Gets(IDS.tempo)
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True  'valore tempopassato
                    gCtl.Ctl(CTL.LBLTIME).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)

                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = True  'stringa timepassato

                    intSts = STS.WAITPHASE
            End Select
        End If

        ' INTERVALTIME gives the phase length. Outside the leak phase it becomes the progress bar
        ' maximum; during the leak phase the bar is left alone and the time labels show progress
        ' instead.
        If idm = IOMSG.INTERVALTIME Then
            gstrTTime = iva
            fMain.lblDbg2.Text = gstrTTime
            If idf <> FSID.TUVPRESSUREDECAY_LEAKINPROGRESS Then
                app_ProgressBar(True, PROGRESSTYP.SETUP, 0, iva)
            End If
        End If

        ' The 1-second tick updates the bar with iva against a maximum of 100, but only while the
        ' bar is visible.
        If idm = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = iva & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, iva, 100)
            End If
        End If

        ' Repaints only when the separator reading has changed since the last paint, so an
        ' unchanged pressure causes no redraw.
        If gblnViewSeparator And blnViewSeparatorOn Then
            If gsngPressureSeparatorPrec <> gauAdc(ADCVAL.P2_SEPARATORE).s Then
                gsngPressureSeparatorPrec = gauAdc(ADCVAL.P2_SEPARATORE).s
                strVal = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(ADCVAL.P2_SEPARATORE).s, False, -1, 0)
                app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, strVal)
            End If
        End If

        ''''''''
        '' if main active
        ''''''''
        If idm = IOMSG.DATVALUECHANGED Then
            Select Case intStsValue
                Case STSVALUE.DATA_TIME
                    sng = gauDat(DATO.DTMINUTI).s
                    ' Converts seconds to m:ss. For example, 125 s gives 2 whole minutes and 125
                    ' Mod 60 = 5, shown as "2:05".
                    i = Math.Floor(sng / 60)    'minuti
                    strVal = CStr(i) & ":" & String.Format("{0,0:d2}", CInt(Math.Floor(sng Mod 60)))
                    Try
                        ' The label is written only when intOption is 0; other values format the
                        ' time but do not display it.
                        Select Case intOption
                            Case 0
                                gCtl.Ctl(CTL.LBLTIME).ctl.Text = strVal
                        End Select
                    Catch ex As Exception
                        io_DebugString("------- IOMSG.DATVALUECHANGED [wHoseFlush_Automa()](b)")
                    End Try

            End Select
        End If
        ' A completion code of 2 or more marks the procedure as aborted, unless the user already
        ' caused the abort. Either way, the final layout state handles the result.
        If idm = IOMSG.PROCEDURECOMPLETE Then
            If iva >= 2 Then
                gblnAbortProcId = iva
                If Not gblnAbortUser Then
                    gblnAbortProc = True
                End If
            End If
            intSts = STS.LAYOUTFINALE
        End If

        ' iva here is already masked to its low 16 bits. Every warning shows a message box and
        ' waits for the user; a pause uses WAITUSER_PAUSA and clears the user-abort flag.
        Select Case idm
            Case IOMSG._WARNING
                Select Case iva
                    Case WARNINGV.__ATTIVA_ERRCONNESSIONE_ALIMENTAZIONE
                        str = vbLf & lng_Gets(IDS.Connect_both_service_hoses_to_storage_ports_and_open_both_coupler_valves) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.WAITUSER

                    Case WARNINGV.__ATTIVA_OPERATION_FAILED
                        str = lng_Gets(IDS.Leak_Test_Fallito) & vbLf & lng_Gets(IDS.Check_system_for_leak) & vbLf & lng_Gets(IDS.OK_to_repeat_test)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.WAITUSER

                    Case WARNINGV.__ATTIVA_TOOLOWTEMPERATURE
                        str = lng_Gets(IDS.Temperature_too_low_for_leak_test) & vbLf & lng_Gets(IDS.Riprovare_with_higher_temperature) & vbLf & lng_Gets(IDS.OK_per_retry)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.WAITUSER

                    Case WARNINGV.__ATTIVA_TOOHIGHPRESSURE
                        str = lng_Gets(IDS.Pressione_bombola_alta_for_leak_test) & vbLf & lng_Gets(IDS.Riprovare_once_tank_has_cooled) & vbLf & lng_Gets(IDS.OK_per_retry)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.WAITUSER

                    Case WARNINGV.__ATTIVA_TEST_PASSED
                        str = lng_Gets(IDS.Test_tenuta) & vbLf & lng_Gets(IDS.Passed)
                        app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                        intSts = STS.WAITUSER

                    Case WARNINGV.__ATTIVA_PAUSA
                        str = lng_Gets(IDS.Pausa_TUV)
                        app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.WAITUSER_PAUSA
                        gblnAbortUser = False

                End Select
        End Select

        ' Each pass handles one state. A state that sets bln to True runs the next state in the
        ' same call, while the others wait for the next call. For example, a reset runs init, then
        ' LAYOUT, then STARTPROCEDURE in a single call.
        Do
            bln = False

            Application.DoEvents()

            If intSts <> intStsPrec Then
                intStsPrec = intSts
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

                Case STS.STARTPROCEDURE
                    ' The state is moved to RUNPROCEDURE before the procedure is started, and bln
                    ' stays False, so the loop exits and waits for PROCEDURESTART.
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.TUVPRESSUREDECAYLEAKCHECK)

                Case STS.RUNPROCEDURE
                    If idm = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If

                ' Idle state: all progress here comes from the message handling above the loop.
                Case STS.WAITPHASE

                Case STS.WAITUSER_PAUSA
                    ' A touch counts only if its index is in range and the control is visible, so
                    ' taps on hidden buttons are ignored.
                    If iTouchCtl > -1 And iTouchCtl < CTL.last Then
                        If gCtl.Ctl(iTouchCtl).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False)
                            End If
                            Select Case iTouchCtl
                                Case CTL.BTNOK
                                    ' The answer goes back to the I/O layer as 1 for OK and 2 for
                                    ' ESC, and both buttons are then hidden until the next message
                                    ' sets them again.
                                    io_SetValue(IOTODLL.AD_USER, 1) 'OK lo mando al KeyTimer
                                    If gblnAbortUser Then gblnAbortUser = False    'solo su pausa
                                    ' The first OK switches on the live separator display, using
                                    ' the sentinel to force the first repaint.
                                    If gblnViewSeparator And Not blnViewSeparatorOn Then
                                        gsngPressureSeparatorPrec = -9999.0!
                                        blnViewSeparatorOn = True
                                        app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...")
                                    End If
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, 2) 'ESC lo mando al KeyTimer :)
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            End Select
                            intSts = STS.WAITPHASE
                        End If
                    End If
                ' Handles the same answers as the pause state, but hides both buttons as soon as
                ' an open message box is closed.
                Case STS.WAITUSER
                    If iTouchCtl > -1 And iTouchCtl < CTL.last Then
                        If gCtl.Ctl(iTouchCtl).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False)
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            End If
                            Select Case iTouchCtl
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                    If gblnAbortUser Then gblnAbortUser = False    'solo su pausa

                                    If gblnViewSeparator And Not blnViewSeparatorOn Then
                                        gsngPressureSeparatorPrec = -9999.0!
                                        blnViewSeparatorOn = True
                                        app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...")
                                    End If
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                                Case CTL.BTNESC    'Esc
                                    io_SetValue(IOTODLL.AD_USER, 2)
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            End Select
                            intSts = STS.WAITPHASE
                        End If
                    End If

                ' On abort, the error is shown and the page waits in WAITFINALE for a touch.
                ' Otherwise it moves to done in the same call and picks R00 when the result flag
                ' is above 0, else STBY.
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

                    If gblnAbortUser Or gblnAbortProc Then
                        ShowMessageError(gblnAbortProcId, CType(gblnAbortUser, Integer), IDS.Procedura_annullata)
                    Else
                        If gauDat(DATO.DTECC).a = 2 Then
                            Dim id As IOSETUPVAL = IOSETUPVAL.fTUVDateDecayTestPressure 'equivalente a i him'

                            ' The four-digit year, two-digit month and two-digit day make eight
                            ' digits. Mid keeps characters 3 to 8 (yymmdd), and ".0" is appended
                            ' before the string is converted to Single and stored as the test
                            ' date.
                            Dim st As String = Mid(String.Format("{0:00}{1:00}{2:00}", Now.Year, Now.Month, Now.Day), 3, 6) & ".0"
                            Dim s As Single = st
                            io_SetData(TYPEDATA.VALUE, id, s)
                            io_IniWriteValueString("R1234YF_values.ini", Nothing, id.ToString(), st)
                        End If

                        bln = True
                        intSts = STS.done

                        If gauDat(DATO.DTECC).a > 0 Then
                            pag = app_GotoPag(PAG.R00)
                        Else
                            pag = app_GotoPag(PAG.STBY)
                        End If      'gPag
                    End If

                ' Reached only after an abort. Any visible control closes the page, with the same
                ' page choice as a successful finish.
                Case STS.WAITFINALE
                    If iTouchCtl > -1 And iTouchCtl < CTL.last Then
                        If gCtl.Ctl(iTouchCtl).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False)
                            End If
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            bln = True
                            intSts = STS.done

                            If gauDat(DATO.DTECC).a > 0 Then
                                pag = app_GotoPag(PAG.R00)
                            Else
                                pag = app_GotoPag(PAG.STBY)
                            End If  'gPag
                        End If
                    End If

                ' Undoes the setup: it unregisters the layout event, erases the separator box,
                ' hides the debug labels, message box and progress bar, and puts the I/O procedure
                ' back to idle.
                Case STS.done
                    If gidMetrica = GMETRICA.EN Then
                        app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, False)
                    End If
                    If gblnViewSeparator Then
                        blnViewSeparatorOn = False
                        gsngPressureSeparatorPrec = -9999.0!
                        app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDO, "...")
                    End If

                    bln = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then
                        app_MsgBox(False)
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)   'uso
                    End If

                    io_GoProcedure(IOPROC.IDLE)
                    ' -1 matches no state, so later calls do nothing in the loop until a reset
                    ' call sets init again.
                    intSts = -1
                    intStsPrec = -2
                    idf = Nothing
                    intStsMain = STSMAIN.done
                    gPag = PAG.STBY

                    Dim st As String
                    Dim s As Single
                    ' A result flag above 0 stores PURGING (3, written as "3.00"); otherwise it
                    ' stores notset ("0.00"). The value goes both to the setup data and to the INI
                    ' file.
                    If gauDat(DATO.DTECC).a > 0 Then
                        s = IOTUVstatus.PURGING
                    Else
                        s = IOTUVstatus.notset
                    End If

                    st = String.Format("{0:F2}", s)
                    Dim id As IOSETUPVAL = IOSETUPVAL.fTUVflag 'equivalente a i him'
                    io_SetData(TYPEDATA.VALUE, id, s)
                    io_IniWriteValueString("R1234YF_values.ini", Nothing, id.ToString(), st)

                    ' Starts the page chosen earlier in this same call, with gPag already set to
                    ' STBY.
                    app_StartPag(gPag, -1, CType(pag, Integer))
            End Select

            If Not bln Then
                Exit Do
            End If
            iTouchCtl = -1
        Loop

    End Sub


End Module
