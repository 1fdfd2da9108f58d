''' <summary>
''' Runs the page that sets the refrigerant tank tare, as a state machine driven through repeated
''' calls to wSetTankTare_Automa. Mode 1 resets the page. In that same call the machine clears the
''' form, builds the controls with CtlSetup and starts the SETTANK_TARE procedure in the IO layer.
''' Later calls bring IO messages (mode 4) or pressed control indexes (mode 3). Phase messages
''' decide which controls show, and the user's answer goes back through io_SetValue(AD_USER, 1 or
''' 2). The state lives in the module fields between calls; at the end the test status is recorded,
''' the IO layer returns to idle and page gPag is started.
''' </summary>
Module wSetTankTare
#Region "Variables"
    ''' <summary>
    ''' States of the machine. init and LAYOUT set blnExit False, so a mode 1 call passes through
    ''' init, LAYOUT and STARTPROCEDURE in one go and returns in RUNPROCEDURE.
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
    ''' Each value is an index into gCtl.Ctl, and pressed buttons arrive as these same values in
    ''' intBtn. last is the count sentinel, so indexes 0 to last-1 cover the six real controls.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        TXTTARE
        LBTARE
        LBUNIT
        BTNESC
        BTNOK
        last
    End Enum
    ''' <summary>
    ''' Kept between calls; every call carries on from the state left here.
    ''' </summary>
    Dim intSts As STS
    Dim str As String
    Dim i As Integer
    ''' <summary>
    ''' Tare read from the text box; -1 means no valid value was entered.
    ''' </summary>
    Dim sngTankTare As Single
#End Region
#Region "setup"
#End Region
#Region "Ctl"
    ''' <summary>
    ''' Gives each control its text and layout, then adds them all to fMain hidden. Visibility is
    ''' set later by the phase and message handling in wSetTankTare_Automa.
    ''' </summary>
    Private Function CtlSetup() As Integer
        app_InitCtls(CTL.last - 1)
        '
        Dim k As Integer
        '
        k = 0
        ' Index 0 is CTL.LBLTITLE.
        gCtl.Ctl(k).Text = lng_Gets(IDS.Settagio_tara_bombola_refrigerante)
        app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.TITLE, 10, 42)
        '
        k = CTL.LBTARE
        gCtl.Ctl(k).Text = lng_Gets(IDS.Tara)
        app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.DESMINI, 10, 310, 230)
        '
        k = CTL.TXTTARE
        ' Placeholder value; phase SET_TANK_TARE_INPUT overwrites it with the stored tare.
        gCtl.Ctl(k).Text = app_ValVideo(DIMENSION.PESOK, 14)
        ' The "00.000" mask matches the Format used when the tare is shown in the input phase.
        app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.INPUTUSER, 110, 110, 100, , , , 5, "00.000")
        CType(gCtl.Ctl(k).ctl, clsEditMobile).Numeric = True
        '
        k = CTL.LBUNIT
        gCtl.Ctl(k).Text = app_GetsUdm(DIMENSION.PESOK)
        app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.UDMMINI, 220, 115, 30)
        '
        k = CTL.BTNESC
        gCtl.Ctl(k).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)
        '
        k = CTL.BTNOK
        gCtl.Ctl(k).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

        '
        'con SuspendLayout sembra più veloce (un refresh solo)
        fMain.SuspendLayout()
        ' All controls start hidden, so only the phase handling decides what appears.
        For k = 0 To CTL.last - 1
            gCtl.Ctl(k).ctl.Visible = False
            fMain.Controls.Add(gCtl.Ctl(k).ctl)
        Next k
        fMain.ResumeLayout(False)
    End Function
