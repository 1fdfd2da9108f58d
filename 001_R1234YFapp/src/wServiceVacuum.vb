' Runs the service vacuum screen as a state machine that a caller drives by calling
' wServiceVacuum_Automa repeatedly, with a mode telling it to reset, force a state, deliver a
' button press, or deliver a library message. Message handling before the loop records phase,
' timing and completion data and may change intSts. The loop then runs the current state, chaining
' straight into the next state while blnInterno is set. intSts and the shared scratch fields str
' and i persist between calls. The controls built by CtlSetup are addressed by CTL index, and a
' button press arrives as that index in mode 3.
Option Explicit On
Option Infer On

Module wServiceVacuum

    ''' <summary>
    ''' States of the screen; intSts keeps the current one between calls, and the loop in
    ''' wServiceVacuum_Automa switches on it.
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
    ''' Indices into gCtl.Ctl for this screen; last is one past the final control and bounds every
    ''' loop and input check.
    ''' </summary>
    Private Enum CTL As Integer
        LBLTITLE
        LBLTIME
        LBLTIMEDES
        LBLTIMEUDM
        BTNESC
        BTNOK
        last
    End Enum

    '   public
    '   private
    ''' <summary>
    ''' Button flags in the upper 16 bits of _ERROR, _WARNING and FASE_START messages.
    ''' </summary>
    Private Enum FASE_START_PARAM
        CONFIRM_ENABLE = &H10000
        ABORT_ENABLE = &H20000
    End Enum
    ''' <summary>
    ''' io_GetString index of the library message text.
    ''' </summary>
    Private Enum GETSTRINGS
        MSGFROMDLL = 0
    End Enum
    ''' <summary>
    ''' Operator answer sent with IOTODLL.AD_USER.
    ''' </summary>
    Private Enum IFCODEVALUE
        CONFIRM = 1
        ABORT = 2
    End Enum
    ''' <summary>
    ''' Set to -1 after done, which matches no Case, so later calls do nothing in the loop until
    ''' mode 1 or mode 2 resets it.
    ''' </summary>
    Private intSts As STS
    Private str As String
    Private i As Integer
    Private sngFilterWeight As Single

    ''' <summary>
    ''' Gives every control its text and layout, then hides all of them and adds them to fMain in
    ''' one suspended layout pass; phase messages and the button flags make them visible later.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim index As Integer

        Call app_InitCtls(CTL.last - 1)

        index = CTL.LBLTITLE
        gCtl.Ctl(index).Text = lng_Gets(IDS.Service_vacuum)
        app_LayoutAndSetCtl(index, CTLLAYOUTTYPE.TITLE, 10, 42, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        index = CTL.LBLTIMEDES
        gCtl.Ctl(index).Text = lng_Gets(IDS.tempo)
        app_LayoutAndSetCtl(index, CTLLAYOUTTYPE.DES, 3, 140, 110, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        index = CTL.LBLTIME
        gCtl.Ctl(index).Text = vbNullString
        app_LayoutAndSetCtl(index, CTLLAYOUTTYPE.VAL, 167, 140, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        index = CTL.LBLTIMEUDM
        gCtl.Ctl(index).Text = "mm:ss"
        app_LayoutAndSetCtl(index, CTLLAYOUTTYPE.UDM, 264, 148, 45, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        index = CTL.BTNESC
        gCtl.Ctl(index).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(index, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
        index = CTL.BTNOK
        gCtl.Ctl(index).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(index, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        fMain.SuspendLayout()
        For index = 0 To CTL.last - 1
            gCtl.Ctl(index).ctl.Visible = False

            fMain.Controls.Add(gCtl.Ctl(index).ctl)
        Next
        fMain.ResumeLayout(False)

    End Function

    ''' <summary>
    ''' intMode 1 restarts at init, 2 forces the state in intParam, 3 passes a pressed control index
    ''' in intParam, and 4 passes library message intParam with its option intOption.
    ''' </summary>
    Public Sub wServiceVacuum_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Starts at init minus 2 so the first pass always logs its state; done resets it to one
        ' below -1 so the next state is logged again.
        Static stsLast As Integer = CInt(STS.init) - 2
        Dim blnInterno As Boolean
        Dim pagNew As PAG = PAG.init
        Dim intInpUser As Integer = -1
        ' -1 means no message in this call, so every message test below fails for modes 1 to 3.
        Dim intMsg As IOMSG = CType(-1, IOMSG)
        Dim intMsgOpt As Integer = -1
        Dim procNext As Integer = -1

        If intMode = 1 Then
            intSts = STS.init
        End If
        If intMode = 2 Then
            intSts = CType(intParam, STS)
        End If
        If intMode = 3 Then
            intInpUser = intParam
        End If
        If intMode = 4 Then
            intMsg = CType(intParam, IOMSG)
            intMsgOpt = intOption
        End If

        ' Refreshes the three pressure readings on the debug labels on every call, whatever the
        ' mode.
        fMain.lblDbg.Text = "Sep=" & io_strConvert(ADCVAL.P2_SEPARATORE, -999999, False)
        fMain.lblCount.Text = "Lp=" & io_strConvert(ADCVAL.P1_LP, -999999, False)
        fMain.lblDbg1.Text = "Pb=" & io_strConvert(ADCVAL.P3_BOMBOLA, -999999, False)

        If intMsg > -1 AndAlso intMsg <> IOMSG.ORARIO1SEC Then
            io_DebugString("     !app MSG: " & intMsg.ToString, False)
        End If
        ' The option splits into button flags in the upper 16 bits and a code in the lower 16,
        ' e.g. &H30000 + 93 shows both Esc and OK and leaves 93, the high-pressure error code.
        If intMsg = IOMSG._ERROR Or intMsg = IOMSG._WARNING Or intMsg = IOMSG.FASE_START Then
            procNext = intMsgOpt And Not &HFFFF
            intMsgOpt = intMsgOpt And &HFFFF

            gCtl.Ctl(CTL.BTNESC).ctl.Visible = (procNext And FASE_START_PARAM.ABORT_ENABLE) <> 0
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = (procNext And FASE_START_PARAM.CONFIRM_ENABLE) <> 0
        End If
        If intMsg = IOMSG.FASE_START Then
            Dim faseID As FSID = CType(intMsgOpt, FSID)

            Call app_GetProcPhase_RemoteAssistance(faseID)

            ' A new phase hides any running progress bar; a later INTERVALTIME message sets it up
            ' again.
            If gblnPrgBarView Then Call app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
            io_DebugString("       *app PHA: " & faseID.ToString, False)
            io_GetString(GETSTRINGS.MSGFROMDLL, gstrMsgFromDll)
            fMain.lblDbgString.Text = gstrMsgFromDll

            fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
            fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)

            Select Case faseID
                Case FSID.SERVICE_VACUUM_START
                    Call app_PageSign("SV0")

                    For i = 0 To CInt(CTL.last) - 1
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(0).ctl.Visible = True
                    intSts = STS.WAITPHASE

                    ' Jumps past the generic page sign and title text below, which serve only
                    ' phases with no Case.
                    GoTo L1

                Case FSID.SERVICE_VACUUM_PROCEDURE
                    Call app_PageSign("SV1")

                    For i = 0 To -9
                        gCtl.Ctl(i).ctl.Visible = False
                    Next
                    gCtl.Ctl(0).ctl.Text = lng_Gets(IDS.Service_vacuum_ELLIPSIS)
                    gCtl.Ctl(0).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIME).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEDES).ctl.Visible = True
                    gCtl.Ctl(CTL.LBLTIMEUDM).ctl.Visible = True
                    intSts = STS.WAITPHASE

                    GoTo L1

            End Select
            ' Builds a sign from the phase number padded to three characters with question marks,
            ' e.g. phase 7 gives "?7??" and phase 123 gives "?123".
            str = "?" & CStr(CInt(faseID)).PadRight(3, "?"c)
            Call app_PageSign(str)

            gCtl.Ctl(0).ctl.Text = faseID.ToString
            gCtl.Ctl(0).ctl.Visible = True
        End If
L1:
        ' Keeps the total as text for the "elapsed/total" display and uses it as the range of the
        ' progress bar.
        If intMsg = IOMSG.INTERVALTIME Then
            gstrTTime = CStr(intMsgOpt)
            fMain.lblDbg2.Text = gstrTTime

            Call app_ProgressBar(True, PROGRESSTYP.SETUP, 0, intMsgOpt)
        End If
        ' Each tick moves the bar only while it is visible.
        If intMsg = IOMSG.ORARIO1SEC AndAlso gblnPrgBarView Then
            fMain.lblDbg2.Text = CStr(intMsgOpt) & "/" & gstrTTime

            Call app_ProgressBar(True, PROGRESSTYP.VALUE, intMsgOpt, 100)
        End If
        If intMsg = IOMSG.PROCEDURECOMPLETE Then
            ' An option of 2 counts as an abort by the program unless the user already aborted;
            ' the final state then reports which one happened.
            If intMsgOpt = 2 AndAlso Not gblnAbortUser Then gblnAbortProc = True
            intSts = STS.LAYOUTFINALE
        End If

        ' Each pass runs one state; a state that sets blnInterno goes on to the next state in the
        ' same call, so init, LAYOUT and STARTPROCEDURE all run in one call.
        Do
            blnInterno = False

            ' Lets pending window events run between chained states.
            Application.DoEvents()
            If CInt(intSts) <> stsLast Then
                stsLast = CInt(intSts)
                io_DebugString("   #app STS: " & intSts.ToString, False)
            End If

            Select Case intSts
                Case STS.init
                    Call app_TogliControlli(fMain, False)

                    blnInterno = True
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    Call CtlSetup()

                    gblnOnChangePag = False

                    blnInterno = True
                    intSts = STS.STARTPROCEDURE
                Case STS.STARTPROCEDURE
                    ' The state advances before the procedure is started, so a message handled
                    ' after the start is processed in RUNPROCEDURE.
                    intSts = STS.RUNPROCEDURE
                    io_GoProcedure(IOPROC.SERVICE_VACUUM, 0)
                ' Waits for PROCEDURESTART, clearing the recovered oil total, and ignores every
                ' other message.
                Case STS.RUNPROCEDURE
                    If intMsg = IOMSG.PROCEDURESTART Then
                        gsngOlioRecuperato = 0
                        intSts = STS.WAITPHASE
                    End If
                Case STS.WAITPHASE
                    Select Case intMsg
                        Case IOMSG._WARNING
                            ' Only warning 209 stops for the operator; other warning codes leave
                            ' the screen in WAITPHASE.
                            Select Case intMsgOpt
                                Case 209 'Msg_error_final_vacuum_pressure_low
                                    str = lng_Gets(IDS.Pausa_Vuoto)
                                    Call app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")

                                    intSts = STS.EWID_WAITUSER
                                Case Else
                            End Select
                        Case IOMSG._ERROR
                            ' Only error 93 asks the operator to retry; other error codes are
                            ' ignored here.
                            Select Case intMsgOpt
                                Case 93 'vuoto alto
                                    str = lng_Gets(IDS.Errore) & vbLf & lng_Gets(IDS.Pressione_troppo_alta) & vbLf & lng_Gets(IDS.Riprovare_QUESTION)
                                    Call app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, True, "")

                                    intSts = STS.EWID_WAITUSER

                                Case Else
                            End Select
                        Case IOMSG.DATVALUECHANGED
                            Dim s As Single = gauDat(0).s

                            ' Turns the seconds in gauDat(0).s into m:ss, e.g. 125 gives i = 2 and
                            ' 125 Mod 60 = 5, shown as "2:05".
                            i = Math.Floor(s / 60)
                            str = CStr(i) & ":" & String.Format("{0,0:d2}", CInt(s Mod 60))

                            Try
                                ' The label changes only when the message option is 0.
                                Select Case intOption
                                    Case 0
                                        gCtl.Ctl(CTL.LBLTIME).ctl.Text = str
                                End Select

                            Catch ex As Exception
                                io_DebugString("------- IOMSG.DATVALUECHANGED [wVacuum_Automa()](b)", False)
                            End Try

                        Case IOMSG.IDLE
                        Case IOMSG.ORARIO1SEC
                        Case IOMSG.INTERVALTIME
                        Case IOMSG.PROCEDURESTART
                        Case IOMSG.FASE_START
                        Case IOMSG.PROCEDURECOMPLETE
                    End Select
                Case STS.INPUT_USER
                    ' OK confirms and returns to WAITPHASE, while Esc sends ABORT and leaves the
                    ' state unchanged; both hide the two buttons first.
                    If intInpUser > -1 And intInpUser < CTL.last Then
                        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                        gCtl.Ctl(CTL.BTNESC).ctl.Visible = False
                        Select Case intInpUser
                            Case CInt(CTL.BTNOK)
                                gCtl.Ctl(CTL.BTNOK).ctl.Focus()

                                intSts = STS.WAITPHASE
                                io_SetValue(IOTODLL.AD_USER, IFCODEVALUE.CONFIRM)

                                If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            Case CInt(CTL.BTNESC)
                                io_SetValue(IOTODLL.AD_USER, IFCODEVALUE.ABORT)
                        End Select
                    End If
                Case STS.EWID_WAITUSER
                    ' A press counts only if its control is visible, so a press on a button the
                    ' flags kept hidden is ignored.
                    If intInpUser > -1 And intInpUser < CTL.last Then
                        If gCtl.Ctl(intInpUser).ctl.Visible Then
                            If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")

                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            ' OK confirms and clears any earlier user abort; any other visible
                            ' control sends ABORT. Both choices go back to WAITPHASE to await the
                            ' library's next message.
                            If intInpUser = CInt(CTL.BTNOK) Then
                                io_SetValue(IOTODLL.AD_USER, IFCODEVALUE.CONFIRM)

                                If gblnAbortUser Then gblnAbortUser = False
                            Else
                                io_SetValue(IOTODLL.AD_USER, IFCODEVALUE.ABORT)
                            End If

                            intSts = STS.WAITPHASE
                        End If
                    End If
                ' Shows OK and the result box, then stops without chaining so the operator's press
                ' is handled in WAITFINALE.
                Case STS.LAYOUTFINALE
                    intSts = STS.WAITFINALE
                    gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

                    If gblnAbortUser Or gblnAbortProc Then
                        ' Names the user or the program as the cause of the cancelled procedure,
                        ' with the user taking precedence when both flags are set.
                        str = lng_Gets(IDS.Procedura_annullata) & vbLf & "(" & IIf(gblnAbortUser, lng_Gets(IDS.Utente), lng_Gets(IDS.Programma)) & ")"
                        Call app_MsgBox(True, MSGBOXTYP.ALARM, str, -1, False, "")
                    Else
                        str = lng_Gets(IDS.Procedura_completata)
                        Call app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                    End If
                Case STS.WAITFINALE
                    ' A visible control press ends the screen: done runs in the same call and
                    ' opens the page that app_GotoPag returns for gPagp.
                    If intInpUser > -1 And intInpUser < CTL.last Then
                        If gCtl.Ctl(intInpUser).ctl.Visible Then
                            If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")

                            gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
                            gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

                            blnInterno = True
                            intSts = STS.done

                            pagNew = CType(app_GotoPag(gPagp), PAG)
                        End If
                    End If
                ' Hides the debug labels, closes any box or bar, returns the library to its IDLE
                ' procedure, and then starts the next page.
                Case STS.done
                    If blnInterno Then io_DebugString("Aiuto: blnInterno settato!!", False)
                    blnInterno = False

                    fMain.lblDbg.Visible = False
                    fMain.lblCount.Visible = False
                    fMain.lblDbg1.Visible = False
                    fMain.lblDbg2.Visible = False

                    If gblnMsgBoxView Then Call app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    If gblnPrgBarView Then Call app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

                    Call io_GoProcedure(IOPROC.IDLE, 0)

                    ' Parks the machine in state -1 and puts stsLast one below it, so a later
                    ' restart logs its first state.
                    intSts = CType(-1, STS) : stsLast = CInt(intSts) - 1
                    Call app_StartPag(gPag, -1, pagNew)
            End Select

            ' A press is consumed by the first state that sees it, so chained states start with no
            ' input.
            If Not blnInterno Then Exit Do
            intInpUser = -1
        Loop
    End Sub
End Module
