''' <summary>
''' Runs the vacuum-pump oil-change screen as a state machine that is re-entered through
''' wChangeVacuumOil_Automa. Callers pass a mode: 1 resets, 2 forces a state, 3 reports a pressed
''' control and 4 delivers an I/O message with its parameter. Phase messages update the labels and
''' move the module-level intSts; the Do loop then runs state steps, going round again only while a
''' step asks it to. CtlSetup builds the page's controls in the LAYOUT state, and the done state
''' shuts down the procedure and hands control to another page.
''' </summary>
Module wChangeVacuumOil
    ''' <summary>
    ''' Current state, kept between calls; after done it is set to -1, which matches no case, so
    ''' calls do nothing until mode 1 or 2 sets it again.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Shared scratch text for message-box contents.
    ''' </summary>
    Private str As String
    Private i As Integer
    Private sngLimRef As Single
    ''' <summary>
    ''' Holds gauDat(0).s while the elapsed time is formatted in CHANGEVACUUMOIL_START.
    ''' </summary>
    Private sng As Single

    ''' <summary>
    ''' Indices into gCtl.Ctl; CtlSetup and the show/hide loop rely on this order, and last is a
    ''' count marker, not a control.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        LBLMSGVAL
        LBLTIME
        BTNESC
        BTNOK
        last
    End Enum

    ''' <summary>
    ''' Mode 2 casts a raw integer into this enum, so callers depend on these numeric positions.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        WAITUSER
        WAITUSER_TOGGLE
        CHANGEVACUUMOIL_START
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

    ''' <summary>
    ''' Lays out every control, adds them all to fMain hidden and then shows only the title; the ESC
    ''' and OK buttons appear later from the masks carried by phase, error and warning messages.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim n As Integer
        modAppLayout.app_InitCtls(CTL.last - 1)

        n = 0
        ' Index 0 is CTL.LBLTITLE.
        With gCtl.Ctl(n)
            .Text = lng_Gets(IDS.Cambio_olio)
            modAppLayout.app_LayoutAndSetCtl(n, modAppLayout.CTLLAYOUTTYPE.TITLE, 10, 42, -1, -1, modAppLayout.BTNHORMAP.last, modAppLayout.CODCOLOR.BLACK)
        End With

        n = CTL.LBLMSGVAL
        With gCtl.Ctl(n)
            .Text = ""
            ' Message and time labels start empty and are filled in by the phase handlers in
            ' wChangeVacuumOil_Automa.
            app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.MSG, 10, 80, -1, -1, BTNHORMAP.last)
        End With

        n = CTL.LBLTIME
        With gCtl.Ctl(n)
            .Text = ""
            app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.VAL, 167, 140, -1, -1, BTNHORMAP.last)
        End With

        n = CTL.BTNESC
        With gCtl.Ctl(n)
            .Text = lng_Gets(IDS.Esc)
            'layout & imposta il controllo
            app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC)
        End With

        n = CTL.BTNOK
        With gCtl.Ctl(n)
            .Text = lng_Gets(IDS.Ok)
            'layout & imposta il controllo
            app_LayoutAndSetCtl(n, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK)
        End With

        'assegna a fMain tutti i controlli dichiarati
        fMain.SuspendLayout()
        ' Suspending layout batches the additions so the form does not re-layout after each
        ' control.
        For n = 0 To CTL.last - 1
            gCtl.Ctl(n).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(n).ctl)
        Next n

        'rende visibile solo il primo controllo
        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
        fMain.ResumeLayout(False)

    End Function

    ''' <summary>
    ''' Handles one event per call, then runs the state loop; mode 0 or any unknown mode just
    ''' advances the current state with no input.
    ''' </summary>
    Public Sub wChangeVacuumOil_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        Dim i As Integer
        Dim sngOil As Single
        Dim a As Boolean
        Dim strTime As String

        ' Starts at -2 so it cannot equal any real state on the first comparison; done resets it
        ' to the same value.
        Static intOldSts As Integer = -2

        Dim intCtlReq As Integer = -1
        Dim msg As IOMSG = -1

        Dim intMsgMask As Integer = -1
        Dim sngAddr As Integer = -1

        Dim intNewPag As PAG = PAG.init

        If intMode = 1 Then 'init
            intSts = STS.init
        ElseIf intMode = 2 Then 'change status
            intSts = intParam
        ElseIf intMode = 3 Then 'controllo richiesto dall'utente
            intCtlReq = intParam
        ElseIf intMode = 4 Then 'input msg da io.dll
            msg = intParam
            sngAddr = intOption
        Else 'nothing

        End If

        ' Shows three pressure readings in the debug labels on every call; a phase start
        ' overwrites them with an ellipsis.
        fMain.lblDbg.Text = "Sep=" & modIo.io_strConvert(ADCVAL.P2_SEPARATORE, -999999, False)
        fMain.lblCount.Text = "Lp=" & modIo.io_strConvert(ADCVAL.P1_LP, -999999, False)
        fMain.lblDbg1.Text = "Pb=" & modIo.io_strConvert(ADCVAL.P3_BOMBOLA, -999999, False)

        If msg > -1 And msg <> IOMSG.ORARIO1SEC Then
        End If

        ' The parameter packs button flags in the high word and the phase id in the low word. For
        ' example, 0x00030005 shows both ESC (0x20000) and OK (0x10000) and leaves phase 5.
        If msg = IOMSG.FASE_START Then 'controllo se devo attivare o meno il pulsante ESC e/o il pulsante OK
            intMsgMask = sngAddr And &HFFFF0000
            sngAddr = sngAddr And &HFFFF

            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (intMsgMask And &H20000)
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (intMsgMask And &H10000)
        End If


        If msg = IOMSG.FASE_START Then
            ' Phase messages are handled here, before the state loop, so they can move intSts
            ' whatever state is current.
            Dim phase As FSID = CType(sngAddr, FSID)
            app_GetProcPhase_RemoteAssistance(phase)
            If gblnPrgBarView Then
                app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            End If
            io_DebugString("       *app PHA: " & phase.ToString, False)
            io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)

            Select Case phase
                Case FSID.CHANGEVACUUMOIL_TIME
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = False
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False

                    ' sngOil is read as a number of minutes. For example, 135.7 truncates to 135,
                    ' and the integer division 135 \ 60 gives 2 hours with remainder 15 minutes.
                    modIo.io_GetData(0, 2, sngOil, i)

                    str = lng_Gets(IDS.Tempo_di_vita_olio) & vbLf & CLng(Decimal.Truncate(sngOil)) \ 60 & " " & lng_Gets(IDS.ore) & " " & CInt(Decimal.Remainder(Decimal.Truncate(sngOil), 60)) & " " & lng_Gets(IDS.min) & vbLf & lng_Gets(IDS.Sostituire_l_olio_QUESTION) & vbLf & lng_Gets(IDS.OK_to_change_ESC_to_exit)
                    app_MsgBox(True, MSGBOXTYP.INFO, str)
                    ' WAITUSER sends the user's OK or ESC answer back to the I/O layer.
                    intSts = STS.WAITUSER

                Case FSID.CHANGEVACUUMOIL_START
                    ' When another procedure is in progress, its name prefixes the title; the same
                    ' rule repeats in each phase below.
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Cambio_olio)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress & " " & lng_Gets(IDS.Cambio_olio)
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Attendere)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIME).ctl.Text = lng_Gets(IDS.punct_ELLIPSIS)
                    ' In this state, DATVALUECHANGED messages refresh the time label.
                    intSts = STS.CHANGEVACUUMOIL_START

                Case FSID.CHANGEVACUUMOIL_CLEARING
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Cambio_olio)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress & " " & lng_Gets(IDS.Cambio_olio)
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pulizia_unita) & vbLf & lng_Gets(IDS.Attendere_ELLIPSIS)
                    ' The label now holds two lines. The height is not reset, so later phases keep
                    ' it.
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Height = 80
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False

                    'start phase for 'empty the pump
                Case FSID.CHANGEVACUUMOIL_DRAIN
                    ' The value in gauDat(1).s is shown in capacity units as the amount of new oil
                    ' to add.
                    Dim sngmaxcapacity As Single = gauDat(1).s
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Cambio_olio)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress & " " & lng_Gets(IDS.Cambio_olio)
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Togliere_dalla_pompa_l_olio_usato_al_termine_aggiungere_circa) & " " & app_ValVideo(DIMENSION.CAPACITA, sngmaxcapacity) & app_GetsUdm(DIMENSION.CAPACITA) & " " & lng_Gets(IDS.di_olio_nuovo) & vbCrLf & lng_Gets(IDS.Premere_OK_per_continuare)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
                    intSts = STS.WAITUSER



                Case FSID.CHANGEVACUUMOIL_FILLPUMP
                    If gstrProcedureInProgress = "" Then
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Cambio_olio)
                    Else
                        gCtl.Ctl(CTL.LBLTITLE).ctl.Text = gstrProcedureInProgress & " " & lng_Gets(IDS.Cambio_olio)
                    End If

                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Aggiungere_olio_nella_pompa_fino_al_livello_corretto) & vbLf & lng_Gets(IDS.Premere_OK_per_terminare)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True


                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = False
                    intSts = STS.WAITUSER

            End Select
        End If

        ' The parameter is the total interval. It is kept as text for the "elapsed/total" debug
        ' display and sets the progress bar's range to 0 to this value.
        If msg = IOMSG.INTERVALTIME Then
            gstrTTime = CStr(sngAddr)
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, sngAddr)
        End If


        ' Each one-second tick moves the progress bar to the elapsed value, but only while the bar
        ' is shown.
        If msg = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = CStr(sngAddr) & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, sngAddr, 100)
            End If
        End If

        If msg = IOMSG.DATVALUECHANGED Then

        End If

        ' A code of 2 or more counts as a procedure abort unless the user already aborted. The
        ' final layout follows in every case, whatever the current state.
        If msg = IOMSG.PROCEDURECOMPLETE Then 'controllo se sono stati raggiunte le condizioni di fine procedura (scarico completato o timeout)

            If sngAddr >= 2 AndAlso Not gblnAbortUser Then
                gblnAbortProc = True
                gblnAbortProcId = CInt(sngAddr)
            End If

            intSts = STS.LAYOUTFINALE
        End If

        ' Error and warning parameters use the same high-word button mask as FASE_START.
        If msg = IOMSG._ERROR Or msg = IOMSG._WARNING Then
            intMsgMask = sngAddr And &HFFFF0000
            sngAddr = sngAddr And &HFFFF

            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (intMsgMask And &H20000)
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (intMsgMask And &H10000)
        End If

        Select Case msg
            Case IOMSG._ERROR
                Dim n As Integer = sngAddr

            Case IOMSG._WARNING
                Dim n As Integer = sngAddr
        End Select

        ' Every call runs at least one step. A step sets a to True when the next state should run
        ' in the same call instead of waiting for another event.
        Do
            a = False

            ' Lets the form repaint and process input between steps.
            Application.DoEvents()

            If intSts <> intOldSts Then
                intOldSts = intSts
            End If

            Select Case intSts
                Case STS.init
                    ' Removes the previous page's controls before CtlSetup adds this page's own.
                    modAppLayout.app_TogliControlli(fMain)
                    a = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    a = True

                    intSts = STS.STARTPROCEDURE

                ' The state moves to RUNPROCEDURE before the procedure starts. Argument 2 means
                ' the request came from standby, 1 means an explicit oil-change request, and no
                ' argument is a normal start. Because a stays False, the loop waits for
                ' PROCEDURESTART.
                Case STS.STARTPROCEDURE
                    intSts = STS.RUNPROCEDURE
                    If gblnRequestChangeOilFromStdby Then
                        io_GoProcedure(IOPROC.CHANGEVACUUMOIL, 2)
                    Else
                        If gblnRequestChangeOil Then
                            io_GoProcedure(IOPROC.CHANGEVACUUMOIL, 1)
                        Else
                            io_GoProcedure(IOPROC.CHANGEVACUUMOIL)
                        End If
                    End If


                Case STS.RUNPROCEDURE
                    ' Only PROCEDURESTART moves on to waiting for phases; any other message leaves
                    ' this state unchanged.
                    If msg = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If

                Case STS.WAITPHASE
                    'nop

                Case STS.WAITUSER
                    ' A press is acted on only if its index is in range and the control is
                    ' visible, so hidden buttons are ignored. The buttons are hidden here only
                    ' when a message box was open.
                    If intCtlReq > -1 And intCtlReq < CTL.last Then
                        If gCtl.Ctl(intCtlReq).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "")

                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            End If

                            Select Case intCtlReq
                                Case CTL.BTNOK
                                    ' OK sends 1 and ESC sends 2 to the I/O layer, and the screen
                                    ' then waits for the next phase.
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                Case CTL.BTNESC
                                    io_SetValue(IOTODLL.AD_USER, 2)
                            End Select
                            intSts = STS.WAITPHASE
                        End If
                    End If

                Case STS.CHANGEVACUUMOIL_START
                    If msg > -1 Then
                        Select Case msg
                            Case IOMSG.DATVALUECHANGED
                                sng = gauDat(0).s
                                ' The value is split into a whole quotient of 60 and a remainder
                                ' padded to two digits. For example, 125 becomes "2:05".
                                i = CInt(Math.Floor(sng / 60))
                                strTime = CStr(i) & ":" & String.Format("{0,0:d2}", CInt(Math.Floor(sng Mod 60)))

                                Try
                                    ' In mode 4, intOption carries the display mode, and only mode
                                    ' 0 updates the label.
                                    Select Case intOption 'contiene il modo di visualizzazione
                                        Case 0
                                            gCtl.Ctl(CTL.LBLTIME).ctl.Text = strTime
                                    End Select
                                Catch ex As Exception
                                    io_DebugString("------- IOMSG.DATVALUECHANGED [wChangeVacuumOil_Automa()](b)")
                                End Try
                        End Select
                    End If


                Case STS.LAYOUTFINALE
                    ' The state is set to WAITFINALE first, so the abort and plain-completion
                    ' branches both wait for the OK button shown here.
                    intSts = STS.WAITFINALE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    If gblnAbortUser Or gblnAbortProc Then
                        ShowMessageError(gblnAbortProcId, gblnAbortUser, IDS.Procedura_annullata)

                    Else
                        ' After a request from standby, the flag is cleared and the screen goes
                        ' straight to the pressure-decay leak-check page without waiting for the
                        ' user.
                        If gblnRequestChangeOilFromStdby Then
                            gblnRequestChangeOilFromStdby = False
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            a = True
                            intSts = STS.done
                            gblnViewRecoverWeight = True
                            intNewPag = app_GotoPag(PAG.TUVPRESSUREDECAYLEAKCHECK)
                        Else
                            ' An explicit oil-change request returns at once to the page held in
                            ' gPagp.
                            If gblnRequestChangeOil Then
                                gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                                gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                                a = True
                                intSts = STS.done
                                intNewPag = app_GotoPag(gPagp)

                            Else

                                'comunica la messaggio pagina corrente
                                str = lng_Gets(IDS.Procedura_completata) & vbLf & lng_Gets(IDS.Premere_OK_per_confermare)
                                ' A plain completion shows a confirmation box and waits in
                                ' WAITFINALE for OK.
                                app_MsgBox(True, MSGBOXTYP.INFO, str, -1)
                            End If
                        End If
                    End If

                Case STS.WAITFINALE
                    ' Any visible control pressed here ends the screen and returns to gPagp.
                    If intCtlReq > -1 And intCtlReq < CTL.last Then
                        If gCtl.Ctl(intCtlReq).ctl.Visible Then
                            If gblnMsgBoxView Then
                                app_MsgBox(False, MSGBOXTYP.INFO, "")
                            End If

                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            a = True
                            intSts = STS.done
                            intNewPag = app_GotoPag(gPagp)
                        End If
                    End If

                ' Closes the message box and progress bar, puts the I/O procedure back to idle and
                ' clears both state variables so a later init starts fresh. It then starts the
                ' page chosen earlier.
                Case STS.done

                    a = False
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
                    ' -1 matches no state, so later calls leave the page untouched.
                    intSts = -1
                    intOldSts = -2

                    app_StartPag(CInt(gPag), -1, CInt(intNewPag))
            End Select

            ' The loop ends when a step did not ask to continue.
            If Not a Then Exit Do
            ' The pressed control is cleared after the first step, so one press is handled only
            ' once.
            intCtlReq = -1

        Loop
    End Sub

End Module
