' Runs the oil-drain page as a state machine that the caller drives by calling wScaricoOlio_Automa
' again and again, each call carrying at most one event: a reset, a forced state, a pressed
' control code or an IO message with its parameter. Each call first handles IO messages (button
' flags, phase changes, progress, pressure display, completion), then steps intSts in a loop that
' repeats only while a state asks for another pass. CtlSetup builds the title label and the OK/Esc
' buttons on fMain and, under EN metric, passes OnEvent_AppLayout to app_EventLayout with True.
' The done state passes a handler with False, resets the separator display, returns the IO layer
' to IDLE and starts the next page. Drain results leave the module through gsngOlioRecuperato and
' gblnOilDrainSucceded; everything else is kept in module fields between calls.
Option Explicit On
Module wScaricoOlio
    ''' <summary>
    ''' Values are used directly as indices into modAppLayout.gCtl.Ctl and as the accepted range of
    ''' pressed control codes, so the order must match the creation loop in CtlSetup; last is only
    ''' the count sentinel.
    ''' </summary>
    Private Enum CTL As Integer
        LBLMSG0
        ''
        ''BUTTONS
        ''
        BTNESC
        BTNOK
        ''
        last
    End Enum

    ''' <summary>
    ''' Normal path is init, LAYOUT, STARTPROCEDURE, RUNPROCEDURE, WAITPHASE; warning 4 and error 5
    ''' detour through the message states and back to WAITPHASE, and PROCEDURECOMPLETE leads to
    ''' LAYOUTFINALE, WAITFINALE, done, or straight to done on page R00.
    ''' </summary>
    Private Enum STS As Integer
        init
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        CHKBOTT
        CHKBOTT_MSGBOX
        CHKBOTT_MSGBOX_WAITUSER
        DRAIN_MSGBOX
        DRAIN_MSGBOX_WAITUSER
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum

    ''' <summary>
    ''' Survives between calls; set to -1 after done, a value no Case matches, so later calls only
    ''' run the event area until mode 1 or 2 sets a state again.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Holds -9999 until a run, becomes 0 on PROCEDURESTART and takes gauDat(1).s on
    ''' PROCEDURECOMPLETE.
    ''' </summary>
    Public gsngOlioRecuperato As Single = -9999

    ''' <summary>
    ''' Set only at PROCEDURECOMPLETE: True when gauDat(2).s is above zero, so a reading of 0 marks
    ''' the drain as failed.
    ''' </summary>
    Public gblnOilDrainSucceded As Boolean = False

    Private sngRecuperabile As Single
    Private sngDaRecuperare As Single
    Private sngBase As Single

    Private iomReplaceFilter As modIo.IOMSG
    Private sngRefFiltered As Single
    Private sngRefToChangeFilter As Single

    ''' <summary>
    ''' Copy of gauDat(2).s taken at completion; only its sign matters, deciding
    ''' gblnOilDrainSucceded.
    ''' </summary>
    Private sngFiltrato As Single
    ''' <summary>
    ''' Shared buffer for the text of whichever message box the current state shows.
    ''' </summary>
    Private strMsg As String

    ''' <summary>
    ''' Reacts only to UDMPRESSIONI with unit code 0, repainting the separator area with param1;
    ''' other codes and units do nothing.
    ''' </summary>
    Public Sub OnEvent_AppLayout(ByVal code As modApp.EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        Select Case code
            Case modApp.EVNT.UDMPRESSIONI
                Select Case param2 'codice tipo udm (vedi UdmPressioni() )
                    Case 0
                        modAppLayout.app_PaintPressureSeparator(107, 199, modAppLayout.GMODEDRAW.FONDOTESTO, "...", param1)
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Result s is never assigned, so the function always returns 0; callers use it for its side
    ''' effects.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim s As Integer

        ' Passes CTL.last - 1, which is 2, the highest index; the loop below then creates Ctl(0)
        ' to Ctl(2).
        modAppLayout.app_InitCtls(CInt(CTL.last - 1))
        ''****************************************
        '' CTL                                    * 
        ''****************************************
        With modAppLayout.gCtl
            Dim i As Integer

            i = CInt(CTL.LBLMSG0)
            .Ctl(i).Text = modLingue.lng_Gets(modLingue.IDS.Scarico_olio)
            modAppLayout.app_LayoutAndSetCtl(i, modAppLayout.CTLLAYOUTTYPE.TITLE, 10, 42, -1, 45, modAppLayout.BTNHORMAP.last, modAppLayout.CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

            i = CInt(CTL.BTNESC)
            .Ctl(i).Text = modLingue.lng_Gets(modLingue.IDS.Esc)
            modAppLayout.app_LayoutAndSetCtl(i, modAppLayout.CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, modAppLayout.BTNHORMAP.ESC, modAppLayout.CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

            i = CInt(CTL.BTNOK)
            .Ctl(i).Text = modLingue.lng_Gets(modLingue.IDS.Ok)
            modAppLayout.app_LayoutAndSetCtl(i, modAppLayout.CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, modAppLayout.BTNHORMAP.OK, modAppLayout.CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        End With '//  With modAppLayout.gCtl
        ''
        fMain.SuspendLayout()
        ' Each control is added hidden; the label becomes visible on FASE_START and the buttons
        ' through the IO flags or the final states, and the hidden ones cannot be pressed because
        ' the wait states check Visible.
        For i As Integer = 0 To CInt(CTL.last - 1)
            With modAppLayout.gCtl.Ctl(i)
                .ctl.Visible = False
                fMain.Controls.Add(.ctl)
            End With
        Next
        fMain.ResumeLayout(False)

        ' Registration and the removal in done both depend on gidMetrica being EN, so it must not
        ' change while the page is open or the handler is left registered.
        If modApp.gidMetrica = modApp.GMETRICA.EN Then
            Dim hndLayout As New modAppLayout.evnt_AppLayoutEventHandler(AddressOf OnEvent_AppLayout)
            modAppLayout.app_EventLayout(CType(0, modApp.EVNT), hndLayout, True)
        End If
        ''
        ''Ripristina
        ''
        If modIo.gblnViewSeparator Then
            ' The -9999 sentinel differs from any reading, so the comparison in the automa
            ' repaints at the first pass with a real pressure.
            modAppLayout.gsngPressureSeparatorPrec = -9999
            modAppLayout.app_PaintPressureSeparator(107, 199, modAppLayout.GMODEDRAW.FONDOTESTO, "...", -1)
        End If
        ''
        Return s
    End Function

    ''' <summary>
    ''' Static sts_prec remembers the last logged state across calls so only state changes are
    ''' written to the debug log.
    ''' </summary>
    Public Sub wScaricoOlio_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        Static sts_prec As Integer = -2
        Dim blnInterno As Boolean
        Dim pagp As modApp.PAG

        Dim fsidRC As modIo.FSID
        Dim oamCode As Integer
        Dim iomMsg As modIo.IOMSG
        Dim iomParam As Integer
        Dim iomOptionH As Integer

        pagp = modApp.PAG.init
        oamCode = -1
        iomMsg = CType(-1, modIo.IOMSG)
        iomParam = -1
        iomOptionH = -1
        ' Mode 1 restarts from init, 2 jumps to state intParam, 3 delivers control code intParam,
        ' 4 delivers IO message intParam with parameter intOption; mode 0 only steps the current
        ' state with no event.
        If (intMode = 1) Then intSts = STS.init
        If (intMode = 2) Then intSts = CType(intParam, STS)
        If (intMode = 3) Then oamCode = CInt(intParam)
        If (intMode = 4) Then iomMsg = CType(intParam, modIo.IOMSG) : iomParam = CInt(intOption)
        ' Debug labels are refreshed on every call, whatever the mode.
        fMain.lblDbg.Text = modIo.Io_strConvert(modIo.ADCVAL.P2_SEPARATORE, -999999, False)
        fMain.lblCount.Text = modIo.Io_strConvert(modIo.ADCVAL.B3_OLIOOUT, -999999, False)
        ''
        ''   AREA EVENTI
        ''
        If (CInt(iomMsg) > -1) Then modIo.io_DebugString("     !app MSG: " & iomMsg.ToString, False)
        ''
        If (iomMsg = modIo.IOMSG._ERROR Or iomMsg = modIo.IOMSG._WARNING) Then
            ' For errors and warnings the high word carries button flags and the low word the
            ' code: &H20005 gives options &H20000, showing Esc and hiding OK, and code 5, which
            ' WAITPHASE then reads as a failed drain.
            iomOptionH = iomParam And &HFFFF0000
            iomParam = iomParam And &HFFFF
            modAppLayout.gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = CBool(iomOptionH And &H20000)
            modAppLayout.gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = CBool(iomOptionH And &H10000)
        End If
        ''
        ''
        ''
        If (iomMsg = modIo.IOMSG.FASE_START) Then
            ' The parameter is the phase id, also reported to remote assistance; the bottle-check
            ' phase hides the progress bar and enters CHKBOTT, the drain phase enters WAITPHASE,
            ' and other phases only get logged.
            fsidRC = CType(iomParam, modIo.FSID)
            Call modApp.app_GetProcPhase_RemoteAssistance(fsidRC)
            modIo.io_DebugString("       *app PHA: " & fsidRC.ToString, False)
            Select Case fsidRC
                Case modIo.FSID.DRAIN_OIL_CHKBOTT
                    modAppLayout.app_PageSign("D01")
                    ''
                    If (modAppLayout.gblnPrgBarView) Then modAppLayout.app_ProgressBar(False, modAppLayout.PROGRESSTYP.SETUP, 0, 100)
                    intSts = STS.CHKBOTT
                    ' Without a named procedure in progress the label falls back to the flushing
                    ' text over the drain text.
                    If (gstrProcedureInProgress = "") Then
                        modAppLayout.gCtl.Ctl(0).ctl.Text = modLingue.lng_Gets(modLingue.IDS.Flushing) & vbLf & modLingue.lng_Gets(modLingue.IDS.Scarico_olio_ELLIPSIS)
                    Else
                        modAppLayout.gCtl.Ctl(0).ctl.Text = gstrProcedureInProgress & vbLf & modLingue.lng_Gets(modLingue.IDS.Scarico_olio_ELLIPSIS)
                    End If
                    modAppLayout.gCtl.Ctl(0).ctl.Visible = True

                Case modIo.FSID.DRAIN_OIL
                    modAppLayout.app_PageSign("D02")
                    intSts = STS.WAITPHASE
                    If (gstrProcedureInProgress = "") Then
                        modAppLayout.gCtl.Ctl(0).ctl.Text = modLingue.lng_Gets(modLingue.IDS.Flushing) & vbLf & modLingue.lng_Gets(modLingue.IDS.Scarico_olio_ELLIPSIS)
                    Else
                        modAppLayout.gCtl.Ctl(0).ctl.Text = gstrProcedureInProgress & vbLf & modLingue.lng_Gets(modLingue.IDS.Scarico_olio_ELLIPSIS)
                    End If
                    modAppLayout.gCtl.Ctl(0).ctl.Visible = True
            End Select
        End If
        ' INTERVALTIME sets the progress bar range to the total time and stores it as text, so
        ' ORARIO1SEC can show elapsed/total while the bar is visible.
        If (iomMsg = modIo.IOMSG.INTERVALTIME) Then
            gstrTTime = CStr(iomParam)
            fMain.lblDbg2.Text = gstrTTime
            modAppLayout.app_ProgressBar(True, modAppLayout.PROGRESSTYP.SETUP, 0, iomParam)
        End If
        If (iomMsg = modIo.IOMSG.ORARIO1SEC) Then
            If (modAppLayout.gblnPrgBarView) Then
                fMain.lblDbg2.Text = CStr(iomParam) & "/" & gstrTTime
                modAppLayout.app_ProgressBar(True, modAppLayout.PROGRESSTYP.VALUE, iomParam, 100)
            End If
        End If

        ''
        '' VISUALIZZAZIONE PRESSIONE In Processo
        ''
        '	Modifica bug 81: inizio
        If (modIo.gblnViewSeparator = True) Then
            ' Repaints only when gauAdc(5).s has changed since the last paint, so a steady
            ' pressure causes no redraw.
            If (modAppLayout.gsngPressureSeparatorPrec <> modIo.gauAdc(5).s) Then
                modAppLayout.gsngPressureSeparatorPrec = modIo.gauAdc(5).s
                Dim strdbgVal As String
                strdbgVal = modAppLayout.app_ValVideo(modAppLayout.DIMENSION.PRESSIONE, modIo.gauAdc(5).s, False, CType(-1, modIo.ADCVAL), 0, -1)
                modAppLayout.app_PaintPressureSeparator(107, 199, modAppLayout.GMODEDRAW.FONDOTESTO, strdbgVal, -1)
            End If
        End If
        '	Modifica bug 81: fine
        '';--------------------------------------------------------------------------
        '';                   TRATTAMENTO TERMINATO
        '';--------------------------------------------------------------------------
        If (iomMsg = modIo.IOMSG.PROCEDURECOMPLETE) Then
            ' Read here, before the state loop, so the completion is handled in the same call;
            ' parameter 2 without a user abort marks the run as aborted by the program.
            gsngOlioRecuperato = modIo.gauDat(1).s

            sngFiltrato = modIo.gauDat(2).s

            gblnOilDrainSucceded = CType(IIf(sngFiltrato > 0.0, True, False), Boolean)
            If (iomParam = 2 AndAlso Not gblnAbortUser) Then
                gblnAbortProc = True
            End If

            ' On page R00 the final message is skipped and the page change is requested at once;
            ' the loop then runs done in this same call.
            If (gPagp = PAG.R00) Then
                intSts = STS.done
                pagp = CType(app_GotoPag(gPagp), PAG)
            Else
                intSts = STS.LAYOUTFINALE
            End If
        End If
        ''
        ''
        ''
        Do
            blnInterno = False
            System.Windows.Forms.Application.DoEvents()
            If (sts_prec <> CType(intSts, Integer)) Then sts_prec = CType(intSts, Integer) : modIo.io_DebugString("   #app STS: " & intSts.ToString, False)
            Select Case intSts
                Case STS.init
                    modAppLayout.app_TogliControlli(fMain, False)
                    blnInterno = True
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    blnInterno = True
                    intSts = STS.STARTPROCEDURE
                ' No extra pass is requested, so RUNPROCEDURE waits for a later call that carries
                ' PROCEDURESTART.
                Case STS.STARTPROCEDURE
                    intSts = STS.RUNPROCEDURE
                    modIo.io_GoProcedure(modIo.IOPROC.SCARICOOLIO, 0)
                Case STS.RUNPROCEDURE
                    If (iomMsg = modIo.IOMSG.PROCEDURESTART) Then
                        gsngOlioRecuperato = 0.0F
                        intSts = STS.WAITPHASE
                    End If
                Case STS.WAITPHASE
                    ' Only error 5 and warning 4 change state here; any other code is ignored and
                    ' the state keeps waiting.
                    If (iomMsg = modIo.IOMSG._ERROR) Then
                        Select Case iomParam
                            Case 5
                                ''Erroe Scarico  fallito
                                intSts = STS.DRAIN_MSGBOX : blnInterno = True
                        End Select
                    End If
                    If (iomMsg = modIo.IOMSG._WARNING) Then
                        Select Case iomParam
                            Case 4
                                intSts = STS.CHKBOTT_MSGBOX : blnInterno = True
                        End Select
                    End If
                ' CHKBOTT reacts only to warning 4, like WAITPHASE, and ignores errors.
                Case STS.CHKBOTT
                    If (iomMsg = modIo.IOMSG._ERROR) Then
                    End If
                    If (iomMsg = modIo.IOMSG._WARNING) Then
                        Select Case iomParam
                            Case 4
                                intSts = STS.CHKBOTT_MSGBOX : blnInterno = True
                        End Select
                    End If
                Case STS.CHKBOTT_MSGBOX
                    ' For the PSA unit configuration the low-oil alarm is appended to gstrMsgAlarm
                    ' with a '#' separator and gstrDateAlarm is stamped with
                    ' year/month/day;hour:minute; when IndexOf returns 0 or less.
                    strMsg = modLingue.lng_Gets(modLingue.IDS.Controllo_olio_boccetto) & vbLf & modLingue.lng_Gets(modLingue.IDS.Premere_OK_per_continuare)
                    modAppLayout.app_MsgBox(True, modAppLayout.MSGBOXTYP.INFO, strMsg, -1, False, "")
                    ''
                    If (gUnitConfiguration = UNITCONFIGRATION.PSA) Then
                        If (gstrMsgAlarm.IndexOf(modLingue.lng_Gets(IDS.Drained_Oil_low)) <= 0) Then
                            gstrMsgAlarm &= modLingue.lng_Gets(modLingue.IDS.Controllo_olio_boccetto) & ":" & modLingue.lng_Gets(modLingue.IDS.Drained_Oil_low) & "#"
                            gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"
                        End If

                    End If
                    ''
                    modApp.app_GetMsg_RemoteAssistance(TYPE_MSG_RA.CHECK_OIL_OUT_BOTTLE)
                    ' The box stays open without another pass; the next call carrying a control
                    ' code continues.
                    intSts = STS.CHKBOTT_MSGBOX_WAITUSER
                Case STS.CHKBOTT_MSGBOX_WAITUSER
                    ' A code is accepted only inside the CTL range and only for a visible control;
                    ' a visible label with code 0 also closes the box but sends no answer.
                    If (oamCode > -1 And oamCode < CInt(CTL.last)) Then
                        If (modAppLayout.gCtl.Ctl(oamCode).ctl.Visible) Then
                            If (modAppLayout.gblnMsgBoxView) Then modAppLayout.app_MsgBox(False, modAppLayout.MSGBOXTYP.INFO, "", -1, False, "")
                            modAppLayout.gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                            modAppLayout.gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False
                            ''
                            Select Case oamCode
                                Case CInt(CTL.BTNOK)
                                    ' OK answers 1 and Esc answers 2 to the IO layer through
                                    ' AD_USER.
                                    modIo.io_SetValue(modIo.IOTODLL.AD_USER, 1)
                                Case CInt(CTL.BTNESC)
                                    modIo.io_SetValue(modIo.IOTODLL.AD_USER, 2)
                            End Select
                            ' Only the bottle-check path clears gstrMsgProcedure before returning
                            ' to WAITPHASE.
                            gstrMsgProcedure = ""
                            intSts = STS.WAITPHASE
                        End If
                    End If
                Case STS.DRAIN_MSGBOX
                    strMsg = modLingue.lng_Gets(modLingue.IDS.Scarico_fallito)
                    modAppLayout.app_MsgBox(True, modAppLayout.MSGBOXTYP.ALARM, strMsg, -1, False, "")
                    intSts = STS.DRAIN_MSGBOX_WAITUSER
                ' Same handling as the bottle-check wait, but after a failed drain, and
                ' gstrMsgProcedure is left unchanged.
                Case STS.DRAIN_MSGBOX_WAITUSER
                    If (oamCode > -1 And oamCode < CInt(CTL.last)) Then
                        If (modAppLayout.gCtl.Ctl(oamCode).ctl.Visible) Then
                            If (modAppLayout.gblnMsgBoxView) Then modAppLayout.app_MsgBox(False, modAppLayout.MSGBOXTYP.INFO, "", -1, False, "")
                            modAppLayout.gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                            modAppLayout.gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = False
                            ''
                            Select Case oamCode
                                Case CInt(CTL.BTNOK)
                                    modIo.io_SetValue(modIo.IOTODLL.AD_USER, 1)
                                Case CInt(CTL.BTNESC)
                                    modIo.io_SetValue(modIo.IOTODLL.AD_USER, 2)
                            End Select
                            intSts = STS.WAITPHASE
                        End If
                    End If
                ' On abort, with a vehicle database selected outside an Asanet procedure, both
                ' buttons are shown and OK means yes to clearing the vehicle data; on success
                ' outside MENURRR the page changes at once.
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE
                    If (gblnAbortUser Or gblnAbortProc) Then
                        If ((gblnDbAutoSelected Or gblnDbPersonalSelected) And (Not gblnAsanetProcedure)) Then
                            ' The IIf picks the user or program text depending on which abort flag
                            ' caused the failure.
                            strMsg = modLingue.lng_Gets(modLingue.IDS.Scarico_fallito) & vbLf & "(" & IIf(gblnAbortUser, modLingue.lng_Gets(modLingue.IDS.Utente), modLingue.lng_Gets(modLingue.IDS.Programma)) & ")" & vbLf & modLingue.lng_Gets(modLingue.IDS.Cancellare_dati_veicolo) & "? " & modLingue.lng_Gets(modLingue.IDS.Esc) & " = " & modLingue.lng_Gets(modLingue.IDS.No) & "; " & modLingue.lng_Gets(modLingue.IDS.Ok) & " = " & modLingue.lng_Gets(modLingue.IDS.Si)
                            modAppLayout.gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = True
                            modAppLayout.gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = True
                        Else
                            strMsg = modLingue.lng_Gets(modLingue.IDS.Scarico_fallito) & vbLf & "(" & IIf(gblnAbortUser, modLingue.lng_Gets(modLingue.IDS.Utente), modLingue.lng_Gets(modLingue.IDS.Programma)) & ")"
                        End If
                        modAppLayout.app_MsgBox(True, modAppLayout.MSGBOXTYP.ALARM, strMsg, -1, False, "")
                    Else
                        If (gPagp = PAG.MENURRR) Then
                            ''
                            modAppLayout.gCtl.Ctl(CInt(CTL.BTNOK)).ctl.Visible = False
                            modAppLayout.gCtl.Ctl(CInt(CTL.BTNESC)).ctl.Visible = True
                            strMsg = modLingue.lng_Gets(modLingue.IDS.Scarico_completato) & vbLf & modAppLayout.app_ValVideo(modAppLayout.DIMENSION.CAPACITA, gsngOlioRecuperato, False, CType(-1, modIo.ADCVAL), 0, -1)
                            modAppLayout.app_MsgBox(True, modAppLayout.MSGBOXTYP.INFO, strMsg, -1, False, "")
                        Else
                            blnInterno = True
                            intSts = STS.done
                            pagp = CType(app_GotoPag(gPagp), PAG)
                        End If
                    End If
                ' Any control code ends the page here without the visibility check; only OK clears
                ' the database selection flags, and only when one of them was set.
                Case STS.WAITFINALE
                    If (oamCode > -1) Then
                        If (gblnDbAutoSelected Or gblnDbPersonalSelected) Then
                            Select Case oamCode
                                Case CInt(CTL.BTNOK)
                                    gblnDbAutoSelected = False
                                    gblnDbPersonalSelected = False
                            End Select
                        End If
                        blnInterno = True
                        intSts = STS.done
                        pagp = CType(app_GotoPag(gPagp), PAG)
                    End If
                ' Cleanup undoes CtlSetup: handler removal, separator redraw on plain background,
                ' hidden debug labels, closed message and progress bar, IO back to IDLE.
                Case STS.done
                    If (blnInterno) Then modIo.io_DebugString("Aiuto: blnInterno settato!!", False)
                    ''
                    ''Ripristina
                    ''
                    If (modApp.gidMetrica = modApp.GMETRICA.EN) Then
                        Dim hndLayout As New modAppLayout.evnt_AppLayoutEventHandler(AddressOf OnEvent_AppLayout)
                        modAppLayout.app_EventLayout(CType(0, modApp.EVNT), hndLayout, False)
                    End If
                    ''
                    ''Ripristina
                    ''
                    If (modIo.gblnViewSeparator) Then
                        modAppLayout.gsngPressureSeparatorPrec = -9999
                        modAppLayout.app_PaintPressureSeparator(107, 199, modAppLayout.GMODEDRAW.FONDO, "...", -1)
                    End If
                    ''
                    blnInterno = False

                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    ''
                    If (modAppLayout.gblnMsgBoxView) Then modAppLayout.app_MsgBox(False, modAppLayout.MSGBOXTYP.INFO, "", -1, False, "")
                    If (modAppLayout.gblnPrgBarView) Then modAppLayout.app_ProgressBar(False, modAppLayout.PROGRESSTYP.SETUP, 0, 100)
                    ''
                    modIo.io_GoProcedure(modIo.IOPROC.IDLE, 0)
                    ''
                    intSts = CType(-1, STS)
                    sts_prec = -2
                    ' pagp comes from app_GotoPag on every path through the states into done; a
                    ' state forced to done by mode 2 passes PAG.init.
                    modApp.app_StartPag(CInt(gPag), -1, CInt(pagp))
            End Select
            ' Leaves the loop unless the state just handled asked for another pass in this call.
            If (blnInterno = False) Then Exit Do
            ''
            oamCode = -1
        Loop
        ''
    End Sub

End Module
