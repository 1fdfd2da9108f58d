' Drives one screen of a procedure that an external IO layer runs. wTUVPowerOnLeakTest_Automa is a
' state machine that is called again and again with a mode: the mode resets it, forces a state,
' relays a control index the user pressed, or delivers an IO message with its parameter. On first
' entry it clears the form, builds its controls with CtlSetup and starts
' IOPROC.TUVPOWERONLEAKTEST, then stays in WAITPHASE while messages update labels, the progress
' bar and the timer. Warning messages open a message box and wait for OK or ESC, and the choice
' goes back through io_SetValue. On completion it shows any abort message, returns to the standby
' page and unregisters the layout handler that CtlSetup registered.
Imports System.Math
Imports R1234YFapp.modApp
Imports R1234YFapp.modAppLayout
Imports R1234YFapp.modIo
Imports R1234YFapp.modLingue
Imports R1234YFapp.modPassword
Imports R1234YFapp.modStrumenti

Module wTUVPowerOnLeakTest

    '-------------------------------------------------------------------------------
    '   TYPE
    '-------------------------------------------------------------------------------
    Private Enum CTL
        ''' <summary>
        ''' Indexes into gCtl.Ctl; last is a count rather than a control, so 0 to last - 1 covers
        ''' the seven controls.
        ''' </summary>
        LBLTITLE = 0 : LBLMSGVAL : BTNESC : BTNOK : LBLTIMEDES : LBLTIME : LBLTIMEUDM : last
    End Enum

    ''' <summary>
    ''' States init, LAYOUT and STARTPROCEDURE run in one call through re-entry; WAITPHASE,
    ''' WAITUSER, WAITUSER_PAUSA and WAITFINALE are left only on a later call that carries a message
    ''' or a control index.
    ''' </summary>
    Private Enum STS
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

    ''' <summary>
    ''' Selects which gauDat value a DATVALUECHANGED message updates; it is set to DATA_TIME when
    ''' the IN_PROGRESS2 phase starts.
    ''' </summary>
    Private Enum STSVALUE
        DATA_TIME
    End Enum

    ''' <summary>
    ''' Default for the optional parameters and locals, meaning no parameter or no control code.
    ''' </summary>
    Private Const NULLFSID As Integer = -1
    ''' <summary>
    ''' Slot of gauDat with the elapsed time in seconds.
    ''' </summary>
    Private Enum DTIN
        TEMPO = 0
    End Enum

    '-------------------------------------------------------------------------------
    '   STATUS
    '-------------------------------------------------------------------------------
    Private intSts As STS
    Private intNumVoci As Integer
    Private intStsValue As STSVALUE
    ''' <summary>
    ''' str, i and sng are module-level scratch values, reused by the warning text and by the time
    ''' formatting.
    ''' </summary>
    Private str As String
    Private i As Integer
    Private sngLimRef As Single
    Private sng As Single

    '-------------------------------------------------------------------------------
    '   VARIABLES
    '-------------------------------------------------------------------------------
    Private blnViewSeparatorOn As Boolean = False

    '-------------------------------------------------------------------------------
    '   EVENTS
    '-------------------------------------------------------------------------------
    Public Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        ' Callback registered through app_EventLayout only when gidMetrica is EN. For UDMPRESSIONI
        ' with param2 = 0 it repaints the separator area with the placeholder and passes param1
        ' on; other param2 values do nothing.
        Select Case code
            Case EVNT.UDMPRESSIONI
                Select Case param2
                    Case 0 ' pressione lettura
                        app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...", param1)
                    Case Else
                End Select
        End Select
    End Sub


    '-----------------------------------------------------------------------------------------------
    '
    '-----------------------------------------------------------------------------------------------
    Private Function CtlSetup() As Integer
        ' Prepares gCtl with the same upper index that the add loop below uses.
        app_InitCtls(CTL.last - 1)

        Dim idx As Integer
        With gCtl
            idx = CTL.LBLTITLE
            .Ctl(idx).Text = lng_Gets(IDS.TUV_Power_On_Leak_Test)
            app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.TITLE, 10, 42, , 45, BTNHORMAP.last, CODCOLOR.BLACK, -1)
            ' ------------------------------------------------------------------------------------
            idx = CTL.LBLMSGVAL
            ' Left empty here; each FASE_START sets the phase text.
            .Ctl(idx).Text = ""
            app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.MSG, 10, 90, , 70)
            ' ------------------------------------------------------------------------------------
            idx = CTL.BTNESC
            .Ctl(idx).Text = lng_Gets(IDS.Esc)
            app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, CODCOLOR.BLACK, -1)
            ' ------------------------------------------------------------------------------------
            idx = CTL.BTNOK
            .Ctl(idx).Text = lng_Gets(IDS.Ok)
            app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK, CODCOLOR.BLACK, -1)
            ' ------------------------------------------------------------------------------------
            idx = CTL.LBLTIMEDES
            .Ctl(idx).Text = lng_Gets(IDS.tempo)
            app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.DES, 3, 160, 110)
            ' ------------------------------------------------------------------------------------
            idx = CTL.LBLTIME
            ' Filled in by DATVALUECHANGED once the IN_PROGRESS2 phase has armed DATA_TIME.
            .Ctl(idx).Text = ""
            app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.VAL, 167, 160)
            idx = CTL.LBLTIMEUDM
            .Ctl(idx).Text = lng_Gets(IDS.sec_DOT)
            app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.UDM, 264, 168)
        End With
        ' Every control is added hidden inside a suspended layout, then only the title is shown.
        ' The message, the time row and the buttons become visible later, through phase starts and
        ' message option bits.
        fMain.SuspendLayout()
        For idx = 0 To CTL.last - 1
            gCtl.Ctl(idx).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(idx).ctl)
        Next
        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
        fMain.ResumeLayout(False)

        ' **************  Evento grafico - per la visualizzazione delle pressione con UDM settabile
        If gidMetrica = GMETRICA.EN Then
            ' Registers OnEvent_AppLayout. The done state unregisters it under the same gidMetrica
            ' test, so the pair only matches if gidMetrica is unchanged in between.
            Dim res As Integer
            Dim Link As New evnt_AppLayoutEventHandler(AddressOf OnEvent_AppLayout)
            app_EventLayout(res, Link, True)
        End If
        ' **************  Separator (if present)
        If gblnViewSeparator = True Then
            ' Sentinel value so the first separator reading is treated as a change; until then the
            ' area shows the placeholder.
            gsngPressureSeparatorPrec = -9999
            app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...", -1)
        End If
    End Function

    ''' <summary>
    ''' Called once per event. By intMode: 1 resets to init, 2 jumps to state intParam, 3 passes a
    ''' control index in intParam, 4 passes an IO message in intParam with its argument in
    ''' intOption. In mode 4, intOption is both the message argument and, for DATVALUECHANGED, the
    ''' selector for how the time is shown.
    ''' </summary>
    Public Sub wTUVPowerOnLeakTest_Automa(Optional intMode As Integer = 0, Optional intParam As Integer = NULLFSID, Optional intOption As Integer = NULLFSID)
        ' Static, so it survives between calls; -2 matches no state.
        Static intStsOld As Integer = -2
        Dim intPagNext As PAG = PAG.init 'init automa
        ' Static phase id from the last FASE_START; INTERVALTIME checks it later to decide whether
        ' to set up the progress bar.
        Static phaseId As FSID
        Dim blnReEntrant As Boolean
        Dim lMsg As IOMSG = -1
        Dim lParam As Integer = NULLFSID
        Dim lOption As Integer = NULLFSID
        Dim lcode As Integer = NULLFSID
        Dim strLine As String
        Static strPageSign As String = ""

        If intMode = 1 Then intSts = STS.init 'init automa
        If intMode = 2 Then intSts = intParam ' start on sts
        If intMode = 3 Then lcode = intParam ' relayed command
        If intMode = 4 Then lMsg = intParam : lParam = intOption

        ' --- routine per il debug
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA)

        ' --- analisi intero di stato impostazione messaggio e phase 
        If lMsg = IOMSG._ERROR Or lMsg = IOMSG._WARNING Or lMsg = IOMSG.FASE_START Then
            ' The high 16 bits carry button options and the low 16 bits the value. For example,
            ' &H30067 gives option &H30000, which shows both ESC (&H20000) and OK (&H10000), and
            ' value &H67 = 103.
            lOption = lParam And &HFFFF0000
            lParam = lParam And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = ((lOption And &H20000) <> 0) ' abilita/disabilita tasto escape
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = ((lOption And &H10000) <> 0)
        End If

        If lMsg = IOMSG.FASE_START Then
            ' Phase id taken from the low 16 bits split off above.
            phaseId = lParam

            app_GetProcPhase_RemoteAssistance(phaseId)

            If gblnPrgBarView Then
                app_ProgressBar(False, PROGRESSTYP.SETUP)
            End If
            ' Resets the abort state for the new phase; the abort id holds the phase id until
            ' PROCEDURECOMPLETE overwrites it.
            gblnAbortProcId = lParam : gblnAbortProc = False
            io_DebugString("       *app PHA: " & phaseId.ToString, False)
            '
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)
            ' --- selezione fase da eseguire
            Select Case phaseId
                Case FSID.TUVPOWERONLEAKTEST
                    strPageSign = "TU1"
                    app_PageSign(strPageSign)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.TUV_Power_On_Leak_Test)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    intSts = STS.WAITPHASE
                Case FSID.TUVPOWERONLEAKTEST_IN_PROGRESS
                    strPageSign = "TU2"
                    app_PageSign(strPageSign)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.TUV_Power_On_Leak_Test_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = False
                    intSts = STS.WAITPHASE
                Case FSID.TUVPOWERONLEAKTEST_IN_PROGRESS2
                    strPageSign = "TU3"
                    app_PageSign(strPageSign)
                    intStsValue = STSVALUE.DATA_TIME
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.TUV_Power_On_Leak_Test_in_corso)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Text = lng_Gets(IDS.tempo)
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIME).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = True
                    intSts = STS.WAITPHASE
            End Select
        End If

        ' ## INTERVAL TIME
        If lMsg = IOMSG.INTERVALTIME Then
            ' Keeps the total as text for the "elapsed/total" label that ORARIO1SEC writes.
            gstrTTime = lParam
            fMain.lblDbg2.Text = gstrTTime
            ' In IN_PROGRESS2 the time row is shown instead, so the bar is not set up with the
            ' total.
            If phaseId <> FSID.TUVPOWERONLEAKTEST_IN_PROGRESS2 Then
                app_ProgressBar(True, PROGRESSTYP.SETUP, 0, lParam)
            End If
        End If
        ' Moves the bar only while one is visible.
        If lMsg = IOMSG.ORARIO1SEC And gblnPrgBarView Then
            fMain.lblDbg2.Text = lParam & "/" & gstrTTime  ' Time remaining
            app_ProgressBar(True, PROGRESSTYP.VALUE, lParam)
        End If

        'Gestione visualizzazione sul grafico delle pressione separatore
        If gblnViewSeparator = True And blnViewSeparatorOn = True Then
            ' Repaints only when the separator reading differs from the last painted one. Painting
            ' is on only after the user has confirmed with OK and has set blnViewSeparatorOn.
            If gsngPressureSeparatorPrec <> gauAdc(ADCVAL.P2_SEPARATORE).s Then
                gsngPressureSeparatorPrec = gauAdc(ADCVAL.P2_SEPARATORE).s
                app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, app_ValVideo(DIMENSION.PRESSIONE, gauAdc(ADCVAL.P2_SEPARATORE).s, , , , -1), -1)
            End If
        End If

        ' ### valore modificato durante la fase in corso
        If lMsg = IOMSG.DATVALUECHANGED Then
            Select Case intStsValue
                Case STSVALUE.DATA_TIME : sng = gauDat(DTIN.TEMPO).s : sng = sng
                    ' Splits seconds into minutes and a two-digit remainder: sng = 125 gives i = 2
                    ' and 125 Mod 60 = 5, formatted as "2:05".
                    i = Floor(sng / 60)
                    ' ------ aggiorna Time Remaining
                    strLine = i & ":" & String.Format("{0,0:d2}", CInt(Math.Floor(sng Mod 60)))
                    Try
                        ' Option 0 writes the time; option 1 leaves the label as it is.
                        Select Case intOption
                            Case 0 ' aggiorna solo tempo, senza label
                                gCtl.Ctl(CTL.LBLTIME).ctl.Text = strLine ' visualizzazione tempo
                            Case 1
                        End Select
                    Catch ex As Exception : io_DebugString("------- IOMSG.DATVALUECHANGED [wHoseFlush_Automa()](b)")
                    End Try
            End Select
        End If

        ' ######## PROCEDURECOMPLETE
        If lMsg = IOMSG.PROCEDURECOMPLETE Then
            ' Values 0 and 1 end without marking an abort. From 2 up, the value becomes the abort
            ' id, and gblnAbortProc is set only if the user has not already aborted.
            If lParam >= 2 Then ' se < 2 errore automa
                gblnAbortProcId = lParam
                If gblnAbortUser = False Then gblnAbortProc = True
            End If
            ' The final layout runs in the loop below within this same call.
            intSts = STS.LAYOUTFINALE
        End If

        Select Case lMsg
            Case IOMSG._WARNING
                ' 103 and 117 wait for OK or ESC in WAITUSER. 209 is a pause that waits in
                ' WAITUSER_PAUSA and clears any earlier user abort.
                If lParam = 103 Then
                    str = vbLf & lng_Gets(IDS.Connect_both_service_hoses_to_storage_ports_and_open_both_coupler_valves) _
                                        & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    intSts = STS.WAITUSER
                ElseIf lParam = 117 Then
                    str = lng_Gets(IDS.TUV_Power_On_Leak_Test) & vbLf & lng_Gets(IDS.Test_fallito) & vbLf _
                          & lng_Gets(IDS.Controllare_collegamenti) & vbLf _
                          & lng_Gets(IDS.OK_per_Ritentare_ESC_per_uscire)
                    app_MsgBox(True, MSGBOXTYP.ALARM, str)
                    intSts = STS.WAITUSER
                ElseIf lParam = 209 Then
                    str = lng_Gets(IDS.Pausa_TUV)
                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                    intSts = STS.WAITUSER_PAUSA
                    gblnAbortUser = False
                End If

            Case IOMSG._ERROR
                Select Case lParam
                End Select
        End Select

        '-----------------------------------------
        ' AUTOMA
        '-----------------------------------------
        Do
            ' Each pass handles one state. A state that sets blnReEntrant loops again within the
            ' call; otherwise the call returns and waits for the next event.
            blnReEntrant = False

            ' Lets the form process pending events between passes.
            Application.DoEvents()

            If intSts <> intStsOld Then
                intStsOld = intSts
            End If

            Select Case intSts

                Case STS.init
                    ' init, LAYOUT and STARTPROCEDURE chain within one call: clear the form, build
                    ' the controls, then start the procedure.
                    app_TogliControlli(fMain)
                    blnReEntrant = True : intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    blnReEntrant = True : intSts = STS.STARTPROCEDURE

                Case STS.STARTPROCEDURE
                    ' The state is set before the procedure is started, and the call then returns;
                    ' a later PROCEDURESTART or FASE_START moves it on to WAITPHASE.
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.TUVPOWERONLEAKTEST, 0)

                Case STS.RUNPROCEDURE
                    If lMsg = IOMSG.PROCEDURESTART Then intSts = STS.WAITPHASE

                Case STS.WAITPHASE
                    ' Idle state; all the work happens in the message handling above the loop.
                    Exit Do

                Case STS.WAITUSER_PAUSA
                    ' Only a control index inside the CTL range whose control is visible counts,
                    ' so a code for a hidden button is ignored.
                    If lcode > -1 And lcode < CTL.last Then
                        If gCtl.Ctl(lcode).ctl.Visible = True Then
                            If gblnMsgBoxView = True Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            Select Case lcode
                                Case CTL.BTNOK
                                    ' 1 tells the IO side the user chose OK; 2, below, tells it
                                    ' ESC.
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                    If gblnAbortUser Then gblnAbortUser = False
                                    ' The first OK turns on separator painting and forces a
                                    ' repaint from the placeholder.
                                    If gblnViewSeparator = True And blnViewSeparatorOn = False Then ' Gestione visualizzazione sul grafico delle pressione separatore
                                        gsngPressureSeparatorPrec = -9999
                                        blnViewSeparatorOn = True
                                        app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...", -1)
                                    End If
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False : gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, 2)
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            End Select
                            intSts = STS.WAITPHASE
                        End If
                    End If

                Case STS.WAITUSER
                    If lcode > -1 And lcode < CTL.last Then
                        If gCtl.Ctl(lcode).ctl.Visible = True Then
                            ' In this single-line If, the buttons are hidden only when a message
                            ' box was showing; each branch below hides them anyway.
                            If gblnMsgBoxView = True Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "") : gCtl.Ctl(CTL.BTNOK).ctl.Visible = False : gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            Select Case lcode
                                Case CTL.BTNOK
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                    If gblnAbortUser Then gblnAbortUser = False
                                    If gblnViewSeparator = True And blnViewSeparatorOn = False Then ' Gestione visualizzazione sul grafico delle pressione separatore
                                        gsngPressureSeparatorPrec = -9999
                                        blnViewSeparatorOn = True
                                        app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...", -1)
                                    End If
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False : gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, 2)
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = False : gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            End Select
                            intSts = STS.WAITPHASE
                        End If
                    End If

                ' On abort, the OK button is shown with the error, and the call returns to wait in
                ' WAITFINALE. Otherwise it goes straight to done with the standby page.
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    If gblnAbortUser Or gblnAbortProc Then
                        ShowMessageError(gblnAbortProcId, gblnAbortUser, IDS.Procedura_annullata)
                    Else
                        blnReEntrant = True : intSts = STS.done
                        intPagNext = app_GotoPag(PAG.STBY)
                    End If

                Case STS.WAITFINALE
                    ' Any visible control in range closes the final message and leaves for
                    ' standby.
                    If lcode > -1 And lcode < CTL.last Then
                        If gCtl.Ctl(lcode).ctl.Visible = True Then
                            If gblnMsgBoxView = True Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False : gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            blnReEntrant = True : intSts = STS.done
                            intPagNext = app_GotoPag(PAG.STBY) ' pagina successiva
                        End If
                    End If

                Case STS.done

                    ' **************  Evento grafico - per la visualizzazione delle pressione con UDM settabile
                    If gidMetrica = GMETRICA.EN Then
                        Dim res As Integer
                        Dim Link As New evnt_AppLayoutEventHandler(AddressOf OnEvent_AppLayout)
                        app_EventLayout(res, Link, False)
                    End If
                    If gblnViewSeparator = True Then
                        blnViewSeparatorOn = False
                        gsngPressureSeparatorPrec = -9999
                        app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDO, "...", -1)
                    End If
                    blnReEntrant = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView = True Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    If gblnPrgBarView = True Then app_ProgressBar(False, PROGRESSTYP.SETUP)

                    io_GoProcedure(IOPROC.IDLE, 0)
                    ' -1 matches no state, so later calls do nothing until mode 1 or 2 sets a
                    ' state; intStsOld returns to its starting -2.
                    intSts = -1
                    intStsOld = -2
                    ' esce e va alla pagina successiva
                    app_StartPag(gPag, , intPagNext) ' istanzia pagina di esecuzione fasi
            End Select

            If blnReEntrant = False Then Exit Do

            ' Cleared after the first pass, so a relayed button press acts only once even when the
            ' loop re-enters.
            lcode = -1

        Loop

    End Sub


End Module
