' Drives the on-screen page for the pressure test procedure as a state machine fed by calls from
' the main form, from button presses and from messages sent back by the IO layer. CtlSetup builds
' a title, a message label and OK and ESC buttons on fMain, and wTestPressioni_Automa moves
' through the states. It starts the IO procedure, shows a message for each phase the IO layer
' announces and returns the user's OK or ESC through AD_USER. At the end it shows the final
' outcome and leaves for the page computed by app_GotoPag. The current state lives in the module
' field intSts, so each call resumes where the previous one stopped.
Imports R1234YFapp.modMain
Imports R1234YFapp.modAppLayout
Imports R1234YFapp.modApp
Imports R1234YFapp.modLingue
Imports R1234YFapp.modIo


Module wTestPressioni

    ''' <summary>
    ''' Indices into gCtl.Ctl. The button index passed in mode 3 is compared against these values,
    ''' and last is the number of controls used in the range checks and the setup loop.
    ''' </summary>
    Private Enum CTL As Integer
        LBLTITLE = 0
        LBLMSGVAL
        BTNESC
        BTNOK
        last
    End Enum

    Private intSts As STS
    ''' <summary>
    ''' States of the page. The state is parked at init - 1 after done, so it matches none of these
    ''' cases until a mode 1 call resets it to init.
    ''' </summary>
    Private Enum STS As Integer
        init = 0
        LAYOUT
        STARTPROCEDURE 'PROCEDURA SU IO
        RUNPROCEDURE
        WAITPHASE
        WAITUSER
        TESTPRESSIONI
        LAYOUTFINALE
        WAITFINALE
        done = 9
    End Enum

    ''' <summary>
    ''' Shared buffer for message box text built in the warning and final states.
    ''' </summary>
    Private str As String
    Dim i As Integer

    Dim sngLimRef As Single
    Dim sng As Single

    ''' <summary>
    ''' Creates the page controls and places them on fMain, hidden except the title. The message
    ''' label becomes visible when a phase arrives, and the buttons follow the error field of IO
    ''' messages or the final state.
    ''' </summary>
    Private Function CtlSetup() As Integer

        Dim i As Integer

        '-------------------------------------
        'CARICA LAYOUT
        '-------------------------------------
        Call app_InitCtls(CTL.last - 1)
        With gCtl

            i = CTL.LBLTITLE
            .Ctl(i).Text = lng_Gets(IDS.Test_pressioni)
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, -1, 45)

            i = CTL.LBLMSGVAL
            .Ctl(i).Text = ""
            If 1 = 1 Then
                app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.MSG, 10, 90, -1, 80)
            End If
            '-------------------------------------
            'BTN
            '-------------------------------------
            i = CTL.BTNESC
            .Ctl(i).Text = lng_Gets(IDS.Esc)
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC)

            '-------------------------------------
            'BTN
            '-------------------------------------
            i = CTL.BTNOK
            .Ctl(i).Text = lng_Gets(IDS.Ok)
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK)
        End With
        ' All controls are added inside SuspendLayout and ResumeLayout, so fMain lays them out
        ' once rather than after each Add.
        With fMain
            .SuspendLayout()
            For i = 0 To CTL.last - 1
                gCtl.Ctl(i).ctl.Visible = False
                .Controls.Add(gCtl.Ctl(i).ctl)
            Next
            gCtl.Ctl(0).ctl.Visible = True    'pagina1
            .ResumeLayout(False)
        End With

    End Function


    ''' <summary>
    ''' intMode selects the input. 1 restarts from init, 2 forces the state to intParam, 3 passes a
    ''' pressed control index, and 4 passes an IO message in intParam with its option in intOption.
    ''' Mode 0 only runs the state machine.
    ''' </summary>
    Public Sub wTestPressioni_Automa(Optional intMode As Integer = 0,
                        Optional intParam As Integer = -1,
                        Optional intOption As Integer = -1)
        ' Target computed by app_GotoPag in WAITFINALE and handed to app_StartPag in the done
        ' state of the same call.
        Dim [set] As modApp.PAG = modApp.PAG.init
        Dim intBtnPrv As Integer = -1
        Dim IOmsg As modIo.IOMSG = modIo.IOMSG._NONE
        Static iCmdOld As Integer = -2
        Dim IOopt As Integer = -1
        Dim IOerrorfield As Integer = -1
        Dim fd As modIo.FSID

        Dim blnNoLoop As Boolean


        '----------------------------------
        'riceve comandi da main
        '----------------------------------
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam      'cmd
        If intMode = 3 Then intBtnPrv = intParam   'btn
        If intMode = 4 Then                         'msg da io
            IOmsg = intParam
            IOopt = intOption
        End If

        '----------------------------------
        'display dbg
        '----------------------------------
        fMain.lblDbg.Text = "Sep=" & modIo.Io_strConvert(ADCVAL.P2_SEPARATORE)
        fMain.lblCount.Text = "Lp=" & modIo.Io_strConvert(ADCVAL.P1_LP)
        fMain.lblDbg1.Text = "Pb=" & modIo.Io_strConvert(ADCVAL.P3_BOMBOLA)

        '----------------------------------
        'gestione messaggi da io
        '----------------------------------
        If IOmsg > modIo.IOMSG._NONE AndAlso IOmsg <> modIo.IOMSG.ORARIO1SEC Then
        End If
        '----------------------------------
        'imposta error/warning
        '----------------------------------
        If IOmsg = modIo.IOMSG._ERROR Or
           IOmsg = modIo.IOMSG._WARNING Or
           IOmsg = modIo.IOMSG.FASE_START Then
            ' The high 16 bits of the option carry command flags and the low 16 bits the option
            ' itself. For IOopt = &H30021, the flags are &H30000 and the option is 33. Each button
            ' is visible only when its flag bit is set, since a nonzero And result converts to
            ' True.
            IOerrorfield = IOopt And &HFFFF0000
            IOopt = IOopt And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = IOerrorfield And modIo.ERRFIELDCOMANDBIT.b17_ESC
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = IOerrorfield And modIo.ERRFIELDCOMANDBIT.b16_OK
        End If

        'TORNA A LAVORO !!!
        If IOmsg = modIo.IOMSG.FASE_START Then
            '----------------------------------
            'gestione nuova fase
            '----------------------------------
            fd = IOopt
            ' The remaining low 16 bits are read as the phase id. The progress bar is closed at
            ' every new phase and reopened by the next INTERVALTIME message.
            app_GetProcPhase_RemoteAssistance(fd)
            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

            io_DebugString("       *app PHA: " & fd.ToString, False)
            modIo.io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)
            ' Phases that need the operator set WAITUSER, so the next OK or ESC press is answered.
            ' The TESTPRESSIONI phase only changes the text and keeps the current state, as the IO
            ' layer moves on by itself.
            Select Case fd


                Case FSID.TESTPRESSIONI_MSG1
                    app_PageSign("P01")
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Collegare_i_tubi_di_servizio_alla_vettura_ed_aprire_i_rispettivi_rubunetti) & vbCrLf & lng_Gets(IDS.Premere_OK_per_continuare)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER  'attende pressione OK o ESC da utente

                Case FSID.TESTPRESSIONI_MSG2
                    app_PageSign("P02")
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Accendere_il_sistema_ac_della_vettura_ed_eseguire_il_test_delle_pressioni)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER  'attende pressione OK o ESC da utente

                Case FSID.TESTPRESSIONI_MSG3
                    app_PageSign("P03")
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Al_termine_del_test_chiudere_il_rubinetto_del_tubo_di_servizio_di_alta_pressione_e_premere_ok_per_proseguire)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER  'attende pressione OK o ESC da utente

                Case FSID.TESTPRESSIONI
                    app_PageSign("P04")
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Test_pressioni_in_corso_ELLIPSIS)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True

                Case FSID.CARICA_HOSE_EQUAL
                    app_PageSign("P05")
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Equalizzazione_tubi)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER  'attende pressione OK o ESC da utente

                Case FSID.CARICA_HOSE_CLEAR
                    app_PageSign("P06")
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Text = lng_Gets(IDS.Pulizia_tubi)
                    gCtl.Ctl(CTL.LBLMSGVAL).ctl.Visible = True
                    intSts = STS.WAITUSER  'attende pressione OK o ESC da utente
            End Select
        End If

        ' Runs after the phase handling on the same option value, so a warning's low 16 bits
        ' select the case below.
        Select Case IOmsg

            Case modIo.IOMSG._WARNING
                Select Case IOopt
                    ' Warnings 33 and 34 each show an instruction box, beep, notify remote
                    ' assistance and wait for the user. Their answer is sent through AD_USER like
                    ' a phase answer.
                    Case 33
                        str = lng_Gets(IDS.Scollegare_tubi_HP) & vbLf &
                            lng_Gets(IDS.Collegare_tubo_LP) & vbLf &
                            lng_Gets(IDS.Accendere_l_impianto_AC_al_massimo)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        'DISCONNECT_HP_LP_CONNECTED_SWITCHON_AC
                        io_DisconnectHosesBeep()
                        app_GetMsg_RemoteAssistance(modApp.TYPE_MSG_RA.DISCONNECT_HP_CONNECT_LP_SWITCHON_AC)
                        intSts = STS.WAITUSER

                    Case 34
                        str = lng_Gets(IDS.Scollegare_tubo_LP) & vbLf &
                              lng_Gets(IDS.Spegnere_l_impianto_AC) & vbLf &
                              lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                        'DISCONNECT_LP_CONNECTED_SWITCHOFF_AC
                        io_DisconnectHosesBeep()
                        app_GetMsg_RemoteAssistance(modApp.TYPE_MSG_RA.DISCONNECT_LP_SWITCHOFF_AC)
                        intSts = STS.WAITUSER

                End Select
            ' INTERVALTIME gives the total time. It is kept as text for the elapsed/total label
            ' and opens the bar with IOopt as its range.
            Case modIo.IOMSG.INTERVALTIME
                'aggiorna PRB
                modApp.gstrTTime = IOopt
                fMain.lblDbg2.Text = modApp.gstrTTime
                app_ProgressBar(True, PROGRESSTYP.SETUP, 0, IOopt)

            ' Each one second tick moves the bar to the elapsed value, but only while the bar is
            ' shown.
            Case modIo.IOMSG.ORARIO1SEC
                'aggiorna PRB
                If gblnPrgBarView = True Then
                    fMain.lblDbg2.Text = CStr(IOopt) & "/" & gstrTTime
                    app_ProgressBar(True, PROGRESSTYP.VALUE, IOopt, 100)
                End If

            Case modIo.IOMSG.DATVALUECHANGED

        End Select

        '----------------------------------------------------------------------
        ' FINE PROCEDURA
        '----------------------------------------------------------------------
        If IOmsg = modIo.IOMSG.PROCEDURECOMPLETE Then
            'se proc.compl ritorna esc/esc/ok allora metto procedura terminata da app
            If IOopt >= 2 AndAlso gblnAbortUser = False Then
                'procedura annullata
                gblnAbortProc = True
                gblnAbortProcId = IOopt
            End If
            intSts = STS.LAYOUTFINALE
        End If

        '----------------------------------------------------------------------
        '----------------------------------------------------------------------
        Do
            blnNoLoop = False

            ' Lets pending form events run before each pass.
            Application.DoEvents()

            If iCmdOld <> intSts Then iCmdOld = intSts

            Select Case intSts
                Case STS.init

                    Call app_TogliControlli(fMain, False)
                    blnNoLoop = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT

                    Call CtlSetup()
                    gblnOnChangePag = False
                    blnNoLoop = True
                    intSts = STS.STARTPROCEDURE

                ' The state is advanced before the procedure is started. RUNPROCEDURE then waits
                ' for PROCEDURESTART from a later mode 4 call.
                Case STS.STARTPROCEDURE
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(modIo.IOPROC.TESTPRESSIONI, 0)

                Case STS.RUNPROCEDURE
                    If IOmsg = modIo.IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If

                Case STS.WAITPHASE
                    'attende salti automatici da io

                    '---------------------------------------------
                Case STS.WAITUSER
                    'attende pressione OK o ESC da utente
                    If intBtnPrv > -1 And intBtnPrv < CTL.last Then
                        If gCtl.Ctl(intBtnPrv).ctl.Visible Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            Select Case intBtnPrv
                                Case CTL.BTNOK
                                    io_SetValue(modIo.IOTODLL.AD_USER, 1)
                                Case CTL.BTNESC
                                    io_SetValue(modIo.IOTODLL.AD_USER, 2)
                            End Select
                            modApp.gstrMsgProcedure = ""
                            intSts = STS.WAITPHASE
                        End If
                    End If

                    '---------------------------------------------
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

                    If gblnAbortUser Or gblnAbortProc Then
                        '--------------------------------------------
                        'set messaggio qda ident abortito
                        modIo.ShowMessageError(gblnAbortProcId, gblnAbortUser, IDS.Procedura_annullata)
                    Else
                        '--------------------------------------------
                        'procedura completata
                        str = lng_Gets(IDS.Procedura_completata)
                        app_MsgBox(True, MSGBOXTYP.INFO, str)
                    End If

                Case STS.WAITFINALE
                    ' Any visible control in range ends the page. [set] is computed here and used
                    ' by the done state in the next pass of the loop.
                    If intBtnPrv > -1 And intBtnPrv < CTL.last Then
                        If gCtl.Ctl(intBtnPrv).ctl.Visible Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            blnNoLoop = True
                            intSts = STS.done
                            [set] = app_GotoPag(modApp.gPagp)
                        End If
                    End If

                ' Hides the debug labels, closes any box and progress bar, and returns the IO
                ' layer to IDLE. It then parks the state and opens the next page, and exits the
                ' loop because blnNoLoop is False.
                Case STS.done
                    'esce da pagina
                    blnNoLoop = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    io_GoProcedure(modIo.IOPROC.IDLE, 0)
                    intSts = STS.init - 1
                    iCmdOld = -2
                    app_StartPag(modApp.gPag, -1, [set])


            End Select
            If blnNoLoop = False Then Exit Do
            intBtnPrv = -1
        Loop

    End Sub

End Module
