''' <summary>
''' Drives the manual air purge page: a state machine that builds the page, starts the air purge
''' service procedure, lets the operator toggle the purge valve, and returns to the previous page.
''' wManualAirPurge_Automa is re-entered for each event: mode 1 restarts it, mode 2 forces a state,
''' mode 3 delivers a pressed control id, and mode 4 delivers an IO message with its parameter.
''' CtlSetup is called once from the LAYOUT state to create every control. For the EN metric
''' setting, OnEvent_AppLayout is registered there and unregistered in the done state. The
''' module-level state and valve flag carry over between calls.
''' </summary>
Module wManualAirPurge
    ''' <summary>
    ''' Current state of the automa; it persists between calls, so each event resumes where the last
    ''' one stopped.
    ''' </summary>
    Private intSts As STS
    Private Sng As Single
    Private Str As String
    ''' <summary>
    ''' Valve state as last commanded by the OK button; True means the output was set to 1.
    ''' </summary>
    Private blnOnOff As Boolean = False
    '-------------------------------------------------------------------------------
    Public Sub OnEvent_AppLayout(ByVal code As EVNT, ByVal param1 As Integer, ByVal param2 As Integer)
        Select Case code
            Case EVNT.UDMPRESSIONI
                '
                Select Case param2
                    Case 0
                        gCtl.Ctl(CTL.LBLPBUDM).ctl.Text = app_GetsUdm(CType(param1, DIMENSION))
                    Case 1
                        gCtl.Ctl(CTL.LBLPCUDM).ctl.Text = app_GetsUdm(CType(param1, DIMENSION))
                End Select
                '
        End Select
    End Sub
    '-------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------
    Private Enum CTL
        LBLPB
        LBLPBDES
        LBLPBUDM
        LBLTB
        LBLTBDES
        LBLTBUDM
        LBLPC
        LBLPCDES
        LBLPCUDM
        LBLMSG0
        BTNESC
        BTNOK
        last
    End Enum
    '-------------------------------------------------------------------------------

    '-------------------------------------------------------------------------------
    Private Function CtlSetup() As Integer
        Dim nCtl As Integer
        Dim i As Integer

        Const pady1 As Integer = 80
        Const pady2 As Integer = 180
        '
        ' *** init parametri
        app_InitCtls(CTL.last - 1)
        '
        Dim P_y As Integer
        Dim P_yInc As Integer
        '
        nCtl = CTL.LBLMSG0
        gCtl.Ctl(nCtl).Text = lng_Gets(IDS.Spurgo_aria) & vbCrLf & lng_Gets(IDS.Attendere_prego)
        app_LayoutAndSetCtl(nCtl, _
                            CTLLAYOUTTYPE.TITLE, _
                            10, 42, _
                            -1, -1, _
                            BTNHORMAP.last, _
                            CODCOLOR.BLACK, -1, _
                            "", _
                            ContentAlignment.TopRight)
        '
        ' * bombola
        '
        nCtl = CTL.LBLPB
        gCtl.Ctl(nCtl).Text = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(ADC._CYL_PRESS).s, False, -1, 0, -1.0F)
        '
        nCtl = CTL.LBLPBDES
        gCtl.Ctl(nCtl).Text = lng_Gets(IDS.Pressione_Bombola)
        '
        nCtl = CTL.LBLPBUDM
        gCtl.Ctl(nCtl).Text = app_GetsUdm(DIMENSION.PRESSIONE)
        '
        nCtl = CTL.LBLTB
        gCtl.Ctl(nCtl).Text = app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(ADC._CYL_TEMP).s, False, -1, 0, -1.0F)
        '
        nCtl = CTL.LBLTBDES
        gCtl.Ctl(nCtl).Text = lng_Gets(IDS.T3_Bombola)
        '
        nCtl = CTL.LBLTBUDM
        gCtl.Ctl(nCtl).Text = app_GetsUdm(DIMENSION.TEMPERATURA)
        '
        nCtl = CTL.LBLPC
        gCtl.Ctl(nCtl).Text = lng_Gets(IDS.punct_ELLIPSIS)
        '
        nCtl = CTL.LBLPCDES
        gCtl.Ctl(nCtl).Text = lng_Gets(IDS.Pressione_Aria)
        '
        nCtl = CTL.LBLPCUDM
        gCtl.Ctl(nCtl).Text = app_GetsUdm(DIMENSION.PRESSIONE)
        '
        ' *** parametri di layout
        P_yInc = (pady2 - pady1) \ 4
        P_y = pady1
        '
        ' *** pressioni
        '
        For nCtl = 0 To CTL.LBLPCUDM
            ' Each triplet is one row; for example nCtl 4 (LBLTBDES) gives row 1 at y 105, and 4
            ' Mod 3 = 1 places it as a description at x 3.
            i = (nCtl \ 3) Mod 4
            P_y = pady1 + (i * P_yInc)
            Select Case (nCtl Mod 3)
                Case 0
                    app_LayoutAndSetCtl(nCtl, _
                                CTLLAYOUTTYPE.VAL, _
                                167, P_y, _
                                -1, -1, _
                                BTNHORMAP.last, _
                                CODCOLOR.BLACK, -1, _
                                "", _
                                ContentAlignment.TopRight)
                Case 1
                    app_LayoutAndSetCtl(nCtl, _
                                CTLLAYOUTTYPE.DES, _
                                3, P_y, _
                                -1, -1, _
                                BTNHORMAP.last, _
                                CODCOLOR.BLACK, -1, _
                                "", _
                                ContentAlignment.TopRight)
                ' Units are drawn 8 pixels lower than their row, so LBLPCUDM (nCtl 8) lands at y
                ' 138.
                Case 2
                    app_LayoutAndSetCtl(nCtl, _
                                CTLLAYOUTTYPE.UDM, _
                                264, P_y + 8, _
                                -1, -1, _
                                BTNHORMAP.last, _
                                CODCOLOR.BLACK, -1, _
                                "", _
                                ContentAlignment.TopRight)
            End Select
        Next
        '
        ' *** buttons
        '
        nCtl = CTL.BTNESC
        gCtl.Ctl(nCtl).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(nCtl, _
                            CTLLAYOUTTYPE.BTNH, _
                            -1, -1, _
                            -1, -1, _
                            BTNHORMAP.ESC, _
                            CODCOLOR.BLACK, -1, _
                            "", _
                            ContentAlignment.TopRight)
        '
        nCtl = CTL.BTNOK
        gCtl.Ctl(nCtl).Text = lng_Gets(IDS.Ok_ON)
        app_LayoutAndSetCtl(nCtl, _
                            CTLLAYOUTTYPE.BTNH, _
                            -1, -1, _
                            -1, -1, _
                            BTNHORMAP.OK, _
                            CODCOLOR.BLACK, -1, _
                            "", _
                            ContentAlignment.TopRight)
        '
        ' *** add controls
        '
        fMain.SuspendLayout()
        For nCtl = 0 To CTL.last - 1
            gCtl.Ctl(nCtl).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(nCtl).ctl)
        Next
        ' *** TEMP US version: skip Ok
        If gidMarket = GMARKET.USA And gblnUserAirPurge Then
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
        End If
        '
        fMain.ResumeLayout(False)
        '
        If gidMetrica = GMETRICA.EN Then
            ' Registers the unit change handler; the done state removes it under the same
            ' condition, so the two must stay paired.
            app_EventLayout(Nothing, AddressOf OnEvent_AppLayout, True)
        End If
        '
    End Function
    '==================================================================================
    '==================================================================================
    Private Enum STS
        init
        LAYOUT
        STARTPROCEDURE 'step0
        RUNPROCEDURE
        WAITPHASE
        LAYOUTFINALE
        LAYOUTFINALE_ABORT
        WAITFINALE
        WAITFINALE_ABORT
        done
    End Enum
    ''' <summary>
    ''' Cylinder channels of gauAdc shown on this page.
    ''' </summary>
    Private Enum ADC
        _CYL_PRESS = ADCVAL.P3_BOMBOLA
        _CYL_TEMP = ADCVAL.T3_BOMBOLA
    End Enum
    ''' <summary>
    ''' PROCEDURECOMPLETE codes from ADMIN_FROZEN up are aborts, as on the other pages.
    ''' </summary>
    Private Enum IOABORT
        ADMIN_FROZEN = 2
    End Enum
    ''' <summary>
    ''' Parameter of IOPROC.SERVICE for the manual air purge.
    ''' </summary>
    Private Enum IOPROCSERVICE
        AIR_PURGE = 3
    End Enum
    ''' <summary>
    ''' Output driven by IOUTILITY.SET: the air purge valve.
    ''' </summary>
    Private Enum IOVALVEMAP
        AIR_BOTTLE_OUT = IODIG.EV15
    End Enum
    ''' <summary>
    ''' Runs states in a loop until one leaves Cfg False, which means it must wait for the next
    ''' event; one call can therefore pass through several states. After done, intSts is -1 and no
    ''' case matches until a mode 1 call resets it.
    ''' </summary>
    Sub wManualAirPurge_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        '
        Dim Cfg As Boolean
        ' Last state written to the debug trace; -2 forces the first state to be logged and is
        ' restored in done.
        Static sys As Integer = -2
        Dim NewPag As PAG
        Dim MSG As IOMSG
        Dim msgParam As Integer
        Dim msgMask As Integer
        Dim id As Integer
        Dim txt As String
        Dim i As Integer
        '
        NewPag = PAG.init
        id = -1
        MSG = -1
        msgParam = -1
        msgMask = -1
        '
        If (intMode = 1) Then intSts = STS.init
        If (intMode = 2) Then intSts = intParam
        If (intMode = 3) Then id = intParam
        If (intMode = 4) Then
            MSG = intParam
            msgParam = intOption
        End If
        '
        ' *** next layout
        '
        If MSG = IOMSG._ERROR _
        Or MSG = IOMSG._WARNING _
        Or MSG = IOMSG.FASE_START Then
            i = msgParam
            ' For these messages the upper 16 bits are button flags and the lower 16 the real
            ' parameter; for example &H30005 shows both ESC and OK and leaves msgParam 5.
            msgMask = i And &HFFFF0000
            msgParam = i And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (msgMask And &H20000) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (msgMask And &H10000) <> 0
        End If
        '
        ' *** sys
        '
        If MSG > -1 AndAlso MSG <> IOMSG.ORARIO1SEC Then io_DebugString("     !app MSG: " & MSG.ToString, False)
        '
        If MSG = IOMSG.PROCEDURECOMPLETE Then
            If msgParam >= IOABORT.ADMIN_FROZEN Then
                gblnAbortProcId = msgParam
                If gblnAbortUser = False Then gblnAbortProc = True
            End If
            intSts = STS.LAYOUTFINALE
        End If
        While True
            Cfg = False
            Application.DoEvents()
            ' *** temp test
            If intSts <> sys Then
                sys = intSts
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If
            Select Case intSts
                Case STS.init
                    app_TogliControlli(fMain, False)
                    Cfg = True
                    intSts = STS.LAYOUT
                '
                Case STS.LAYOUT         'step0
                    CtlSetup()
                    gblnOnChangePag = False
                    Cfg = True
                    intSts = STS.STARTPROCEDURE
                '
                Case STS.STARTPROCEDURE
                    ' The state is advanced before the procedure starts and Cfg stays False, so
                    ' the loop exits and waits for PROCEDURESTART.
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.SERVICE, IOPROCSERVICE.AIR_PURGE)
                Case STS.RUNPROCEDURE
                    If MSG = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If
                    ' The valve flag is cleared on every pass while waiting, so the OK button
                    ' starts from the opening action.
                    blnOnOff = False
                Case STS.WAITPHASE
                    ' Only ids of this page's controls are accepted, and hidden buttons are
                    ' ignored, so the mask bits above also enable or disable the actions.
                    If id > -1 And id < CTL.last Then
                        If gCtl.Ctl(id).ctl.Visible Then
                            Select Case id
                                Case CTL.BTNOK
                                    If blnOnOff = False Then
                                        ' OK alternates between opening and closing the purge
                                        ' valve, and its caption shows the next action.
                                        io_IoUtility(IOUTILITY.SET, "", IOVALVEMAP.AIR_BOTTLE_OUT, 1, -1)
                                        gCtl.Ctl(id).ctl.Text = lng_Gets(IDS.Ok_OFF)
                                    Else
                                        io_IoUtility(IOUTILITY.SET, "", IOVALVEMAP.AIR_BOTTLE_OUT, 0, -1)
                                        gCtl.Ctl(id).ctl.Text = lng_Gets(IDS.Ok_ON)
                                    End If
                                    blnOnOff = Not (blnOnOff)
                                Case CTL.BTNESC
                                    Cfg = True
                                    ' Escape closes the valve before leaving, and Cfg makes the
                                    ' final layout run in this same call.
                                    io_IoUtility(IOUTILITY.SET, "", IOVALVEMAP.AIR_BOTTLE_OUT, 0, -1)
                                    intSts = STS.LAYOUTFINALE
                            End Select
                        End If
                    End If
                    ' The one-second tick refreshes cylinder pressure, cylinder temperature and
                    ' air pressure; the air pressure comes from gauDat rather than gauAdc.
                    If MSG = IOMSG.ORARIO1SEC Then
                        txt = app_ValVideo(DIMENSION.PRESSIONE, gauAdc(ADC._CYL_PRESS).s, False, -1, 0, -1.0F)
                        gCtl.Ctl(CTL.LBLPB).ctl.Text = txt
                        txt = app_ValVideo(DIMENSION.TEMPERATURA, gauAdc(ADC._CYL_TEMP).s, False, -1, 0, -1.0F)
                        gCtl.Ctl(CTL.LBLTB).ctl.Text = txt
                        txt = app_ValVideo(DIMENSION.PRESSIONE, gauDat(DAT._P0).s, False, -1, 1, -1.0F)
                        gCtl.Ctl(CTL.LBLPC).ctl.Text = txt
                    End If
                Case STS.LAYOUTFINALE
                    ' OK is made visible so the operator has a control to confirm the end; the
                    ' loop then waits for a press.
                    intSts = STS.WAITFINALE_ABORT
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
                    ' The test status is set to PASSED on every path through this state, including
                    ' aborts.
                    gintProductionTestStatus = TEST_STATUS.PASSED
                    If (gblnAbortUser Or gblnAbortProc) Then
                        ShowMessageError(gblnAbortProcId, gblnAbortUser, IDS.Procedura_annullata)
                    End If
                Case STS.WAITFINALE_ABORT
                    ' Any visible control of the page ends it; the message box is closed first if
                    ' it is open.
                    If id > -1 And id < CTL.last Then
                        If gCtl.Ctl(id).ctl.Visible Then
                            If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                            Cfg = True
                            intSts = STS.done
                            NewPag = app_GotoPag(gPagp)
                        End If
                    End If
                ' Leaves immediately without waiting for a press.
                Case STS.WAITFINALE
                    Cfg = True
                    intSts = STS.done
                    NewPag = app_GotoPag(gPagp)
                Case STS.done
                    If gidMetrica = GMETRICA.EN Then
                        app_EventLayout(Nothing, AddressOf OnEvent_AppLayout, False)
                    End If
                    '
                    Cfg = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    ' The procedure is returned to idle before the next page starts.
                    io_GoProcedure(IOPROC.IDLE, 0)
                    ' -1 matches no state, so further events are ignored until a mode 1 call
                    ' restarts the page.
                    intSts = -1
                    sys = -2
                    app_StartPag(gPag, -1, NewPag)
            End Select
            '
            If Cfg = False Then Exit While
            ' The pressed id is consumed after one pass, so chained states never act on the same
            ' press twice.
            id = -1
        End While
        '
    End Sub

End Module
