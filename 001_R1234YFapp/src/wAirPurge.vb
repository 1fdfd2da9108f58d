''' <summary>
''' Runs the air purge page as a state machine that the caller drives by calling wAirPurge_Automa
''' again and again, each time with a mode and either a control index or an I/O message and option.
''' From init, one call clears the form, builds the title and the Esc and OK buttons through
''' CtlSetup, and starts the AIRPURGE procedure. Later messages move the state: phase starts select
''' the delay or purge states, where button presses are sent on as speed values, and warnings show a
''' message box and wait for a button. PROCEDURECOMPLETE leads to done, which undoes the page setup,
''' sets the procedure to IDLE and starts the next page. State persists between calls in the module
''' field intSts and the static intStsPrec.
''' </summary>
Module wAirPurge

    ''' <summary>
    ''' Current state, kept between calls. After done it is set to -1, which matches no Case, so
    ''' later calls do nothing in the state Select until mode 1 or 2 sets it again.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Captions indexed by ID_TXT_MSG, so this array's order must match that enum.
    ''' </summary>
    Private TextMessage() As String = {"Esc", "OK", "Air Purge"}

    ''' <summary>
    ''' Indices into gCtl.Ctl. last is a sentinel, so last - 1 (2) is the highest real control index
    ''' used by CtlSetup.
    ''' </summary>
    Private Enum CTL
        LBLMSG0 = 0
        BTNESC
        BTNOK
        last
    End Enum

    Private Enum ID_TXT_MSG
        ESC = 0
        OK
        AIRPURGE
        last
    End Enum

    ''' <summary>
    ''' PROCEDURECOMPLETE code of an aborted procedure, as on the other pages.
    ''' </summary>
    Private Enum PROCEDURERESULT
        ABORTED = 2
    End Enum

    ''' <summary>
    ''' Button flags in the upper 16 bits of _ERROR and _WARNING messages, and the warning code
    ''' in the lower 16 bits.
    ''' </summary>
    Private Enum ROUTCONTROL
        EWID_VALVEBYPASSTIMEOUT = 0
        EWID_OK = &H10000
        EWID_EXIT = &H20000
    End Enum

    ''' <summary>
    ''' Buttons that choose the purge speed: OK sends 1 (slow), Esc sends 2 (fast).
    ''' </summary>
    Private Enum PROCEDURESECUREWAYINFO
        USERINPUT_ASLOW = CTL.BTNOK
        USERINPUT_ASFAST = CTL.BTNESC
    End Enum

    Private Enum STS
        init = 0
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        EWID_WAITUSER
        AIRPURGE_DELAY
        AIRPURGE
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

    ''' <summary>
    ''' Callback registered in CtlSetup for UDMPRESSIONI when the metric is GMETRICA.EN. When param2
    ''' is 0 it repaints the separator placeholder and passes param1 on.
    ''' </summary>
    Public Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        Select Case code

            Case EVNT.UDMPRESSIONI
                Select Case param2
                    Case 0
                        'Impostare il simbolo del separatore
                        app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...", param1)
                End Select

        End Select
    End Sub

    ''' <summary>
    ''' Controls are added to fMain hidden. They become visible only on the AIRPURGE_DELAY phase
    ''' start or through the button flags of an error or warning.
    ''' </summary>
    Private Function CtlSetup() As Integer

        app_InitCtls(CTL.last - 1)
        'Titolo
        With gCtl.Ctl(CTL.LBLMSG0)
            .Text = TextMessage(ID_TXT_MSG.AIRPURGE)
            app_LayoutAndSetCtl(CTL.LBLMSG0, CTLLAYOUTTYPE.TITLE, 10, 42, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK,, , )
        End With

        'Esc
        With gCtl.Ctl(CTL.BTNESC)
            .Text = TextMessage(ID_TXT_MSG.ESC)
            app_LayoutAndSetCtl(CTL.BTNESC, CTLLAYOUTTYPE.BTNH,,,,, BTNHORMAP.ESC,,,,)
        End With

        'Continua
        With gCtl.Ctl(CTL.BTNOK)
            .Text = TextMessage(ID_TXT_MSG.OK)
            app_LayoutAndSetCtl(CTL.BTNOK, CTLLAYOUTTYPE.BTNH,,,,, BTNHORMAP.OK,,,,)
        End With

        'Visualizza i controlli
        fMain.SuspendLayout()
        For Idx As Integer = 0 To CTL.last - 1
            With gCtl.Ctl(Idx)
                .ctl.Visible = False
                fMain.Controls.Add(.ctl)
            End With
        Next
        fMain.ResumeLayout(False)

        'Aggancio agli eventi che mi interessa ricevere
        If gidMetrica = GMETRICA.EN Then

            '###################################################
            'EVNT.UDMPRESSIONI - PAGES: "--"
            '###################################################
            app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout, True)
        End If

        ' The -9999 sentinel differs from any real reading, so the first Automa pass sees a change
        ' and paints the actual pressure over the "..." placeholder.
        If gblnViewSeparator Then
            gsngPressureSeparatorPrec = -9999.0F
            app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, "...")
        End If

    End Function

    ''' <summary>
    ''' intMode 0 (the default) runs a step with no input. Mode 1 resets to init, mode 2 forces
    ''' intSts to intParam, mode 3 delivers a control index in intParam, and mode 4 delivers an
    ''' IOMSG in intParam with its data in intOption.
    ''' </summary>
    Public Sub wAirPurge_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' -2 is outside the STS range and never equals a real state, so the first state seen is
        ' always logged.
        Static intStsPrec As Integer = -2
        Dim idPag As PAG = PAG.init
        Dim idphase As FSID

        Dim intRetParam As Integer = -1
        Dim intRetMess As IOMSG = -1
        Dim intRetOption As Integer = -1

        Dim intNewControl As Integer
        Dim textOnScreen As String

        Dim blnInterno As Boolean

        If intMode = 1 Then
            'Parametri per resettare la STS di partenza
            intSts = STS.init
        End If
        If intMode = 2 Then
            intSts = intParam
        End If
        If intMode = 3 Then
            intRetParam = intParam
        End If
        If intMode = 4 Then
            intRetMess = intParam
            intRetOption = intOption
        End If

        ' Debug labels are refreshed on every call, whatever the mode.
        fMain.lblDbg.Text = io_strConvert(ADCVAL.P2_SEPARATORE, -999999.0F, False)
        fMain.lblCount.Text = io_strConvert(ADCVAL.B3_OLIOOUT, -999999.0F, False)

        If intRetMess > -1 Then io_DebugString("     !app MSG: " & intRetMess.ToString)
        ' On a phase start, intOption carries the phase id. Only the delay and purge phases are
        ' acted on here.
        If intRetMess = IOMSG.FASE_START Then

            'converto le possibili fasi che mi interessano trattare (gruppo di competenza aria o olio)
            idphase = intRetOption
            app_GetProcPhase_RemoteAssistance(idphase)

            io_DebugString("       *app PHA: " & idphase.ToString)
            If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

            Select Case idphase
                Case FSID.AIRPURGE_DELAY
                    app_PageSign("A00")
                    intSts = STS.AIRPURGE_DELAY
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Text = lng_Gets(IDS.Attesa_spurgo_aria)
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True

                Case FSID.AIRPURGE
                    app_PageSign("A01")
                    intSts = STS.AIRPURGE

            End Select

        End If

        ' The maximum wait time becomes the progress bar maximum; ORARIO1SEC then updates the
        ' bar's value each second while the bar is shown.
        If intRetMess = IOMSG.INTERVALTIME Then
            'rilevato il tempo max di attesa
            gstrTTime = intRetOption
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, intRetOption)
        End If
        If intRetMess = IOMSG.ORARIO1SEC Then
            'rilevato orario
            If gblnPrgBarView Then
                fMain.lblDbg2.Text = intRetOption & "/" & gstrTTime
                app_ProgressBar(True, PROGRESSTYP.VALUE, intRetOption, 100)
            End If
        End If

        'azioni indipendeneti dalle  procedure 
        'visualizzo sempre la % di separatore se la variabile lo prevede
        If gblnViewSeparator Then
            ' Repaints only when the reading has changed, which keeps the separator text from
            ' being redrawn on every call.
            If gsngPressureSeparatorPrec <> gauAdc(ADCVAL.P2_SEPARATORE).s Then
                gsngPressureSeparatorPrec = gauAdc(ADCVAL.P2_SEPARATORE).s
                textOnScreen = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(ADCVAL.P2_SEPARATORE).s, False)
                app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDOTESTO, textOnScreen)
            End If
        End If

        ' An abort sets gblnAbortProc only when the user did not request the abort.
        If intRetMess = IOMSG.PROCEDURECOMPLETE Then
            'fine della procedura completa di ricarico
            If intRetOption = PROCEDURERESULT.ABORTED Then
                If Not gblnAbortUser Then gblnAbortProc = True
            End If
            intSts = STS.done
            idPag = app_GotoPag(gPagp)
        End If

        'errore
        If intRetMess = IOMSG._ERROR Or intRetMess = IOMSG._WARNING Then
            ' Example: option &H20005 gives button flags &H20000 and code 5, so Esc is shown and
            ' OK hidden. Option &H10000 gives OK only and code 0, which is
            ' EWID_VALVEBYPASSTIMEOUT.
            intNewControl = (intRetOption And &HFFFF0000)
            intRetOption = (intRetOption And &HFFFF)
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (intNewControl And ROUTCONTROL.EWID_EXIT) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (intNewControl And ROUTCONTROL.EWID_OK) <> 0
        End If

        Select Case intRetMess
            Case IOMSG._WARNING
                Select Case intRetOption
                    Case ROUTCONTROL.EWID_VALVEBYPASSTIMEOUT
                        'Timeout
                        textOnScreen = lng_Gets(IDS.Sorgente_serbatoio_vuoto) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                        app_MsgBox(True, MSGBOXTYP.INFO, textOnScreen)
                        intSts = STS.EWID_WAITUSER
                End Select
            Case Else
        End Select

' Loop target: a state that sets blnInterno runs the next state in the same call instead of
' waiting for the next call.
next_sts:
        blnInterno = False
        ' Lets the form process pending UI events before each state step.
        System.Windows.Forms.Application.DoEvents()

        If intSts <> intStsPrec Then
            intStsPrec = intSts
            io_DebugString("   #app STS: " & intSts.ToString)
        End If

        Select Case intSts

            ' init sets blnInterno and so does LAYOUT, so init, LAYOUT and STARTPROCEDURE all run
            ' in one call. STARTPROCEDURE does not set it, so the call ends after the procedure is
            ' started.
            Case STS.init
                app_TogliControlli(fMain, False)
                blnInterno = True
                intSts = STS.LAYOUT

            Case STS.LAYOUT
                CtlSetup()
                gblnOnChangePag = False
                blnInterno = True
                intSts = STS.STARTPROCEDURE

            Case STS.STARTPROCEDURE
                intSts = STS.RUNPROCEDURE
                io_GoProcedure(IOPROC.AIRPURGE)

            Case STS.RUNPROCEDURE
                ' The recovered-oil total is zeroed only once the procedure confirms it has
                ' started.
                If intRetMess = IOMSG.PROCEDURESTART Then
                    gsngOlioRecuperato = 0.0F
                    intSts = STS.WAITPHASE
                End If

            Case STS.WAITPHASE
                Select Case intRetMess
                    Case IOMSG.FASE_STOP
                        'fine fase
                End Select

            Case STS.AIRPURGE_DELAY
                ' Example: pressing OK delivers index 2, which matches USERINPUT_ASLOW and writes
                ' 1.0. Esc delivers index 1 and writes 2.0. Any other index is ignored.
                If intRetParam > -1 Then
                    'stato di avanzamento dello spurgo rilevato
                    Select Case intRetParam
                        Case PROCEDURESECUREWAYINFO.USERINPUT_ASLOW
                            io_SetValue(IOTODLL.AD_USER, 1.0F)
                        Case PROCEDURESECUREWAYINFO.USERINPUT_ASFAST
                            io_SetValue(IOTODLL.AD_USER, 2.0F)
                    End Select
                End If

            Case STS.AIRPURGE
                ' Same button-to-speed mapping as the delay phase, so the speed can be changed in
                ' either phase.
                If intRetParam > -1 Then
                    'stato di avanzamento dello spurgo rilevato
                    Select Case intRetParam
                        Case PROCEDURESECUREWAYINFO.USERINPUT_ASLOW
                            io_SetValue(IOTODLL.AD_USER, 1.0F)
                        Case PROCEDURESECUREWAYINFO.USERINPUT_ASFAST
                            io_SetValue(IOTODLL.AD_USER, 2.0F)
                    End Select
                End If

            Case STS.LAYOUTFINALE
                intSts = STS.WAITFINALE

            Case STS.WAITFINALE
                ' Any control index ends the page and chains into done.
                If intRetParam > -1 Then
                    blnInterno = True
                    intSts = STS.done
                    idPag = app_GotoPag(gPagp)
                End If

            ' Entered only through the valve-bypass timeout warning. Indices 0 to 2 close the
            ' message box and go back to waiting for phases.
            Case STS.EWID_WAITUSER

                'Attendo input utente
                If intRetParam > -1 And intRetParam < 3 Then
                    'Rimuovo la msgbox
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                    'Prossima sts
                    intSts = STS.WAITPHASE
                End If

            ' idPag is set only by PROCEDURECOMPLETE or WAITFINALE in this same call. In any other
            ' case it is still PAG.init.
            Case STS.done
                If blnInterno Then io_DebugString("Aiuto: blnInterno settato!!")

                'Se metrica imperiale ritorno alle unità di misura di BASE
                If gidMetrica = GMETRICA.EN Then
                    ' Counterpart of the registration in CtlSetup, made without the True argument
                    ' used there.
                    app_EventLayout(EVNT.UDMPRESSIONI, AddressOf OnEvent_AppLayout)
                End If

                If gblnViewSeparator Then
                    ' The sentinel is reset here as well, so the next painter of the separator
                    ' sees a change.
                    gsngPressureSeparatorPrec = -9999.0F
                    app_PaintPressureSeparator(107, 199, GMODEDRAW.FONDO, "...")
                End If
                blnInterno = False

                fMain.lblDbg.Visible = False
                fMain.lblCount.Visible = False
                fMain.lblDbg1.Visible = False
                fMain.lblDbg2.Visible = False

                If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO)
                If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

                io_GoProcedure(IOPROC.IDLE)
                ' intStsPrec goes back to -2 so the next call logs the state again.
                intSts = -1
                intStsPrec = -2
                app_StartPag(gPag, -1, idPag)
        End Select

        ' intRetParam is cleared before looping, so one button press is handled by only one state.
        If blnInterno Then
            intRetParam = -1
            GoTo next_sts
        End If

    End Sub

End Module