#End Region
    ''' <summary>
    ''' intMode 0 runs the current state with no input. 1 resets to init, 2 forces state intParam, 3
    ''' passes a pressed control index, and 4 passes an IO message in intParam with its parameter in
    ''' intOption.
    ''' </summary>
    Sub wSetTankTare_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Static so it survives calls. -2 matches no state, so the first state is always logged.
        Static intStsOld As Integer = -2
        Dim blnExit As Boolean
        Dim objPhase As FSID
        Dim intBtn As Integer = -1
        ' -1 means no message, so every message branch below is skipped on calls with modes 0 to
        ' 3.
        Dim objMsg As IOMSG = -1
        Dim paramExt As Integer = -1
        Dim intProcStatusOld As Integer = -1
        Dim pagPrevExt As PAG = PAG.init
        '
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then intBtn = intParam 'valore ritornato dal tasto "premuto"
        If intMode = 4 Then
            'modalita comunicazione da IODLL (intParam-->objMSG; intOption-->paramExt)
            '
            objMsg = intParam
            paramExt = intOption
            '
        End If
        '
        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA)
        '
        'warning (interlock)
        If objMsg > -1 AndAlso objMsg <> IOMSG.ORARIO1SEC Then
            io_DebugString("     !app MSG: " & objMsg.ToString)
        End If
        If objMsg = IOMSG._ERROR Or objMsg = IOMSG._WARNING Or objMsg = IOMSG.FASE_START Then
            ' The high 16 bits carry button flags and the low 16 bits the value. For example,
            ' &H30037 shows both ESC and OK and leaves paramExt = &H37 = 55.
            intProcStatusOld = paramExt And &HFFFF0000
            paramExt = paramExt And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (intProcStatusOld And &H20000) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (intProcStatusOld And &H10000) <> 0
        End If
        '
        If objMsg = IOMSG.FASE_START Then
            '
            objPhase = paramExt
            ' For FASE_START, the low half of the parameter is the phase id.
            app_GetProcPhase_RemoteAssistance(objPhase)
            '
            If gblnPrgBarView Then
                app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            End If
            '
            io_DebugString("       *app PHA: " & objPhase.ToString())
            Call io_GetString(0, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)
            '
            Select Case objPhase
                ' Start phase: everything hidden except the title while the machine waits for the
                ' next phase.
                Case FSID.SET_TANK_TARE_START
                    Call app_PageSign("TT0")
                    '
                    For i = 0 To CTL.last - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next i
                    '
                    intSts = STS.WAITPHASE
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                Case FSID.SET_TANK_TARE_INPUT
                    Call app_PageSign("TT1")
                    '
                    gCtl.Ctl(CTL.TXTTARE).ctl.Text = Format(CSng(app_ValVideo(DIMENSION.PESOK, gauDat(0).s)), "00.000")
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBTARE).ctl.Visible = True
                    gCtl.Ctl(CTL.TXTTARE).ctl.Visible = True
                    gCtl.Ctl(CTL.LBUNIT).ctl.Visible = True
                    gCtl.Ctl(CTL.TXTTARE).ctl.Focus()
                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    '
                    intSts = STS.INPUT_USER
                Case Else
                    ' An unknown phase signs the page with "?" plus its number padded to three
                    ' with "?". For example, phase 7 gives "?7??", and the title shows the phase
                    ' name.
                    str = "?" + CStr(objPhase).PadRight(3, "?"c)
                    Call app_PageSign(str)
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Text = objPhase.ToString()
                    gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
            End Select
        End If
        '
        If objMsg = IOMSG.INTERVALTIME Then
            ' The total time is kept as text and used as the progress bar range; each ORARIO1SEC
            ' message then shows "elapsed/total".
            gstrTTime = CStr(paramExt)
            fMain.lblDbg2.Text = gstrTTime
            app_ProgressBar(True, PROGRESSTYP.SETUP, 0, paramExt)
        End If
        '
        If objMsg = IOMSG.ORARIO1SEC AndAlso gblnPrgBarView Then
            fMain.lblDbg2.Text = CStr(paramExt) & "/" & gstrTTime
            Call app_ProgressBar(True, PROGRESSTYP.VALUE, paramExt, 100)
        End If
        '
        If objMsg = IOMSG.PROCEDURECOMPLETE Then
            ' A parameter of 2 or more is taken as an abort code. A user abort already set keeps
            ' priority, because gblnAbortProc is then left unset.
            If paramExt >= 2 Then
                gblnAbortProcId = paramExt
                If Not gblnAbortUser Then gblnAbortProc = True
            End If
            ' Completion jumps to the final layout from whatever state the machine is in.
            intSts = STS.LAYOUTFINALE
        End If
        '
        Do Until blnExit
            blnExit = True
            System.Windows.Forms.Application.DoEvents()
            '
            If intSts <> intStsOld Then
                intStsOld = intSts
                io_DebugString("   #app STS: " & intSts.ToString())
            End If
            '
            Select Case intSts
                Case STS.init
                    '
                    Call app_TogliControlli(fMain, False)
                    blnExit = False
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    Call CtlSetup()
                    gblnOnChangePag = False
                    blnExit = False
                    intSts = STS.STARTPROCEDURE
                Case STS.STARTPROCEDURE
                    intSts = STS.RUNPROCEDURE
                    ' After this the machine waits for PROCEDURESTART before it watches for
                    ' warnings.
                    io_GoProcedure(IOPROC.SETTANK_TARE)
                Case STS.RUNPROCEDURE
                    If objMsg = IOMSG.PROCEDURESTART Then
                        gsngOlioRecuperato = 0
                        intSts = STS.WAITPHASE
                    End If
                Case STS.WAITPHASE

                    ' Only _WARNING messages with codes 54 to 57 act here; any other message
                    ' leaves the state unchanged.
                    Select Case objMsg
                        Case IOMSG._WARNING
                            Select Case paramExt
                                Case 54
                                    '
                                    str = lng_Gets(IDS.Modalita_automatica_QUESTION)
                                    ' Codes 54 and 55 show a box and wait for a button in
                                    ' EWID_WAITUSER.
                                    Call app_MsgBox(True, MSGBOXTYP.INFO, str, , True)
                                    intSts = STS.EWID_WAITUSER
                                Case 55
                                    '
                                    str = lng_Gets(IDS.Modalita_automatica_EXCLAMATION) + vbLf + lng_Gets(IDS.Controllare_che_non_ci_sia_refrigerante_nella_bombola)
                                    Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                                    intSts = STS.EWID_WAITUSER
                                Case 56
                                    '
                                    str = lng_Gets(IDS.Attendere_prego)
                                    ' Code 56 only shows an alarm box and keeps waiting for
                                    ' further messages.
                                    Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                                    intSts = STS.WAITPHASE
                                Case 57
                                    '
                                    Call app_MsgBox(False, MSGBOXTYP.INFO, "")
                                    ' Only OK is offered here.
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                                    intSts = STS.WAITPHASE
                            End Select
                    End Select
                Case STS.INPUT_USER
                    ' Only a real control index from a mode 3 call counts; -1 and out-of-range
                    ' values do nothing.
                    If intBtn > -1 And intBtn < CTL.last Then
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        Select Case intBtn
                            Case CTL.BTNOK
                                gCtl.Ctl(CTL.BTNOK).ctl.Focus()
                                '
                                intSts = STS.WAITPHASE
                                ' The text is accepted only if it is numeric and greater than -1.
                                ' Text that is not numeric keeps -1 and is refused, and so does
                                ' any value of -1 or less.
                                sngTankTare = -1
                                str = gCtl.Ctl(CTL.TXTTARE).ctl.Text
                                If app_IsNumericString(str) Then
                                    sngTankTare = CSng(str)
                                    ' With the EN metric and SAE off, the value is converted from
                                    ' EN to EU before it is stored.
                                    If gidMetrica = GMETRICA.EN Then
                                        If Not gblnSAE Then sngTankTare = app_ValConvert(sngTankTare, DIMENSION.PESOK, GMETRICA.EN, GMETRICA.EU)
                                    End If
                                End If
                                If sngTankTare > -1 Then
                                    gauDat(0).s = sngTankTare
                                    gauTare(0).sngTara = sngTankTare
                                    ' Stores the tare in both tables and answers the IO layer with
                                    ' 1; ESC answers with 2.
                                    io_SetValue(IOTODLL.AD_USER, 1)
                                Else
                                    ' On bad input the buttons come back and the state returns to
                                    ' INPUT_USER, so the user can retry.
                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Dati_errati), 1000)
                                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                                    gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
                                    intSts = STS.INPUT_USER
                                    gCtl.Ctl(CTL.TXTTARE).ctl.Focus()
                                End If
                            Case CTL.BTNESC
                                ' ESC only hides the buttons and answers 2; the next phase message
                                ' from the IO layer decides what follows.
                                io_SetValue(IOTODLL.AD_USER, 2)
                        End Select
                    End If
                Case STS.EWID_WAITUSER
                    If intBtn > -1 And intBtn < CTL.last Then
                        ' Hidden buttons are ignored, so an ESC hidden by code 57 or by the flag
                        ' bits cannot cancel.
                        If gCtl.Ctl(intBtn).ctl.Visible Then
                            If gblnMsgBoxView Then Call app_MsgBox(False)
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            ' Any visible button other than OK counts as cancel.
                            If intBtn = CTL.BTNOK Then
                                io_SetValue(IOTODLL.AD_USER, 1)
                            Else
                                io_SetValue(IOTODLL.AD_USER, 2)
                            End If
                            intSts = STS.WAITPHASE
                        End If
                    End If
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    ' A user abort gives SKIPPED, a procedure abort gives FAILED, and otherwise
                    ' the result is PASSED.
                    If gblnAbortUser Or gblnAbortProc Then
                        If gblnAbortUser Then
                            gintProductionTestStatus = TEST_STATUS.SKIPPED
                        Else
                            gintProductionTestStatus = TEST_STATUS.FAILED
                        End If
                        ShowMessageError(gblnAbortProcId, gblnAbortUser, IDS.Procedura_annullata)
                    Else
                        gintProductionTestStatus = TEST_STATUS.PASSED
                        str = lng_Gets(IDS.Procedura_completata)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str)
                    End If
                ' Any visible button ends the page. blnExit is cleared so that state done runs in
                ' this same call.
                Case STS.WAITFINALE
                    If intBtn > -1 And intBtn < CTL.last Then
                        If gCtl.Ctl(intBtn).ctl.Visible Then
                            If gblnMsgBoxView Then Call app_MsgBox(False)
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            blnExit = False
                            intSts = STS.done
                            ' The page returned here is handed on to app_StartPag in state done.
                            pagPrevExt = app_GotoPag(gPagp)
                        End If
                    End If
                Case STS.done
                    If Not blnExit Then
                        io_DebugString("Aiuto: blnInterno settato!!")
                    End If
                    blnExit = True
                    '
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    '
                    If gblnMsgBoxView Then Call app_MsgBox(False)
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    '
                    io_GoProcedure(IOPROC.IDLE)
                    ' -1 matches no state, so later calls do nothing until a mode 1 or 2 call or a
                    ' phase message sets one. -2 makes the next state change log again.
                    intSts = -1
                    intStsOld = -2
                    app_StartPag(gPag, -1, pagPrevExt)
            End Select
            '
            intBtn = -1
        Loop
    End Sub
End Module
