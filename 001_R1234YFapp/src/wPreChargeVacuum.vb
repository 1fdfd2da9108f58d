' Drives the pre-charge vacuum page: it builds five hidden controls on the main form, starts the
' pre-charge vacuum procedure, and updates the page as messages arrive from the I/O layer until it
' hands off to the next page. CtlSetup runs once from the LAYOUT state of wPreChargeVacuum_Automa.
' Every later call to that routine passes an init request (mode 1), a forced state (mode 2), a
' pressed control index (mode 3) or an I/O message with its payload (mode 4). The module-level
' intSts holds the page state between calls. The loop at the end of the routine runs further
' states in the same call only when a step sets blnInterno.
Option Explicit On
Option Strict On


Module wPreChargeVacuum
    Dim blnOkInput As Boolean = False
    Dim blnEditOn As Boolean = False
    Dim intEditOn As Integer = -1

    ''' <summary>
    ''' Page states. The procedure is started in STARTPROCEDURE, and done releases the page.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        WAITUSER
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

    ''' <summary>
    ''' Members are used directly as indexes into gCtl.Ctl. last is the count of controls, 5, not a
    ''' control.
    ''' </summary>
    Private Enum CTL
        TXTTIME
        LBLREFUDM
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' Impostazione delle proprietà dei controlli
    ''' </summary>
    Private Function CtlSetup() As Integer
        ' Registers the five controls with app_InitCtls, gives each its text and layout, and adds
        ' them all to fMain hidden. The phase handlers in wPreChargeVacuum_Automa decide later
        ' which of them appear.
        Dim i As Integer
        Dim itop As Integer
        Dim iDelta As Integer
        Dim idxTitle As Integer
        Dim y As Integer
        Dim iHeight As Integer


        '------------------------------
        itop = 35
        iHeight = 205

        iDelta = (iHeight - itop) \ 6
        idxTitle = 20
        y = 120

        '------------------------------
        app_InitCtls(CInt(CTL.last) - 1)

        'titolo
        i = CType(CTL.LBLTITLE, Integer)
        ' The title starts with the Carica text. Each phase message replaces it later.
        gCtl.Ctl(i).Text = lng_Gets(IDS.Carica)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, -1, 45, BTNHORMAP.last, CODCOLOR.BLACK)
        'Timer
        i = CInt(CTL.TXTTIME)
        ' Placeholder time text stays until the first DATVALUECHANGED message with intOption 0
        ' replaces it.
        gCtl.Ctl(i).Text = "..:.."
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TXT, 120,
                               120, 90, -1, BTNHORMAP.last, CODCOLOR.BLACK, 4)
        'unità di misura tempo
        i = CType(CTL.LBLREFUDM, Integer)
        gCtl.Ctl(i).Text = lng_Gets(IDS.tempo)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, 240,
                            120, 50, -1, BTNHORMAP.last, CODCOLOR.BLACK)

        'pulsante esc
        i = CType(CTL.BTNESC, Integer)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH,
                      -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK)
        'pulsante ok
        i = CType(CTL.BTNOK, Integer)
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH,
                      -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK)

        '------------------------------------------
        fMain.SuspendLayout()

        ' Layout is suspended while adding, so the five additions do not each trigger a relayout.
        ' ResumeLayout(False) then resumes without forcing an immediate pass.
        For i = 0 To CInt(CTL.last) - 1
            gCtl.Ctl(i).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        fMain.ResumeLayout(False)

    End Function

    ''' <summary>
    ''' Keeps its value between calls. Mode 1 sets it to init, mode 2 sets it to any value, and done
    ''' sets it to -1, which matches no Case, so later calls do nothing in the loop until it is set
    ''' again.
    ''' </summary>
    Private intSts As STS

    ''' <summary>
    ''' GESTIONE DELLA PAGINA
    ''' </summary>
    ''' <param name="intMode">0: elabora messaggio
    ''' 1: inizializzazioni
    ''' 2: cambio stato</param>
    ''' <param name="intParam">dipende dlla modalità</param>
    Public Sub wPreChargeVacuum_Automa(Optional ByVal intMode As Integer = 0,
                                         Optional ByVal intParam As Integer = -1,
                                         Optional ByVal intOption As Integer = -1)

        ' Works in two stages. First, mode 4 messages update controls and may move intSts. Then
        ' the state loop runs once, or more often while a state sets blnInterno. The loop resets i
        ' after each pass, so a button press from mode 3 is handled in at most one state.
        Dim blnInterno As Boolean
        ' Starts at -2, which never equals a state, so the first state seen is logged. done sets
        ' it back to -2 for the next run of the page.
        Static int_old As Integer = -2
        Dim n As Integer
        Dim id As FSID
        Dim agg As Integer
        Dim msg As IOMSG
        Dim i As Integer
        Dim pagNext As PAG = PAG.init
        Static sng As Single
        Static sng1 As Single
        Static str As String
        Static strVal As String
        Static int As Integer
        Static intTimeVuotoDefault As Integer

        ' The value -1 means "no control pressed" and "no message". Modes that do not set them
        ' leave WAITUSER and WAITFINALE idle.
        i = -1
        msg = CType(-1, IOMSG)
        agg = -1

        If intMode = 1 Then
            intSts = STS.init
        End If

        If intMode = 2 Then
            intSts = CType(intParam, STS)
        End If

        If intMode = 3 Then
            i = intParam
        End If

        If intMode = 4 Then
            msg = CType(intParam, IOMSG)
            agg = intOption
        End If
        '-------------------------------
        'verifica se è un messaggio 
        'dalla routine in dll
        '--------------------
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999, False)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999, False)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999, False)
        ' Logs every message except the once-a-second tick, which would flood the log.
        If CInt(msg) > -1 AndAlso msg <> IOMSG.ORARIO1SEC Then
            io_DebugString("     !app MSG: " & msg.ToString)
        End If

        ' For a phase-start message, agg carries the phase id. Any open progress bar is closed,
        ' and the debug labels are blanked to an ellipsis.
        If msg = IOMSG.FASE_START Then
            id = CType(agg, FSID)
            app_GetProcPhase_RemoteAssistance(id)

            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)

            io_DebugString("       *app PHA: " & id.ToString)
            'aggiunta debug=====
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)

            '====================
            Select Case id
                Case FSID.PRECHARGE_VACUUM_START
                    app_PageSign("PV0")
                    intSts = STS.WAITPHASE
                    blnEditOn = False
                    intEditOn = -1

                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text = lng_Gets(IDS.Pre_Vuoto_Leak_Test_in_corso_ELLIPSIS)
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True

                    gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                    gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.TXTTIME)).ctl.Visible = False
                    gCtl.Ctl(CInt(CTL.LBLREFUDM)).ctl.Visible = False

                ' Unlike the start phase, this one leaves the Ok button as it is.
                Case FSID.PRECHARGE_VACUUM_LEAK_TEST
                    app_PageSign("PV1")
                    intSts = STS.WAITPHASE

                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text = lng_Gets(IDS.Pre_Vuoto_Leak_Test_in_corso_ELLIPSIS)
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.TXTTIME)).ctl.Visible = False
                    gCtl.Ctl(CInt(CTL.LBLREFUDM)).ctl.Visible = False

                ' Hides everything, then shows only the title, Esc and the time with its unit.
                ' This is the only phase that shows the countdown.
                Case FSID.PRECHARGE_VACUUM_PULLING
                    app_PageSign("PV2")
                    intSts = STS.WAITPHASE
                    For n = 0 To CInt(CTL.last) - 1
                        gCtl.Ctl(n).ctl.Visible = False
                    Next
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Text = lng_Gets(IDS.Pre_Vuoto_Leak_Test_in_corso_DOT) & lng_Gets(IDS.Attendere_ELLIPSIS)
                    gCtl.Ctl(CInt(CTL.LBLTITLE)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.TXTTIME)).ctl.Visible = True
                    gCtl.Ctl(CInt(CTL.LBLREFUDM)).ctl.Visible = True
            End Select

        End If

        ' agg is the total duration. It is kept as text so each one-second tick can show
        ' "elapsed/total"; for example, totals of 300 and a tick of 42 give "42/300". The progress
        ' bar range is set to 0..agg.
        If msg = IOMSG.INTERVALTIME Then
            gstrTTime = CStr(agg)
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, agg)
        End If

        If msg = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = CStr(agg) & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, agg)
            End If
        End If

        ' Formats gauDat(0).s as minutes:seconds. For example, 125.7 gives n = 2 and Floor(125.7)
        ' Mod 60 = 5, so the text is "2:05". The text is written only when intOption is 0.
        If msg = IOMSG.DATVALUECHANGED Then

            sng = gauDat(0).s
            n = CInt(Math.Floor(sng / 60.0F))

            strVal = CStr(n) & ":" & String.Format("{0,0:d2}", CInt(Math.Floor(sng)) Mod 60)
            Try
                Select Case intOption
                    Case 0
                        gCtl.Ctl(CInt(CTL.TXTTIME)).ctl.Text = strVal
                End Select
            Catch ex As Exception
                io_DebugString("------- IOMSG.DATVALUECHANGED [wPreChargeVacuum_Automa()](b)")
            End Try


        End If

        ' An agg of 2 or more is stored as the abort cause. The process-abort flag is raised only
        ' if the user has not already aborted, so ShowMessageError later gets the right origin.
        If msg = IOMSG.PROCEDURECOMPLETE Then
            If agg >= 2 Then
                gblnAbortProcId = agg
                If Not gblnAbortUser Then gblnAbortProc = True
            End If
            intSts = STS.LAYOUTFINALE
        End If

        'condivisi tra annullamento procedura o errore
        If (msg = IOMSG._ERROR Or msg = IOMSG._WARNING) Then
            ' The upper 16 bits of agg carry button flags: &H20000 shows Esc and &H10000 shows Ok.
            ' The lower 16 bits keep the code. For example, &H3004B shows both buttons and leaves
            ' code 75.
            Dim p As Integer = (agg And &HFFFF0000)
            agg = agg And &HFFFF
            gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = (p And &H20000) <> 0
            gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = (p And &H10000) <> 0
        End If


        ' Code 75 raises the leak-test-failed alarm, and code 209 shows the pause notice. Both
        ' then wait in WAITUSER for a button press.
        If msg = IOMSG._ERROR Then
            Select Case agg
                Case 75
                    str = lng_Gets(IDS.Test_tenuta_fallito) & vbLf &
                            lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    intSts = STS.WAITUSER
                Case 209
                    str = lng_Gets(IDS.Pausa_Carica)
                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                    intSts = STS.WAITUSER
                    gblnAbortUser = False

            End Select
        End If

        ' A warning with code 209 is handled the same way as the error with code 209, including
        ' clearing the user-abort flag.
        If msg = IOMSG._WARNING Then
            Select Case agg
                Case 209
                    str = lng_Gets(IDS.Pausa_Carica)
                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                    intSts = STS.WAITUSER
                    gblnAbortUser = False

            End Select
        End If


        '----------------------------------------
        While True
            blnInterno = False
            ' Lets the form process pending events on each pass of the loop, including the first.
            Application.DoEvents()

            If intSts <> int_old Then
                int_old = CInt(intSts)
                io_DebugString("   #app STS: " & intSts.ToString)
            End If

            Select Case intSts
                Case STS.init
                    app_TogliControlli(fMain, False)
                    blnInterno = True
                    intSts = STS.LAYOUT


                Case STS.LAYOUT
                    'configurazione layout
                    'iniziliazzazioni di pagina
                    CtlSetup()
                    'inizializzaz variabili di pagina
                    gblnOnChangePag = False
                    blnInterno = True
                    intSts = STS.STARTPROCEDURE


                ' The state is moved to RUNPROCEDURE before the procedure is launched. blnInterno
                ' stays False, so the call returns and a later message advances the page.
                Case STS.STARTPROCEDURE
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.PRECAHRGEVACUUM)


                ' Only a PROCEDURESTART message moves on to WAITPHASE. Any other message leaves
                ' the state unchanged.
                Case STS.RUNPROCEDURE
                    If msg = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If


                ' Nothing is done here. Phase changes arrive as FASE_START messages, which are
                ' handled above the loop.
                Case STS.WAITPHASE
                    'attende descrizione fase appena iniziata

                Case STS.WAITUSER
                    ' Only a visible control counts, so a press on a button hidden by the error
                    ' flags is ignored. The choice is sent to the I/O layer through AD_USER, 1 for
                    ' Ok and 2 for Esc. Then the page goes back to waiting for the next phase.
                    If i > -1 And i < CInt(CTL.last) Then
                        If gCtl.Ctl(i).ctl.Visible Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                            Select Case i
                                Case CInt(CTL.BTNOK)
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                    gCtl.Ctl(i).ctl.Visible = False
                                    If gblnAbortUser Then gblnAbortUser = False

                                Case CInt(CTL.BTNESC)
                                    io_SetValue(IOTODLL.AD_USER, 2)

                            End Select

                            intSts = STS.WAITPHASE
                        End If
                    End If

                ' Reached after PROCEDURECOMPLETE. If the procedure was aborted, the error is
                ' shown and the page stops in WAITFINALE. Otherwise blnInterno carries the loop
                ' straight into done with the page chosen by app_GotoPag.
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE
                    gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                    gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = True

                    If gblnAbortUser Or gblnAbortProc Then
                        'visualizzazione errore di procedura
                        ShowMessageError(gblnAbortProcId, CInt(gblnAbortUser), IDS.Procedura_annullata)
                    Else
                        blnInterno = True
                        intSts = STS.done
                        'pagina da richiamare
                        pagNext = CType(app_GotoPag(gPagp), PAG)

                    End If

                Case STS.WAITFINALE
                    ' Any pressed control index ends the page, with no check for visibility.
                    If i > -1 Then
                        blnInterno = True
                        intSts = STS.done
                        'pagina da richiamare
                        pagNext = CType(app_GotoPag(gPagp), PAG)

                    End If

                Case STS.done
                    If blnInterno Then
                        io_DebugString("Aiuto: blnInterno settato!!")
                    End If
                    blnInterno = False

                    'chiude modalità procedura
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False

                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)

                    io_GoProcedure(IOPROC.IDLE)
                    ' Parks the page in a state that no Case handles, so later calls do nothing in
                    ' the loop until mode 1 or mode 2 restarts it.
                    intSts = CType(-1, STS)
                    int_old = -2
                    app_StartPag(CInt(gPag), -1, CInt(pagNext))

            End Select

            ' A state that does not set blnInterno ends this call. Otherwise the loop runs the new
            ' state at once, with the button press already consumed.
            If Not blnInterno Then Exit While
            i = -1
        End While


    End Sub

End Module
