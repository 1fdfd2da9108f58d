' Runs a service screen as a state machine that is re-entered once per event. The caller passes a
' mode that resets it, forces a state, delivers a pressed button or delivers an IO message with
' its info value. On each entry the message is first handled on its own: button flags, phase name,
' progress bar, elapsed time and warning 103. The Select loop then advances the module-level
' state, looping again only while a case asks for another pass. CtlSetup builds the hidden
' controls that later states reveal, and the run ends by switching the IO procedure to IDLE and
' opening the next page.
Imports System.Threading

Module wInstallValidation
    ''' <summary>
    ''' Values are indices into gCtl.Ctl, and last is the count, so a control added before last is
    ''' sized, laid out and added to fMain automatically.
    ''' </summary>
    Private Enum CTL
        LBLMSG0 = 0
        TXTTIME
        LBLREFUDM
        BTNESC
        BTNOK
        last
    End Enum
    ''' <summary>
    ''' The Select in wInstallValidation_Automa matches raw numbers 0 to 9 and advances with intSts
    ''' += 1, so these positions must not be reordered.
    ''' </summary>
    Private Enum STS
        init = 0
        LAYOUT
        STARTPROCEDURE
        RUNPROCEDURE
        WAITPHASE
        WAITUSER
        MSGBOX_WAITUSER
        LAYOUTFINALE
        WAITFINALE
        done
    End Enum
    ''' <summary>
    ''' io_GetString index of the phase description.
    ''' </summary>
    Private Enum IIS
        FASE_DESCRIZIONE = 0
    End Enum
    ''' <summary>
    ''' Slot of gauDat with the elapsed time; DATVALUECHANGED carries the same number.
    ''' </summary>
    Private Enum READINGDAT
        TIME = 0
    End Enum
    ''' <summary>
    ''' Marks an optional argument that was not passed; assigned to intSts it matches no Case, so
    ''' the machine stays idle until reset with mode 1.
    ''' </summary>
    Private Const gCINT_NOPARAM As Integer = -1
    ''' <summary>
    ''' Starting value of the last-logged state, distinct from every state and from gCINT_NOPARAM,
    ''' so the first pass always logs its state.
    ''' </summary>
    Private Const gCINT_NOI As Integer = -2
    Private intSts As STS
    ''' <summary>
    ''' Module-level scratch values shared across calls and not reset between them.
    ''' </summary>
    Private sng As Single
    Private str As String
    Private strVal As String

    Private Function CtlSetup() As Integer
        Dim intReturn As Integer
        Dim intIndex As Integer

        ' Passes the highest index, 4, not the count.
        Call app_InitCtls(CTL.last - 1)

        intIndex = CTL.LBLMSG0
        gCtl.Ctl(intIndex).Text = lng_Gets(IDS.Pulizia_Servizio_Installazione) & vbCrLf & lng_Gets(IDS.Attendere_prego)
        Call app_LayoutAndSetCtl(intIndex, CTLLAYOUTTYPE.TITLE, 10, 42)

        intIndex = CTL.TXTTIME
        ' Placeholder shown until the first DATVALUECHANGED writes the elapsed time.
        gCtl.Ctl(intIndex).Text = "..:.." '"02:30"
        Call app_LayoutAndSetCtl(intIndex, CTLLAYOUTTYPE.TXT, 120, 120, 90, -1, BTNHORMAP.last, CODCOLOR.BLACK, 4)

        intIndex = CTL.LBLREFUDM
        gCtl.Ctl(intIndex).Text = lng_Gets(IDS.tempo)
        Call app_LayoutAndSetCtl(intIndex, CTLLAYOUTTYPE.UDM, 240, 126, 50)

        intIndex = CTL.BTNESC
        gCtl.Ctl(intIndex).Text = lng_Gets(IDS.Esc)
        Call app_LayoutAndSetCtl(intIndex, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC)

        intIndex = CTL.BTNOK
        gCtl.Ctl(intIndex).Text = lng_Gets(IDS.Ok)
        Call app_LayoutAndSetCtl(intIndex, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK)

        ' All controls are added hidden in one batch; ResumeLayout(False) skips the pending layout
        ' pass. The automa reveals them one by one: the title in state 1, the buttons from error
        ' flags, and the time fields after OK in state 5.
        With fMain
            .SuspendLayout()
            For intIndex = 0 To CTL.last - 1
                gCtl.Ctl(intIndex).ctl.Visible = False
                .Controls.Add(gCtl.Ctl(intIndex).ctl)
            Next
            .ResumeLayout(False)
        End With
        Return intReturn
    End Function

    ''' <summary>
    ''' Modes: 1 resets to init, 2 forces state intParam, 3 delivers the index of a pressed control,
    ''' and 4 delivers IO message intParam with info intOption; any other mode just runs the current
    ''' state.
    ''' </summary>
    Public Sub wInstallValidation_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = gCINT_NOPARAM, Optional ByVal intOption As Integer = gCINT_NOPARAM)
        ' Survives across calls so a state is logged only when it changes.
        Static intLast_meStep As Integer = gCINT_NOI
        Dim blnRefreshGraph As Boolean
        ' Local, so a page chosen by app_GotoPag is only usable if state 9 runs in the same call.
        Dim pagGoto As PAG = PAG.init
        Dim intIndex As Integer = -1
        Dim iomsgRx As IOMSG = gCINT_NOPARAM
        Dim intInfoMsgReceived As Integer = -1
        Dim fsidRx As FSID = gCINT_NOPARAM
        Dim intErr As Integer


        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam
        If intMode = 3 Then intIndex = intParam
        If intMode = 4 Then
            iomsgRx = intParam
            intInfoMsgReceived = intOption
        End If


        fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE)
        fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP)
        fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA)

        ' Logs every message except the once-per-second tick.
        If iomsgRx > -1 AndAlso iomsgRx <> IOMSG.ORARIO1SEC Then
            Io_DebugString("     !app MSG: " & CType(iomsgRx, IOMSG).ToString)
        End If

        'Info Messages
        If iomsgRx = IOMSG._ERROR Or iomsgRx = IOMSG._WARNING Then
            ' The high bits carry button flags and the low 16 bits carry the message code. For
            ' example 0x30067 gives intErr 0x30000, so both buttons show, and code 0x67 = 103.
            intErr = intInfoMsgReceived And (Not &HFFFF)
            intInfoMsgReceived = intInfoMsgReceived And 65535

            ' Visibility doubles as permission: states 5 and 6 accept a button only if it is
            ' visible.
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (intErr And &H20000) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (intErr And &H10000) <> 0

        End If

        'phase
        If iomsgRx = IOMSG.FASE_START Then
            fsidRx = intInfoMsgReceived
            Io_DebugString("       *app PHA: " & fsidRx.ToString)
            Call app_PageSign("IT" & fsidRx)
            Call io_GetString(IIS.FASE_DESCRIZIONE, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll
        End If

        'timer timing
        If iomsgRx = IOMSG.INTERVALTIME Then
            ' Keeps the total time as text for the per-second label and sizes the progress bar
            ' from 0 to that value.
            gstrTTime = CStr(intInfoMsgReceived)
            fMain.lblDbg2.Text = gstrTTime
            Call app_ProgressBar(True, PROGRESSTYP.SETUP, 0, intInfoMsgReceived)
        End If
        'timer 1s
        If iomsgRx = IOMSG.ORARIO1SEC Then
            If gblnPrgBarView Then
                ' With a total of 150 and info 30, the label reads "30/150".
                fMain.lblDbg2.Text = CStr(intInfoMsgReceived) & "/" & gstrTTime
                Call app_ProgressBar(True, PROGRESSTYP.VALUE, intInfoMsgReceived, 100)
            End If
        End If

        'cambio valore al ciclo del programma
        If iomsgRx = IOMSG.DATVALUECHANGED Then
            sng = gauDat(READINGDAT.TIME).s 'current processing time
            sng = sng 'TIME ADJUSTEMENT.
            ' Converts seconds to m:ss. With 125.4, Floor gives 2 minutes, 125.4 Mod 60 = 5.4
            ' floors to 5, and d2 pads it, so the result is "2:05".
            Dim intMin As Integer = Math.Floor(sng / 60)
            strVal = CStr(intMin) & ":" & String.Format("{0,0:d2}", CInt(Math.Floor(sng Mod 60)))
            Try
                ' For this message intOption is also the gauDat slot that changed; only TIME
                ' updates the text.
                Select Case intOption
                    Case READINGDAT.TIME
                        gCtl.Ctl(CTL.TXTTIME).ctl.Text = strVal
                End Select
            Catch ex As Exception
                Io_DebugString("------- IOMSG.DATVALUECHANGED [wPreChargeVacuum_Automa()](b)")
            End Try

            ' A time of one second or less ends the run. It sends the same Io_IoUtility sequence
            ' as warning 45, then state 9 runs within this call using the page from app_GotoPag.
            If sng <= 1 Then
                Io_IoUtility(2, "", -1, -1, -1)
                Io_IoUtility(3, "", -1, -1, -1)
                Thread.Sleep(100)
                Io_IoUtility(1, "", -1, -1, -1)
                Io_IoUtility(0, "", -1, -1, -1)
                Thread.Sleep(100)
                Io_IoUtility(2, "", -1, -1, -1)
                Thread.Sleep(100)
                Io_IoUtility(0, "", -1, -1, -1)
                Thread.Sleep(100)
                Io_IoUtility(2, "", -1, -1, -1)
                Thread.Sleep(100)
                Io_IoUtility(0, "", -1, -1, -1)

                blnRefreshGraph = True
                intSts = STS.done
                pagGoto = app_GotoPag(gPagp)
            End If
        End If


        ' Handled outside the Select, so warning 103 moves to WAITUSER from whatever state is
        ' current.
        If iomsgRx = IOMSG._WARNING Then
            If intInfoMsgReceived = 103 Then
                str = vbLf & lng_Gets(IDS.Connect_both_service_hoses_to_storage_ports_and_open_both_coupler_valves) & vbLf & lng_Gets(IDS.Premere_OK_per_continuare)
                Call app_MsgBox(True, MSGBOXTYP.ALARM, str)
                intSts = STS.WAITUSER
            End If
        End If

        Do 'stato macchina


            ' Each case must set this again to get another pass. This lets states 0, 1 and 2 run
            ' in one call, and 8 and 9 together.
            blnRefreshGraph = False
            Application.DoEvents()


            If intLast_meStep <> intSts Then
                intLast_meStep = intSts
                Io_DebugString("   #app STS: " & intSts.ToString)
            End If

            Select Case intSts
                Case 0 'init
                    Call app_TogliControlli(fMain)
                    blnRefreshGraph = True : intSts += 1

                Case 1 'crea controlli
                    Call CtlSetup()
                    gblnOnChangePag = False
                    blnRefreshGraph = True : intSts += 1
                    gCtl.Ctl(CTL.LBLMSG0).ctl.Visible = True

                Case 2 'INVIO START PROCEDURA DI ACCENSIONE
                    ' Case 2 does not request another pass, so waiting for PROCEDURESTART begins
                    ' with the next message.
                    intSts = STS.RUNPROCEDURE
                    Call io_GoProcedure(IOPROC.SERVICE, 1)


                Case 3 'WAITING PROCEDURESTART
                    ' iomsgRx is not cleared between passes, so a state can react to the message
                    ' that moved it here.
                    If iomsgRx = IOMSG.PROCEDURESTART Then
                        intSts = STS.WAITPHASE
                    End If

                Case 4 'WAITPHASE
                    If iomsgRx = IOMSG._WARNING Then
                        ' After the message box and IO sequence, the user's choice comes back
                        ' through mode 3 into state 6.
                        If intInfoMsgReceived = 45 Then
                            str = lng_Gets(IDS.Pressione_troppo_alta) & vbLf & lng_Gets(IDS.Pressione_troppo_alta_per_pompa_vuoto) & vbLf & lng_Gets(IDS.OK_per_Continuare_ESC_per_uscire)
                            Call app_MsgBox(True, MSGBOXTYP.INFO, str)

                            Io_IoUtility(2, "", -1, -1, -1)
                            Io_IoUtility(3, "", -1, -1, -1)
                            Thread.Sleep(100)
                            Io_IoUtility(1, "", -1, -1, -1)
                            Io_IoUtility(0, "", -1, -1, -1)
                            Thread.Sleep(100)
                            Io_IoUtility(2, "", -1, -1, -1)
                            Thread.Sleep(100)
                            Io_IoUtility(0, "", -1, -1, -1)
                            Thread.Sleep(100)
                            Io_IoUtility(2, "", -1, -1, -1)
                            Thread.Sleep(100)
                            Io_IoUtility(0, "", -1, -1, -1)

                            intSts = STS.MSGBOX_WAITUSER
                        End If
                    End If

                Case 6 'msgbox wait user
                    ' The range check drops the -1 default and the index cleared after each pass.
                    If intIndex > -1 And intIndex < CTL.last Then
                        If gCtl.Ctl(intIndex).ctl.Visible Then 'operazione admessa?
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False 'deshabilita btnesc
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO)
                            '''note se axtralgoica ad OK si deve eseguire su COntinue la fase, allora basta non cambiare stato
                            Select Case intIndex
                                Case CTL.BTNOK
                                    ' The choice goes to the IO layer as AD_USER: 1 for OK and 2
                                    ' for Esc. Esc ends in WAITFINALE on the next call.
                                    Io_SetValue(IOTODLL.AD_USER, 1)
                                    intSts = STS.WAITPHASE
                                Case CTL.BTNESC
                                    Io_SetValue(IOTODLL.AD_USER, 2)
                                    intSts = STS.WAITFINALE
                            End Select
                        End If
                    End If


                Case 5 'wait user
                    If intIndex > -1 And intIndex < CTL.last Then
                        If gCtl.Ctl(intIndex).ctl.Visible Then 'operazione admessa?
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False 'deshabilita btnesc
                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO)
                            '''note se axtralgoica ad OK si deve eseguire su COntinue la fase, allora basta non cambiare stato
                            Select Case intIndex
                                Case CTL.BTNOK
                                    Io_SetValue(IOTODLL.AD_USER, 1)
                                    ' The same as state 6, except that OK also reveals the
                                    ' elapsed-time fields hidden since CtlSetup.
                                    gCtl.Ctl(CTL.LBLREFUDM).ctl.Visible = True
                                    gCtl.Ctl(CTL.TXTTIME).ctl.Visible = True
                                    intSts = STS.WAITPHASE
                                Case CTL.BTNESC
                                    Io_SetValue(IOTODLL.AD_USER, 2)
                                    intSts = STS.WAITFINALE
                            End Select
                        End If
                    End If


                Case 8 'wait finale
                    ' Sets another pass so state 9 runs in this same call with the pagGoto chosen
                    ' here.
                    blnRefreshGraph = True : intSts += 1
                    pagGoto = app_GotoPag(gPagp)

                Case 9 'DONE, FINITO

                    blnRefreshGraph = False
                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False
                    If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO) 'nasconde il msgbox
                    If gblnPrgBarView Then Call app_ProgressBar(False, PROGRESSTYP.SETUP) 'nasconde la progress bar
                    Call io_GoProcedure(IOPROC.IDLE, 0)
                    ' Parks the machine in a value no Case matches and resets the log marker so
                    ' the next run logs from its first state.
                    intSts = gCINT_NOPARAM
                    intLast_meStep = gCINT_NOI
                    Call app_StartPag(gPag, gCINT_NOPARAM, pagGoto)

            End Select
            If Not blnRefreshGraph Then Exit Do
            ' Clears the button input after the first pass so one press is consumed only once.
            intIndex = gCINT_NOPARAM 'tutto in uscita FINITO==> CANCELLA INPUT
        Loop

    End Sub

End Module
